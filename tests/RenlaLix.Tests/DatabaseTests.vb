''' <summary>
''' Database tables through RtdServer, on the sample database (RenlaLix/db/SampleDb.sql) that
''' DataProviders/SampleDb.config names.
''' </summary>
Public Class DatabaseTests
    ''' <summary>
    ''' Needs a MySQL server on the local machine; every test in this class fails without one.
    ''' </summary>
    Private Const ConnectionString As String = "Server=localhost;Database=renlalix;User ID=renlalix;Password=renlalix"

    ''' <summary>
    ''' Each statement runs on a connection of its own, and that connection is closed before the
    ''' call returns.
    ''' </summary>
    Private Shared Sub Execute(sql As String)
        Using connection As New MySqlConnection(ConnectionString)
            connection.Open()
            Using command As New MySqlCommand(sql, connection)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a freshly recreated
    ''' table holding the same three rows.
    ''' </summary>
    Public Sub New()
        Execute("DROP TABLE IF EXISTS TEST_QUOTE")
        Execute("CREATE TABLE TEST_QUOTE (SYMBOL VARCHAR(10) NOT NULL, QUOTE_DAY DATE NOT NULL, LAST_PRICE DECIMAL(10,2), VOLUME INT, PRIMARY KEY (SYMBOL, QUOTE_DAY))")
        Execute("INSERT INTO TEST_QUOTE VALUES ('MSFT', '2026-12-11', 100.00, 1000), ('MSFT', '2026-12-14', 105.00, 2000), ('IBM', '2026-12-14', 110.00, 500)")
    End Sub

    <Fact>
    Public Sub RowsOfATwoColumnKeyAndTheirUpdates()
        Using host As New RtdHost
            ' A topic gives the provider's config name, then the table, one value for each key
            ' column (symbol, then day), and finally the column.
            host.Expect("SampleDb,TEST_QUOTE,MSFT,2026-12-14,LAST_PRICE", 105D)
            host.Expect("SampleDb,TEST_QUOTE,IBM,2026-12-14,VOLUME", 500)
            ' The row is already connected at this point, so the new volume can reach the topic
            ' only through a later refresh, and Expect waits up to 10 seconds for it.
            Execute("UPDATE TEST_QUOTE SET VOLUME = 700 WHERE SYMBOL = 'IBM'")
            host.Expect("SampleDb,TEST_QUOTE,IBM,2026-12-14,VOLUME", 700)
        End Using
    End Sub

    <Fact>
    Public Sub EmptyKeyReadsTheMaxAndNamesGoWithoutUnderscores()
        Using host As New RtdHost
            ' An empty key value reads the row with the highest value in that key column. MSFT's
            ' later day holds 2000, and an empty symbol on the earlier day finds MSFT's 1000.
            host.Expect("SampleDb,TEST_QUOTE,MSFT,,VOLUME", 2000)
            host.Expect("SampleDb,TEST_QUOTE,,2026-12-11,VOLUME", 1000)
            ' Table and column names still match when their underscores are left out.
            host.Expect("SampleDb,TESTQUOTE,MSFT,2026-12-11,LASTPRICE", 100D)
        End Using
    End Sub

    <Fact>
    Public Sub MissingTableAndBadConnection()
        Using host As New RtdHost
            ' BadDb.config is a copy of SampleDb.config that names a database which does not
            ' exist. Finally deletes it so that no later test picks it up.
            Dim badDb As String = IO.Path.Combine(RtdConfiguration.DataProviderDirectory, "BadDb.config")
            IO.File.WriteAllText(badDb, IO.File.ReadAllText(IO.Path.Combine(RtdConfiguration.DataProviderDirectory, "SampleDb.config")).Replace("Database=renlalix", "Database=renlalix_missing"))
            Try
                ' A missing table reports rtd_LastError -110 and a failed connection reports -100,
                ' while rtd_LastMessage carries the database server's own text.
                host.Expect("SampleDb,NO_SUCH_TABLE,1,rtd_LastError", -110)
                host.Expect("BadDb,TEST_QUOTE,IBM,2026-12-14,rtd_LastError", -100)
                Dim message As Object = Nothing
                host.Connect("BadDb,TEST_QUOTE,IBM,2026-12-14,rtd_LastMessage", message)
                Assert.Contains("Access denied", CStr(message))
            Finally
                IO.File.Delete(badDb)
            End Try
        End Using
    End Sub
End Class
