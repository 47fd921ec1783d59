' Turns a Yahoo Finance chart JSON response for one symbol into named values for the RTD engine. A
' derived class supplies the request URL pattern and the refresh interval. GetDataFromFile hands
' the content to GetData, which uses the second key to pick one of three readers: a trading-day
' list, a volume average over the latest N rows, or the price row for a date. All three readers go
' through ParseHistoricalPrices, which yields rows newest first, and AddKnownValues relies on that
' order to find the previous row at index + 1.
Imports System.Collections.Generic
Imports System.Globalization

Namespace Galtario.Rtd.Providers
''' <summary>
''' Base of the Yahoo Finance historical price providers; a derived class gives the URL pattern and
''' the refresh interval.
''' </summary>
''' <remarks>
''' </remarks>
Public MustInherit Class YahooFinanceHistoricalBase
  Implements RenlaLix.IDataProvider3

  ''' <summary>
  ''' Daily data is the default. Setting IsIntraday switches AddKnownValues to compare full
  ''' timestamps or times of day, and to emit Time and PrevTime.
  ''' </summary>
  Protected Sub New()
    IsIntraday = False
  End Sub

#Region "Members of the derived providers"

  ' Just to know whether this requires intraday
  Protected Friend Property IsIntraday As Boolean

  ''' <summary>
  ''' The pattern must contain a {0} placeholder, which GetDataUrl fills with the symbol.
  ''' </summary>
  Friend MustOverride Function UrlFormat() As String

  Friend MustOverride Function DefaultRefreshInterval() As Integer

#End Region

#Region "Interface IDataProvider2 Implementation"

  ''' <summary>
  ''' Initializes the data provider
  ''' </summary>
  Public Sub Initialize(ByVal settings As IDictionary(Of String, Object)) Implements RenlaLix.IDataProvider2.Initialize

    ' Nothing to do here
  End Sub

#End Region

