Friend Class RtdWebColumn
    Inherits RtdColumn

    Friend Sub New(ByVal Name As String)
        MyBase.New(Name)
    End Sub

End Class

Public Class RtdWebTableConfiguration
    Friend Enum AuthProviders
        None = 0
        Yahoo = 1
    End Enum

    Private _DataProvider As IDataProvider3
    Private _RefreshInterval As System.TimeSpan
    Private _NextRequestDelay As Integer
    Private _DataStartTime As System.TimeSpan
    Private _DataEndTime As System.TimeSpan
    Private _LoadEndTime As System.TimeSpan
    Private _LoadOnSaturday As Integer
    Private _LoadOnSunday As Integer
    Private _AuthProvider As AuthProviders
    Private _Synonyms As Dictionary(Of String, String)

    Public Sub New(ByVal tableName As String)
        ' This method is attempted to be done in such a way to fail gracefully.
        'Initialize defaults
        Me.RefreshInterval = New TimeSpan(1, 0, 0)
        Me.NextRequestDelay = 1000
        Me.DataStartTime = New TimeSpan(0, 0, 0)
        Me.DataEndTime = New TimeSpan(24, 0, 0)
        Me.LoadEndTime = New TimeSpan(24, 0, 0)
        Me.LoadOnSaturday = 1
        Me.LoadOnSunday = 1
        _Synonyms = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        'Load the configuration file that specifies a data provider and the 
        'information needed to initialize the data provider
        LoadTableConfiguration(Me, tableName)

    End Sub

    Friend Property DataProvider As IDataProvider3
        Get
            Return _DataProvider
        End Get
        Set(value As IDataProvider3)
            _DataProvider = value
        End Set
    End Property

    Friend Property RefreshInterval As TimeSpan
        Get
            Return _RefreshInterval
        End Get
        Set(value As TimeSpan)
            _RefreshInterval = value
        End Set
    End Property

    Friend Property NextRequestDelay As Integer
        Get
            Return _NextRequestDelay
        End Get
        Set(value As Integer)
            _NextRequestDelay = value
        End Set
    End Property

    Friend Property DataStartTime As TimeSpan
        Get
            Return _DataStartTime
        End Get
        Set(value As TimeSpan)
            _DataStartTime = value
        End Set
    End Property

    Friend Property DataEndTime As TimeSpan
        Get
            Return _DataEndTime
        End Get
        Set(value As TimeSpan)
            _DataEndTime = value
        End Set
    End Property

    Friend Property LoadEndTime As TimeSpan
        Get
            Return _LoadEndTime
        End Get
        Set(value As TimeSpan)
            _LoadEndTime = value
        End Set
    End Property

    Friend Property LoadOnSaturday As Integer
        Get
            Return _LoadOnSaturday
        End Get
        Set(value As Integer)
            _LoadOnSaturday = value
        End Set
    End Property

    Friend Property LoadOnSunday As Integer
        Get
            Return _LoadOnSunday
        End Get
        Set(value As Integer)
            _LoadOnSunday = value
        End Set
    End Property

    Friend Property AuthProvider As AuthProviders
        Get
            Return _AuthProvider
        End Get
        Set(value As AuthProviders)
            _AuthProvider = value
        End Set
    End Property

    Friend ReadOnly Property Synonyms As IDictionary(Of String, String)
        Get
            Return _Synonyms
        End Get
    End Property
    ''' <summary>
    ''' This method reads the configuration settings stored in a .config file.
    ''' </summary>
    ''' <param name="tableConfiguration"></param>
    ''' <param name="tableName"></param>
    Friend Shared Sub LoadTableConfiguration(tableConfiguration As RtdWebTableConfiguration, ByVal tableName As String)

        'A table name names a file in the data provider directory, never a path out of it
        If tableName.IndexOfAny(New Char() {"/"c, "\"c, ":"c}) >= 0 Then Return

        'Attempt to load the data providers specifications
        'support both RtdTable.dll and a plain RtdTable name
        Dim configurationFile As String = System.IO.Path.Combine(RtdConfiguration.DataProviderDirectory, tableName & ".dll")
        If System.IO.File.Exists(configurationFile) Then
            tableConfiguration.DataProvider = LoadAssembly(Of IDataProvider3)(configurationFile)
        Else
            configurationFile = System.IO.Path.Combine(RtdConfiguration.DataProviderDirectory, tableName)
        End If

        'Check for the existence of a configuration file for the table
        configurationFile &= ".config"
        If System.IO.File.Exists(configurationFile) Then
            'If there is a configuration file then at set the refresh interval to 5 seconds
            If tableConfiguration.DataProvider Is Nothing Then _
                tableConfiguration.RefreshInterval = New TimeSpan(0, 0, 5)

            Try
                'Tell the framework to bind the configuration to that file instead of the default
                'and open the file
                Dim hostConfiguration = System.Configuration.ConfigurationManager.OpenMappedExeConfiguration(
                        New System.Configuration.ExeConfigurationFileMap() With {.ExeConfigFilename = configurationFile},
                        System.Configuration.ConfigurationUserLevel.None)

                Dim configurationSettings As System.Configuration.KeyValueConfigurationCollection = hostConfiguration.AppSettings.Settings

                tableConfiguration.NextRequestDelay = ConfigurationHelper.GetInteger(configurationSettings, "NextRequestDelay", tableConfiguration.NextRequestDelay)
                tableConfiguration.RefreshInterval = ConfigurationHelper.GetTimeSpan(configurationSettings, "RefreshInterval", tableConfiguration.RefreshInterval)
                tableConfiguration.DataStartTime = ConfigurationHelper.GetTimeSpan(configurationSettings, "DataStartTime", tableConfiguration.DataStartTime)
                tableConfiguration.DataEndTime = ConfigurationHelper.GetTimeSpan(configurationSettings, "DataEndTime", tableConfiguration.DataEndTime)
                tableConfiguration.LoadEndTime = ConfigurationHelper.GetTimeSpan(configurationSettings, "LoadEndTime", tableConfiguration.LoadEndTime)
                tableConfiguration.LoadOnSaturday = ConfigurationHelper.GetInteger(configurationSettings, "LoadOnSaturday", tableConfiguration.LoadOnSaturday)
                tableConfiguration.LoadOnSunday = ConfigurationHelper.GetInteger(configurationSettings, "LoadOnSunday", tableConfiguration.LoadOnSunday)

                Dim authProviderName As String = ConfigurationHelper.GetString(configurationSettings, "AuthProvider", Nothing)
                If String.Equals(authProviderName, "Yahoo", StringComparison.OrdinalIgnoreCase) Then _
                    tableConfiguration.AuthProvider = AuthProviders.Yahoo

                ' showing the table configuration and data source configuration in the same file.
                Dim dataProviderInitialization As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                dataProviderInitialization.Add("DataCacheDirectory", RtdConfiguration.DataCacheDirectory)
                dataProviderInitialization.Add("DataSource", ConfigurationHelper.GetString(configurationSettings, "DataSource", Nothing))

                If tableConfiguration.DataProvider IsNot Nothing Then
                    tableConfiguration.DataProvider.Initialize(dataProviderInitialization)
                    tableConfiguration.DataProvider.GetSynonyms(tableConfiguration.Synonyms)
                End If

            Catch ex As System.Configuration.ConfigurationErrorsException
                'error loading configuration information? continue without it.
            End Try
        End If
    End Sub

    Private Shared Function LoadAssembly(Of T)(ByVal filename As String) As T

        If Not System.IO.File.Exists(filename) Then Return Nothing

        Try
            'Determine the interface name and note the plug-in's name
            Dim interfaceName As String = GetType(T).FullName

            'Attempt to load the assembly
            Dim plugInAssembly As System.Reflection.Assembly = Reflection.Assembly.LoadFrom(filename)
            Dim plugInName As String = plugInAssembly.GetName.Name

            'Examine the exported types to attempt to find the plug-in's class
            For Each exportedType As Type In plugInAssembly.GetExportedTypes
                If exportedType.Name = plugInName Then
                    If Not exportedType.GetInterface(interfaceName) Is Nothing Then
                        If Not exportedType.IsAbstract Then
                            Return DirectCast(System.Activator.CreateInstance(exportedType), T)
                        End If
                    End If
                End If
            Next
        Catch ex As IO.FileNotFoundException
            'return nothing below
        Catch ex As IO.FileLoadException
            'return nothing below
        Catch ex As BadImageFormatException
            'return nothing below
        Catch ex As Security.SecurityException
            'return nothing below
        Catch ex As Reflection.TargetInvocationException
            'return nothing below
        Catch ex As MissingMethodException
            'return nothing below
        End Try

        Return Nothing

    End Function

End Class

Friend Class RtdWebTable
    Inherits RtdTable

    Public Property Configuration As RtdWebTableConfiguration

    Friend Sub New(tableName As String)
        MyBase.New(tableName)
    End Sub

    Public Overrides Function GetTopicKeys(ByRef Strings As Array) As Array
        'I need to remove the table name.
        Dim keys As System.Array = Array.CreateInstance(GetType(String), Strings.Length - 2)
        Array.Copy(Strings, 1, keys, 0, Strings.Length - 2)
        Return keys
    End Function

    Public Overrides Function CreateColumn(columnName As String) As RtdColumn
        Return New RtdWebColumn(columnName)
    End Function

    Public Overrides Function CreateRow(rowID As String, ByRef keys As System.Array) As RtdRow
        Dim row As RtdWebRow = New RtdWebRow(Me, rowID, keys)
        If String.IsNullOrEmpty(row.FileName) Then Return Nothing
        Return row
    End Function

End Class

Friend Class RtdWebRow
    Inherits RtdRow

    Friend Property FileName As String

    Friend Sub New(ByVal table As RtdWebTable, ByVal rowID As String, ByRef keys As System.Array)
        MyBase.New(table, rowID, keys)
        ' Unlike a static table the filename here is the table name (to identify the provider)
        ' plus the keys. If this row is not a static instrument (FileName = Nothing) then
        ' skip the rest. Otherwise we identify the FileName as a combination of the table and
        ' the keys.
        FileName = table.Configuration.DataProvider.GetDataKey(Me.Keys)
        If String.IsNullOrEmpty(FileName) Then Return

        'Name the file that caches the data, a file name without folders
        FileName = table.TableName & "." & String.Join("",
                    FileName.Split(System.IO.Path.GetInvalidFileNameChars)).Replace(":", "").Replace("\", "")

        table.DataManager.LoadFromCache(Me)

    End Sub

    Public Overrides Function GetProviderSpecificData(columnName As String, ByRef value As Object) As Boolean
        'Rows from the web are not static data, but may contain synonyms that provide
        'alternative names for the data.
        Dim columnId As String = Nothing
        If (DirectCast(Table, RtdWebTable).Configuration.Synonyms.TryGetValue(columnName, columnId) _
        AndAlso Values.TryGetValue(columnId, value)) Then
            'the column name was translated into a data property successfully
            'and the value matching the data ID was found.
            Return True
        Else
            Return False
        End If
    End Function

End Class

Friend Class RtdWebManager
    Implements IRtdManagerExtension, IDisposable
    Private WebDataManager As DataManager
    Private disposedValue As Boolean = False        ' To detect redundant calls

    Public Sub ServerStart(UpdateExcel As UpdateExcelDelegate) Implements IRtdManagerExtension.ServerStart
        'Called by the static manager. Want the overall manager to start the server
        'so let's consider the implications. There is only one WebDataManager for the
        'entire collection of web data tables (and its associated web download update
        'process). So we need a "WebDataManager" that is bound to the RtdTimer once it
        'is created by the static manager.
        'This sets it in motion.
        If WebDataManager Is Nothing Then
            WebDataManager = New WebDataManager(UpdateExcel)
        Else
            WebDataManager.UpdateExcel = UpdateExcel
        End If
    End Sub

    Public Sub ServerTerminate() Implements IRtdManagerExtension.ServerTerminate
        'Called by the static manager. Want the overall manager to stop the server
        'so again think through the implications.
        WebDataManager.ServerTerminate()
    End Sub

    Public Function GetTable(ByRef Strings As Array) As RtdTable Implements IRtdManagerExtension.GetTable
        'If it is a web table - return an instance of RtdWebTable
        'Otherwise return nothing so the static manager or another extension handler can try
        ' the new table request

        'Get my table first
        Dim tableName As String = CStr(Strings.GetValue(0))

        Dim webTableConfiguration As New RtdWebTableConfiguration(tableName)

        'If no data provider now exists then look elsewhere for a handler of this table
        If webTableConfiguration.DataProvider Is Nothing Then Return Nothing

        Return New RtdWebTable(tableName) With {
            .Configuration = webTableConfiguration,
            .DataManager = Me.WebDataManager,
            .RefreshInterval = webTableConfiguration.RefreshInterval
            }

    End Function

    ' Protected Dispose method implementation of the Dispose pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Dispose of the manager of the web data
                If Not WebDataManager Is Nothing Then WebDataManager.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) and Finalize() methods  
        Dispose(True)
    End Sub
End Class
