' Loads database rows for real-time topics. DoLoad opens and describes the database once per
' manager and resolves the topic's table. It then runs one command, through which every due row of
' that table is selected by its key values. PrepareSelect builds the SELECT text and parameters
' from the table's columns and a chosen index, caching the column list on the table and the WHERE
' text on the index, so rows that share an index reuse the same command. LoadRow executes the
' command, copies the first result row into the topic row and signals Excel. Underscore-free
' aliases are added to the table and column name lookups, so names typed without underscores still
' resolve.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Text
Imports System.Data
Imports System.Data.Common
Imports System.Threading


Class DbDataManager
    Inherits DataManager

    ''' <summary>
    ''' Created on the first DoLoad from that table's configuration, then reused for every later
    ''' table this manager serves.
    ''' </summary>
    Private Database As dbDatabase
    ''' <summary>
    ''' Cleared when the first database load fails; from then on DoLoad reports the stored connect
    ''' message without trying to connect again.
    ''' </summary>
    Private IsConnectionOK As Boolean = True

    Friend Sub New(ByVal UpdateExcel As UpdateExcelDelegate)
        MyBase.New(UpdateExcel)
    End Sub

    ''' <summary>
    ''' Loads the database description, then adds the underscore-free table aliases; when the load
    ''' fails it returns False and adds no aliases.
    ''' </summary>
    Friend Shared Function LoadDatabase(ByVal database As dbDatabase) As Boolean
        If Not dbDatabase.LoadDatabase(database) Then
            Return False
        End If

        AddUserTableNames(database)
        Return True
    End Function

    Private Shared Sub AddUserTableNames(ByVal database As dbDatabase)
        ' Iterates over a snapshot of the keys because entries are added to the same dictionary
        ' inside the loop. A name such as ORDER_LINES also becomes reachable as ORDERLINES, unless
        ' that alias already names another table, which then keeps its own entry.
        For Each name As String In database.TableByNames.Keys.ToArray
            Dim userName As String = name.Replace("_", "")
            If Not String.Equals(name, userName, StringComparison.Ordinal) _
                    AndAlso Not database.TableByNames.ContainsKey(userName) Then
                database.TableByNames(userName) = database.TableByNames(name)
            End If
        Next
    End Sub

    Private Shared Sub AddUserColumnNames(ByVal table As dbTable)
        ' The flag makes this run once per table. Aliasing works as in AddUserTableNames, so a
        ' column Order_Id also answers to OrderId.
        If table.UserColumnsAdded Then Exit Sub

        For Each name As String In table.ColumnByNames.Keys.ToArray
            Dim userName As String = name.Replace("_", "")
            If Not String.Equals(name, userName, StringComparison.Ordinal) _
                    AndAlso Not table.ColumnByNames.ContainsKey(userName) Then
                table.ColumnByNames(userName) = table.ColumnByNames(name)
            End If
        Next
        table.UserColumnsAdded = True
    End Sub

    Friend Overrides Sub LoadFromCache(ByVal row As RtdRow)

    End Sub

    ''' <summary>
    ''' Prepares the shared database and the table's schema entry, then hands the loading to
    ''' DoLoadCommand through ExecuteCommand, which supplies the DbCommand. Each failure is recorded
    ''' on the table as LastError and LastMessage and ends the call.
    ''' </summary>
    Friend Overrides Sub DoLoad(ByVal table As RtdTable, ByVal worker As BackgroundWorker)

        Dim SourceTable As RtdDbTable = DirectCast(table, RtdDbTable)
        If Database Is Nothing Then
            Database = New dbDatabase(SourceTable.Configuration.ProviderName, SourceTable.Configuration.ConnectionString,
                SourceTable.Configuration.DefaultSchema)
            If Not LoadDatabase(Database) Then
                IsConnectionOK = False
                table.LastError = -100
                table.LastMessage = Database.Connect.LastMessage
                Exit Sub
            End If
        ElseIf Not IsConnectionOK Then
            table.LastError = -100
            table.LastMessage = Database.Connect.LastMessage
            Exit Sub
        End If

        Dim databaseTable As dbTable = SourceTable.DatabaseTable
        If databaseTable Is Nothing Then
            ' Resolved once per table and cached on it. The column aliases are added only at this
            ' point, before any SELECT is built from the columns.
            databaseTable = Database.FindDatabaseTable(SourceTable.DatabaseTableName)
            If databaseTable Is Nothing Then
                table.LastError = -110
                table.LastMessage = "The table does not exist in a database"
                Exit Sub
            End If
            SourceTable.DatabaseTable = databaseTable
            AddUserColumnNames(databaseTable)
        End If
        Database.Connect.ExecuteCommand(Of RtdTable)(Nothing, False,
            AddressOf DoLoadCommand(Of RtdTable), table)
    End Sub

    ''' <summary>
    ''' Loads every current row, then keeps asking for rows added since, so topics subscribed during
    ''' loading are served by the same command. CurrentIndex lives across all these calls, which
    ''' lets PrepareSelect skip rebuilding SQL while consecutive rows use the same index.
    ''' </summary>
    Private Sub DoLoadCommand(Of T)(ByVal command As DbCommand, ByRef context As T)
        Dim Table As RtdTable = DirectCast(CType(context, Object), RtdTable)
        Dim Rows As RtdRow() = Table.GetRows
        Dim CurrentIndex As dbIndex = Nothing
        LoadRows(Table, Rows, command, CurrentIndex)

        Rows = Table.GetNewRows()
        While Rows.Length > 0
            LoadRows(Table, Rows, command, CurrentIndex)
            Rows = Table.GetNewRows()
        End While
    End Sub

    Friend Sub LoadRows(ByVal table As RtdTable, ByVal rows As RtdRow(), ByVal command As DbCommand,
        ByRef currentIndex As dbIndex)

        ' Skips rows with an error, rows refreshed within the table's RefreshInterval and rows
        ' with no topics. With a one-minute interval, a row last updated 90 seconds ago is
        ' reloaded and one updated 30 seconds ago is not. A False from LoadRow ends the whole
        ' batch.
        For Each row As RtdRow In rows
            If row.LastError = 0 Then
                Dim LastUpdateAge As TimeSpan = Now.Subtract(row.LastUpdate())
                If LastUpdateAge > table.RefreshInterval() AndAlso row.TopicCount() > 0 Then
                    If Not LoadRow(row, command, currentIndex) Then
                        Exit For
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False only when the thread is aborted during execution. Any other execution error is
    ''' traced, stored on the row and rethrown, so it also leaves LoadRows and DoLoadCommand.
    ''' </summary>
    Friend Function LoadRow(ByVal row As RtdRow, ByVal command As DbCommand, ByRef currentIndex As dbIndex) As Boolean
        Dim DbRow As RtdDbRow = DirectCast(row, RtdDbRow)
        PrepareSelect(DbRow, command, currentIndex)
        Dim reader As IDataReader = Nothing
        Try
            Try
                reader = command.ExecuteReader
            Catch ex As ThreadAbortException
                Return False
            Catch ex As Exception
                Dim Messages As New ExecuteMessages
                Messages.ProcessException(row.Table.TableName, command, ex)
                RtdTrace.WriteLine(Messages.Message)
                row.LastError = -2
                row.LastMessage = ex.Message
                Throw
            End Try

            ' A successful execution clears an error left by an earlier attempt.
            If row.LastError() <> 0 Then
                row.LastError = 0
                row.LastMessage = Nothing
            End If

            ' Only the first result row is used. With no rows, the row keeps its old values, and a
            ' trace line is written only when download tracing is on.
            If reader.Read Then
                ' Values are keyed by result column name without regard to case, and DBNull
                ' becomes Nothing.
                Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                Dim lastUpdate As DateTime = Now
                Dim schema As DataRowCollection = reader.GetSchemaTable().Rows
                Dim nameIndex As Integer = 0
                ' The column name is read from the first schema column, or from the second when
                ' the first cell of the first schema row is not a string.
                If schema.Count > 0 AndAlso Not TypeOf (schema(0).Item(0)) Is String Then
                    nameIndex = 1
                End If
                For ColumnIndex As Integer = 0 To reader.FieldCount - 1
                    values(CStr(schema(ColumnIndex).Item(nameIndex))) = If(reader.IsDBNull(ColumnIndex), Nothing, reader.GetValue(ColumnIndex))
                Next
                row.Update(values, lastUpdate)
                ' Excel is signalled after each updated row, not once per batch.
                UpdateExcel.Invoke()
            Else
                If RtdConfiguration.TraceDownload Then
                    RtdTrace.WriteLine("No rows for " + dbConnect.GetLogCommandText(command))
                End If
            End If
        Finally
            If reader IsNot Nothing Then
                If Not reader.IsClosed() Then
                    reader.Close()
                Else
                    reader.Dispose()
                End If
            End If
        End Try
        Return True
    End Function

    Private Shared Function GetDebugCommandText(ByVal row As RtdRow, ByVal command As DbCommand) As String
        Dim sb As New StringBuilder
        sb.Append(row.RowID)
        sb.Append(" ")
        sb.Append(command.CommandText)
        sb.Append(" parameters: ")
        sb.Append(command.Parameters.Count)
        For i As Integer = 0 To row.Keys.Count - 1
            sb.Append(" ")
            sb.Append(i)
            sb.Append(":")
            sb.Append(row.Keys(i))
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Makes the command select the row by its keys. Rows with every key filled reuse the command
    ''' text and parameters built for currentIndex and only rebind values. Rows with no keys or an
    ''' empty key get a one-off MAX select filtered on the filled keys.
    ''' </summary>
    Public Sub PrepareSelect(ByVal row As RtdDbRow, ByVal command As DbCommand, ByRef currentIndex As dbIndex)
        Dim UseInt64PK As Boolean = (Database.ServerInfo.ServerType = DbServerType.Oracle)
        Dim table As RtdDbTable = DirectCast(row.Table(), RtdDbTable)
        ' The index is chosen once per row: the first index whose column count matches the key
        ' count, else the table's first index. Setting it also converts the keys into
        ' DatabaseKeys.
        If row.DatabaseIndex Is Nothing Then
            For Each Index As dbIndex In table.DatabaseTable.IndexByNames.Values
                If Index.Columns.Count = row.Keys.Count Then
                    row.DatabaseIndex = Index
                    Exit For
                End If
            Next

            If row.DatabaseIndex Is Nothing AndAlso table.DatabaseTable.IndexByNames.Keys.Count > 0 Then
                row.DatabaseIndex = table.DatabaseTable.IndexByNames(table.DatabaseTable.IndexByNames.Keys(0))
            End If
        End If

        ' No keys, or any empty key, switches to the aggregate form.
        Dim UseKeyColumns As Boolean = (row.Keys.Count = 0)
        For i As Integer = 0 To row.Keys.Count - 1
            If String.IsNullOrEmpty(row.Keys(i)) Then
                UseKeyColumns = True
                Exit For
            End If
        Next

        If UseKeyColumns Then
            Dim SelectSql As String = PrepareTableFieldsSql(Database, table, True)
            Dim WhereSql As String = PrepareIndexWhereSql(Database, row.DatabaseIndex, row.Keys)
            PrepareIndexCommand(row.DatabaseIndex, command, row.Keys)
            ' The WHERE word goes in only when there are conditions; with no keys the statement
            ' takes MAX of every column over the whole table.
            command.CommandText = String.Format(Globalization.CultureInfo.InvariantCulture, "SELECT {0} FROM {1}{3}{2}",
                SelectSql, table.DatabaseTable.Name, WhereSql, If(String.IsNullOrEmpty(WhereSql), Nothing, " WHERE "))
        ElseIf Not Object.Equals(row.DatabaseIndex, currentIndex) Then
            currentIndex = row.DatabaseIndex
            table.FieldsSql = PrepareTableFieldsSql(Database, table, False)
            row.DatabaseIndex.WhereSql = PrepareIndexWhereSql(Database, row.DatabaseIndex, Nothing)
            PrepareIndexCommand(row.DatabaseIndex, command, Nothing)
            command.CommandText = String.Format(Globalization.CultureInfo.InvariantCulture,
                "SELECT {0} FROM {1} WHERE {2}",
                table.FieldsSql, table.DatabaseTable.Name, row.DatabaseIndex.WhereSql)
        ElseIf command.Parameters.Count < row.Keys.Count Then
            PrepareIndexCommand(row.DatabaseIndex, command, Nothing)
            command.CommandText = String.Format(Globalization.CultureInfo.InvariantCulture,
                "SELECT {0} FROM {1} WHERE {2}",
                table.FieldsSql, table.DatabaseTable.Name, row.DatabaseIndex.WhereSql)
        End If

        ' The values come from DatabaseKeys, converted when the index was assigned. Empty keys
        ' bind nothing, and have no parameter, so the others are bound by their names.
        For i As Integer = 0 To row.Keys.Count - 1
            If Not String.IsNullOrEmpty(row.Keys(i)) Then
                Dim Value As Object = row.DatabaseKeys(i)
                Dim ParameterName As String = String.Format(Globalization.CultureInfo.InvariantCulture, "@P{0}", i)
                ' For Oracle, date keys are bound as strings in the yyyyMMdd and yyyyMMdd HH:mm:ss
                ' forms that the TO_DATE calls in PrepareIndexWhereSql parse.
                If UseInt64PK Then
                    Select Case row.DatabaseIndex.Columns(i).DbType
                        Case DbType.Date
                            command.Parameters(ParameterName).DbType = DbType.String
                            command.Parameters(ParameterName).Value = CDate(Value).ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                            Continue For
                        Case DbType.DateTime, DbType.DateTime2
                            command.Parameters(ParameterName).DbType = DbType.String
                            command.Parameters(ParameterName).Value = CDate(Value).ToString("yyyyMMdd HH\:mm\:ss", Globalization.CultureInfo.InvariantCulture)
                            Continue For
                    End Select
                End If
                ' Parameters are named @P plus the key position, as PrepareIndexCommand creates
                ' them.
                If command.Parameters.Contains(ParameterName) Then
                    command.Parameters(ParameterName).Value = Value
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the comma-separated select list from the table's columns, quoting each name through
    ''' the server's ObjectNameFormat. The plain list is cached in FieldsSql and reused until
    ''' CreateColumn clears it; the MAX form is built on every call and is not cached here.
    ''' </summary>
    Private Shared Function PrepareTableFieldsSql(ByVal database As dbDatabase, ByVal table As RtdDbTable,
        ByVal isMax As Boolean) As String

        If Not isMax AndAlso Not String.IsNullOrEmpty(table.FieldsSql) Then
            Return table.FieldsSql
        End If

        Dim sb As New StringBuilder
        Dim NameFormat As String = database.ServerInfo.ObjectNameFormat

        For Each Column As RtdColumn In table.Columns.Values.ToArray
            Dim ColumnItem As RtdDbColumn = DirectCast(Column, RtdDbColumn)
            ' A column missing from the database is marked once and left out of every later list.
            If ColumnItem.NotExists Then
                Continue For
            End If

            Dim ColumnInfo As dbColumn = ColumnItem.DatabaseColumn
            If ColumnInfo Is Nothing Then
                ' The lookup goes through the underscore-free aliases, while the SQL uses the
                ' database column's own name.
                If Not table.DatabaseTable.ColumnByNames.TryGetValue(Column.Name, ColumnInfo) Then
                    ColumnItem.NotExists = True
                    Continue For
                End If
                ColumnItem.DatabaseColumn = ColumnInfo
            End If

            If sb.Length > 0 Then sb.Append(",")
            If isMax Then
                ' Each column becomes MAX(name) AS name, which keeps the result column names the
                ' same as in the plain form.
                sb.Append("MAX(")
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, NameFormat, ColumnInfo.Name)
                sb.Append(") AS ")
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, NameFormat, ColumnInfo.Name)
            Else
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, NameFormat, ColumnInfo.Name)
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Without keys (Nothing), returns the index's cached WhereSql, else one condition on every
    ''' index column; an empty key list gives Nothing. Otherwise emits one condition per non-empty
    ''' key, joined by AND. Placeholders are numbered by column position: keys ("A", "", "C") use 0
    ''' and 2.
    ''' </summary>
    Private Shared Function PrepareIndexWhereSql(ByVal database As dbDatabase, ByVal index As dbIndex,
        ByVal keys As IList(Of String)) As String
        If keys Is Nothing AndAlso Not String.IsNullOrEmpty(index.WhereSql) Then
            Return index.WhereSql
        ElseIf keys IsNot Nothing AndAlso keys.Count = 0 Then
            Return Nothing
        End If

        Dim NameFormat As String = database.ServerInfo.ObjectNameFormat
        Dim ParameterNameformat As String = database.Connect.ParameterNameFormat()
        Dim UseInt64PK As Boolean = (database.ServerInfo.ServerType = DbServerType.Oracle)

        Dim sb As New StringBuilder
        For i As Integer = 0 To index.Columns.Count - 1
            If keys Is Nothing OrElse Not String.IsNullOrEmpty(keys(i)) Then
                Dim Column As dbColumn = index.Columns(i)
                If sb.Length > 0 Then sb.Append(" AND ")
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, NameFormat, Column.Name)
                sb.Append("= ")
                ' For Oracle, date and datetime columns are compared against TO_DATE of the bound
                ' string, matching the string forms that PrepareSelect binds.
                If UseInt64PK Then
                    Select Case Column.DbType
                        Case DbType.Date
                            sb.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "TO_DATE(" & ParameterNameformat & ", 'YYYYMMDD')", i))
                            Continue For
                        Case DbType.DateTime, DbType.DateTime2
                            sb.Append(String.Format(Globalization.CultureInfo.InvariantCulture, "TO_DATE(" & ParameterNameformat & ", 'YYYYMMDD HH24:MI:SS')", i))
                            Continue For
                    End Select
                End If
                ' The placeholder text comes from the connection's ParameterNameFormat with the
                ' column position, while the parameter objects are named @P plus that position.
                sb.Append(String.Format(Globalization.CultureInfo.InvariantCulture, ParameterNameformat, i))
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Replaces the command's parameters with one input parameter per index column, typed from the
    ''' column and skipping positions whose key is empty. Columns beyond the end of the key list
    ''' still get a parameter.
    ''' </summary>
    Private Shared Sub PrepareIndexCommand(ByVal index As dbIndex, ByVal command As DbCommand,
        ByVal keys As IList(Of String))

        command.Parameters.Clear()

        ' Without keys (Nothing) every index column gets its parameter.
        If keys IsNot Nothing AndAlso keys.Count = 0 Then
            Exit Sub
        End If

        For i As Integer = 0 To index.Columns.Count - 1
            If keys IsNot Nothing AndAlso i < keys.Count AndAlso String.IsNullOrEmpty(keys(i)) Then Continue For

            Dim Column As dbColumn = index.Columns(i)
            Dim Parameter As DbParameter = command.CreateParameter()
            Parameter.Direction = ParameterDirection.Input
            Parameter.ParameterName = String.Format(Globalization.CultureInfo.InvariantCulture, "@P{0}", i)
            Parameter.DbType = Column.DbType
            ' When the provider did not keep the assigned Time type on a SqlCommand parameter,
            ' SqlDbType.Time is set directly.
            If Parameter.DbType <> Column.DbType AndAlso Column.DbType = DbType.Time _
                    AndAlso TypeOf (command) Is SqlClient.SqlCommand Then
                DirectCast(CType(Parameter, Object), SqlClient.SqlParameter).SqlDbType = SqlDbType.Time
            End If
            command.Parameters.Add(Parameter)
        Next
    End Sub

    ''' <summary>
    ''' Collects trace text for failed commands, writing each distinct command text once per
    ''' instance and every parameter as a DECLARE line.
    ''' </summary>
    Private Class ExecuteMessages

        Private sb As New StringBuilder
        Private PrintedCommands As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Public Sub New()

        End Sub

        Friend Sub ProcessException(ByVal tableName As String, ByVal command As DbCommand, ByVal ex As Exception)
            sb.AppendLine()
            sb.Append("Table ")
            sb.Append(tableName)
            sb.Append(" Exception: ")
            sb.AppendLine(ex.Message)
            If Not PrintedCommands.Contains(command.CommandText) Then
                PrintedCommands.Add(command.CommandText)
                sb.Append("Command: ")
                sb.AppendLine(command.CommandText)
            End If
            sb.AppendLine("Parameters:")

            For j As Integer = 0 To command.Parameters.Count - 1
                Dim Value As Object
                ' Reading a parameter value can itself throw, so the exception message is shown in
                ' its place; Nothing and DBNull values print as NULL.
                Try
                    Value = command.Parameters(j).Value
                Catch exInner As Exception
                    Value = exInner.Message
                End Try
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture,
                    "DECLARE {0} AS {1} = {2}",
                    command.Parameters(j).ParameterName,
                    command.Parameters(j).DbType.ToString(),
                    If(Value Is Nothing OrElse IsDBNull(Value), "NULL", Value.ToString()))
                sb.AppendLine()
            Next

            sb.AppendLine()
        End Sub

        Friend ReadOnly Property Message() As String
            Get
                Return sb.ToString()
            End Get
        End Property

        Friend ReadOnly Property HasMessage() As Boolean
            Get
                Return sb.Length > 0
            End Get
        End Property

    End Class

End Class