#Region "Interface IDataProvider3 Implementation"

  ''' <summary>
  ''' Each row pairs a canonical value name (left) with another spelling of it (right), and
  ''' ProviderHelper.GetSynonyms copies the pairs into the engine's dictionary.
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
    {"AdjClose", "Adj Close"},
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
    {"AdjChangeInPercent", "% AdjChange"}
    }

  Public Sub GetSynonyms(synonyms As IDictionary(Of String, String)) Implements RenlaLix.IDataProvider3.GetSynonyms
    ProviderHelper.GetSynonyms(synonyms, ColumnSynonyms)
  End Sub

  ''' <summary>
  ''' Combines the derived class's refresh interval with the helper's historical-price parameter
  ''' set.
  ''' </summary>
  Public Function GetSettings() As IDictionary(Of String, Object)
    Return ProviderHelper.GetSettings(DefaultRefreshInterval, ProviderHelper.GetHistoricalPricesParameters)
  End Function

  ''' <summary>
  ''' Generate normalized instrument key for the specified input keys
  ''' </summary>
  Public Function GetDataKey(ByVal keys As IList(Of String)) As String Implements RenlaLix.IDataProvider.GetDataKey
    ' Only the symbol in keys(0) shapes the cache name, so every request for one symbol shares a
    ' file; for example, XYZ gives XYZ.json.
    If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
      Return Nothing
    End If
    Return String.Format(CultureInfo.InvariantCulture, "{0}.json", keys(0))
  End Function

  ''' <summary>
  ''' Get url for requesting data from the specified input keys
  ''' </summary>
  Public Function GetDataUrl(ByVal keys As IList(Of String)) As String Implements RenlaLix.IDataProvider.GetDataUrl
    If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
      Return Nothing
    End If
    ' The invariant culture is used, so the symbol is inserted unchanged whatever the machine's
    ' locale.
    Return String.Format(CultureInfo.InvariantCulture, UrlFormat(), keys(0))
  End Function

  ''' <summary>
  ''' Load values from file (should respect the input keys)
  ''' </summary>
  ''' <returns>Return code value: 0 = OK; Other value = error</returns>
  Public Function GetDataFromFile(ByVal keys As IList(Of String), ByVal values As IDictionary(Of String, Object), ByVal fileName As String) As Integer _
    Implements RenlaLix.IDataProvider.GetDataFromFile
    ' GetData is passed as the callback that turns the file's content into values.
    Return ProviderHelper.GetDataFromFile(keys, values, fileName, AddressOf GetData)
  End Function

  ''' <summary>
  ''' Reads the content
  ''' </summary>
  Public Function GetData(keys As IList(Of String), values As IDictionary(Of String, Object), content As String) As Integer
    ' Return codes are -1 for bad keys or nothing usable, -10 for empty content, and 0 for
    ' success.
    If keys Is Nothing OrElse keys.Count = 0 OrElse values Is Nothing Then Return -1
    If String.IsNullOrEmpty(content) Then Return -10
    ' The second key chooses the reader: TradingDay lists dates, and a short number with no colon
    ' (for example 20) asks for aggregates over that many rows. Anything else, such as a date, a
    ' time or no second key, goes to GetHistoricalPrices.
    If keys.Count > 1 AndAlso String.Equals(keys(1), "TradingDay", StringComparison.OrdinalIgnoreCase) Then
      Return GetTradingDates(content, values)
    ElseIf keys.Count = 2 AndAlso keys(1) > "0" AndAlso keys(1).IndexOf(":"c) < 0 AndAlso keys(1).Length < 5 Then
      Return GetAggregates(content, keys, values)
    End If
    Return GetHistoricalPrices(content, keys, values)
  End Function

  Private Function GetHistoricalPrices(text As String, keys As IList(Of String), values As IDictionary(Of String, Object)) As Integer
    Dim dt As DateTime = DateTime.MinValue
    ' A missing, empty or "0" second key leaves dt at MinValue, which selects the newest row; any
    ' other value must parse as a date or time.
    If keys.Count <> 1 AndAlso Not String.IsNullOrEmpty(keys(1)) AndAlso keys(1) <> "0" AndAlso Not ProviderHelper.TryParseKeysDate(keys(1), dt) Then

      Return -1
    End If
    Dim list As New List(Of IDictionary(Of String, Object))()
    ParseHistoricalPrices(text, list)
    If list.Count = 0 Then Return -1

    ' Symbol is set only after rows were parsed, so a failed read leaves values untouched.
    values("Symbol") = keys(0)

    AddKnownValues(values, list, dt)
    Return 0
  End Function

  Private Sub AddKnownValues(values As IDictionary(Of String, Object), list As IList(Of IDictionary(Of String, Object)), dt As DateTime)
    Dim index = -1

    ' MinValue means no date was asked for, so the newest row (index 0) is used.
    If DateTime.Compare(dt, DateTime.MinValue) = 0 Then
      index = 0
      dt = CDate(list(index)("date"))
    Else
      ' A key that held only a time parses onto the MinValue day. For intraday data, only its time
      ' of day is then matched against each row.
      Dim justDateAtStart As Boolean = DateTime.Compare(dt.Date, DateTime.MinValue) = 0 AndAlso IsIntraday
      Dim dateFound As Boolean = False

      If Not IsIntraday Then
        dt = dt.Date
        ' Rows run newest first, so the first row on or before dt is the closest earlier day, and
        ' dateFound records whether it is the same day.
        For j = 0 To list.Count - 1
          If DateTime.Compare(CDate(list(j)("date")).Date, dt) <= 0 Then
            dateFound = DateTime.Compare(CDate(list(j)("date")).Date, dt) = 0
            index = j
            Exit For
          End If
        Next
      Else
        ' Intraday values
        If justDateAtStart Then
          Dim timeOfDay As TimeSpan = dt.TimeOfDay
          For j = 0 To list.Count - 1
            If CDate(list(j)("date")).TimeOfDay <= timeOfDay Then
              dateFound = CDate(list(j)("date")).TimeOfDay = timeOfDay
              index = j
              Exit For
            End If
          Next
        Else
          For j = 0 To list.Count - 1
            If DateTime.Compare(CDate(list(j)("date")), dt) <= 0 Then
              dateFound = DateTime.Compare(CDate(list(j)("date")), dt) = 0
              index = j
              Exit For
            End If
          Next
        End If
      End If


      ' Every row is later than the requested moment, so nothing can be shown and the values are
      ' marked static.
      If index = -1 Then
        values("rtd_StaticValues") = 1
        Return
      End If

      ' With no exact match, the requested date and the nearest earlier row's date (as PrevDate)
      ' are reported, and prices are left empty.
      If Not dateFound Then
        values("Date") = dt
        values("PrevDate") = CDate(list(index)("date"))
        If IsIntraday Then
          values("Time") = dt.TimeOfDay
          values("PrevTime") = CDate(list(index)("date")).TimeOfDay
        End If


        ' For intraday data, a gap after the newest bar (index 0) returns without the static
        ' marker, while a gap between older bars sets it.
        If IsIntraday AndAlso index = 0 Then
          Return
        End If

        values("rtd_StaticValues") = 1
        Return
      End If
    End If

    Dim row As IDictionary(Of String, Object) = list(index)

    values("Date") = row("date")

    If IsIntraday Then
      values("Time") = CDate(row("date")).TimeOfDay
    End If

    values("Open") = row("open")
    values("High") = row("high")
    values("Low") = row("low")
    values("Close") = row("close")
    values("Volume") = row("volume")
    values("AdjClose") = row("adjClose")

    ' The previous row is at index + 1 because rows are newest first, so the oldest row gets no
    ' Prev values or changes.
    If index <> list.Count - 1 Then
      Dim prevRow As IDictionary(Of String, Object) = list(index + 1)

      values("PrevDate") = prevRow("date")

      If IsIntraday Then
        values("PrevTime") = CDate(prevRow("date")).TimeOfDay
      End If

      values("PrevOpen") = prevRow("open")
      values("PrevHigh") = prevRow("high")
      values("PrevLow") = prevRow("low")
      values("PrevClose") = prevRow("close")
      values("PrevVolume") = prevRow("volume")
      values("PrevAdjClose") = prevRow("adjClose")

      Dim prevClose As Double = CType(prevRow("close"), Double)
      ' Change and percent are skipped when the previous close is zero, to avoid dividing by zero.
      ' ChangeInPercent is a fraction: a close of 105 over a previous close of 100 gives 0.05.
      If prevClose <> 0 Then
        Dim close As Double = CType(row("close"), Double)
        values("Change") = close - prevClose
        values("ChangeInPercent") = close / prevClose - 1.0
      End If

      Dim prevAdjClose As Double = CType(prevRow("adjClose"), Double)
      If prevAdjClose <> 0 Then
        Dim adjClose As Double = CType(row("adjClose"), Double)
        values("AdjChange") = adjClose - prevAdjClose
        values("AdjChangeInPercent") = adjClose / prevAdjClose - 1.0
      End If
    End If
  End Sub

  ''' <summary>
  ''' Sums volume over the newest count rows. Date is the oldest row in that window, and Day is the
  ''' number of rows found.
  ''' </summary>
  Private Shared Function GetAggregates(text As String, keys As IList(Of String), values As IDictionary(Of String, Object)) As Integer
    Dim count As Integer = 0
    If Not Integer.TryParse(keys(1), NumberStyles.Integer, CultureInfo.InvariantCulture, count) Then
      Return -1
    End If
    Dim list As New List(Of IDictionary(Of String, Object))()
    ParseHistoricalPrices(text, list)

    Dim numberOfDays = 0
    Dim volume As Long = 0

    ' Row dictionaries use case-insensitive keys, so Volume and Date find the lower-case names set
    ' by ParseHistoricalPrices.
    For Each row As IDictionary(Of String, Object) In list
      volume += CLng(row("Volume"))
      numberOfDays += 1
      If numberOfDays = count Then Exit For
    Next row
    If numberOfDays = 0 Then Return -1

    values("Date") = list(numberOfDays - 1)("Date")
    values("Day") = numberOfDays

    ' A short history, for example 15 rows for a count of 20, reports Date and Day but no
    ' AverageVolume.
    If numberOfDays < count Then
      Return 0
    End If

    values("AverageVolume") = volume / CDbl(numberOfDays)
    Return 0
  End Function

  ''' <summary>
  ''' Numbers the dates 1, 2, 3 and so on from newest to oldest, so key 1 is the latest trading day.
  ''' </summary>
  Private Shared Function GetTradingDates(text As String, values As IDictionary(Of String, Object)) As Integer
    ' Parse json to table and adds history values
    Dim list As New List(Of IDictionary(Of String, Object))()
    ParseHistoricalPrices(text, list)
    Dim i As Integer = 0
    For Each row As IDictionary(Of String, Object) In list
      i += 1
      values(i.ToString("D", CultureInfo.InvariantCulture)) = row("Date")
    Next row
    If values.Count = 0 Then
      Return -1
    End If
    Return 0
  End Function

  Friend Shared Sub ParseHistoricalPrices(content As String, table As List(Of IDictionary(Of String, Object)))
    ' The text is parsed with finance-typed JSON values before the chart fields are read.
    ParseHistoricalPrices(JsonHelper.ParseJson(content, AddressOf JsonHelper.GetJsonFinanceTypedValue), table)
  End Sub

  Friend Shared Sub ParseHistoricalPrices(json As Object, table As List(Of IDictionary(Of String, Object)))
    ' Without timestamps there are no rows, and the table stays empty.
    Dim timestamps As IList(Of Object) = JsonHelper.GetJsonList(json, "chart", "result", 0, "timestamp")
    If timestamps Is Nothing Then Return

    Dim opens As IList(Of Object) = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "open")
    Dim highs As IList(Of Object) = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "high")
    Dim lows As IList(Of Object) = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "low")
    Dim closes As IList(Of Object) = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "close")
    Dim volumes As IList(Of Object) = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "quote", 0, "volume")
    ' The adjusted column is read from the "adjclose" series. When that series is absent, it
    ' repeats the close values.
    Dim adjCloses As IList(Of Object) = JsonHelper.GetJsonList(json, "chart", "result", 0, "indicators", "adjclose", 0, "adjclose")
    If adjCloses Is Nothing Then adjCloses = closes

    If opens IsNot Nothing Then
      ' Timestamps are Unix seconds, and adding the gmtoffset from meta to the epoch shifts every
      ' row; for example, an offset of -18000 moves each time back five hours.
      Dim dt As DateTime = #1/1/1970#
      Dim gmtOffset As Object = JsonHelper.GetJsonObject(json, "chart", "result", 0, "meta", "gmtoffset")
      If gmtOffset IsNot Nothing Then
        dt = dt.AddSeconds(CDbl(gmtOffset))
      End If

      ' Walking backwards makes the table newest first, the order that AddKnownValues,
      ' GetAggregates and GetTradingDates depend on.
      For i = timestamps.Count - 1 To 0 Step -1
        Dim current As DateTime = dt.AddSeconds(CInt(timestamps(i)))
        ' A bar is dropped only when open, high, low and close are all zero or missing, so a bar
        ' with any price is kept.
        If (0).Equals(opens(i)) OrElse opens(i) Is Nothing Then
          If (0).Equals(highs(i)) OrElse highs(i) Is Nothing Then
            If (0).Equals(lows(i)) OrElse lows(i) Is Nothing Then
              If (0).Equals(closes(i)) OrElse closes(i) Is Nothing Then
                Continue For
              End If
            End If
          End If
        End If

        ' Case-insensitive keys let readers use either capitalisation of a column name.
        Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        row.Add("date", current)
        row.Add("open", opens(i))
        row.Add("high", highs(i))
        row.Add("low", lows(i))
        row.Add("close", closes(i))
        row.Add("volume", volumes(i))
        row.Add("adjClose", adjCloses(i))

        table.Add(row)
      Next i
    End If
  End Sub

#End Region

End Class
End Namespace
