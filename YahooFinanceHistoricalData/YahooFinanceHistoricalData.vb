' Supplies daily stock quotes from a historical-data query service to a host that calls it through
' the IDataProvider interfaces. GetDataKey names a per-symbol cache file and widens a shared date
' window, GetDataUrl builds the download query for that window, and GetDataFromFile reads the
' downloaded XML back into a name/value dictionary. Keys hold a symbol first and, optionally, a
' yyyy-MM-dd date, a count of trading days or "TradingDay". Rows are located by plain text search
' for Date and Volume tags, and single quote elements are converted with an XML reader. The shared
' StartDate, EndDate and FirstDates state ties the calls together, so a request's GetDataKey must
' run before its URL is built for the window to cover its date.
Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.Globalization
Imports System.Security

Public Class YahooFinanceHistoricalData
    Implements IDataProvider3
    ''' <summary>
    ''' Decides which child elements of a quote are kept and how their text is converted in
    ''' AddValue; elements not listed here are ignored. Lookups ignore case.
    ''' </summary>
    Private Shared ColumnTypes As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Volume", "Integer"},
        {"Adj_Close", "Double"},
        {"Close", "Double"},
        {"High", "Double"},
        {"Low", "Double"},
        {"Open", "Double"},
        {"Date", "DateTimeSQL"}}
    ''' <summary>
    ''' Renames each quote column for the older neighbouring row, so AddKnownValues can store, for
    ''' example, that row's Close as PrevClose beside the current Close.
    ''' </summary>
    Private Shared PrevColumns As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"Volume", "PrevVolume"},
        {"Adj_Close", "PrevAdjClose"},
        {"Close", "PrevClose"},
        {"High", "PrevHigh"},
        {"Low", "PrevLow"},
        {"Open", "PrevOpen"},
        {"Date", "PrevDate"}}
    ''' <summary>
    ''' Column 0 is the name this class produces and column 1 an alternative spelling a caller may
    ''' use; GetSynonyms maps each alternative to its produced name.
    ''' </summary>
    Private Shared ColumnSynonyms As String(,) = {
        {"AverageVolume", "Average Volume"},
        {"AverageVolume", "AvgVolume"},
        {"AverageVolume", "Avg Volume"},
        {"AverageVolume", "AvgVol"},
        {"AverageVolume", "Avg Vol"},
        {"PrevOpen", "Previous Open"},
        {"PrevOpen", "PreviousOpen"},
        {"PrevOpen", "Prev Open"},
        {"PrevHigh", "Previous High"},
        {"PrevHigh", "PreviousHigh"},
        {"PrevHigh", "Prev High"},
        {"PrevLow", "Previous Low"},
        {"PrevLow", "PreviousLow"},
        {"PrevLow", "Prev Low"},
        {"PrevClose", "Previous Close"},
        {"PrevClose", "PreviousClose"},
        {"PrevClose", "Prev Close"},
        {"PrevVolume", "Previous Volume"},
        {"PrevVolume", "PreviousVolume"},
        {"PrevVolume", "Prev Volume"},
        {"PrevDate", "Previous Date"},
        {"PrevDate", "PreviousDate"},
        {"PrevDate", "Prev Date"},
        {"PrevAdjClose", "Previous Adj Close"},
        {"PrevAdjClose", "Previous AdjClose"},
        {"PrevAdjClose", "PreviousAdjClose"},
        {"PrevAdjClose", "Prev Adj Close"},
        {"PrevAdjClose", "Prev AdjClose"},
        {"ChangeInPercent", "Change in Percent"},
        {"ChangeInPercent", "PercentChange"},
        {"ChangeInPercent", "Percent Change"},
        {"ChangeInPercent", "ChangePercent"},
        {"ChangeInPercent", "Change Percent"},
        {"ChangeInPercent", "% Change"},
        {"Adj_Close", "Adj Close"},
        {"Adj_Close", "AdjClose"},
        {"AdjChange", "Adj Change"},
        {"AdjChangeInPercent", "Adj Change in Percent"},
        {"AdjChangeInPercent", "AdjChange in Percent"},
        {"AdjChangeInPercent", "PercentAdjChange"},
        {"AdjChangeInPercent", "Percent Adj Change"},
        {"AdjChangeInPercent", "Percent AdjChange"},
        {"AdjChangeInPercent", "AdjChangePercent"},
        {"AdjChangeInPercent", "Adj Change Percent"},
        {"AdjChangeInPercent", "AdjChange Percent"},
        {"AdjChangeInPercent", "% Adj Change"},
        {"AdjChangeInPercent", "% AdjChange"}}
    ''' <summary>
    ''' Steps back to the previous weekday, never returning d itself and not skipping holidays:
    ''' Monday goes back 3 days to Friday, Sunday 2 days to Friday, Saturday 1 day to Friday,
    ''' Tuesday 1 day to Monday.
    ''' </summary>
    Private Shared Function GetLastTradeDate(ByVal d As Date) As Date
        Select Case d.DayOfWeek
            Case DayOfWeek.Sunday
                Return d.AddDays(-2)
            Case DayOfWeek.Monday
                Return d.AddDays(-3)
            Case Else
                Return d.AddDays(-1)
        End Select
    End Function
    ''' <summary>
    ''' Shared by all instances and only ever moved later by GetDataKey; it becomes the end of every
    ''' dated download.
    ''' </summary>
    Public Shared Property EndDate As Date = GetLastTradeDate(Now.AddDays(-1))
    ''' <summary>
    ''' Shared start of the download window, only ever moved earlier by GetDataKey.
    ''' </summary>
    Public Shared Property StartDate As Date = GetLastTradeDate(Now.AddDays(-7))
    ''' <summary>
    ''' Per symbol, the start date of the last dated download, used to tell a date before the
    ''' downloaded range from a date the service did not return.
    ''' </summary>
    Private Shared FirstDates As New Dictionary(Of String, Date)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Files deleted after an unparseable result, so the same file is deleted at most once until it
    ''' parses successfully again.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Turns keys(1) into the date the request needs in the download. A missing, empty or "0" value
    ''' means the latest trading day. A number below 10000 is a count of trading days, scaled by 7/5
    ''' to calendar days and rounded up to one or two years: 20 gives 28, so a year back; 300 gives
    ''' 420, so two years; 600 gives 840, so 841 days back. Larger numbers are OLE Automation dates,
    ''' and other text falls back to the trading day before yesterday; these two cases also rewrite
    ''' keys(1) as yyyy-MM-dd.
    ''' </summary>
    Private Shared Function GetTradeDate(ByVal keys As IList(Of String)) As Date
        Dim tradeDate As New Date
        Dim num As Double = Nothing
        If keys.Count = 1 OrElse String.IsNullOrEmpty(keys(1)) OrElse keys(1) = "0" Then
            tradeDate = GetLastTradeDate(Now)
            Return tradeDate
        End If

        If Not Date.TryParseExact(keys(1), "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, tradeDate) Then
            If Double.TryParse(keys(1), NumberStyles.Float, CultureInfo.InvariantCulture, num) Then
                If num < 10000 Then
                    num = num / 5 * 7
                    If num <= 365 Then
                        tradeDate = Now.AddDays(-365)
                    ElseIf num < 730 Then
                        tradeDate = Now.AddDays(-730)
                    Else
                        tradeDate = Now.AddDays(-num - 1)
                    End If
                Else
                    tradeDate = Date.FromOADate(num)
                    ' The caller's list is changed here so later calls search the file for this
                    ' exact Date text.
                    keys(1) = tradeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                End If
            Else
                tradeDate = GetLastTradeDate(Now.AddDays(-1))
                keys(1) = tradeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            End If
        End If
        Return tradeDate
    End Function

    Public Sub Initialize(ByVal settings As IDictionary(Of String, Object)) Implements IDataProvider2.Initialize
        'No settings required.
    End Sub

    ''' <summary>
    ''' Later rows overwrite earlier ones for the same alternative spelling; a Nothing dictionary is
    ''' ignored.
    ''' </summary>
    Public Sub GetSynonyms(ByVal synonyms As IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms
        If (synonyms IsNot Nothing) Then
            For row As Integer = 0 To ColumnSynonyms.GetLength(0) - 1
                synonyms(ColumnSynonyms(row, 1)) = ColumnSynonyms(row, 0)
            Next row
        End If
    End Sub

    ''' <summary>
    ''' Returns the cache file name for the keys and, as a side effect, widens the shared window.
    ''' StartDate is pulled to five days before the trade date so the older neighbouring row, needed
    ''' for Prev values, is usually in the download. TradingDay requests get their own file and
    ''' leave the window alone.
    ''' </summary>
    Public Function GetDataKey(ByVal keys As IList(Of String)) As String Implements IDataProvider.GetDataKey
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then Return Nothing
        If keys.Count > 1 AndAlso String.Equals(keys(1), "TradingDay") Then Return keys(0) & "-TradingDays.xml"

        Dim tradeDate As Date = GetTradeDate(keys)
        ' EndDate is only extended for requests that name a date or count, not for a bare symbol.
        If EndDate < tradeDate AndAlso keys.Count > 1 Then EndDate = tradeDate
        If StartDate > tradeDate.AddDays(-5) Then StartDate = tradeDate.AddDays(-5)
        Return keys(0) & ".xml"
    End Function

    ''' <summary>
    ''' Builds the query URL from the symbol and a start and end date in yyyy-MM-dd. TradingDay
    ''' lists use a fixed window of the last 366 days; other requests use the shared window, and the
    ''' start used is recorded in FirstDates for later checks in GetAggregates and ParseYqlData.
    ''' </summary>
    Public Function GetDataUrl(ByVal keys As IList(Of String)) As String Implements IDataProvider.GetDataUrl
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then Return Nothing
        Dim startDateString As String
        Dim endDateString As String
        Dim dateValue As Date
        If keys.Count > 1 AndAlso String.Equals(keys(1), "TradingDay") Then
            dateValue = Now.AddDays(-366)
            startDateString = dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Else
            dateValue = StartDate
            startDateString = dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            FirstDates(keys(0)) = StartDate
        End If
        ' A bare symbol ends at the latest trading day rather than at the shared EndDate.
        If keys.Count = 1 OrElse String.IsNullOrEmpty(keys(1)) OrElse keys(1) = "0" Then
            dateValue = GetLastTradeDate(Now)
            endDateString = dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Else
            dateValue = EndDate
            endDateString = dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End If
        Dim urlTemplate As String = "http://query.yahooapis.com/v1/public/yql?q=select%20*%20from%20yahoo.finance.historicaldata%20where%20symbol%20%3D%20%22{0}%22%20and%20startDate%20%3D%20%22{1}%22%20and%20endDate%20%3D%20%22{2}%22&env=store%3A%2F%2Fdatatables.org%2Falltableswithkeys"
        Return String.Format(CultureInfo.InvariantCulture, urlTemplate, keys(0), startDateString, endDateString)
    End Function

    ''' <summary>
    ''' Dispatches on the second key: "TradingDay" (any case) lists dates, a short positive text
    ''' such as "20" asks for aggregates, and anything else, including a 10-character date, reads
    ''' one quote with its previous row. Returns 0 on success, -1 for bad input, and -10 when the
    ''' file cannot be read or lacks the data.
    ''' </summary>
    Public Function GetDataFromFile(ByVal keys As IList(Of String), ByVal values As IDictionary(Of String, Object), ByVal fileName As String) As Integer Implements IDataProvider.GetDataFromFile
        If keys Is Nothing OrElse keys.Count = 0 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Return -1
        If keys.Count > 1 AndAlso String.Equals(keys(1), "TradingDay", StringComparison.OrdinalIgnoreCase) Then
            Dim text As String = GetFileText(fileName)
            If String.IsNullOrEmpty(text) Then Return -10
            Return GetTradingDates(text, values)
        End If
        ' This is a string comparison, so "20" and "5" pass while "0" and a full date (length 10)
        ' do not.
        If keys.Count = 2 AndAlso keys(1) > "0" AndAlso keys(1).Length < 5 Then
            Dim text As String = GetFileText(fileName)
            If String.IsNullOrEmpty(text) Then Return -10
            Return GetAggregates(text, keys, values)
        End If
        Dim prevValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        ' prevValues receives the older neighbouring row, which AddKnownValues turns into Prev and
        ' change columns.
        Dim result As Integer = ParseYqlData(keys, values, fileName, prevValues)
        If result = 0 Then
            DeletedDataFiles.Remove(fileName)
            values("Symbol") = keys(0)
            AddKnownValues(values, prevValues)
            Return 0
        ElseIf result = -1 AndAlso Not DeletedDataFiles.Contains(fileName) Then
            Try
                DeletedDataFiles.Add(fileName)
                File.Delete(fileName)
            Catch ex As Exception
            End Try
            Return -10
        End If
        Return result
    End Function

    ''' <summary>
    ''' Copies the previous row under its Prev names, then derives changes where both values are
    ''' Doubles and the previous one is non-zero. Example: Close 105 and PrevClose 100 give Change 5
    ''' and ChangeInPercent 0.05, a fraction rather than a percent.
    ''' </summary>
    Private Shared Sub AddKnownValues(ByVal values As IDictionary(Of String, Object), ByVal prevValues As Dictionary(Of String, Object))
        If prevValues.Count = 0 Then Exit Sub
        For Each column As String In PrevColumns.Keys
            If prevValues.ContainsKey(column) Then values(PrevColumns(column)) = prevValues(column)
        Next column
        Dim close As Object = Nothing
        Dim prevClose As Object = Nothing
        If values.TryGetValue("Close", close) AndAlso values.TryGetValue("PrevClose", prevClose) Then
            If close IsNot Nothing AndAlso TypeOf close Is Double AndAlso prevClose IsNot Nothing AndAlso TypeOf prevClose Is Double AndAlso CDbl(prevClose) <> 0 Then
                values("Change") = CDbl(close) - CDbl(prevClose)
                values("ChangeInPercent") = CDbl(close) / CDbl(prevClose) - 1
            End If
        End If
        Dim adjClose As Object = Nothing
        Dim prevAdjClose As Object = Nothing
        If values.TryGetValue("Adj_Close", adjClose) AndAlso values.TryGetValue("PrevAdjClose", prevAdjClose) Then
            If adjClose IsNot Nothing AndAlso TypeOf adjClose Is Double AndAlso prevAdjClose IsNot Nothing AndAlso TypeOf prevAdjClose Is Double AndAlso CDbl(prevAdjClose) <> 0 Then
                values("AdjChange") = CDbl(adjClose) - CDbl(prevAdjClose)
                values("AdjChangeInPercent") = CDbl(adjClose) / CDbl(prevAdjClose) - 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Tries the read up to three times. FileNotFoundException and DirectoryNotFoundException are
    ''' caught by their own handlers before the IOException one, so only other IO errors wait 100 ms
    ''' before retrying; all failures end in Nothing.
    ''' </summary>
    Private Shared Function GetFileText(ByVal fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then Return Nothing

        For i As Integer = 0 To 2
            Try
                Return File.ReadAllText(fileName)
            Catch fnfex As FileNotFoundException
            Catch dnfex As DirectoryNotFoundException
            Catch nsex As NotSupportedException
            Catch uaex As UnauthorizedAccessException
            Catch secex As SecurityException
            Catch ioex As IOException
                Thread.Sleep(100)
            End Try
        Next i

        Return Nothing
    End Function

    ''' <summary>
    ''' Sums the first numberOfDays Volume values in file order and reports the number counted as
    ''' Day and a Date from the counted rows. With 20 requested and at least 20 rows, AverageVolume
    ''' is the total divided by 20. With fewer rows, no average is set, and the result is 0 only
    ''' when that date is earlier than the recorded download start.
    ''' </summary>
    Private Shared Function GetAggregates(ByVal text As String, ByVal keys As IList(Of String), ByVal values As IDictionary(Of String, Object)) As Integer
        Dim numberOfDays As Integer = Nothing
        If Not Integer.TryParse(keys(1), NumberStyles.Integer, CultureInfo.InvariantCulture, numberOfDays) Then Return -1

        Dim idx As Integer = text.IndexOf("<Volume>", StringComparison.Ordinal)
        If idx < 0 Then Return -10

        Dim endIdx As Integer = text.Length - 1
        Dim volumeLen As Integer = "<Volume>".Length
        Dim previdx As Integer = 0
        Dim i As Integer = 0
        Dim totalVolume As Long = 0
        ' previdx trails idx by one Volume tag, and the Date search below starts from it.
        Do While idx >= 0 AndAlso idx < endIdx
            totalVolume += GetVolume(text, idx + volumeLen)
            i += 1
            If i = numberOfDays Then Exit Do
            previdx = idx
            idx = text.IndexOf("<Volume>", idx + 1, StringComparison.Ordinal)
        Loop

        If i = 0 Then Return -1
        idx = text.IndexOf("<Date>", previdx, StringComparison.Ordinal)
        Dim firstDate As Date
        If idx < 0 Then
            Dim fdate As Date
            If Not FirstDates.TryGetValue(keys(0), fdate) Then Return -10
            ' Here the comparison is between a date and a point numberOfDays*7/5 days ahead of
            ' now.
            If fdate < Now.AddDays(numberOfDays / 5 * 7) Then Return -1
            Return -10
        Else
            firstDate = CDate(GetDateTime(text.Substring(idx + "<Date>".Length, 10)))
        End If

        values("Date") = firstDate
        values("Day") = i
        If i < numberOfDays Then
            Dim fdate As Date
            If FirstDates.TryGetValue(keys(0), fdate) AndAlso firstDate < fdate Then Return 0
            Return -10
        Else
            ' Long divided by Integer with / yields a Double average.
            values("AverageVolume") = totalVolume / i
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Reads the digits between start and the next '&lt;'; text that does not parse as an Integer
    ''' gives -1.
    ''' </summary>
    Private Shared Function GetVolume(ByVal text As String, ByVal start As Integer) As Integer
        Dim idx As Integer = text.IndexOf("<"c, start)
        If idx < 0 Then Return -1
        Dim volume As Integer
        If Not Integer.TryParse(text.Substring(start, idx - start), NumberStyles.Integer, CultureInfo.InvariantCulture, volume) Then Return -1
        Return volume
    End Function

    ''' <summary>
    ''' Stores each Date found under the keys "1", "2", … in file order, with Nothing where the ten
    ''' characters after the tag are not yyyy-MM-dd.
    ''' </summary>
    Private Shared Function GetTradingDates(ByVal text As String, ByVal values As IDictionary(Of String, Object)) As Integer
        Dim idx As Integer = text.IndexOf("<Date>", StringComparison.Ordinal)
        If idx < 0 Then Return -10

        Dim endIdx As Integer = text.Length - 1
        Dim dateLen As Integer = "<Date>".Length
        Dim i As Integer = 0
        Do While idx >= 0 AndAlso idx < endIdx
            i += 1
            values(i.ToString("D", CultureInfo.InvariantCulture)) = GetDateTime(text.Substring(idx + dateLen, 10))
            idx = text.IndexOf("<Date>", idx + 1, StringComparison.Ordinal)
        Loop

        ' Counts the whole dictionary, including entries the caller already put there.
        If values.Count = 0 Then Return -1
        Return 0
    End Function

    Private Shared Function GetDateTime(ByVal value As String) As Object
        Dim dateValue As Date
        If Date.TryParseExact(value, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dateValue) Then
            Return dateValue
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the quote whose Date matches keys(1), or the file's first Date for a bare symbol, and
    ''' loads it into values and the quote after it into prevValues. When the date is absent, the
    ''' outcome depends on where it falls: before the oldest file date, within the file's range, or
    ''' after the shared EndDate. These checks compare yyyy-MM-dd text, which orders like the dates.
    ''' </summary>
    Private Shared Function ParseYqlData(ByVal keys As IList(Of String), ByVal values As IDictionary(Of String, Object), ByVal fileName As String, ByVal prevValues As IDictionary(Of String, Object)) As Integer
        Dim text As String = GetFileText(fileName)
        If String.IsNullOrEmpty(text) Then Return -10

        Dim startOfValueString As String
        If keys.Count = 1 OrElse String.IsNullOrEmpty(keys(1)) OrElse keys(1) = "0" Then
            startOfValueString = String.Format(CultureInfo.InvariantCulture, "<Date>{0}</Date>", GetEndDateFromXML(text))
        Else
            startOfValueString = String.Format(CultureInfo.InvariantCulture, "<Date>{0}</Date>", keys(1))
        End If

        Dim idx As Integer = text.IndexOf(startOfValueString, StringComparison.Ordinal)
        If idx < 0 Then
            Dim fileStartDate As String = GetStartDateFromXML(text)
            Dim fileEndDate As String = GetEndDateFromXML(text)
            ' A file with no Date at all returns -1, which makes GetDataFromFile delete it.
            If String.IsNullOrEmpty(fileStartDate) Then
                Return -1
            ElseIf keys(1) < fileStartDate Then
                Dim fdate As Date
                ' A date inside the downloaded window but older than every returned row gets only
                ' its Date and succeeds.
                If FirstDates.TryGetValue(keys(0), fdate) AndAlso keys(1) > fdate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) Then
                    values("Date") = GetDateTime(keys(1))
                    Return 0
                End If
                Return -10
            ElseIf keys(1) <= fileEndDate Then
                values("rtd_StaticValues") = 1
                Return 0
            ElseIf keys(1) > EndDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) Then
                values("rtd_StaticValues") = 1
                Return 0
            End If
            ' Dates after the file's newest row but not past EndDate need a newer download.
            Return -10
        End If

        ' Backs up to the '<' just before the Date tag, taken as the start of the enclosing quote
        ' element, then cuts through its closing tag.
        idx = text.Substring(0, idx).LastIndexOf("<"c)
        GetValues(text.Substring(idx, text.IndexOf("</quote>", idx, StringComparison.Ordinal) - idx + "</quote>".Length), values)
        ' The next quote element in the file is used as the previous trading day; without one the
        ' result is -10.
        idx = text.IndexOf("<quote ", idx + 1, StringComparison.Ordinal)
        If idx < 0 Then Return -10
        GetValues(text.Substring(idx, text.IndexOf("</quote>", idx, StringComparison.Ordinal) - idx + "</quote>".Length), prevValues)
        Return 0
    End Function

    ''' <summary>
    ''' Takes the last Date in the file as the oldest, so rows are assumed to run newest first.
    ''' </summary>
    Private Shared Function GetStartDateFromXML(ByVal text As String) As String
        Const dateTag As String = "<Date>"
        Dim idx As Integer = text.LastIndexOf(dateTag, StringComparison.Ordinal)
        If idx < 0 Then Return Nothing
        Return text.Substring(idx + dateTag.Length, 10)
    End Function

    ''' <summary>
    ''' The first Date in the file is the newest under the same newest-first order.
    ''' </summary>
    Private Shared Function GetEndDateFromXML(ByVal text As String) As String
        Const dateTag As String = "<Date>"
        Dim idx As Integer = text.IndexOf(dateTag, StringComparison.Ordinal)
        If idx < 0 Then Return Nothing
        Return text.Substring(idx + dateTag.Length, 10)
    End Function

    ''' <summary>
    ''' Parses one quote fragment. XmlResolver is cleared so no external resources are resolved.
    ''' Closing the XmlTextReader also closes the StringReader under it, so the StringReader is
    ''' closed directly only when the XML reader was never created.
    ''' </summary>
    Private Shared Sub GetValues(ByVal text As String, ByVal values As IDictionary(Of String, Object))
        Dim sr As StringReader = Nothing
        Dim xmlReader As XmlTextReader = Nothing
        Try
            sr = New StringReader(text)
            xmlReader = New XmlTextReader(sr)
            xmlReader.XmlResolver = Nothing
            GetValues(xmlReader, values)
        Finally
            If xmlReader IsNot Nothing Then
                xmlReader.Close()
            ElseIf sr IsNot Nothing Then
                sr.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the name of the most recent element so the following text node is stored under it; an
    ''' empty element stores Nothing under its own name.
    ''' </summary>
    Private Shared Sub GetValues(ByVal reader As XmlTextReader, ByVal values As IDictionary(Of String, Object))
        Dim name As String = Nothing
        Do While reader.Read()
            Select Case reader.NodeType
                Case XmlNodeType.Element
                    name = reader.Name
                    If reader.IsEmptyElement Then AddValue(values, name, Nothing)
                Case XmlNodeType.Text
                    AddValue(values, name, reader.Value)
            End Select
        Loop
    End Sub

    ''' <summary>
    ''' Stores only names listed in ColumnTypes, converted by their type. For example, Volume text
    ''' "1200" becomes the Integer 1200 and Date text in yyyy-MM-dd becomes a Date. Missing text
    ''' gives Nothing, or an empty string for String columns. Conversion errors also store Nothing
    ''' rather than failing the whole quote.
    ''' </summary>
    Private Shared Sub AddValue(ByVal values As IDictionary(Of String, Object), ByVal name As String, ByVal value As String)
        Dim type As String = Nothing
        Dim valueAsObject As Object = Nothing
        Try
            If ColumnTypes.TryGetValue(name, type) Then
                If value IsNot Nothing Then
                    Select Case type
                        Case "String" : valueAsObject = value
                        Case "Integer" : valueAsObject = XmlConvert.ToInt32(value)
                        Case "Double" : valueAsObject = XmlConvert.ToDouble(value)
                        Case "Percent" : valueAsObject = XmlConvert.ToDouble(value.Replace("%", "")) / 100
                        Case "DateTime" : valueAsObject = XmlConvert.ToDateTime(value, "M/d/yyyy")
                        Case "DateTimeSQL" : valueAsObject = XmlConvert.ToDateTime(value, "yyyy-MM-dd")
                        Case "TimeSpan" : valueAsObject = New Date().Date.Add(XmlConvert.ToDateTime(value, "h:mmtt").TimeOfDay)
                        Case Else : valueAsObject = value
                    End Select
                ElseIf type = "String" Then
                    valueAsObject = String.Empty
                End If
                values(name) = valueAsObject
            End If
        Catch ex As NullReferenceException
            values(name) = Nothing
        Catch ex As ArgumentNullException
            values(name) = Nothing
        Catch ex As FormatException
            values(name) = Nothing
        Catch ex As OverflowException
            values(name) = Nothing
        End Try
    End Sub
End Class
