' Loads web-backed table rows on a BackgroundWorker, serving each row from its cache file while
' fresh and otherwise downloading it. A download goes to a temporary file, is parsed by the
' table's data provider, and is then moved into the cache. DoLoad passes batches of rows to
' LoadRows, which filters them and calls LoadRow; LoadRow picks cache or download and calls
' DownloadFile, which calls DownloadData. Each row's LastError and LastMessage carry the outcome
' between these steps, with 0 meaning success. A delay flag is threaded through so that a pause
' follows each download.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports Microsoft.Office.Interop
Imports System.Net
Imports System.IO
Imports System.Threading
Imports System.Text

Friend Class WebDataManager
  Inherits DataManager

#Region "Create"

  Friend Sub New(UpdateExcel As UpdateExcelDelegate)
    MyBase.New(UpdateExcel)
  End Sub

#End Region

#Region "Load"

  ''' <summary>
  ''' Loads the current rows, then keeps pulling rows added meanwhile until GetNewRows is empty; the
  ''' delay flag carries across batches.
  ''' </summary>
  Friend Overrides Sub DoLoad(table As RtdTable, worker As BackgroundWorker)
    Dim delayRequired As Boolean = False

    Dim rows As RtdRow() = table.GetRows()
    LoadRows(table, rows, delayRequired, worker)

    rows = table.GetNewRows()
    Do While rows.Length > 0
      LoadRows(table, rows, delayRequired, worker)
      rows = table.GetNewRows()
    Loop
  End Sub

  ''' <summary>
  ''' Delay example: row A downloads, so row B first sleeps NextRequestDelay. B is then served from
  ''' cache, which clears the flag, so row C runs without sleeping.
  ''' </summary>
  Friend Sub LoadRows(table As RtdTable, rows As RtdRow(), ByRef delayRequired As Boolean, worker As BackgroundWorker)
    For Each row As RtdRow In rows
      If worker.CancellationPending Then
        Exit For
      End If
      ' The checks run in order and the first match wins, so a row holding an error is never
      ' reloaded here, even after its interval expires.
      If row.LastError <> 0 Then
        ' Skip: Row has a real error
        If RtdConfiguration.TraceDownload Then
          RtdTrace.TraceSkippedDownload(row.Table.TableName, row.RowID, "Skipped by error", row.LastError, row.LastMessage)
        End If
      ElseIf DateTime.Now.Subtract(row.LastUpdate) <= table.RefreshInterval Then
        ' Skip: Refresh interval has not expired
        If RtdConfiguration.TraceDownload Then
          RtdTrace.TraceSkippedDownload(row.Table.TableName, row.RowID, "Skipped by RefreshInterval", row.LastError, row.LastMessage)
        End If
      ElseIf row.TopicCount = 0 Then
        ' Skip: Row has no topics
        If RtdConfiguration.TraceDownload Then
          RtdTrace.TraceSkippedDownload(row.Table.TableName, row.RowID, "Skipped by TopicCount=0", row.LastError, row.LastMessage)
        End If
      ElseIf row.StaticValues Then
        ' Skip: Row values does not change
        If RtdConfiguration.TraceDownload Then
          RtdTrace.TraceSkippedDownload(row.Table.TableName, row.RowID, "Skipped by StaticValues", row.LastError, row.LastMessage)
        End If
      Else
        ' Global sleep
        If delayRequired Then
          Thread.Sleep(DirectCast(row.Table, RtdWebTable).Configuration.NextRequestDelay)
        End If
        ' Do this row
        LoadRow(row, delayRequired)
      End If
    Next
  End Sub

  ''' <summary>
  ''' Fills a row from its cache file regardless of age. A missing file or a nonzero provider result
  ''' leaves the row unchanged.
  ''' </summary>
  Friend Overrides Sub LoadFromCache(row As RtdRow)
    Dim path As String = System.IO.Path.Combine(RtdConfiguration.DataCacheDirectory, DirectCast(row, RtdWebRow).FileName)
    If IO.File.Exists(path) Then
      Dim values As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      Dim result As Integer = DirectCast(row.Table, RtdWebTable).Configuration.DataProvider.GetDataFromFile(row.Keys, values, path)
      If result = 0 Then
        Dim rowTime As DateTime = New IO.FileInfo(path).LastWriteTime
        row.Update(values, rowTime)
      End If
    End If
  End Sub

  Private Sub LoadRow(row As RtdRow, ByRef delayRequired As Boolean)
    delayRequired = False
    Dim values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Dim path As String = System.IO.Path.Combine(RtdConfiguration.DataCacheDirectory, DirectCast(row, RtdWebRow).FileName)
    Dim download As Boolean = False
    ' Stays at the current time when no cache file exists. DownloadFile can replace it with the
    ' new cache file's write time.
    Dim rowTime As DateTime = DateTime.Now
    Dim table As RtdWebTable = DirectCast(row.Table, RtdWebTable)
    Dim provider As IDataProvider3 = table.Configuration.DataProvider
    Try
      ' Read file from cache
      If Not IO.File.Exists(path) Then
        ' No file in cache
        download = True
      Else
        ' Read existing cache file
        rowTime = New IO.FileInfo(path).LastWriteTime
        ' Freshness example: a file written at 10:00 with a 5-minute interval gives 10:05. At
        ' 10:07 that is earlier than now, so the row downloads; SkipDownload uses the cache at any
        ' age.
        If RtdConfiguration.SkipDownload Then
          download = False
        ElseIf DateTime.Compare(rowTime.Add(DirectCast(row.Table, RtdWebTable).Configuration.RefreshInterval), Now) < 0 Then
          ' File has expired
          download = True
        Else
          download = False
        End If
      End If

      ' Skip file download if not needed
      If Not download Then
        row.LastError = provider.GetDataFromFile(row.Keys, values, path)
        ' A fresh cache file still falls back to a download when the provider returns -10.
        If row.LastError = -10 Then
          download = True
        End If
      End If

      If download Then
        Dim url As String = provider.GetDataUrl(row.Keys)
        If String.IsNullOrEmpty(url) Then
          row.LastError = -3
        ElseIf String.Equals(url, "test-data.xml", StringComparison.Ordinal) Then
          row.LastError = provider.GetDataFromFile(row.Keys, values, path)
        Else
          ' Download file from source
          DownloadFile(row, url, path, rowTime, values)
        End If
      End If
    Catch fileExc As FileNotFoundException
      ' These exceptions all become -2 with their message; any other exception propagates out of
      ' LoadRow.
      row.LastError = -2
      row.LastMessage = fileExc.Message
    Catch dirExc As DirectoryNotFoundException
      row.LastError = -2
      row.LastMessage = dirExc.Message
    Catch UriExc As UriFormatException
      row.LastError = -2
      row.LastMessage = UriExc.Message
    Catch InvalidOperationExc As InvalidOperationException
      row.LastError = -2
      row.LastMessage = InvalidOperationExc.Message
    Catch NotSupportedExc As NotSupportedException
      row.LastError = -2
      row.LastMessage = NotSupportedExc.Message
    End Try

    If RtdConfiguration.TraceDownload Then
      RtdTrace.TraceDownloadRow(row.Table.TableName, row.RowID, values, download, row.LastError, row.LastMessage)
    End If

    ' On failure only LastUpdate is stamped, so the interval check in LoadRows counts from this
    ' attempt. Excel is notified in both cases.
    Select Case row.LastError
      Case 0
        row.Update(values, rowTime)
        UpdateExcel()
      Case Else
        row.LastUpdate = Now()
        UpdateExcel()
    End Select
    ' The flag follows whether a download was attempted, not whether it succeeded, so a failed
    ' request still delays the next one.
    delayRequired = download
  End Sub

  ''' <summary>
  ''' Makes up to five delete attempts, sleeping 100 ms after each failure. A file still locked
  ''' after that is left in place silently.
  ''' </summary>
  Private Shared Sub ProtectedDeleteFile(fileName As String)
    If File.Exists(fileName) Then
      For i As Integer = 0 To 4
        Try
          File.Delete(fileName)
          Exit For
        Catch ex As Exception
          ' wait for a while
          Thread.Sleep(100)
        End Try
      Next
    End If
  End Sub

  ' Runs on the data manager's worker thread.
  Friend Shared Sub DownloadFile(row As RtdRow, url As String, cacheFileName As String, ByRef fileTime As DateTime, values As Dictionary(Of String, Object))
    Dim table As RtdWebTable = DirectCast(row.Table, RtdWebTable)
    Dim provider As IDataProvider3 = table.Configuration.DataProvider
    If RtdConfiguration.TraceDownload Then
      RtdTrace.TraceDownloadRow(row.Table.TableName, row.RowID, url)
    End If
    ' The download lands beside the cache file, and the cache is replaced only after validation,
    ' so a bad download keeps the old cache. The stale temp file is cleared first so it is never
    ' parsed.
    Dim tempFileName As String = Path.ChangeExtension(cacheFileName, ".tmp")
    ProtectedDeleteFile(tempFileName)

    Dim yahooOAuth = table.Configuration.AuthProvider = RtdWebTableConfiguration.AuthProviders.Yahoo
    Dim message As String = String.Empty
    row.LastError = DownloadData(url, yahooOAuth, tempFileName, message)

    If row.LastError = 0 Then
      ' File has been downloaded.
      ' Convert xml to values and add to values
      row.LastError = provider.GetDataFromFile(row.Keys, values, tempFileName)

      ' The cache is replaced only when parsing succeeds and yields real values. A result
      ' holding just the rtd_StaticValues marker and at most one other key counts as no data,
      ' an error (-1) like an empty one.
      If row.LastError <> 0 Then
        row.LastMessage = "Data file parse error"
      ElseIf values.Count = 0 Then
        row.LastError = -1
        row.LastMessage = "Data file has no values"
      ElseIf values.ContainsKey("rtd_StaticValues") AndAlso values.Count < 3 Then
        row.LastError = -1
        row.LastMessage = "Data file has no specified data"
      Else
        ' Move temporary file to cache file
        ProtectedDeleteFile(cacheFileName)
        If File.Exists(tempFileName) Then
          ' Makes up to three move attempts. fileTime is set only when a move lands; if all fail,
          ' it keeps the caller's value.
          For i As Integer = 0 To 2
            Try
              File.Move(tempFileName, cacheFileName)
              If File.Exists(cacheFileName) Then
                fileTime = New IO.FileInfo(cacheFileName).LastWriteTime
                Exit For
              End If
            Catch ex As Exception
              Thread.Sleep(100)
            End Try
          Next
        Else
          fileTime = DateTime.MinValue
        End If
      End If
      ' Set StaticValues flag
      If values.ContainsKey("rtd_StaticValues") Then
        row.StaticValues = True
        ' Remove 'rtd_StaticValues' from values dictionary
        values.Remove("rtd_StaticValues")
      End If
    Else
      row.LastMessage = message
      ProtectedDeleteFile(tempFileName)
    End If
  End Sub

  ''' <summary>
  ''' Returns 0 once the body is saved to fileName. An HTTP error returns its status code, such as
  ''' 404; other web failures return the numeric WebExceptionStatus. The caught exceptions return
  ''' -3, and every failure sets message.
  ''' </summary>
  Friend Shared Function DownloadData(url As String, useYahooKey As Boolean, fileName As String, ByRef message As String) As Integer
    Dim webResponseStatusCode As Integer
    Try
      Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
      request.Method = "GET"
      If useYahooKey AndAlso Not String.IsNullOrEmpty(RtdConfiguration.YahooConsumerSecret) Then
        YahooTwoPhaseOAuth1.SetRequestAuth(request, RtdConfiguration.YahooConsumerKey, RtdConfiguration.YahooConsumerSecret)
      End If

      ' Uses the system default proxy with the current user's network credentials.
      request.Proxy = WebRequest.DefaultWebProxy
      If request.Proxy IsNot Nothing Then
        request.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
      End If

      Dim responseText As String
      Dim charSet As String

      Dim webResponse As HttpWebResponse
      Try
        webResponse = DirectCast(request.GetResponse(), HttpWebResponse)
      Catch webExc As WebException
        If webExc.Status = WebExceptionStatus.ProtocolError Then
          webResponse = DirectCast(webExc.Response, HttpWebResponse)
          message = webExc.Message
          ' Closing the error response frees its connection for the next request.
          Using webResponse
            Return CInt(webResponse.StatusCode)
          End Using
        Else
          message = webExc.Message
          Return CInt(webExc.Status)
        End If
      End Try

      charSet = webResponse.CharacterSet
      ' Without a charset, StreamReader's default applies (UTF-8 with byte-order-mark detection);
      ' otherwise the named encoding decodes the body.
      If String.IsNullOrEmpty(charSet) Then
        Using reader As IO.StreamReader = New StreamReader(webResponse.GetResponseStream)
          responseText = reader.ReadToEnd()
        End Using
      Else
        Dim responseEncoding As Encoding = Encoding.GetEncoding(charSet)
        Using reader As IO.StreamReader = New StreamReader(webResponse.GetResponseStream, responseEncoding)
          responseText = reader.ReadToEnd()
        End Using
      End If

      ' Up to five write attempts 100 ms apart, for a target file that is briefly locked; the
      ' last failure is reported as -3.
      For i As Integer = 0 To 4
        Try
          IO.File.WriteAllText(fileName, responseText)
          Exit For
        Catch IOExc As IOException When i < 4
          Thread.Sleep(100)
        End Try
      Next
      webResponseStatusCode = 0
    Catch uriExc As UriFormatException
      message = uriExc.Message
      webResponseStatusCode = -3
    Catch fileExc As IO.FileNotFoundException
      message = fileExc.Message
      webResponseStatusCode = -3
    Catch dirExc As IO.DirectoryNotFoundException
      message = dirExc.Message
      webResponseStatusCode = -3
    Catch InvalidOperationExc As InvalidOperationException
      message = InvalidOperationExc.Message
      webResponseStatusCode = -3
    Catch NotSupportedExc As NotSupportedException
      message = NotSupportedExc.Message
      webResponseStatusCode = -3
    Catch IOExc As IOException
      message = IOExc.Message
      webResponseStatusCode = -3
    Catch ArgumentExc As ArgumentException
      ' An unknown charset name
      message = ArgumentExc.Message
      webResponseStatusCode = -3
    End Try

    Return webResponseStatusCode
  End Function

#End Region

End Class
