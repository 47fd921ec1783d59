' Reads the application's configuration file into shared settings and prepares a per-user local
' folder for logs and cached data. The parameterless LoadConfiguration runs only once per process
' and locates the file next to the executing assembly. The overload that takes a file name does
' the work: it places the data provider directory beside that file, records that directory's last
' write time as the install date, and reads app settings with fallback defaults. When download
' tracing is on, it also sends trace output to a fresh log file. A missing or malformed
' configuration is swallowed so defaults stand, and the data cache directory is always set and
' created at the end.
Imports System.IO
Imports System.Configuration

Friend NotInheritable Class RtdConfiguration
    Private Sub New()
        'stops the compiler from creating a default constructor
    End Sub

    Friend Shared Property SkipDownload As Boolean = False
    Friend Shared Property TraceDownload As Boolean = False
    Friend Shared Property TraceServer As Boolean = False
    Friend Shared Property TraceLicensing As Boolean = False
    ''' <summary>
    ''' Fallback value used when the RefreshTimerInterval setting is missing or unreadable.
    ''' </summary>
    Friend Shared Property RefreshTimerInterval As Integer = 2000
    Friend Shared Property DataCacheDirectory As String
    Friend Shared Property DataProviderDirectory As String
    Friend Shared Property LogFileName As String
    Friend Shared Property YahooConsumerKey As String
    Friend Shared Property YahooConsumerSecret As String
    Friend Shared Property TimeZone As TimeZoneInfo

    ''' <summary>
    ''' The flag is set before loading starts, so a load that fails partway is not retried by later
    ''' calls.
    ''' </summary>
    Friend Shared Sub LoadConfiguration()
        If Not ConfigurationLoaded Then
            ConfigurationLoaded = True
            Dim programPath As Uri = New Uri(Reflection.Assembly.GetExecutingAssembly.CodeBase)
            LoadConfiguration(programPath.LocalPath & ".config")

        End If

    End Sub
    Private Shared ConfigurationLoaded As Boolean

    ''' <summary>
    ''' Callable directly with any path, which bypasses the once-only guard of the parameterless
    ''' overload.
    ''' </summary>
    Friend Shared Sub LoadConfiguration(fileName As String)
        DataProviderDirectory = Path.Combine(Path.GetDirectoryName(fileName), "DataProviders")
        ' If the directory cannot be read, the install date keeps whatever value it already had.
        Try
            DbRegFunctions.InstallDate = New DirectoryInfo(DataProviderDirectory).LastWriteTime
        Catch ex As IOException
        Catch ex As Security.SecurityException
        End Try

        ' Per-user folder under local application data that holds the log file and the default
        ' data cache.
        Dim localDir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Galtario\RealTimeToExcel")
        CreateDirectoryIfNotExist(localDir)

        Try
            Dim fileMap As ExeConfigurationFileMap = New ExeConfigurationFileMap()
            fileMap.ExeConfigFilename = fileName
            ' A ConfigurationErrorsException raised here or while reading settings is caught at
            ' the end of the method, leaving every setting not yet assigned at its previous value.
            Dim config As System.Configuration.Configuration = ConfigurationManager.OpenMappedExeConfiguration(fileMap, ConfigurationUserLevel.None)
            Dim appSettings As KeyValueConfigurationCollection = config.AppSettings.Settings


            RefreshTimerInterval = ConfigurationHelper.GetInteger(appSettings, "RefreshTimerInterval", RefreshTimerInterval)
            DataCacheDirectory = ConfigurationHelper.GetString(appSettings, "DataCacheDirectory", Nothing)
            YahooConsumerKey = ConfigurationHelper.GetString(appSettings, "YahooConsumerKey", Nothing)
            YahooConsumerSecret = ConfigurationHelper.GetString(appSettings, "YahooConsumerSecret", Nothing)

            SkipDownload = ConfigurationHelper.GetBoolean(appSettings, "SkipDownload", False)
            ' An empty or unparsable TimeZone setting falls back to the machine's local time zone.
            If Not TimeZoneHelper.ParseToTimeZoneInfo(ConfigurationHelper.GetString(appSettings, "TimeZone", ""), TimeZone) Then
                TimeZone = TimeZoneInfo.Local
            End If
            TraceDownload = ConfigurationHelper.GetBoolean(appSettings, "TraceDownload", False)
            ' Server tracing has no setting of its own and always mirrors download tracing.
            TraceServer = TraceDownload
            If TraceDownload Then
                'only open log file if trace is enabled
                LogFileName = ConfigurationHelper.GetString(appSettings, "LogFilename", Nothing)
                If Not String.IsNullOrEmpty(LogFileName) Then
                    ' The configured name is relative to the local folder, but an absolute name
                    ' replaces that folder because Path.Combine returns the second path when it is
                    ' rooted.
                    LogFileName = Path.Combine(localDir, LogFileName)
                    Dim errText As String = Nothing
                    ' Deleting the old file gives each load a fresh log. A failure is kept in
                    ' errText and written only after the new listener exists, so the message lands
                    ' in the log.
                    If File.Exists(LogFileName) Then
                        Try
                            File.Delete(LogFileName)
                        Catch ex As IOException
                            errText = ex.Message
                        Catch ex As UnauthorizedAccessException
                            errText = ex.Message
                        Catch ex As ArgumentException
                            errText = ex.Message
                        Catch ex As NotSupportedException
                            errText = ex.Message
                        End Try
                    End If
                    Try
                        ' Removing the default listener at index 0 sends trace output only to the
                        ' file.
                        If Diagnostics.Trace.Listeners.Count > 0 AndAlso TypeOf Diagnostics.Trace.Listeners(0) Is Diagnostics.DefaultTraceListener Then
                            Diagnostics.Trace.Listeners.RemoveAt(0)
                        End If
                        Dim listener As New Diagnostics.TextWriterTraceListener(LogFileName)
                        Diagnostics.Trace.Listeners.Add(listener)
                    Catch ex As ArgumentNullException
                    End Try
                    If Not String.IsNullOrEmpty(errText) AndAlso TraceDownload Then
                        RtdTrace.WriteLine(errText)
                    End If
                End If
            End If

        Catch ex As ConfigurationErrorsException
        End Try

        ' Runs even after a configuration error, so DataCacheDirectory is never left empty.
        If String.IsNullOrEmpty(DataCacheDirectory) Then
            DataCacheDirectory = Path.Combine(localDir, "DataCache")
        End If
        CreateDirectoryIfNotExist(DataCacheDirectory)
    End Sub

    ''' <summary>
    ''' Creation failures are swallowed, so callers must cope with the directory still being absent.
    ''' </summary>
    Friend Shared Sub CreateDirectoryIfNotExist(path As String)
        If Not Directory.Exists(path) Then
            Try
                Directory.CreateDirectory(path)
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            Catch ex As ArgumentException
            Catch ex As NotSupportedException
            End Try
        End If
    End Sub

End Class
