''' <summary>
''' Opens a connection through the ADO.NET provider factory for each batch of commands.
''' </summary>
Friend Class dbConnect
    Private ReadOnly ProviderName As String
    Private ReadOnly ConnectionString As String
    ''' <summary>The message of the last failure.</summary>
    Friend Property LastMessage As String

    Friend Sub New(ByVal providerName As String, ByVal connectionString As String)
        Me.ProviderName = providerName
        Me.ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' Opens a connection, hands the processor a command on it and closes it. False, with the
    ''' message in LastMessage, when the provider, the connection or a command fails.
    ''' </summary>
    Friend Function ExecuteCommand(Of T)(ByVal commandText As String, ByVal isStoredProcedure As Boolean,
                                         ByVal processor As DbCommandProcessor(Of T), ByRef context As T) As Boolean
        Try
            Using connection As DbConnection = DbProviderFactories.GetFactory(ProviderName).CreateConnection()
                connection.ConnectionString = ConnectionString
                connection.Open()
                Using command As DbCommand = connection.CreateCommand()
                    command.CommandText = commandText
                    If isStoredProcedure Then command.CommandType = CommandType.StoredProcedure
                    processor(command, context)
                End Using
            End Using
            Return True
        Catch ex As DbException
            LastMessage = ex.Message
        Catch ex As ArgumentException
            LastMessage = ex.Message
        Catch ex As InvalidOperationException
            LastMessage = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>The name of the n-th parameter, as PrepareIndexCommand names it.</summary>
    Friend Function ParameterNameFormat() As String
        Return "@P{0}"
    End Function

    ''' <summary>The command text followed by each parameter's name and value.</summary>
    Friend Shared Function GetLogCommandText(ByVal command As DbCommand) As String
        Dim text As New Text.StringBuilder(command.CommandText)
        For Each parameter As DbParameter In command.Parameters
            text.AppendFormat(CultureInfo.InvariantCulture, " {0}={1}", parameter.ParameterName, parameter.Value)
        Next
        Return text.ToString
    End Function
End Class

Friend NotInheritable Class dbValue
    Private Sub New()
    End Sub

    ''' <summary>
    ''' A topic's key text in the column's type, read in the invariant culture; text that does not
    ''' convert is passed as it is.
    ''' </summary>
    Friend Shared Function ExcelValueToDbValue(ByVal value As String, ByVal dbType As DbType) As Object
        Dim type As Type
        Select Case dbType
            Case DbType.Byte, DbType.Int16, DbType.Int32 : type = GetType(Integer)
            Case DbType.Int64 : type = GetType(Long)
            Case DbType.Decimal, DbType.Currency : type = GetType(Decimal)
            Case DbType.Double, DbType.Single : type = GetType(Double)
            Case DbType.Boolean : type = GetType(Boolean)
            Case DbType.Date, DbType.DateTime, DbType.DateTime2 : type = GetType(Date)
            Case Else : Return value
        End Select
        Try
            Return Convert.ChangeType(value, type, CultureInfo.InvariantCulture)
        Catch ex As FormatException
            Return value
        Catch ex As OverflowException
            Return value
        End Try
    End Function

    ''' <summary>The DbType of a column's INFORMATION_SCHEMA data type, e.g. int gives Int32.</summary>
    Friend Shared Function GetDbType(ByVal dataType As String) As DbType
        Select Case dataType.ToLowerInvariant()
            Case "tinyint", "smallint", "mediumint", "int", "integer" : Return DbType.Int32
            Case "bigint" : Return DbType.Int64
            Case "decimal", "numeric", "money" : Return DbType.Decimal
            Case "float", "double", "real", "double precision" : Return DbType.Double
            Case "bit", "boolean" : Return DbType.Boolean
            Case "date" : Return DbType.Date
            Case "datetime", "datetime2", "timestamp", "timestamp without time zone" : Return DbType.DateTime
            Case "time" : Return DbType.Time
            Case Else : Return DbType.String
        End Select
    End Function
End Class
