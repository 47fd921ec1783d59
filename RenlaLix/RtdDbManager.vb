' Turns RTD topic strings into database topic tables: the first string picks a configuration file,
' the second names a schema-qualified object, and together they key a cache of tables. Tables
' whose connection strings point at the same server type, server and database share one
' DbDataManager. Each manager is created with the Excel update delegate stored by ServerStart, so
' ServerStart must run before GetTable. ServerTerminate shuts down every manager and empties both
' caches. RtdDbTableConfiguration reads the provider, connection string, schema and timing
' settings from a .config file in the data provider directory.
Imports System
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Globalization
Imports System.Linq
Imports System.Text

Class RtdDbManager
    Implements IRtdManagerExtension

    Private Tables As New Dictionary(Of String, RtdDbTable)(StringComparer.OrdinalIgnoreCase)
    Private DataManagers As New Dictionary(Of String, DbDataManager)(StringComparer.OrdinalIgnoreCase)
    Private UpdateExcel As UpdateExcelDelegate

    Friend Sub ServerStart(ByVal updateExcel As UpdateExcelDelegate)
        Me.UpdateExcel = updateExcel
    End Sub

    Private Sub IRtdManagerExtension_ServerStart(ByVal updateExcel As UpdateExcelDelegate) Implements IRtdManagerExtension.ServerStart
        ServerStart(updateExcel)
    End Sub

    Friend Sub ServerTerminate()
        For Each DataManager As DbDataManager In DataManagers.Values.ToArray()
            DataManager.ServerTerminate()
        Next
        Tables.Clear()
        DataManagers.Clear()
    End Sub

    Private Sub IRtdManagerExtension_ServerTerminate() Implements IRtdManagerExtension.ServerTerminate
        ServerTerminate()
    End Sub

    ''' <summary>
    ''' Returns Nothing when the configuration has no provider or connection string, or when the
    ''' server type cannot be determined. The configuration file is read on every call, before the
    ''' cache is checked.
    ''' </summary>
    Friend Function GetTable(ByRef Strings As System.Array) As RtdTable
        Dim ConfigurationName As String = CType(Strings.GetValue(0), String)
        Dim Configuration As New RtdDbTableConfiguration(ConfigurationName)
        If String.IsNullOrEmpty(Configuration.ProviderName) OrElse String.IsNullOrEmpty(Configuration.ConnectionString) Then
            Return Nothing
        End If
        Dim ServerType As DbServerType = DbServerFinder.GetServerType(Configuration.ProviderName, Configuration.ConnectionString)
        If ServerType = DbServerType.NotInitialized OrElse ServerType = DbServerType.Unknown Then
            Return Nothing
        End If

        Dim Schema As String = Nothing
        Dim Name As String = Nothing
        DbNameHelper.ParseQueryObject(CType(Strings.GetValue(1), String), Schema, Name)

        ' A name without a schema falls back to the configuration's DefaultSchema.
        If String.IsNullOrEmpty(Schema) Then
            Schema = Configuration.DefaultSchema
        End If

        Dim DbTableName As String = DbServer.GetServer(ServerType).QualifiedName(Schema, Name)
        ' Configuration name Sales with object Orders is cached as Sales. followed by the server's
        ' qualified name, so the same object under two configurations gives two tables.
        Dim TableKey As String = ConfigurationName & "." & DbTableName

        Dim Table As RtdDbTable = Nothing
        If Tables.TryGetValue(TableKey, Table) Then
            Return Table
        End If

        Table = New RtdDbTable(ConfigurationName)
        Table.Configuration = Configuration
        Table.DatabaseTableName = DbTableName
        Table.RefreshInterval = Configuration.RefreshInterval
        Tables(TableKey) = Table

        Dim ServerName As String = DbNameHelper.GetServer(Table.Configuration.ConnectionString)
        Dim DatabaseName As String = DbNameHelper.GetDatabase(Table.Configuration.ConnectionString)
        ' Configurations that reach the same database share one manager, and with it one database
        ' description and one failed-connection state.
        Dim DataManagerKey As String = String.Format(CultureInfo.InvariantCulture,
            "{0}.{1}.{2}", ServerType, ServerName, DatabaseName)
        Dim DataManager As DbDataManager = Nothing
        If DataManagers.TryGetValue(DataManagerKey, DataManager) Then
            Table.DataManager = DataManager
            Return Table
        End If

        ' The local is cleared once the manager is stored, so Finally disposes it only if a step
        ' after construction throws.
        Try
            DataManager = New DbDataManager(UpdateExcel)
            Table.DataManager = DataManager
            DataManagers(DataManagerKey) = DataManager
            DataManager = Nothing
        Finally
            If DataManager IsNot Nothing Then
                DataManager.Dispose()
            End If
        End Try

        Return Table

    End Function

    Private Function IRtdManagerExtension_GetTable(ByRef Strings As System.Array) As RtdTable Implements IRtdManagerExtension.GetTable
        Return GetTable(Strings)
    End Function

End Class


Public Class RtdDbTableConfiguration

    Public Sub New(ByVal tableName As String)
        LoadTableConfiguration(Me, tableName)
    End Sub

    ''' <summary>
    ''' Defaults to one minute when the file gives no RefreshInterval.
    ''' </summary>
    Private _RefreshInterval As TimeSpan = New TimeSpan(0, 1, 0)
    Friend Property RefreshInterval() As TimeSpan
        Get
            Return _RefreshInterval
        End Get
        Set(value As TimeSpan)
            _RefreshInterval = value
        End Set
    End Property

    Private _NextRequestDelay As Integer = 0
    Friend Property NextRequestDelay() As Integer
        Get
            Return _NextRequestDelay
        End Get
        Set(value As Integer)
            _NextRequestDelay = value
        End Set
    End Property

    Private _ProviderName As String
    Friend Property ProviderName() As String
        Get
            Return _ProviderName
        End Get
        Set(value As String)
            _ProviderName = value
        End Set
    End Property

    Private _ConnectionString As String
    Friend Property ConnectionString() As String
        Get
            Return _ConnectionString
        End Get
        Set(value As String)
            _ConnectionString = value
        End Set
    End Property

    Private _DefaultSchema As String
    Friend Property DefaultSchema() As String
        Get
            Return _DefaultSchema
        End Get
        Set(value As String)
            _DefaultSchema = value
        End Set
    End Property


    ''' <summary>
    ''' Leaves every setting at its default when the name contains a path character, when a provider
    ''' DLL of that name exists, or when there is no .config file; GetTable then sees no provider
    ''' and returns Nothing.
    ''' </summary>
    Friend Shared Sub LoadTableConfiguration(ByVal tableConfiguration As RtdDbTableConfiguration, ByVal tableName As String)
        ' A table name names a file in the data provider directory, never a path out of it.
        If tableName.IndexOfAny(New Char() {"/"c, "\"c, ":"c}) >= 0 Then Return
        If IO.File.Exists(IO.Path.Combine(RtdConfiguration.DataProviderDirectory, tableName & ".dll")) Then
            Return
        End If

        Dim TableConfigurationFilePath As String = IO.Path.Combine(RtdConfiguration.DataProviderDirectory, tableName) & ".config"
        If Not IO.File.Exists(TableConfigurationFilePath) Then
            Return
        End If
        ' A malformed file raises ConfigurationErrorsException, which is swallowed, keeping
        ' whatever settings were assigned before the error.
        Try
            Dim ConfigurationMap As New ExeConfigurationFileMap()
            ConfigurationMap.ExeConfigFilename = TableConfigurationFilePath
            Dim Config As Configuration = ConfigurationManager.OpenMappedExeConfiguration(ConfigurationMap, ConfigurationUserLevel.None)
            Dim Settings As KeyValueConfigurationCollection = Config.AppSettings.Settings
            tableConfiguration.NextRequestDelay = ConfigurationHelper.GetInteger(Settings, "NextRequestDelay", tableConfiguration.NextRequestDelay)
            tableConfiguration.RefreshInterval = ConfigurationHelper.GetTimeSpan(Settings, "RefreshInterval", tableConfiguration.RefreshInterval)
            ' Unlike the other settings, DefaultSchema becomes Nothing when the file omits it.
            tableConfiguration.DefaultSchema = ConfigurationHelper.GetString(Settings, "DefaultSchema", Nothing)

            Dim cs As ConnectionStringsSection = Config.ConnectionStrings
            ' Only the first connection string that this file declares is used, not those that
            ' machine.config hands down.
            For Each connectionString As ConnectionStringSettings In cs.ConnectionStrings
                If connectionString.ElementInformation.IsPresent Then
                    tableConfiguration.ProviderName = connectionString.ProviderName
                    tableConfiguration.ConnectionString = connectionString.ConnectionString
                    Exit For
                End If
            Next

        Catch ex As ConfigurationErrorsException

        End Try
    End Sub
End Class
