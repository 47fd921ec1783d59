' Reads typed application settings from configuration files and returns a caller-supplied default
' whenever a key is absent or its text will not parse. The Assembly methods open the .config file
' beside the executing assembly's code base. The AppSettings overloads without a Configuration
' argument open the running executable's own configuration. Both routes pass through the
' config-taking GetAppSettingsString and then ParseInteger or ParseBoolean. A separate group reads
' from a KeyValueConfigurationCollection the caller already holds. Nothing is cached, so every
' call reopens its configuration file.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Reflection

Friend NotInheritable Class ConfigurationHelper
    ''' <summary>
    ''' The private constructor blocks instantiation, since every member is Shared.
    ''' </summary>
    Private Sub New ()
    End Sub

    Friend Shared Function GetAssemblyConfiguration() As Configuration
        Dim location As Uri = New Uri(Assembly.GetExecutingAssembly().CodeBase)

        Dim configMap As ExeConfigurationFileMap = New ExeConfigurationFileMap()
        configMap.ExeConfigFilename = location.LocalPath + ".config"

        ' ConfigurationUserLevel.None opens the mapped file without merging any per-user
        ' configuration.
        Return ConfigurationManager.OpenMappedExeConfiguration(configMap, ConfigurationUserLevel.None)
    End Function

    Friend Shared Function GetAssemblySettingsString(ByVal name As String, ByVal defaultValue As String) As String
        Dim config As Configuration = ConfigurationHelper.GetAssemblyConfiguration()
        Return ConfigurationHelper.GetAppSettingsString(config, name, defaultValue)
    End Function

    Friend Shared Function GetAssemblySettingsInteger(ByVal name As String, ByVal defaultValue As Integer) As Integer
        ' Passing Nothing as the inner default makes a missing key arrive as null, so ParseInteger
        ' can hand back the caller's integer default.
        Dim valueString As String = GetAssemblySettingsString(name, Nothing)
        Return ParseInteger(valueString, defaultValue)
    End Function

    Friend Shared Function GetAssemblySettingsBoolean(ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim valueString As String = GetAssemblySettingsString(name, Nothing)
        Return ParseBoolean(valueString, defaultValue)
    End Function

    Private Shared Function ParseInteger(ByVal s As String, ByVal defaultValue As Integer) As Integer
        If s Is Nothing Then Return defaultValue
        Dim value As Integer

        ' With the default integer style, surrounding spaces are accepted, so " 42 " gives 42,
        ' while "4.2" or an out-of-range number falls back to the default.
        If Integer.TryParse(s, value) Then Return value

        Return defaultValue
    End Function

    ''' <summary>
    ''' Accepts True or False text in any letter case, or an integer where only positive values
    ''' count as true: "1" gives True, and "0" or "-3" give False. Text such as "yes" returns the
    ''' default.
    ''' </summary>
    Friend Shared Function ParseBoolean(ByVal s As String, ByVal defaultValue As Boolean) As Boolean
        If s Is Nothing Then Return defaultValue

        Dim value As Boolean

        If Boolean.TryParse(s, value) Then Return value

        Dim intValue As Integer
        If Integer.TryParse(s, intValue) Then Return intValue > 0

        Return defaultValue
    End Function

