''' <summary>
''' A database's tables with their columns and their primary-key and unique indexes, read once
''' through the ADO.NET provider that the configuration names.
''' </summary>
Friend Class dbDatabase
    Friend ReadOnly Property Connect As dbConnect
    Friend ReadOnly Property ServerInfo As DbServer
    Private ReadOnly DefaultSchema As String
    ''' <summary>
    ''' Each table under its qualified name, and under its plain name where no schema or the
    ''' default schema applies.
    ''' </summary>
    Friend ReadOnly Property TableByNames As New Dictionary(Of String, dbTable)(StringComparer.OrdinalIgnoreCase)

    Friend Sub New(ByVal providerName As String, ByVal connectionString As String, ByVal defaultSchema As String)
        Connect = New dbConnect(providerName, connectionString)
        ServerInfo = DbServer.GetServer(DbServerFinder.GetServerType(providerName, connectionString))
        Me.DefaultSchema = defaultSchema
    End Sub

    ''' <summary>
    ''' False, with the server's message in Connect.LastMessage, when the database can't be read.
    ''' </summary>
    Friend Shared Function LoadDatabase(ByVal database As dbDatabase) As Boolean
        Return database.Connect.ExecuteCommand(Of dbDatabase)(database.ServerInfo.GetFields(), False, AddressOf LoadTables, database)
    End Function

    Private Shared Sub LoadTables(ByVal command As DbCommand, ByRef database As dbDatabase)
        Using reader = command.ExecuteReader()
            Do While reader.Read()
                Dim table As dbTable = database.GetTable(reader.GetString(0), reader.GetString(1))
                Dim column As New dbColumn(reader.GetString(2), dbValue.GetDbType(reader.GetString(3)))
                table.ColumnByNames(column.Name) = column
            Loop
        End Using

        ' Primary keys sort before unique constraints, so a table's first index is its key.
        command.CommandText = "SELECT k.TABLE_SCHEMA, k.TABLE_NAME, k.CONSTRAINT_NAME, k.COLUMN_NAME" &
            " FROM INFORMATION_SCHEMA.TABLE_CONSTRAINTS t JOIN INFORMATION_SCHEMA.KEY_COLUMN_USAGE k" &
            " ON k.CONSTRAINT_SCHEMA = t.CONSTRAINT_SCHEMA AND k.CONSTRAINT_NAME = t.CONSTRAINT_NAME AND k.TABLE_NAME = t.TABLE_NAME" &
            " WHERE t.CONSTRAINT_TYPE IN ('PRIMARY KEY', 'UNIQUE')" &
            " ORDER BY k.TABLE_SCHEMA, k.TABLE_NAME, t.CONSTRAINT_TYPE, k.CONSTRAINT_NAME, k.ORDINAL_POSITION"
        Using reader = command.ExecuteReader()
            Do While reader.Read()
                Dim table As dbTable = Nothing
                Dim column As dbColumn = Nothing
                If Not database.TableByNames.TryGetValue(database.ServerInfo.QualifiedName(reader.GetString(0), reader.GetString(1)), table) _
                        OrElse Not table.ColumnByNames.TryGetValue(reader.GetString(3), column) Then Continue Do
                Dim index As dbIndex = Nothing
                If Not table.IndexByNames.TryGetValue(reader.GetString(2), index) Then
                    index = New dbIndex
                    table.IndexByNames.Add(reader.GetString(2), index)
                End If
                index.Columns.Add(column)
            Loop
        End Using
    End Sub

    Private Function GetTable(ByVal schema As String, ByVal name As String) As dbTable
        Dim key As String = ServerInfo.QualifiedName(schema, name)
        Dim table As dbTable = Nothing
        If Not TableByNames.TryGetValue(key, table) Then
            table = New dbTable(String.Format(Globalization.CultureInfo.InvariantCulture, ServerInfo.ObjectNameFormat, schema) & "." &
                String.Format(Globalization.CultureInfo.InvariantCulture, ServerInfo.ObjectNameFormat, name))
            TableByNames(key) = table
            If String.IsNullOrEmpty(DefaultSchema) OrElse String.Equals(schema, DefaultSchema, StringComparison.OrdinalIgnoreCase) Then
                If Not TableByNames.ContainsKey(name) Then TableByNames(name) = table
            End If
        End If
        Return table
    End Function

    Friend Function FindDatabaseTable(ByVal name As String) As dbTable
        Dim table As dbTable = Nothing
        TableByNames.TryGetValue(name, table)
        Return table
    End Function
End Class

Friend Class dbTable
    ''' <summary>The quoted, qualified name that follows FROM.</summary>
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property ColumnByNames As New Dictionary(Of String, dbColumn)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>The primary key first, then the unique indexes.</summary>
    Friend ReadOnly Property IndexByNames As New Dictionary(Of String, dbIndex)(StringComparer.OrdinalIgnoreCase)
    Friend Property UserColumnsAdded As Boolean

    Friend Sub New(ByVal name As String)
        Me.Name = name
    End Sub
End Class

Friend Class dbColumn
    Friend ReadOnly Property Name As String
    Friend ReadOnly Property DbType As DbType

    Friend Sub New(ByVal name As String, ByVal dbType As DbType)
        Me.Name = name
        Me.DbType = dbType
    End Sub
End Class

Friend Class dbIndex
    ''' <summary>The columns in key order.</summary>
    Friend ReadOnly Property Columns As New List(Of dbColumn)
    ''' <summary>The WHERE condition on all the columns, kept once built.</summary>
    Friend Property WhereSql As String
End Class
