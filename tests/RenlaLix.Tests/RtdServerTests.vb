''' <summary>
''' Exercises RtdServer end to end through RtdHost with the test provider plug-in. It also tests
''' some parts on their own: rows, topics and number parsing built directly, WebDataManager against
''' a local HttpListener, and the OAuth request signer. Host-based tests connect their topics first
''' and then poll with WaitFor, because rows load in the background and new values arrive only
''' through RefreshData. Serve gives each download test a listener that answers a fixed list of
''' bodies in order, so a test should make as many requests as the bodies it passes.
''' </summary>
Public Class RtdServerTests
    ''' <summary>
    ''' Tells a loaded value apart from the empty value or text message that a topic can hold before
    ''' its row's first load.
    ''' </summary>
    Private Shared ReadOnly IsNumber As Func(Of Object, Boolean) = Function(v) TypeOf v Is Double OrElse TypeOf v Is Integer

    <Fact>
    Public Sub TestDataProviderServesTwoSymbolsAndNewerVersions()
        Using host As New RtdHost
            Dim first As Object = Nothing
            ' Three topics on two rows; the first values go unchecked because rows load
            ' asynchronously after connecting.
            Dim msftBid = host.Connect("TestDataProvider,MSFT,Bid", first)
            Dim msftVersion = host.Connect("TestDataProvider,MSFT,Version", first)
            Dim ibmVersion = host.Connect("TestDataProvider,IBM,Version", first)
            Dim bid = CDbl(host.WaitFor(msftBid, IsNumber))
            Assert.InRange(bid, 20.0, 20.6)
            Dim version = CInt(host.WaitFor(msftVersion, IsNumber))
            host.WaitFor(ibmVersion, IsNumber)
            ' Waiting for a higher version proves that the row reloads, not just that it loaded
            ' once.
            host.WaitFor(msftVersion, Function(v) IsNumber(v) AndAlso CInt(v) > version)
        End Using
    End Sub

    <Fact>
    Public Sub CommonRtdColumnsTickAndNumberColumns()
        Using host As New RtdHost
            Dim value As Object = Nothing
            Dim version = host.Connect("TestDataProvider,MSFT,Version", value)
            ' A :tick topic starts at 0 when connected, before any change has been seen.
            Dim tick = host.Connect("TestDataProvider,MSFT,Version:tick", value)
            Assert.Equal(0, value)
            ' The $ suffix reads the same column as a number, so it must match the plain Version
            ' topic's value.
            Dim number = host.Connect("TestDataProvider,MSFT,Version$", value)
            ' rtd_ columns describe the row itself. rtd_RowID is its key, and rtd_TopicCount
            ' counts the topics on it, 5 here: Version, Version:tick, Version$, rtd_RowID and
            ' rtd_TopicCount itself. rtd_LastError is 0 when nothing failed.
            host.Connect("TestDataProvider,MSFT,rtd_RowID", value)
            Assert.Equal("MSFT", value)
            host.Connect("TestDataProvider,MSFT,rtd_TopicCount", value)
            Assert.Equal(5, value)
            host.Connect("TestDataProvider,MSFT,rtd_LastError", value)
            Assert.Equal(0, value)
            ' The version rises with each load, so the tick topic reports a rise.
            Assert.Equal(1, host.WaitFor(tick, Function(v) CInt(v) <> 0, 20))
            Assert.Equal(host.Latest(version), host.WaitFor(number, IsNumber))
        End Using
    End Sub

    <Fact>
    Public Sub NumberColumnSuffixes()
        Dim value As Object = Nothing
        ' K and M multiply (1.5M gives 1,500,000), % divides by 100 (12% gives 0.12), and a
        ' thousands separator is accepted. A lower-case m is rejected, and so is a value that is
        ' not a string, such as a Decimal.
        Assert.True(RtdRow.TryParseNumber("1.5M", value))
        Assert.Equal(1500000.0, value)
        Assert.True(RtdRow.TryParseNumber("12%", value))
        Assert.Equal(0.12, CDbl(value), 10)
        Assert.True(RtdRow.TryParseNumber("1,234K", value))
        Assert.Equal(1234000.0, value)
        Assert.False(RtdRow.TryParseNumber("1.5m", value))
        Assert.False(RtdRow.TryParseNumber(1.5D, value))
    End Sub

    <Fact>
    Public Sub TwentyFirstRowWaitsForALicence()
        Using host As New RtdHost
            Dim value As Object = Nothing
            Dim ids As New List(Of Integer)
            ' Twenty-one rows with different keys. The last one gets the text instead of a value,
            ' so at most twenty rows are served at a time here. Disconnecting the first row's only
            ' topic frees a place, and the waiting row then loads.
            For i As Integer = 1 To 21
                ids.Add(host.Connect("TestDataProvider,S" & i & ",Version", value))
            Next
            Assert.Equal("Row is not licensed", value)
            host.Server.DisconnectData(ids(0))
            host.WaitFor(ids(20), IsNumber)
        End Using
    End Sub

    <Fact>
    Public Sub NoTableGivesNAAndLastTopicDropsTheRow()
        Using host As New RtdHost
            Dim value As Object = Nothing
            host.Connect("NoSuchTable,MSFT,Bid", value)
            ' An unknown table gives an ErrorWrapper with this fixed error code rather than an
            ' exception.
            Assert.Equal(&H800A07FA, DirectCast(value, ErrorWrapper).ErrorCode)
            ' A table name is no path, even to a plug-in that exists.
            host.Connect("../DataProviders/TestDataProvider,MSFT,Bid", value)
            Assert.IsType(Of ErrorWrapper)(value)

            Dim id = host.Connect("TestDataProvider,MSFT,Version", value)
            Dim last = CInt(host.WaitFor(id, IsNumber))
            ' Disconnecting the row's only topic drops the row, so the next Connect builds a new
            ' one. Its first value must not be an old number at or below the last one seen.
            host.Server.DisconnectData(id)
            ' A new row starts without the dropped row's values: empty until its first load.
            host.Connect("TestDataProvider,MSFT,Version", value)
            Assert.False(IsNumber(value) AndAlso CInt(value) <= last)
        End Using
    End Sub

    <Fact>
    Public Sub ValueAfterAnErrorIsPassedOnEvenWhenItWasTheOneBefore()
        ' A row and a topic built without a server. Each Update below passes a later time, so the
        ' row treats every call as a new load.
        Dim row As New RtdDbRow(New RtdDbTable("T"), "R", New String() {"A"})
        Dim topic As New RtdTopic(row, New RtdDbColumn("Close"), True)
        Dim value As Object = Nothing, time As Date, reason As Integer
        Dim withClose As New Dictionary(Of String, Object) From {{"Close", 1.5}}
        row.Update(withClose, Date.Now.AddSeconds(1))
        Assert.True(topic.HasNewData(value, time, time, reason))
        ' A load without Close turns the topic's value into an ErrorWrapper. Because the error was
        ' the last value passed on, the same 1.5 counts as new data again afterwards.
        row.Update(New Dictionary(Of String, Object) From {{"Open", 1.0}}, Date.Now.AddSeconds(2))
        Assert.True(topic.HasNewData(value, time, time, reason))
        Assert.IsType(Of ErrorWrapper)(value)
        row.Update(withClose, Date.Now.AddSeconds(3))
        Assert.True(topic.HasNewData(value, time, time, reason))
        Assert.Equal(1.5, value)
    End Sub

    ''' <summary>
    ''' Runs the test on a listener of its own that answers each request with the next body:
    ''' /missing with 404, /charset with a charset that no encoding has.
    ''' </summary>
    Private Shared Sub Serve(test As Action(Of String), ParamArray bodies As String())
        ' The port is drawn at random from 20000 to 59999, since Random.Next excludes its upper
        ' bound.
        Dim prefix As String = "http://127.0.0.1:" & New Random().Next(20000, 60000) & "/"
        Using listener As New HttpListener
            listener.Prefixes.Add(prefix)
            listener.Start()
            ' The background task answers one request for each body, in order, then ends.
            ' Wait(5000) limits how long the test waits for it afterwards.
            Dim serving = Threading.Tasks.Task.Run(
                Sub()
                    For Each answer In bodies
                        Dim context = listener.GetContext()
                        Dim body = Text.Encoding.UTF8.GetBytes(answer)
                        Select Case context.Request.Url.AbsolutePath
                            ' The status or content type is set before the body is written, so the
                            ' 404 and the bad charset still send a body.
                            Case "/missing" : context.Response.StatusCode = 404
                            Case "/charset" : context.Response.ContentType = "text/xml; charset=nosuch"
                        End Select
                        context.Response.OutputStream.Write(body, 0, body.Length)
                        context.Response.Close()
                    Next
                End Sub)
            test(prefix)
            serving.Wait(5000)
        End Using
    End Sub

    <Fact>
    Public Sub DownloadDataWritesTheFileOr404()
        Serve(Sub(prefix)
                  Dim fileName As String = IO.Path.GetTempFileName()
                  Dim message As String = Nothing
                  ' A success returns 0 and writes the body to the file. An HTTP error returns its
                  ' status code, and a charset that no encoding has returns -3.
                  Assert.Equal(0, WebDataManager.DownloadData(prefix & "ok", False, fileName, message))
                  Assert.Equal("<quote>MSFT</quote>", IO.File.ReadAllText(fileName))
                  Assert.Equal(404, WebDataManager.DownloadData(prefix & "missing", False, fileName, message))
                  Assert.Equal(-3, WebDataManager.DownloadData(prefix & "charset", False, fileName, message))
              End Sub, "<quote>MSFT</quote>", "<quote>MSFT</quote>", "<quote>MSFT</quote>")
    End Sub

    <Fact>
    Public Sub DownloadWithoutDataIsAnError()
        Using host As New RtdHost, manager As New WebDataManager(Nothing)
            Dim table As New RtdWebTable("YahooFinanceIndustry") With {
                .Configuration = New RtdWebTableConfiguration("YahooFinanceIndustry"), .DataManager = manager}
            Dim row As New RtdWebRow(table, "MSFT", New String() {"MSFT"})
            ' The body is an empty JSON object; DownloadFile records this as -1 in the row's
            ' LastError.
            Serve(Sub(prefix) WebDataManager.DownloadFile(row, prefix, IO.Path.GetTempFileName(), Date.Now, New Dictionary(Of String, Object)), "{}")
            Assert.Equal(-1, row.LastError)
        End Using
    End Sub

    <Fact>
    Public Sub OAuthSignatureMatchesItsBaseString()
        ' The query mixes upper- and lower-case names. In the expected base string below,
        ' parameters are sorted by byte order, so Z=1 comes before f=x and s=MSFT, and the empty
        ' oauth_token still appears.
        Dim request = DirectCast(WebRequest.Create("http://example.com/v1/quote?s=MSFT&f=x&Z=1"), HttpWebRequest)
        Assert.True(YahooTwoPhaseOAuth1.SetRequestAuth(request, "key", "secret"))
        Dim header As String = request.Headers("Authorization")
        Dim fields As New Dictionary(Of String, String)
        ' The header is "OAuth " followed by comma-separated name="value" pairs with escaped
        ' values. Each pair splits only at its first =, because a Base64 signature can end in =.
        For Each part In header.Substring("OAuth ".Length).Split(","c)
            Dim pair = part.Split(New Char() {"="c}, 2)
            fields(pair(0)) = Uri.UnescapeDataString(pair(1).Trim(""""c))
        Next
        Dim parameters As String = String.Join("&", New String() {"Z=1", "f=x", "oauth_consumer_key=key",
            "oauth_nonce=" & fields("oauth_nonce"), "oauth_signature_method=HMAC-SHA1",
            "oauth_timestamp=" & fields("oauth_timestamp"), "oauth_token=", "oauth_version=1.0", "s=MSFT"})
        Dim baseString As String = "GET&" & Uri.EscapeDataString("http://example.com/v1/quote") & "&" & Uri.EscapeDataString(parameters)
        ' With no token secret, the HMAC key is the consumer secret followed by &. Matching this
        ' HMAC-SHA1 proves the signature was computed over exactly this base string.
        Using hmac As New System.Security.Cryptography.HMACSHA1(Text.Encoding.ASCII.GetBytes("secret&"))
            Assert.Equal(Convert.ToBase64String(hmac.ComputeHash(Text.Encoding.ASCII.GetBytes(baseString))), fields("oauth_signature"))
        End Using
    End Sub
End Class