#Region "AppSettings Section Handling"
    Friend Shared Function GetAppSettingsString(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As String) As String
        Dim settings As AppSettingsSection = config.AppSettings
        Dim element As KeyValueConfigurationElement = settings.Settings(name)
        ' An element that exists but has a null Value is treated the same as a missing key.
        If element IsNot Nothing AndAlso element.Value IsNot Nothing Then
            Return element.Value
        End If

        Return defaultValue
    End Function

    Friend Shared Function GetAppSettingsString(ByVal name As String, defaultValue As String) As String
        ' This opens the running executable's configuration, which is not the same file that
        ' GetAssemblyConfiguration opens when this code lives in a separate library.
        Dim config As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
        Return ConfigurationHelper.GetAppSettingsString(config, name, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsInteger(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim valueString As String = GetAppSettingsString(config, name, Nothing)
        Return ParseInteger(valueString, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsInteger(name As String, defaultValue As Integer) As Integer
        Dim valueString As String = GetAppSettingsString(name, Nothing)
        Return ParseInteger(valueString, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsBoolean(ByVal config As Configuration, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        Dim valueString As String = GetAppSettingsString(config, name, Nothing)
        Return ParseBoolean(valueString, defaultValue)
    End Function

    Friend Shared Function GetAppSettingsBoolean(name As String, defaultValue As Boolean) As Boolean
        Dim valueString As String = GetAppSettingsString(name, Nothing)
        Return ParseBoolean(valueString, defaultValue)
    End Function
#End Region

#Region "ConfigurationSettings.AppSettings Section Handling"
    ''' <summary>
    ''' Unlike GetAppSettingsString, an element that is present is returned even when its Value is
    ''' null.
    ''' </summary>
    Friend Shared Function GetString(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, defaultValue As String) As String
        Try
            Dim element As KeyValueConfigurationElement

            element = settings(name)

            If element Is Nothing Then Return defaultValue

            Return element.Value
        Catch ex As FormatException
        End Try

        Return defaultValue
    End Function

    Friend Shared Function GetInteger(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, defaultValue As Integer) As Integer
        Try
            Dim element As KeyValueConfigurationElement = settings(name)

            If element Is Nothing Then Return defaultValue

            Return Convert.ToInt32(element.Value, CultureInfo.InvariantCulture)
        Catch ex As FormatException
        End Try

        Return defaultValue
    End Function

    Friend Shared Function GetBoolean(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, defaultValue As Boolean) As Boolean
        Try
            Dim element As KeyValueConfigurationElement = settings(name)

            If element Is Nothing Then Return defaultValue

            ' Convert.ToBoolean accepts only True or False text, so "1" raises FormatException
            ' here and yields the default, unlike ParseBoolean.
            Return Convert.ToBoolean(element.Value, CultureInfo.InvariantCulture)
        Catch ex As FormatException
        End Try

        Return defaultValue
    End Function

    Friend Shared Function GetDateTime(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, defaultValue As DateTime) As DateTime
        Dim element As KeyValueConfigurationElement = Nothing

        Try
            element = settings(name)

            If element Is Nothing OrElse element.Value Is Nothing Then Return defaultValue

            Dim value As DateTime

            ' Parsing uses the invariant culture, so the order of day and month does not depend on
            ' the machine's regional settings.
            If DateTime.TryParse(element.Value, CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.None, value) Then Return value
        Catch ex As FormatException
        End Try

        Return defaultValue
    End Function

    Friend Shared Function GetTimeSpan(ByVal settings As KeyValueConfigurationCollection, ByVal name As String, defaultValue As TimeSpan) As TimeSpan
        Dim element As KeyValueConfigurationElement = Nothing

        Try
            element = settings(name)

            If element Is Nothing OrElse element.Value Is Nothing Then Return defaultValue

            Dim spanValue As TimeSpan

            ' A plain span such as "01:30:00" is taken directly. Otherwise the text is tried as a
            ' DateTime, and only its time of day is kept.
            If TimeSpan.TryParse(element.Value, CultureInfo.InvariantCulture, spanValue) Then Return spanValue

            Dim value As DateTime
            If DateTime.TryParse(element.Value, CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
                ' A value naming midnight on a date after today becomes 24:00:00 instead of zero.
                ' A date-and-time value such as one ending in 14:00 yields 14:00:00.
                If Date.Compare(value.Date, DateAndTime.Now.Date) > 0 AndAlso value.TimeOfDay = New TimeSpan(0, 0, 0) Then
                    Return value.TimeOfDay.Add(New TimeSpan(24, 0, 0))
                Else
                    Return value.TimeOfDay
                End If
            End If

        Catch ex As FormatException
        End Try

        Return defaultValue
    End Function
#End Region

    Friend Shared Function GetAppCulture() As CultureInfo
        ' A missing or empty appCulture key, or a name the runtime does not recognize, falls back
        ' to the current culture.
        Dim appCulture As String = GetAppSettingsString("appCulture", Nothing)
        If String.IsNullOrEmpty(appCulture) Then
            Return CultureInfo.CurrentCulture
        End If

        Try
            Return CultureInfo.GetCultureInfo(appCulture)
        Catch ex As CultureNotFoundException
        End Try

        Return CultureInfo.CurrentCulture
    End Function

    Friend Shared Function GetLocalConfigurationFileName() As String
        ' This path is built from the current directory, which can differ from the assembly's own
        ' folder used by GetConfigurationFileName.
        Dim localName As String = Path.Combine(Environment.CurrentDirectory, Path.GetFileName(Assembly.GetExecutingAssembly().Location) + ".config")
        Return localName
    End Function

    Friend Shared Function GetConfigurationFileName() As String
        Dim fileName As String = Assembly.GetExecutingAssembly().Location + ".config"
        Return fileName
    End Function

    Friend Shared Function GetUserConfigurationFileName(ByVal appRoot As String) As String
        ' The parts are joined by plain concatenation, so appRoot must end with a backslash. For
        ' example, "MyApp\" gives a path ending in MyApp\tool.exe.config; without the trailing
        ' backslash the folder and file names run together.
        Dim userName As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\" + appRoot + Path.GetFileName(Assembly.GetExecutingAssembly().Location) + ".config"
        Return userName
    End Function
End Class
