''' <summary>
''' The Visual Basic plug-ins: each job through RtdServer on response files in the data cache, then
''' the parser rules that the jobs rest on.
''' </summary>
Public Class VbPlugInTests
    ''' <summary>
    ''' Case-insensitive keys; the option test at the plain dictionary checks a parser that gets a
    ''' dictionary without this comparer.
    ''' </summary>
    Private Shared Function NewValues() As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Two quote rows, newest first. The newer row's Close and Adj_Close take lastClose, and the
    ''' older row closes at 100.0. Volumes are 2000 and 1000. Invariant culture keeps a decimal
    ''' point whatever the machine's culture.
    ''' </summary>
    Private Shared Function HistoricalXml(symbol As String, lastClose As Double) As String
        Return "<?xml version=""1.0"" encoding=""UTF-8""?><query><results>" &
            "<quote Symbol=""" & symbol & """><Date>2026-12-14</Date><Open>101.0</Open><High>106.0</High><Low>100.0</Low><Close>" & lastClose.ToString(Globalization.CultureInfo.InvariantCulture) & "</Close><Volume>2000</Volume><Adj_Close>" & lastClose.ToString(Globalization.CultureInfo.InvariantCulture) & "</Adj_Close></quote>" &
            "<quote Symbol=""" & symbol & """><Date>2026-12-11</Date><Open>99.0</Open><High>101.0</High><Low>98.0</Low><Close>100.0</Close><Volume>1000</Volume><Adj_Close>100.0</Adj_Close></quote>" &
            "</results></query>"
    End Function

    ''' <summary>
    ''' Parallel arrays indexed by the two timestamps, oldest first. The last close takes lastClose
    ''' with one decimal, while adjclose (90, 95) and unadjclose are separate series.
    ''' </summary>
    Private Shared Function ChartJson(lastClose As Double) As String
        Return "{""chart"":{""result"":[{""meta"":{""gmtoffset"":0},""timestamp"":[1796947200,1797206400]," &
            """indicators"":{""quote"":[{""open"":[99.0,101.0],""high"":[101.0,106.0],""low"":[98.0,100.0],""close"":[100.0," & lastClose.ToString("0.0", Globalization.CultureInfo.InvariantCulture) & "],""volume"":[1000,2000]}],""adjclose"":[{""adjclose"":[90.0,95.0]}]," &
            """unadjclose"":[{""unadjclose"":[100.0,105.0]}]}}],""error"":null}}"
    End Function

    ''' <summary>
    ''' Two quarterly balance sheets, newest first. The older one has cash given as "-". One annual
    ''' statement holds total assets of 20,000,000.
    ''' </summary>
    Private Shared Function StatementJson(totalAssets As Integer) As String
        Return "{""quoteSummary"":{""result"":[{""balanceSheetHistoryQuarterly"":{""balanceSheetStatements"":[" &
            "{""endDate"":{""raw"":1727654400,""fmt"":""2024-09-30""},""totalAssets"":{""raw"":" & totalAssets & ",""fmt"":""5.25M""},""cash"":{""raw"":1000000,""fmt"":""1M""}}," &
            "{""endDate"":{""raw"":1719705600,""fmt"":""2024-06-30""},""totalAssets"":{""raw"":5000000,""fmt"":""5M""},""cash"":""-""}]}," &
            """balanceSheetHistory"":{""balanceSheetStatements"":[{""endDate"":{""raw"":1704067200},""totalAssets"":{""raw"":20000000}}]}}],""error"":null}}"
    End Function

    ''' <summary>
    ''' Two calls at strikes 10.00 and 12.50 and one put at 10.00, all numbers given as strings. The
    ''' first call's open interest carries a thousands separator.
    ''' </summary>
    Private Shared Function OptionJson(callLast As String) As String
        Return "{""C"":[{""price"":""10.00"",""last"":""" & callLast & """,""change"":""0.25"",""bid"":""1.20"",""ask"":""1.30"",""openInterest"":""1,000"",""vol"":""50""}," &
            "{""price"":""12.50"",""last"":""0.50"",""change"":""0.10"",""bid"":""0.45"",""ask"":""0.55"",""openInterest"":""200"",""vol"":""5""}]," &
            """P"":[{""price"":""10.00"",""last"":""0.80"",""change"":""-0.20"",""bid"":""0.75"",""ask"":""0.85"",""openInterest"":""300"",""vol"":""7""}]}"
    End Function

    ''' <summary>
    ''' The earnings date's raw value counts seconds from the Unix epoch. Only gross and operating
    ''' margins are given under financialData, and only one earnings date appears.
    ''' </summary>
    Private Shared Function KeyStatisticsJson(beta As String) As String
        Return "{""quoteSummary"":{""result"":[{""defaultKeyStatistics"":{""beta"":{""raw"":" & beta & ",""fmt"":""1.10""},""forwardPE"":{""raw"":25.5,""fmt"":""25.50""}}," &
            """financialData"":{""currentRatio"":{""raw"":1.8,""fmt"":""1.80""},""grossMargins"":{""raw"":0.7},""operatingMargins"":{""raw"":0.4}},""calendarEvents"":{""earnings"":{""earningsDate"":[{""raw"":86400,""fmt"":""1970-01-02""}]}}}],""error"":null}}"
    End Function

    <Fact>
    Public Sub HistoricalDataServesTwoSymbols()
        ' Cache files are named table.key.extension and are written before the host starts, so the
        ' server reads them in place of a download.
        RtdHost.WriteCache("YahooFinanceHistoricalData.MSFT.xml", HistoricalXml("MSFT", 105.0))
        RtdHost.WriteCache("YahooFinanceHistoricalData.IBM.xml", HistoricalXml("IBM", 110.0))
        Using host As New RtdHost
            host.Expect("YahooFinanceHistoricalData,MSFT,2026-12-14,Close", 105.0)
            host.Expect("YahooFinanceHistoricalData,IBM,2026-12-14,Close", 110.0)
            ' Prev Close is the older row's close, 100.0, reached through a column name that
            ' contains a space.
            host.Expect("YahooFinanceHistoricalData,IBM,2026-12-14,Prev Close", 100.0)
        End Using
    End Sub

    <Fact>
    Public Sub HistoricalDataRules()
        Dim provider As New YahooFinanceHistoricalData
        Dim text As String = HistoricalXml("MSFT", 105.0)
        Dim values = NewValues()
        ' The keys are the symbol and a date. Change is 105 - 100 = 5, ChangeInPercent is 5 / 100
        ' = 0.05, and PrevDate is the older row's date.
        Assert.Equal(0, RtdHost.Parse(provider, text, values, "MSFT", "2026-12-14"))
        Assert.Equal(105.0, values("Close"))
        Assert.Equal(New Date(2026, 12, 11), values("PrevDate"))
        Assert.Equal(5.0, values("Change"))
        Assert.Equal(0.05, CDbl(values("ChangeInPercent")), 10)

        ' No date reads the newest row.
        values = NewValues()
        Assert.Equal(0, RtdHost.Parse(provider, text, values, "MSFT"))
        Assert.Equal(New Date(2026, 12, 14), values("Date"))

        ' A short number counts trading days for the volume average.
        values = NewValues()
        ' A short number instead of a date counts trading days back from the newest: with 2,
        ' AverageVolume is (2000 + 1000) / 2 = 1500.
        Assert.Equal(0, RtdHost.Parse(provider, text, values, "MSFT", "2"))
        Assert.Equal(1500.0, values("AverageVolume"))
        Assert.Equal(2, values("Day"))

        ' A day inside the file without trading is static.
        values = NewValues()
        ' The requested day lies between the two rows, and the file marks it static with
        ' rtd_StaticValues = 1.
        Assert.Equal(0, RtdHost.Parse(provider, text, values, "MSFT", "2026-12-12"))
        Assert.Equal(1, values("rtd_StaticValues"))

        ' Empty text is a failed read, code -10.
        Assert.Equal(-10, RtdHost.Parse(provider, "", NewValues(), "MSFT", "2026-12-14"))
    End Sub

    <Fact>
    Public Sub HistoricalDaysServesTwoSymbols()
        RtdHost.WriteCache("YahooFinanceHistoricalDays.MSFT.json", ChartJson(105.0))
        RtdHost.WriteCache("YahooFinanceHistoricalDays.IBM.json", ChartJson(110.0))
        Using host As New RtdHost
            host.Expect("YahooFinanceHistoricalDays,MSFT,Close", 105.0)
            host.Expect("YahooFinanceHistoricalDays,IBM,2026-12-14,Close", 110.0)
            host.Expect("YahooFinanceHistoricalDays,IBM,Prev Close", 100.0)
        End Using
    End Sub

    <Fact>
    Public Sub HistoricalDaysRules()
        Dim provider As New YahooFinanceHistoricalDays
        Dim values = NewValues()
        ' The TradingDay key numbers the trading days from the newest, so "1" is the later row and
        ' "2" the earlier one.
        Assert.Equal(0, RtdHost.Parse(provider, ChartJson(105.0), values, "MSFT", "TradingDay"))
        Assert.Equal(New Date(2026, 12, 14), values("1"))
        Assert.Equal(New Date(2026, 12, 11), values("2"))

        values = NewValues()
        ' "2" averages the last two volumes to 1500, and Date is the second-newest day.
        Assert.Equal(0, RtdHost.Parse(provider, ChartJson(105.0), values, "MSFT", "2"))
        Assert.Equal(1500.0, values("AverageVolume"))
        Assert.Equal(New Date(2026, 12, 11), values("Date"))

        ' A day before every row is static; a missing day reports the day before it.
        values = NewValues()
        Assert.Equal(0, RtdHost.Parse(provider, ChartJson(105.0), values, "MSFT", "2026-12-01"))
        Assert.Equal(1, values("rtd_StaticValues"))
        values = NewValues()
        Assert.Equal(0, RtdHost.Parse(provider, ChartJson(105.0), values, "MSFT", "2026-12-12"))
        Assert.Equal(New Date(2026, 12, 11), values("PrevDate"))

        ' The adjusted close comes from its own series.
        values = NewValues()
        ' With no date the newest row is read, and AdjClose comes from the adjclose series (95.0),
        ' not from Close (105.0).
        Assert.Equal(0, RtdHost.Parse(provider, ChartJson(105.0), values, "MSFT"))
        Assert.Equal(95.0, values("AdjClose"))

        ' A number past the serial dates is no date; empty lists hold no rows.
        Assert.Equal(-10, RtdHost.Parse(provider, ChartJson(105.0), NewValues(), "MSFT", "17972064000"))
        ' Empty arrays are not an error in the JSON itself, but with no rows there is nothing to
        ' read, so the result is -10.
        Assert.Equal(-10, RtdHost.Parse(provider, "{""chart"":{""result"":[{""timestamp"":[],""indicators"":{""quote"":[{""open"":[],""high"":[],""low"":[],""close"":[],""volume"":[]}]}}]}}", NewValues(), "MSFT"))

        Assert.Equal(-10, RtdHost.Parse(provider, "", NewValues(), "MSFT"))
    End Sub

    <Fact>
    Public Sub FinancialsServesTwoSymbols()
        RtdHost.WriteCache("YahooFinanceFinancials.MSFT.json", StatementJson(5250000))
        RtdHost.WriteCache("YahooFinanceFinancials.IBM.json", StatementJson(7000000))
        Using host As New RtdHost
            ' "Total Assets" and "totalAssets" name the same field. The raw values are reported in
            ' thousands: 5,250,000 gives 5250.0.
            host.Expect("YahooFinanceFinancials,MSFT,BS,1,Total Assets", 5250.0)
            host.Expect("YahooFinanceFinancials,IBM,BS,1,totalAssets", 7000.0)
        End Using
    End Sub

    <Fact>
    Public Sub FinancialsStatementColumns()
        Dim provider As New YahooFinanceFinancials
        Dim values = NewValues()
        ' The keys are the symbol, the statement ("bs" matches regardless of case) and a period,
        ' where 2 is the second quarterly statement: 5,000,000 gives 5000.0. Cash given as "-"
        ' reads as 0, an absent field such as inventory also gives 0, and endDate becomes a Date.
        Assert.Equal(0, RtdHost.Parse(provider, StatementJson(5250000), values, "MSFT", "bs", "2"))
        Assert.Equal(5000.0, values("totalAssets"))
        Assert.Equal(0, values("cash"))
        Assert.Equal(0, values("inventory"))
        Assert.Equal(New Date(2024, 6, 30), values("endDate"))

        values = NewValues()
        ' BalanceSheetAnnual selects the annual list, whose single statement gives 20,000,000 as
        ' 20000.0.
        Assert.Equal(0, RtdHost.Parse(provider, StatementJson(5250000), values, "MSFT", "BalanceSheetAnnual"))
        Assert.Equal(20000.0, values("totalAssets"))

        values = NewValues()
        ' Period 7 is past the two statements, so the result is -1 and the row is marked static.
        ' An unknown statement name is also -1.
        Assert.Equal(-1, RtdHost.Parse(provider, StatementJson(5250000), values, "MSFT", "BS", "7"))
        Assert.Equal(1, values("rtd_StaticValues"))
        Assert.Equal(-1, RtdHost.Parse(provider, StatementJson(5250000), NewValues(), "MSFT", "XX"))

        ' A statement that is not in the file is a short read: the file goes, for a new download.
        Assert.Equal(-10, RtdHost.Parse(provider, StatementJson(5250000), NewValues(), "MSFT", "CF", "1"))

        ' A page cut inside a tag is read up to the cut.
        values = NewValues()
        ' On a page, the second number column belongs to period 2, so 900 is read and is not
        ' scaled.
        Assert.Equal(-10, RtdHost.Parse(provider, "<table><tr><td>Total Assets</td><td>1,000</td><td>900</td></tr><tr", values, "MSFT", "BS", "2"))
        Assert.Equal(900, values("Total Assets"))
    End Sub

    <Fact>
    Public Sub IndustryServesTwoSymbols()
        ' IBM's industry contains a comma, and the topic string that is split on commas must still
        ' return it whole.
        RtdHost.WriteCache("YahooFinanceIndustry.MSFT.json", "{""quoteSummary"":{""result"":[{""assetProfile"":{""sector"":""Technology"",""industry"":""Software"",""fullTimeEmployees"":1}}]}}")
        RtdHost.WriteCache("YahooFinanceIndustry.IBM.json", "{""quoteSummary"":{""result"":[{""assetProfile"":{""sector"":""Technology"",""industry"":""IT Services, Consulting""}}]}}")
        Using host As New RtdHost
            host.Expect("YahooFinanceIndustry,MSFT,Industry", "Software")
            host.Expect("YahooFinanceIndustry,IBM,Industry", "IT Services, Consulting")
            host.Expect("YahooFinanceIndustry,IBM,Sector", "Technology")
        End Using
    End Sub

    <Fact>
    Public Sub IndustryPageAndMissingValues()
        Dim provider As New YahooFinanceIndustry
        Dim values = NewValues()
        ' On a page, each value is the link text after its "Sector:" or "Industry:" label, with
        ' &amp; decoded.
        Assert.Equal(0, RtdHost.Parse(provider, "<p><span>Sector:</span> <a href=""/s"">Industrials</a></p><p><span>Industry:</span> <a href=""/i"">Farm &amp; Machinery</a></p>", values, "DE"))
        Assert.Equal("Farm & Machinery", values("Industry"))
        values = NewValues()
        ' A page without a profile still returns 0, is marked static and adds no Sector value.
        ' Empty text is -10.
        Assert.Equal(0, RtdHost.Parse(provider, "<html>no profile</html>", values, "DE"))
        Assert.Equal(1, values("rtd_StaticValues"))
        Assert.False(values.ContainsKey("Sector"))
        Assert.Equal(-10, RtdHost.Parse(provider, "", NewValues(), "DE"))
    End Sub

    <Fact>
    Public Sub MsnMoneyOptionsServesTwoSymbols()
        ' An option cache file is named after the symbol and the expiry in yyMMdd form; "2.25E0"
        ' checks that exponent notation is accepted.
        RtdHost.WriteCache("MsnMoneyOptions.MSFT-261218.json", OptionJson("1.25"))
        RtdHost.WriteCache("MsnMoneyOptions.IBM-261218.json", OptionJson("2.25E0"))
        Using host As New RtdHost
            ' In an option code, the symbol is followed by the expiry as yyMMdd, C or P, and the
            ' strike times 1000 in eight digits, so 00010000 is strike 10.0.
            host.Expect("MsnMoneyOptions,MSFT261218C00010000,Last", 1.25)
            ' The five-key form gives the symbol, expiry, strike, type and column. Open Interest
            ' 300 comes from the put list.
            host.Expect("MsnMoneyOptions,IBM,2026-12-18,10,C,Last", 2.25)
            host.Expect("MsnMoneyOptions,IBM,2026-12-18,10,P,Open Interest", 300.0)
        End Using
    End Sub

    <Fact>
    Public Sub MsnMoneyOptionCodesAndStrikes()
        Dim provider As New MsnMoneyOptions
        Dim values = NewValues()
        ' A single code key yields the expiry, strike 10 and type CALL. PreviousClose is last
        ' minus change, 1.25 - 0.25 = 1.0, and Strike+1 is the next higher call strike, 12.5.
        Assert.Equal(0, RtdHost.Parse(provider, OptionJson("1.25"), values, "MSFT261218C00010000"))
        Assert.Equal(New Date(2026, 12, 18), values("ExpDate"))
        Assert.Equal(10.0, values("Strike"))
        Assert.Equal("CALL", values("Type"))
        Assert.Equal(1.25, CDbl(values("Mark")), 10)
        Assert.Equal(1.0, CDbl(values("PreviousClose")), 10)
        Assert.Equal(12.5, values("Strike+1"))

        ' A values dictionary of the plain kind; a neighbour's strike keeps both its decimals.
        Dim plain As New Dictionary(Of String, Object)
        ' The neighbour's strike of 12.25 comes back exactly, and the parser also works with a
        ' dictionary whose keys are case-sensitive.
        Assert.Equal(0, RtdHost.Parse(provider, OptionJson("1.25").Replace("12.50", "12.25"), plain, "MSFT261218C00010000"))
        Assert.Equal(12.25, plain("Strike+1"))

        ' The four-key form takes a spreadsheet date serial and a spelled-out type.
        values = NewValues()
        ' The expiry comes as an OLE Automation date serial and the type as "put"; the rebuilt
        ' code carries P and 00012500 for strike 12.5.
        Assert.Equal(0, RtdHost.Parse(provider, OptionJson("1.25"), values, "MSFT", New Date(2026, 12, 18).ToOADate.ToString(Globalization.CultureInfo.InvariantCulture), "12.5", "put"))
        Assert.Equal("MSFT261218P00012500", values("OptionCode"))

        ' A strike between two others reports its neighbours and the nearer one, though a put has it.
        values = NewValues()
        ' The put strike becomes 11 while the calls stay at 10 and 12.5, so a call at 11 is not
        ' listed. The neighbours are 10 and 12.5, and the nearer one is 10, one away against 1.5.
        ' The row is marked static.
        Assert.Equal(0, RtdHost.Parse(provider, OptionJson("1.25").Replace("""P"":[{""price"":""10.00""", """P"":[{""price"":""11.00"""), values, "MSFT", "261218", "11", "C"))
        Assert.Equal(10.0, values("Strike-1"))
        Assert.Equal(12.5, values("Strike+1"))
        Assert.Equal(10.0, values("Strike~0"))
        Assert.Equal(1, values("rtd_StaticValues"))

        ' A strike above all others has the highest as the nearest.
        values = NewValues()
        ' Strike 15 lies above every call, so the highest strike, 12.5, is the nearest.
        Assert.Equal(0, RtdHost.Parse(provider, OptionJson("1.25"), values, "MSFT", "261218", "15", "C"))
        Assert.Equal(12.5, values("Strike~0"))

        ' An unknown option type gives -1, and JSON with neither call nor put lists gives -10.
        Assert.Equal(-1, RtdHost.Parse(provider, OptionJson("1.25"), NewValues(), "MSFT", "261218", "10", "X"))
        Assert.Equal(-10, RtdHost.Parse(provider, "{""error"":""none""}", NewValues(), "MSFT261218C00010000"))
    End Sub

    <Fact>
    Public Sub KeyStatisticsServesTwoSymbols()
        RtdHost.WriteCache("YahooFinanceKeyStatistics.MSFT.json", KeyStatisticsJson("1.1"))
        RtdHost.WriteCache("YahooFinanceKeyStatistics.IBM.json", KeyStatisticsJson("0.7"))
        Using host As New RtdHost
            host.Expect("YahooFinanceKeyStatistics,MSFT,Beta", 1.1)
            host.Expect("YahooFinanceKeyStatistics,IBM,Beta", 0.7)
            host.Expect("YahooFinanceKeyStatistics,IBM,ForwardPE", 25.5)
        End Using
    End Sub

    <Fact>
    Public Sub KeyStatisticsDerivedAndStaticValues()
        Dim provider As New YahooFinanceKeyStatistics
        Dim values = NewValues()
        Assert.Equal(0, RtdHost.Parse(provider, KeyStatisticsJson("1.1"), values, "MSFT"))
        ' A raw earnings date becomes a Date; the second earnings date, which is absent, reads 0.
        ' Operating Margin comes from the raw 0.4.
        Assert.Equal(New Date(1970, 1, 2), values("Earnings Date1"))
        Assert.Equal(0, values("Earnings Date2"))
        Assert.Equal(0.4, values("Operating Margin"))

        ' An escaped quote stays in its string; a date may carry a time zone offset.
        values = NewValues()
        ' A field with no listed name is keyed as its section, an underscore, then the field. The
        ' /Date(...)/ form counts milliseconds, so 86400000 gives the same day as the raw 86400
        ' seconds above.
        Assert.Equal(0, RtdHost.Parse(provider, "{""quoteSummary"":{""result"":[{""summaryProfile"":{""note"":""a 12\"" pipe, steel"",""lastSplitDate"":""\/Date(86400000+0100)\/""},""defaultKeyStatistics"":{""beta"":{""raw"":1.3}}}]}}", values, "MSFT"))
        Assert.Equal(New Date(1970, 1, 2), values("summaryProfile_lastSplitDate"))
        Assert.Equal(1.3, values("Beta"))

        values = NewValues()
        ' From Last 120, Low 100 and High 150: the change from the low is 20 and its percent is 20
        ' / 100 = 0.2, the change from the high is -30, and the range is written with two
        ' decimals. A moving average of 0 yields no change value.
        Assert.Equal(0, RtdHost.Parse(provider, "{""quoteSummary"":{""result"":[{""Last"":120.0,""52-Week Low"":100.0,""52-Week High"":150.0,""50-Day Moving Average"":0}]}}", values, "MSFT"))
        Assert.Equal(20.0, values("Change from 52-Week Low"))
        Assert.Equal(0.2, CDbl(values("% Change from 52-Week Low")), 10)
        Assert.Equal(-30.0, values("Change from 52-Week High"))
        Assert.Equal("100.00 - 150.00", values("52-Week Range"))
        Assert.False(values.ContainsKey("Change from 50-Day Moving Average"))

        ' A page with no values is deleted once for a new download, then taken as static.
        Dim page As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".htm")
        IO.File.WriteAllText(page, "<html><body>No statistics</body></html>")
        ' The keys array goes straight to GetDataFromFile here, without RtdHost.Parse, so the same
        ' file path is used twice.
        Assert.Equal(-10, provider.GetDataFromFile({"MSFT"}, NewValues(), page))
        Assert.False(IO.File.Exists(page))
        IO.File.WriteAllText(page, "<html><body>No statistics</body></html>")
        values = NewValues()
        Assert.Equal(0, provider.GetDataFromFile({"MSFT"}, values, page))
        Assert.Equal(1, values("rtd_StaticValues"))

        ' Empty text is a failed read, code -10, as for every other plug-in.
        Assert.Equal(-10, RtdHost.Parse(provider, "", NewValues(), "MSFT"))
    End Sub
End Class
