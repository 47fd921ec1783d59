' Reads option quotes out of a downloaded JSON option-chain text and fills a values dictionary
' with one contract's prices and its neighbouring strikes. GetDataKey, GetDataUrl and
' GetDataFromFile all decode their keys through OptionHelper.GetOptionParameters. GetDataKey and
' GetDataUrl turn those keys into a file name and a request address. GetDataFromFile finds the
' call or put array, matches the contract by its strike text, then passes that contract's object
' to GetValues and FindNeighborStrikes, or falls back to FindNeighborStrikesByScan. ProviderHelper
' supplies file reading and text-to-number helpers. Each class keeps a shared set of deleted file
' names, so an unusable file is deleted once and, if it is unusable again, reported with
' rtd_StaticValues.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Linq

#End Region ' Imports

#Region "MsnMoneyOptions class"

''' <summary>
''' Every field is Shared, so all instances see the same synonym table and the same deleted-file
''' set.
''' </summary>
Public Class MsnMoneyOptions
    Implements IDataProvider3

    ''' <summary>
    ''' Holds the names of files that GetDataFromFile deleted because the requested call or put
    ''' array was missing, compared case-insensitively. A name stays in the set until a later read
    ''' of that file finds its array.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

#Region "Implement IDataProvider3 interface"

    ''' <summary>
    ''' The settings are ignored because the class keeps no per-instance state.
    ''' </summary>
    Public Sub Initialize(ByVal settings As IDictionary(Of String, Object)) Implements IDataProvider3.Initialize
    End Sub ' Initialize

    ''' <summary>
    ''' Column 0 holds the canonical value name that GetDataFromFile and GetValues write. Column 1
    ''' holds an alternative spelling, and several spellings map to the same canonical name.
    ''' </summary>
    Private Shared ColumnSynonyms As String(,) = _
        {{"OptionCode", "Option Code"}, _
            {"OptionSymbol", "Option Symbol"}, _
            {"ChangeInPercent", "Change in Percent"}, _
            {"ChangeInPercent", "PercentChange"}, _
            {"ChangeInPercent", "Percent Change"}, _
            {"ChangeInPercent", "ChangePercent"}, _
            {"ChangeInPercent", "Change Percent"}, _
            {"ChangeInPercent", "% Change"}, _
            {"PreviousClose", "PrevClose"}, _
            {"PreviousClose", "Prev Close"}, _
            {"PreviousClose", "Previous Close"}, _
            {"ExpDate", "Exp Date"}, _
            {"ExpDate", "Expire Date"}, _
            {"ExpDate", "ExpireDate"}, _
            {"ExpDate", "Exp"}, _
            {"ExpDate", "Expiry"}, _
            {"TimeValue", "Time Value"}, _
            {"OpenInt", "Open Int"}, _
            {"OpenInt", "Open Interest"}, _
            {"OpenInt", "OpenInterest"}}

    ''' <summary>
    ''' Stores each alternative spelling as a key whose value is its canonical name, overwriting any
    ''' existing entry. A null dictionary is ignored.
    ''' </summary>
    Public Sub GetSynonyms(ByVal synonyms As IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms
        If (synonyms IsNot Nothing) Then
            For i As Integer = 0 To ColumnSynonyms.GetLength(0) - 1
                synonyms(ColumnSynonyms(i, 1)) = ColumnSynonyms(i, 0)
            Next
        End If
    End Sub ' GetSynonyms

    ''' <summary>
    ''' The file name depends only on the stripped stock symbol and the expiry, so every strike and
    ''' both option types of one expiry share one file. For example, symbol ABC7 expiring 2014-02-15
    ''' gives "ABC-140215.json". The result is Nothing when the keys are empty or do not parse,
    ''' because the symbol then stays unset.
    ''' </summary>
    Public Function GetDataKey(ByVal keys As IList(Of String)) As String Implements IDataProvider3.GetDataKey
        If ((keys Is Nothing) OrElse _
            (keys.Count = 0)) Then

            Return Nothing
        End If

        Dim optionCode As String = Nothing
        Dim symbol As String = Nothing
        Dim expDate As DateTime = Nothing
        Dim strike As Double = Nothing
        Dim optionType As String = Nothing

        OptionHelper.GetOptionParameters(keys, optionCode, symbol, expDate, strike, optionType)
        If (String.IsNullOrEmpty(symbol)) Then
            Return Nothing
        End If

        Return OptionHelper.GetStockSymbol(symbol) & "-" & expDate.ToString("yyMMdd", CultureInfo.InvariantCulture) & ".json"
    End Function ' GetDataKey

    Public Function GetDataUrl(ByVal keys As IList(Of String)) As String Implements IDataProvider3.GetDataUrl
        If ((keys Is Nothing) OrElse _
            (keys.Count = 0)) Then

            Return Nothing
        End If

        Dim optionCode As String = Nothing
        Dim symbol As String = Nothing
        Dim expDate As DateTime = Nothing
        Dim strike As Double = Nothing
        Dim optionType As String = Nothing

        OptionHelper.GetOptionParameters(keys, optionCode, symbol, expDate, strike, optionType)
        If (String.IsNullOrEmpty(symbol)) Then
            Return Nothing
        End If

        ' Placeholder {0} takes the symbol as parsed, with no trailing 7 or 1 stripped, unlike
        ' GetDataKey. The order {2}/{1}/{3} writes month, day and year without zero padding, so 15
        ' Feb 2014 becomes "2/15/2014".
        Const url As String = "http://www.msn.com/en-us/finance/stocks/optionsajax/{0}/?date={2}/{1}/{3}"
        Return String.Format(CultureInfo.InvariantCulture, url, symbol, expDate.Day, expDate.Month, expDate.Year)
    End Function ' GetDataUrl

    ''' <summary>
    ''' Returns -1 for a missing argument or keys that do not parse. Returns -10 when the file text
    ''' is empty or unreadable, or when the file has just been deleted. Returns 0 in every other
    ''' case.
    ''' </summary>
    Public Function GetDataFromFile(ByVal keys As IList(Of String), ByVal values As IDictionary(Of String, Object), ByVal fileName As String) As Integer Implements IDataProvider3.GetDataFromFile
        If ((keys Is Nothing) OrElse _
            (keys.Count = 0) OrElse _
            (values Is Nothing) OrElse _
            String.IsNullOrEmpty(fileName)) Then

            Return -1
        End If

        Dim optionCode As String = Nothing
        Dim symbol As String = Nothing
        Dim expDate As DateTime = Nothing
        Dim strike As Double = Nothing
        Dim optionType As String = Nothing

        OptionHelper.GetOptionParameters(keys, optionCode, symbol, expDate, strike, optionType)
        If (String.IsNullOrEmpty(symbol)) Then
            Return -1
        End If

        ' GetFileText returns Nothing once its retries fail, which leads to -10 here.
        Dim text As String = ProviderHelper.GetFileText(fileName)
        If (String.IsNullOrEmpty(text)) Then
            Return -10
        End If

        ' The option code is rebuilt in the canonical form even when the keys came as four
        ' separate parts. The identity fields are written before the quote is searched, so they
        ' are present even when no quote is found.
        Dim yahooSymbol As String = OptionHelper.GetYahooOptionCode(symbol, expDate, strike, optionType)
        values("OptionCode") = yahooSymbol
        values("OptionSymbol") = OptionHelper.GetMsnMoneyStockSymbol(symbol)
        ' Uses the same trailing-digit rule as OptionHelper.GetStockSymbol.
        values("Symbol") = If((symbol.EndsWith("7", StringComparison.Ordinal) OrElse _
            symbol.EndsWith("1", StringComparison.Ordinal)), _
            symbol.Substring(0, symbol.Length - 1), _
            symbol)
        values("ExpDate") = expDate
        values("Strike") = strike
        values("Type") = optionType

        Dim section As Integer
        ' GetOptionParameters only ever yields "CALL" or "PUT". The section is the position of the
        ' call array `"C":[` or of the put array `"P":[`.
        Select Case optionType
            Case "CALL"
                section = text.IndexOf("""C"":[", StringComparison.Ordinal)
            Case "PUT"
                section = text.IndexOf("""P"":[", StringComparison.Ordinal)
            Case Else
                section = -1
        End Select
        ' On the first miss the file is deleted, its name is recorded, and -10 is returned. If
        ' File.Delete throws, the name is not recorded, so the next call tries the delete again.
        ' Once the name is recorded, a repeat miss returns 0 and sets rtd_StaticValues instead.
        If (section < 0) Then
            If (Not DeletedDataFiles.Contains(fileName)) Then
                Try
                    File.Delete(fileName)
                    DeletedDataFiles.Add(fileName)
                Catch ex As Exception
                End Try

                Return -10
            End If

            values("rtd_StaticValues") = 1
            Return 0
        End If
        ' A usable file clears its name, so a later unusable version is deleted again.
        DeletedDataFiles.Remove(fileName)

        ' The strike is matched as two-decimal text, so 12.5 searches for `"price":"12.50"`. The
        ' search starts at the section, so a put never matches an earlier call of the same strike.
        Dim priceText As String = """price"":""" & strike.ToString("F2", CultureInfo.InvariantCulture) & """"
        Dim index As Integer = text.IndexOf(priceText, section, StringComparison.Ordinal)
        ' A call's strike lies before the put section, which FindNeighborStrikesByScan assumes too.
        Dim putSection As Integer = text.IndexOf("""P"":[", StringComparison.Ordinal)
        If optionType = "CALL" AndAlso putSection >= 0 AndAlso index > putSection Then index = -1
        ' With no exact match, only neighbour strikes are reported, found by scanning prices as
        ' numbers.
        If (index < 0) Then
            values("rtd_StaticValues") = 1
            FindNeighborStrikesByScan(text, optionType, strike, values)

            Return 0
        End If

        ' Backs up from the price tag to the opening brace of the contract's object, then cuts
        ' through the first closing brace. GetValues therefore assumes a flat object with no
        ' nested braces. FindNeighborStrikes receives the brace position.
        index = text.Substring(0, index).LastIndexOf("{", StringComparison.Ordinal)
        GetValues(text.Substring(index, text.IndexOf("}", index, StringComparison.Ordinal) - index + 1), values)
        FindNeighborStrikes(text, index, values)

        Return 0
    End Function ' GetDataFromFile

    ''' <summary>
    ''' Strike-1 comes from the nearest price tag before this contract's object and is kept only if
    ''' it is lower. Strike+1 comes from the next contract's price tag and is kept only if it is
    ''' higher.
    ''' </summary>
    Private Shared Sub FindNeighborStrikes(ByVal text As String, ByVal optionIndex As Integer, ByVal values As IDictionary(Of String, Object))
        Dim strike As Double = values("Strike")

        ' Save current call/put option strike
        values("Strike-0") = strike
        values("Strike+0") = strike

        ' Search for previous call/put option
        Dim i As Integer = text.Substring(0, optionIndex).LastIndexOf("""price"":", StringComparison.Ordinal)
        If (i > 0) Then
            ' i + 9 skips the 8 characters of `"price":` plus the value's opening quote, and j is
            ' the closing quote. For example, `"price":"10.00"` yields "10.00".
            Dim j As Integer = text.IndexOf(""""c, i + 9)
            Dim d As Double
            If (Double.TryParse(text.Substring(i + 9, j - i - 9), NumberStyles.Number, CultureInfo.InvariantCulture, d)) Then
                If (d < strike) Then
                    ' Save previous call/put option strike
                    values("Strike-1") = d
                End If
            End If
        End If

        ' Search for next call/put option
        i = text.IndexOf("""price"":", optionIndex, StringComparison.Ordinal)
        ' The first search finds this contract's own price tag, and the second finds the next
        ' contract's tag.
        i = text.IndexOf("""price"":", i + 1, StringComparison.Ordinal)
        If (i > 0) Then
            Dim j As Integer = text.IndexOf(""""c, i + 9)
            Dim d As Double
            If (Double.TryParse(text.Substring(i + 9, j - i - 9), NumberStyles.Number, CultureInfo.InvariantCulture, d)) Then
                If (d > strike) Then
                    ' Save next call/put option strike
                    values("Strike+1") = d
                End If
            End If
        End If
    End Sub ' FindNeighborStrikes

    ''' <summary>
    ''' Walks the price tags of one section in order, up to the put array for calls or to the end of
    ''' the text for puts. It remembers the last lower strike and any equal strike, and stops at the
    ''' first higher strike, which assumes ascending strikes. A value of 0 means none was found, so
    ''' a real zero strike cannot be told apart from no strike.
    ''' </summary>
    Private Shared Sub FindNeighborStrikesByScan(ByVal text As String, ByVal optionType As String, ByVal strike As Double, ByVal values As IDictionary(Of String, Object))
        Dim priceTag As String = """price"":"""
        Dim index As Integer
        Dim sectionEnd As Integer
        Select Case optionType
            Case "CALL"
                index = text.IndexOf("""C"":[", StringComparison.Ordinal)
                sectionEnd = text.IndexOf("""P"":[", StringComparison.Ordinal)
            Case "PUT"
                index = text.IndexOf("""P"":[", StringComparison.Ordinal)
                sectionEnd = text.Length - 1
            Case Else
                Return
        End Select

        Dim strikeDown As Double
        Dim strikeUp As Double
        Dim strikeEq As Double

        index = text.IndexOf(priceTag, index, StringComparison.Ordinal)
        ' The sectionEnd bound keeps a call scan out of the put array.
        While (index >= 0) AndAlso (index < sectionEnd)
            index += priceTag.Length
            Dim d As Double
            If (Double.TryParse(text.Substring(index, text.IndexOf(""""c, index) - index), NumberStyles.Number, CultureInfo.InvariantCulture, d)) Then
                If (d < strike) Then
                    strikeDown = d
                ElseIf (d > strike) Then
                    strikeUp = d
                    Exit While
                Else
                    strikeEq = d
                End If
            End If
            ' The next search starts at the current value, after the tag just handled.
            index = text.IndexOf(priceTag, index, StringComparison.Ordinal)
        End While

        If (strikeDown > 0) Then
            ' Save previous call/put option strike
            values("Strike-1") = strikeDown
        End If
        If (strikeUp > 0) Then
            ' Save next call/put option strike
            values("Strike+1") = strikeUp
        End If

        ' An equal strike here means the price text differed from the two-decimal form, for
        ' example "10" rather than "10.00". That strike then fills all three current slots.
        If (strikeEq > 0) Then
            ' Save current call/put option strike
            values("Strike-0") = strikeEq
            values("Strike+0") = strikeEq
            values("Strike~0") = strikeEq
            Return

        End If

        ' With no equal strike, Strike-0 is the lower neighbour and Strike+0 the upper one.
        If (strikeDown > 0) Then
            ' Save current call/put option strike
            values("Strike-0") = strikeDown
        End If
        If (strikeUp > 0) Then
            ' Save current call/put option strike
            values("Strike+0") = strikeUp
        End If

        Dim requestedStrike As Double = values("Strike")
        ' Strike~0 takes the nearer neighbour, and ties go up. Strike 11 between 10 and 12.5 gives
        ' 10; strike 11 between 10 and 12 gives 12. A strike above all others gives the highest.
        If strikeUp = 0 OrElse (strikeDown > 0 AndAlso requestedStrike - strikeDown < strikeUp - requestedStrike) Then
            values("Strike~0") = strikeDown
        Else
            values("Strike~0") = strikeUp
        End If
    End Sub ' FindNeighborStrikesByScan

    Private Shared Function GetOptionCodeBase(ByVal optionCode As String) As String
        If (String.IsNullOrEmpty(optionCode)) Then
            Return Nothing
        End If

        Dim i As Integer = optionCode.IndexOfAny(New Char() {"1"c, "2"c})
        If (i < 0) Then
            Return Nothing
        End If
        i = optionCode.IndexOfAny(New Char() {"C"c, "P"c}, i)
        If (i < 7) Then
            Return Nothing
        End If

        Return optionCode.Substring(0, i + 1).ToUpperInvariant()
    End Function ' GetOptionCodeBase

    Private Shared Function GetOptionStrike(ByVal value As String) As Double
        Dim strike As Double
        If (Not Double.TryParse(value, strike)) Then
            Return Nothing
        End If

        If (value.IndexOf("."c) < 0) Then
            Select Case value.Length
                Case 8
                    strike = strike / 1000
                Case 7
                    strike = strike / 100

                Case 6
                    strike = strike / 10
            End Select
        End If

        Return strike
    End Function ' GetOptionStrike

    ''' <summary>
    ''' Parses a flat object of the form {"name":"value",...} in which every value is quoted. For
    ''' example, with {"last":"1.25","bid":"1.20"}, i starts at 1 and j is the first colon, so name
    ''' is "last" with its quotes. The value runs from j + 2 to the next quote, and i jumps past the
    ''' closing quote and comma to the next name. Names not listed in the Select are ignored.
    ''' </summary>
    Private Shared Sub GetValues(ByVal text As String, ByVal values As IDictionary(Of String, Object))
        Dim lastPrice As Object = Nothing
        Dim bidPrice As Object = Nothing
        Dim askPrice As Object = Nothing
        Dim netChange As Object = Nothing

        Dim i As Integer = 1
        Dim j As Integer = text.IndexOf(":"c)
        While (j >= 0)
            ' A missing closing quote ends parsing, keeping the values already read.
            Dim k As Integer = text.IndexOf(""""c, j + 2)
            If (k < 0) Then
                Exit While
            End If

            Dim name As String = text.Substring(i, j - i)
            Dim value As String = text.Substring(j + 2, k - j - 2)
            Select Case name
                Case """last"""
                    lastPrice = ProviderHelper.GetDouble(value)
                    values("Last") = lastPrice
                Case """change"""
                    netChange = ProviderHelper.GetDouble(value)
                    values("Change") = netChange
                Case """bid"""
                    bidPrice = ProviderHelper.GetDouble(value)
                    values("Bid") = bidPrice
                Case """ask"""
                    askPrice = ProviderHelper.GetDouble(value)
                    values("Ask") = askPrice
                Case """timeValue"""
                    values("TimeValue") = ProviderHelper.GetDouble(value)
                Case """openInterest"""
                    values("OpenInt") = ProviderHelper.GetDouble(value.Replace(",", ""))
                Case """vol"""
                    values("Volume") = ProviderHelper.GetDouble(value.Replace(",", ""))
            End Select

            i = k + 2
            j = text.IndexOf(":"c, i)
        End While

        Dim d As Double
        ' GetDouble can return Nothing or the raw string, so only Double results are combined. For
        ' example, bid 1.20 and ask 1.30 give a Mark of 1.25.
        If ((bidPrice IsNot Nothing) AndAlso _
            TypeOf bidPrice Is Double AndAlso _
            (askPrice IsNot Nothing) AndAlso _
            TypeOf askPrice Is Double) Then

            d = (CType(bidPrice, Double) + CType(askPrice, Double)) / 2
            values("Mark") = d
        End If

        If ((lastPrice IsNot Nothing) AndAlso _
            TypeOf lastPrice Is Double AndAlso _
            (netChange IsNot Nothing) AndAlso _
            TypeOf netChange Is Double) Then

            ' Last 1.50 with change 0.25 gives a PreviousClose of 1.25 and a ChangeInPercent of
            ' 0.2, stored as a fraction. A zero previous close is skipped to avoid dividing by
            ' zero.
            d = CType(lastPrice, Double) - CType(netChange, Double)
            If (d <> 0) Then
                values("PreviousClose") = d
                values("ChangeInPercent") = CType(netChange, Double) / d
            End If
        End If
    End Sub ' GetValues

#End Region ' Implement IDataProvider3 interface

End Class ' MsnMoneyOptions

#End Region ' MsnMoneyOptions class

#Region "ProviderHelper class"

Friend Class ProviderHelper

    ''' <summary>
    ''' This set is separate from MsnMoneyOptions.DeletedDataFiles and applies the same delete-once
    ''' rule to CheckFileValues.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Returns -10 when the values are empty for the first time, after trying to delete the file.
    ''' Returns 0, with rtd_StaticValues set, when they are empty again after a recorded delete.
    ''' Returns 1 when values exist, which also clears the file's name.
    ''' </summary>
    Friend Shared Function CheckFileValues(ByVal fileName As String, ByVal values As IDictionary(Of String, Object)) As Integer
        If (values.Count = 0) Then
            If (Not DeletedDataFiles.Contains(fileName)) Then

                Try
                    File.Delete(fileName)
                    DeletedDataFiles.Add(fileName)
                Catch ex As Exception
                End Try

                Return -10
            Else
                values("rtd_StaticValues") = 1
                Return 0
            End If
        End If

        DeletedDataFiles.Remove(fileName)
        Return 1
    End Function ' CheckFileValues

    ''' <summary>
    ''' Makes up to three attempts. Only IOExceptions other than the types caught above wait 100 ms
    ''' before the next try; the others are swallowed and retried at once. Returns Nothing for an
    ''' empty name or after the third failure.
    ''' </summary>
    Friend Shared Function GetFileText(ByVal fileName As String) As String
        If (String.IsNullOrEmpty(fileName)) Then
            Return Nothing
        End If

        For i As Integer = 0 To 2
            Try
                Return File.ReadAllText(fileName)
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            Catch ex As NotSupportedException
            Catch ex As UnauthorizedAccessException
            Catch ex As System.Security.SecurityException
            Catch ex As IOException
                ' The file is being accessed by another thread/process
                System.Threading.Thread.Sleep(100)
            End Try
        Next

        Return Nothing
    End Function ' GetFileText

    ''' <summary>
    ''' Copies each value from its column-0 key to its column-1 key, which is the reverse of the
    ''' mapping GetSynonyms produces. Keys that are absent are skipped.
    ''' </summary>
    Friend Shared Sub AddSynonyms(ByVal values As IDictionary(Of String, Object), ByVal synonyms As String(,))
        For i As Integer = 0 To synonyms.GetLength(0) - 1
            If (values.ContainsKey(synonyms(i, 0))) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next
    End Sub ' AddSynonyms

    ''' <summary>
    ''' For each listed field holding a number or a numeric string, adds the copies "name$" and
    ''' "name $". For example, Volume "1.2M" gives 1200000. Names containing a space get only "name
    ''' $".
    ''' </summary>
    Friend Shared Sub AddNumberValues(ByVal values As IDictionary(Of String, Object), ByVal fields As IList(Of String))
        For Each name As String In fields
            Dim value As Object = Nothing
            If (values.TryGetValue(name, value) AndAlso _
                (value IsNot Nothing)) Then

                If (TypeOf value Is String) Then
                    Dim d As Double
                    If (TryParseNumber(value, d)) Then
                        If (name.IndexOf(" "c) < 0) Then
                            values(name & "$") = d
                        End If

                        values(name & " $") = d
                    End If
                ElseIf (TypeOf value Is Double) OrElse _
                    (TypeOf value Is Integer) Then

                    If (name.IndexOf(" "c) < 0) Then
                        values(name & "$") = value
                    End If

                    values(name & " $") = value
                End If
            End If
        Next
    End Sub ' AddNumberValues

    Friend Shared Sub AddNumberValues(ByVal values As IDictionary(Of String, Object))
        ' Iterates over a snapshot because the loop adds entries, and changing a dictionary while
        ' enumerating it throws.
        Dim items As KeyValuePair(Of String, Object)() = values.ToArray()
        For Each item As KeyValuePair(Of String, Object) In items
            If (TypeOf item.Value Is String) Then
                Dim d As Double
                If (TryParseNumber(item.Value, d)) Then
                    values(item.Key & "$") = d
                    values(item.Key & " $") = d
                End If
            ElseIf (TypeOf item.Value Is Double) OrElse _
                (TypeOf item.Value Is Integer) Then

                values(item.Key & "$") = item.Value
                values(item.Key & " $") = item.Value
            End If
        Next
    End Sub ' AddNumberValues

    ''' <summary>
    ''' "Open Int" also becomes "OpenInt" unless that key already exists. A key whose first space is
    ''' at index 0 is skipped.
    ''' </summary>
    Friend Shared Sub AddNameWithoutSpaces(ByVal values As IDictionary(Of String, Object))
        Dim items As KeyValuePair(Of String, Object)() = values.ToArray()
        For Each item As KeyValuePair(Of String, Object) In items
            If (item.Key.IndexOf(" "c) > 0) Then
                Dim key As String = item.Key.Replace(" ", "")
                If (Not values.ContainsKey(key)) Then
                    values(key) = item.Value
                End If
            End If
        Next
    End Sub ' AddNameWithoutSpaces

    Friend Shared Sub RemoveFields(ByVal values As IDictionary(Of String, Object), ByVal fields As IList(Of String))
        For Each name As String In fields
            values.Remove(name)
        Next
    End Sub ' RemoveFields

    ''' <summary>
    ''' Returns the parsed Double, or the input unchanged when it is null, empty or not numeric.
    ''' </summary>
    Friend Shared Function GetNumberValue(ByVal value As String) As Object
        If (String.IsNullOrEmpty(value)) Then
            Return value
        End If

        Dim v As Double
        If (TryParseNumber(value, v)) Then
            Return v
        End If

        Return value
    End Function ' GetNumberValue

    ''' <summary>
    ''' Applies at most one case-sensitive suffix: B, M, K, T or %. For example, "2.5B" gives
    ''' 2500000000, "12%" gives 0.12, and "1,200K" gives 1200000, since thousands separators are
    ''' allowed.
    ''' </summary>
    Friend Shared Function TryParseNumber(ByVal value As String, ByRef v As Double) As Boolean
        Dim multiplier As Double = 1
        If (value.EndsWith("B", StringComparison.Ordinal)) Then
            multiplier = 1000000000
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("M", StringComparison.Ordinal)) Then
            multiplier = 1000000
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("K", StringComparison.Ordinal)) Then
            multiplier = 1000
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("T", StringComparison.Ordinal)) Then
            multiplier = 1000000000000
            value = value.Remove(value.Length - 1)
        ElseIf (value.EndsWith("%", StringComparison.Ordinal)) Then
            multiplier = 0.01
            value = value.Remove(value.Length - 1)
        End If

        If (Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v)) Then
            v = v * multiplier
            Return True
        End If

        Return False
    End Function ' TryParseNumber

    ''' <summary>
    ''' "N/A", "NaN", "-" and empty give Nothing. After a plain parse fails, a % is stripped and the
    ''' number divided by 100, so "12.5%" gives 0.125. Otherwise the raw string comes back, so
    ''' callers must check the type.
    ''' </summary>
    Friend Shared Function GetDouble(ByVal value As String) As Object
        Dim d As Double = 0
        If (String.IsNullOrEmpty(value) OrElse _
            String.Equals(value, "N/A", StringComparison.Ordinal) OrElse _
            String.Equals(value, "NaN", StringComparison.Ordinal) OrElse _
            String.Equals(value, "-", StringComparison.Ordinal)) Then

            Return Nothing
        End If

        If (Double.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, d)) Then
            Return d
        End If

        If (Double.TryParse(value.Replace("%", ""), NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, d)) Then
            Return d / 100
        Else
            Return value
        End If
    End Function ' GetDouble

    ''' <summary>
    ''' Always divides by 100, so "5" and "5%" both give 0.05.
    ''' </summary>
    Friend Shared Function GetPercent(ByVal value As String) As Object
        Dim d As Double = 0
        If (String.IsNullOrEmpty(value) OrElse _
            String.Equals(value, "N/A", StringComparison.Ordinal) OrElse _
            String.Equals(value, "NaN", StringComparison.Ordinal) OrElse _
            String.Equals(value, "-", StringComparison.Ordinal)) Then

            Return Nothing
        End If

        If (Double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, d)) Then
            Return d / 100
        End If

        Return value
    End Function ' GetPercent

    ''' <summary>
    ''' Tries Int32 first and then Int64, so "3,000,000,000" comes back as a Long. Decimals fail
    ''' both parses and return the string.
    ''' </summary>
    Friend Shared Function GetInteger(ByVal value As String) As Object
        Dim i As Integer = 0
        Dim l As Long = 0
        If (String.IsNullOrEmpty(value) OrElse _
            String.Equals(value, "N/A", StringComparison.Ordinal) OrElse _
            String.Equals(value, "NaN", StringComparison.Ordinal) OrElse _
            String.Equals(value, "-", StringComparison.Ordinal)) Then

            Return Nothing
        End If

        If (Int32.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite _
            Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, i)) Then

            Return i
        End If

        If (Int64.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite _
            Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, l)) Then

            Return l
        End If

        Return value
    End Function ' GetInteger

End Class ' ProviderHelper

#End Region ' ProviderHelper class
