''' <summary>
''' What differs between database servers: how an object name is quoted and where the column list
''' comes from.
''' </summary>
Friend Class DbServer
    Implements IDbServerQueries

    Friend ReadOnly Property ServerType As DbServerType
    ''' <summary>The quoting of one object name, e.g. `{0}` for MySQL.</summary>
    Friend ReadOnly Property ObjectNameFormat As String

    Private Sub New(ByVal serverType As DbServerType, ByVal objectNameFormat As String)
        Me.ServerType = serverType
        Me.ObjectNameFormat = objectNameFormat
    End Sub

    Friend Shared Function GetServer(ByVal serverType As DbServerType) As DbServer
        Select Case serverType
            Case DbServerType.MySql
                Return New DbServer(serverType, "`{0}`")
            Case DbServerType.SqlServer, DbServerType.SqlServerCE
                Return New DbServer(serverType, "[{0}]")
            Case Else
                Return New DbServer(serverType, """{0}""")
        End Select
    End Function

    ''' <summary>
    ''' The name a table is known by: "schema.name", or the plain name without a schema.
    ''' </summary>
    Friend Function QualifiedName(ByVal schema As String, ByVal name As String) As String
        Return If(String.IsNullOrEmpty(schema), name, schema & "." & name)
    End Function

    ''' <summary>
    ''' Schema, table, column and data type of each column of the database, in column order.
    ''' </summary>
    Friend Function GetFields() As String Implements IDbServerQueries.GetFields
        Dim filter As String
        Select Case ServerType
            Case DbServerType.MySql
                filter = "TABLE_SCHEMA = DATABASE()"
            Case DbServerType.PostgreSQL
                filter = "TABLE_SCHEMA NOT IN ('pg_catalog', 'information_schema')"
            Case Else
                filter = "1 = 1"
        End Select
        Return "SELECT TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME, DATA_TYPE FROM INFORMATION_SCHEMA.COLUMNS WHERE " & filter &
            " ORDER BY TABLE_SCHEMA, TABLE_NAME, ORDINAL_POSITION"
    End Function
End Class

Friend NotInheritable Class DbServerFinder
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The server type that the ADO.NET provider's invariant name tells, e.g. MySqlConnector gives
    ''' MySql; NotInitialized without a name, Unknown for another provider.
    ''' </summary>
    Friend Shared Function GetServerType(ByVal providerName As String, ByVal connectionString As String) As DbServerType
        If String.IsNullOrEmpty(providerName) Then Return DbServerType.NotInitialized
        For Each pair In {New KeyValuePair(Of String, DbServerType)("SqlServerCe", DbServerType.SqlServerCE),
                          New KeyValuePair(Of String, DbServerType)("SqlClient", DbServerType.SqlServer),
                          New KeyValuePair(Of String, DbServerType)("Oracle", DbServerType.Oracle),
                          New KeyValuePair(Of String, DbServerType)("DB2", DbServerType.DB2),
                          New KeyValuePair(Of String, DbServerType)("MySql", DbServerType.MySql),
                          New KeyValuePair(Of String, DbServerType)("NuoDB", DbServerType.NuoDB),
                          New KeyValuePair(Of String, DbServerType)("Npgsql", DbServerType.PostgreSQL)}
            If providerName.IndexOf(pair.Key, StringComparison.OrdinalIgnoreCase) >= 0 Then Return pair.Value
        Next
        Return DbServerType.Unknown
    End Function
End Class

Friend NotInheritable Class DbNameHelper
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Splits "schema.name" at its last dot and drops the quotes around each part; a name without
    ''' a dot leaves schema Nothing.
    ''' </summary>
    Friend Shared Sub ParseQueryObject(ByVal text As String, ByRef schema As String, ByRef name As String)
        Dim dot As Integer = text.LastIndexOf("."c)
        schema = If(dot > 0, Unquote(text.Substring(0, dot)), Nothing)
        name = Unquote(text.Substring(dot + 1))
    End Sub

    Private Shared Function Unquote(ByVal name As String) As String
        Return name.Trim().Trim("["c, "]"c, "`"c, """"c)
    End Function

    Friend Shared Function GetServer(ByVal connectionString As String) As String
        Return GetValue(connectionString, "Server", "Data Source", "Host")
    End Function

    Friend Shared Function GetDatabase(ByVal connectionString As String) As String
        Return GetValue(connectionString, "Database", "Initial Catalog")
    End Function

    Private Shared Function GetValue(ByVal connectionString As String, ParamArray keys As String()) As String
        Dim builder As New Data.Common.DbConnectionStringBuilder With {.ConnectionString = connectionString}
        Dim value As Object = Nothing
        For Each key In keys
            If builder.TryGetValue(key, value) Then Return CStr(value)
        Next
        Return Nothing
    End Function
End Class
