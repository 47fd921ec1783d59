' Turns a single ticker symbol into a request address and a cache file name, then reads the saved
' response back into a dictionary of named statistics. GetDataFromFile parses either a saved HTML
' page or the quote-summary JSON. For JSON, it copies flattened raw keys into display names using
' OutputNames. Both paths then run AddKnownValues to derive price changes, the 52-week range and
' earnings dates, strip section headings, and stamp "Symbol". The shared tables are only read, so
' instances keep no state and calls can happen in any order after construction. GetSynonyms
' exposes ColumnSynonyms so callers can accept alternative column names.
Imports System.Globalization

''' <summary>
''' Members below implement IDataProvider.GetDataKey and IDataProvider2.Initialize through the
''' single IDataProvider3 clause. In Visual Basic that is only possible because IDataProvider3
''' inherits those interfaces.
''' </summary>
Public Class YahooFinanceKeyStatistics
    Implements IDataProvider3

    ''' <summary>
    ''' Settings are ignored; nothing here depends on them, so the other methods work without
    ''' calling this first.
    ''' </summary>
    Public Sub Initialize(settings As IDictionary(Of String, Object)) Implements IDataProvider2.Initialize
    End Sub

    Public Sub GetSynonyms(synonyms As IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms
        ' A Nothing dictionary is a no-op rather than an error, so callers may pass it
        ' unconditionally.
        If synonyms Is Nothing Then
            Return
        End If

        ' Each row maps the alias in column 1 to the canonical name in column 0, so "PE" becomes a
        ' key whose value is "Trailing P/E". The indexer assignment overwrites any entry the
        ' caller already had for that alias instead of throwing on duplicates, and many aliases
        ' may point at one canonical name.
        For index As Int32 = 0 To ColumnSynonyms.GetLength(0) - 1
            synonyms(ColumnSynonyms(index, 1)) = ColumnSynonyms(index, 0)
        Next index
    End Sub

    Public Function GetDataKey(keys As IList(Of String)) As String Implements IDataProvider.GetDataKey
        ' Only the first key is used; extra keys are ignored here, although GetDataFromFile
        ' rejects them.
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
            Return Nothing
        End If
        ' For keys {"MSFT"} this yields "MSFT.json". The extension matters because GetDataFromFile
        ' chooses the JSON parser for anything not ending in ".htm".
        Return keys(0) & ".json"
    End Function

    Public Function GetDataUrl(keys As IList(Of String)) As String Implements IDataProvider.GetDataUrl
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
            Return Nothing
        End If
        ' The three requested modules are the prefixes (defaultKeyStatistics, financialData,
        ' calendarEvents) that every OutputNames key starts with, so adding a field from another
        ' module needs a change here too.
        Const urlFormat As String = "http://query2.finance.yahoo.com/v10/finance/quoteSummary/{0}?modules=defaultKeyStatistics,financialData,calendarEvents"

        ' The symbol is inserted into {0} exactly as given, with no URL encoding. Invariant
        ' culture keeps the result independent of the machine's locale.
        Return String.Format(CultureInfo.InvariantCulture, urlFormat, keys(0))
    End Function

    ''' <summary>
    ''' Returns 0 on success, -1 for bad arguments, and -10 when the file has no text. On the HTML
    ''' path it also passes through any non-1 result from ProviderHelper.CheckFileValues. The values
    ''' dictionary is filled in place and may already hold entries from the call that failed.
    ''' </summary>
    Public Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Int32 Implements IDataProvider.GetDataFromFile
        ' Exactly one key is required; a list of two symbols returns -1 even though GetDataKey and
        ' GetDataUrl would accept it.
        If keys Is Nothing OrElse keys.Count = 0 OrElse keys.Count > 1 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then
            Return -1
        End If

        ' The case-insensitive extension test decides the parser, so "X.HTM" takes the HTML path
        ' and every other name, including "X.json", is parsed as JSON.
        If (fileName.EndsWith(".htm", StringComparison.OrdinalIgnoreCase)) Then
            Dim htmlText As String = Nothing

            HtmlHelper.GetHtmlValues(fileName, values, htmlText)
            ' The HTML text is inspected after GetHtmlValues; if it is empty, the file is treated
            ' as unreadable and no derived values are computed.
            If String.IsNullOrEmpty(htmlText) Then
                Return -10
            End If

            Dim result As Int32 = ProviderHelper.CheckFileValues(fileName, values)
            ' Any check result other than 1 is returned unchanged and skips the special-value
            ' parsing, AddKnownValues and the field removal below.
            If result <> 1 Then
                Return result
            End If

            ' Runs only after the file check passed, so these extra values are merged into an
            ' already validated dictionary.
            HtmlHelper.ParseYahooFinanceSpecialValues(htmlText, values)
        Else
            ' Parse the JSON file.
            Dim jsonText As String = ProviderHelper.GetFileText(fileName)
            If String.IsNullOrEmpty(jsonText) Then
                Return -10
            End If

            ' The OutputNames keys are written without the "quoteSummary_result_0_" text passed
            ' here. The lookups below therefore rely on the parsed keys taking that shortened
            ' form.
            JsonHelper.ParseJsonToDictionary(jsonText, values, New String() {"quoteSummary_result_0_"})

            Dim newValue As Object = Nothing
            ' Mapping happens only when more than one entry was parsed. A response that yields
            ' zero or one entry gets no display-name columns, though "Symbol" is still set.
            If values.Count > 1 Then
                ' Set the column names.
                For Each entry As KeyValuePair(Of String, String) In OutputNames
                    ' A missing raw key still produces its display column, filled with 0. Every
                    ' mapped column therefore exists after a successful parse, and the zero falls
                    ' through the "> 0" guards in AddKnownValues.
                    If Not values.TryGetValue(entry.Key, newValue) Then
                        newValue = 0
                    End If
                    ' The raw source keys are left in the dictionary alongside the new display
                    ' names; only the RemoveFields headings are deleted later.
                    values(entry.Value) = newValue
                Next entry
            End If
            values("Symbol") = keys(0)
        End If

        ' Runs on both paths, so derived values appear whenever "Last" and the range or average
        ' inputs exist, whichever parser produced them.
        AddKnownValues(values)

        ' Section heading entries such as "Key Statistics" are stripped after derivation so they
        ' never reach the output.
        ProviderHelper.RemoveFields(values, RemoveFields)
        ' Setting "Symbol" last guarantees it for the HTML path, which had no earlier assignment.
        ' It also restores the requested symbol if any step above wrote a different value under
        ' that key.
        values("Symbol") = keys(0)
        Return 0
    End Function

    ''' <summary>
    ''' Reads "Last", the 52-week low and high, the moving averages and the earnings-date entries,
    ''' then adds change columns, the range text and converted dates. Percent columns are fractions,
    ''' not multiplied by 100. Each step is skipped when its inputs are absent or non-positive, so a
    ''' dictionary without "Last" still gets the range and dates.
    ''' </summary>
    Private Shared Sub AddKnownValues(values As IDictionary(Of String, Object))
        ' N.B.: This function updates the dictionary contents.

        ' Calculate derived 52-week range and moving average values.
        Dim lastValue As Object = Nothing
        Dim yearLow As Object = Nothing
        Dim yearHigh As Object = Nothing

        ' lastValue stays Nothing when "Last" is absent; that disables every change calculation
        ' below.
        values.TryGetValue("Last", lastValue)

        ' The "> 0" test prevents division by zero. With Last 120 and low 80, the change is 40 and
        ' the percent value is (120 - 80) / 80 = 0.5.
        If values.TryGetValue("52-Week Low", yearLow) AndAlso yearLow IsNot Nothing AndAlso CDbl(yearLow) > 0 AndAlso lastValue IsNot Nothing Then
            values("Change from 52-Week Low") = CDbl(lastValue) - CDbl(yearLow)
            values("% Change from 52-Week Low") = (CDbl(lastValue) - CDbl(yearLow)) / CDbl(yearLow)
        End If

        ' With Last 120 and high 150, the change is -30 and the percent value is -30 / 150 = -0.2.
        If values.TryGetValue("52-Week High", yearHigh) AndAlso yearHigh IsNot Nothing AndAlso CDbl(yearHigh) > 0 AndAlso lastValue IsNot Nothing AndAlso values.TryGetValue("Last", lastValue) Then
            values("Change from 52-Week High") = CDbl(lastValue) - CDbl(yearHigh)
            values("% Change from 52-Week High") = (CDbl(lastValue) - CDbl(yearHigh)) / CDbl(yearHigh)
        End If

        ' Unlike the change columns, the range needs only both entries to exist, so a low of 0
        ' still produces text. TryGetValue leaves each variable Nothing when its key is missing,
        ' which is what this test relies on.
        If yearLow IsNot Nothing AndAlso yearHigh IsNot Nothing Then
            ' The "F" format with invariant culture gives two decimals, so a low of 80 and a high
            ' of 150.5 become "80.00 - 150.50".
            values("52-Week Range") = String.Format(CultureInfo.InvariantCulture, "{0} - {1}", CDbl(yearLow).ToString("F", CultureInfo.InvariantCulture), CDbl(yearHigh).ToString("F", CultureInfo.InvariantCulture))
        End If

        ' One variable serves both averages because each TryGetValue overwrites it before use.
        Dim avgValue As Object = Nothing

        ' With a 50-day average of 100 and Last 120, the change is 20 and the percent value is
        ' 0.2.
        If values.TryGetValue("50-Day Moving Average", avgValue) AndAlso avgValue IsNot Nothing AndAlso CDbl(avgValue) > 0 AndAlso lastValue IsNot Nothing Then
            values("Change from 50-Day Moving Average") = CDbl(lastValue) - CDbl(avgValue)
            values("% Change from 50-Day Moving Average") = (CDbl(lastValue) - CDbl(avgValue)) / CDbl(avgValue)
        End If

        If values.TryGetValue("200-Day Moving Average", avgValue) AndAlso avgValue IsNot Nothing AndAlso CDbl(avgValue) > 0 AndAlso lastValue IsNot Nothing Then
            values("Change from 200-Day Moving Average") = CDbl(lastValue) - CDbl(avgValue)
            values("% Change from 200-Day Moving Average") = (CDbl(lastValue) - CDbl(avgValue)) / CDbl(avgValue)
        End If

        Dim earningsDate As Object = Nothing

        ' The raw value is seconds since 1 January 1970 and is replaced in place by a Date, so
        ' 86400 becomes 2 January 1970. Zeros filled in by GetDataFromFile for missing dates stay
        ' 0.
        If values.TryGetValue("Earnings Date1", earningsDate) AndAlso earningsDate IsNot Nothing AndAlso CDbl(earningsDate) > 0 Then
            values("Earnings Date1") = #1/1/1970#.AddSeconds(CDbl(earningsDate))
        End If

        If values.TryGetValue("Earnings Date2", earningsDate) AndAlso earningsDate IsNot Nothing AndAlso CDbl(earningsDate) > 0 Then
            values("Earnings Date2") = #1/1/1970#.AddSeconds(CDbl(earningsDate))
        End If
    End Sub

    ''' <summary>
    ''' Column 0 holds the canonical column name and column 1 an alternative name a caller might
    ''' use. Canonical names repeat across rows so several aliases resolve to the same column.
    ''' </summary>
    Private Shared ColumnSynonyms(,) As String = {
        {"LastTradeDateTime", "Last Trade DateTime"},
        {"LastTradeDate", "Last Trade Date"},
        {"LastTradeTime", "Last Trade Time"},
        {"ChangeInPercent", "Change in Percent"},
        {"ChangeInPercent", "PercentChange"},
        {"ChangeInPercent", "Percent Change"},
        {"ChangeInPercent", "ChangePercent"},
        {"ChangeInPercent", "Change Percent"},
        {"ChangeInPercent", "% Change"},
        {"AfterHoursLast", "After Hours Last"},
        {"AfterHoursTradeDateTime", "After Hours Trade DateTime"},
        {"AfterHoursTradeDate", "After Hours Trade Date"},
        {"AfterHoursTradeTime", "After Hours Trade Time"},
        {"AfterHoursChange", "After Hours Change"},
        {"AfterHoursChangeInPercent", "After Hours Change In Percent"},
        {"AfterHoursChangeInPercent", "AfterHoursPercentChange"},
        {"AfterHoursChangeInPercent", "After Hours Percent Change"},
        {"PreviousClose", "PrevClose"},
        {"PreviousClose", "Prev Close"},
        {"PreviousClose", "Previous Close"},
        {"52-Week Range", "YearRange"},
        {"52-Week Range", "Year Range"},
        {"52-Week Range", "52WeekRange"},
        {"52-Week Low", "YearLow"},
        {"52-Week High", "YearHigh"},
        {"52-Week Low", "Year Low"},
        {"52-Week High", "Year High"},
        {"52-Week Low", "52WeekLow"},
        {"52-Week High", "52WeekHigh"},
        {"52-Week Low Date", "YearLowDate"},
        {"52-Week High Date", "YearHighDate"},
        {"52-Week Low Date", "52WeekLowDate"},
        {"52-Week High Date", "52WeekHighDate"},
        {"52-Week Low Date", "52-Week Low (Date)"},
        {"52-Week High Date", "52-Week High (Date)"},
        {"Change from 52-Week High", "ChangeFromYearHigh"},
        {"Change from 52-Week Low", "ChangeFromYearLow"},
        {"Change from 52-Week High", "ChangeFrom52WeekHigh"},
        {"Change from 52-Week Low", "ChangeFrom52WeekLow"},
        {"% Change from 52-Week High", "PercentChangeFromYearHigh"},
        {"% Change from 52-Week Low", "PercentChangeFromYearLow"},
        {"% Change from 52-Week High", "%ChangeFrom52WeekHigh"},
        {"% Change from 52-Week Low", "%ChangeFrom52WeekLow"},
        {"% Change from 52-Week High", "PercentChangeFrom52WeekHigh"},
        {"% Change from 52-Week Low", "PercentChangeFrom52WeekLow"},
        {"Avg Vol (3 month)", "AvgVol3Month"},
        {"Avg Vol (3 month)", "AverageDailyVolume"},
        {"Avg Vol (3 month)", "Average Daily Volume"},
        {"Avg Vol (10 day)", "AvgVol10Day"},
        {"50-Day Moving Average", "50DayMovingAverage"},
        {"200-Day Moving Average", "200DayMovingAverage"},
        {"50-Day Moving Average", "MA50"},
        {"200-Day Moving Average", "MA200"},
        {"Change from 50-Day Moving Average", "ChangeFrom50DayMovingAverage"},
        {"Change from 50-Day Moving Average", "ChangeFromMA50"},
        {"Change from 200-Day Moving Average", "ChangeFrom200DayMovingAverage"},
        {"Change from 200-Day Moving Average", "ChangeFromMA200"},
        {"% Change from 50-Day Moving Average", "%ChangeFrom50DayMovingAverage"},
        {"% Change from 50-Day Moving Average", "PercentChangeFrom50DayMovingAverage"},
        {"% Change from 50-Day Moving Average", "PercentChangeFromMA50"},
        {"% Change from 200-Day Moving Average", "%ChangeFrom200DayMovingAverage"},
        {"% Change from 200-Day Moving Average", "PercentChangeFrom200DayMovingAverage"},
        {"% Change from 200-Day Moving Average", "PercentChangeFromMA200"},
        {"Market Cap", "MarketCap"},
        {"Enterprise Value", "EnterpriseValue"},
        {"Enterprise Value Date", "EnterpriseValueDate"},
        {"Enterprise Value Date", "Enterprise Value (Date)"},
        {"Enterprise Value/Revenue", "EnterpriseValue/Revenue"},
        {"Enterprise Value/EBITDA", "EnterpriseValue/EBITDA"},
        {"Enterprise Value/Revenue", "EnterpriseValuePerRevenue"},
        {"Enterprise Value/EBITDA", "EnterpriseValuePerEBITDA"},
        {"Trailing P/E", "P/E"},
        {"Trailing P/E", "PE"},
        {"Trailing P/E", "PERatio"},
        {"Trailing P/E", "PE Ratio"},
        {"Trailing P/E", "TrailingPE"},
        {"Forward P/E", "ForwardPE"},
        {"Forward P/E Date", "ForwardPEDate"},
        {"PEG Ratio (5 yr expected)", "PEG Ratio"},
        {"PEG Ratio (5 yr expected)", "PEGRatio"},
        {"PEG Ratio (5 yr expected)", "PEG"},
        {"Price/Sales", "P/S"},
        {"Price/Sales", "PS"},
        {"Price/Sales", "PriceSales"},
        {"Price/Book", "PriceBook"},
        {"Fiscal Year Ends", "FiscalYearEnds"},
        {"Most Recent Quarter", "MostRecentQuarter"},
        {"Profit Margin", "ProfitMargin"},
        {"Operating Margin", "OperatingMargin"},
        {"Return on Assets", "ReturnOnAssets"},
        {"Return on Equity", "ReturnOnEquity"},
        {"Revenue Per Share", "RevenuePerShare"},
        {"Qtrly Revenue Growth", "QtrlyRevenueGrowth"},
        {"Gross Profit", "GrossProfit"},
        {"Net Income Avl to Common", "NetIncomeAvlToCommon"},
        {"Diluted EPS", "DilutedEPS"},
        {"Diluted EPS", "EPS"},
        {"Qtrly Earnings Growth", "QtrlyEarningsGrowth"},
        {"Total Cash", "TotalCash"},
        {"Total Cash Per Share", "TotalCashPerShare"},
        {"Total Debt", "TotalDebt"},
        {"Total Debt/Equity", "TotalDebt/Equity"},
        {"Total Debt/Equity", "TotalDebtPerEquity"},
        {"Current Ratio", "CurrentRatio"},
        {"Book Value Per Share", "BookValuePerShare"},
        {"Book Value Per Share", "BookValue"},
        {"Operating Cash Flow", "OperatingCashFlow"},
        {"Levered Free Cash Flow", "LeveredFreeCashFlow"},
        {"Shares Outstanding", "SharesOutstanding"},
        {"% Held by Insiders", "%HeldByInsiders"},
        {"% Held by Insiders", "PercentHeldByInsiders"},
        {"% Held by Institutions", "%HeldByInstitutions"},
        {"% Held by Institutions", "PercentHeldByInstitutions"},
        {"Shares Short", "SharesShort"},
        {"Shares Short Date", "SharesShortDate"},
        {"Shares Short Date", "Shares Short (Date)"},
        {"Short Ratio", "ShortRatio"},
        {"Short Ratio Date", "ShortRatioDate"},
        {"Short Ratio Date", "Short Ratio (Date)"},
        {"Short % of Float", "Short%OfFloat"},
        {"Short % of Float", "ShortPercentOfFloat"},
        {"Short % of Float Date", "Short%OfFloatDate"},
        {"Short % of Float Date", "ShortPercentOfFloatDate"},
        {"Short % of Float Date", "Short % of Float (Date)"},
        {"Shares Short (prior month)", "SharesShortPriorMonth"},
        {"Forward Annual Dividend Rate", "ForwardAnnualDividendRate"},
        {"Forward Annual Dividend Yield", "ForwardAnnualDividendYield"},
        {"Forward Annual Dividend Rate", "DividendShare"},
        {"Forward Annual Dividend Yield", "DividendYield"},
        {"Trailing Annual Dividend Rate", "TrailingAnnualDividendRate"},
        {"Trailing Annual Dividend Yield", "TrailingAnnualDividendYield"},
        {"5 Year Average Dividend Yield", "5YearAverageDividendYield"},
        {"Payout Ratio", "PayoutRatio"},
        {"Dividend Date", "DividendDate"},
        {"Dividend Date", "DividendPayDate"},
        {"Dividend Date", "Dividend Pay Date"},
        {"Ex-Dividend Date", "ExDividendDate"},
        {"Last Split Factor", "LastSplitFactor"},
        {"Last Split Date", "LastSplitDate"},
        {"CompanyName", "Company Name"},
        {"StockExchange", "Stock Exchange"}
    }

    ''' <summary>
    ''' Names of section headings that may appear as keys after parsing; GetDataFromFile deletes
    ''' them just before stamping "Symbol".
    ''' </summary>
    Private Shared RemoveFields() As String = {"Financial Highlights", "Key Statistics", "Trading Information", "Valuation Measures"}

    ''' <summary>
    ''' Keys are flattened JSON paths of the form module_field_raw or module_field_fmt; values are
    ''' the output column names. When a field has both forms, the _fmt text keeps the plain name and
    ''' the _raw number gets a " $" suffix, as with "Total Cash" and "Total Cash $".
    ''' </summary>
    Private Shared OutputNames As New Dictionary(Of String, String) From {
        {"calendarEvents_dividendDate_fmt", "Dividend Date"},
        {"calendarEvents_exDividendDate_fmt", "Ex-Dividend Date"},
        {"defaultKeyStatistics_52WeekChange_raw", "52-Week Change"},
        {"defaultKeyStatistics_beta_raw", "Beta"},
        {"defaultKeyStatistics_bookValue_raw", "Book Value Per Share"},
        {"defaultKeyStatistics_earningsQuarterlyGrowth_raw", "Qtrly Earnings Growth"},
        {"defaultKeyStatistics_enterpriseToEbitda_raw", "Enterprise Value/EBITDA"},
        {"defaultKeyStatistics_enterpriseToRevenue_raw", "Enterprise Value/Revenue"},
        {"defaultKeyStatistics_enterpriseValue_fmt", "Enterprise Value"},
        {"defaultKeyStatistics_enterpriseValue_raw", "Enterprise Value $"},
        {"defaultKeyStatistics_floatShares_fmt", "Float"},
        {"defaultKeyStatistics_floatShares_raw", "Float $"},
        {"defaultKeyStatistics_forwardPE_raw", "Forward P/E"},
        {"defaultKeyStatistics_heldPercentInsiders_raw", "% Held by Insiders"},
        {"defaultKeyStatistics_heldPercentInstitutions_raw", "% Held by Institutions"},
        {"defaultKeyStatistics_lastSplitDate_fmt", "Last Split Date"},
        {"defaultKeyStatistics_lastSplitFactor", "Last Split Factor"},
        {"defaultKeyStatistics_mostRecentQuarter_fmt", "Most Recent Quarter"},
        {"defaultKeyStatistics_netIncomeToCommon_fmt", "Net Income Avl to Common"},
        {"defaultKeyStatistics_netIncomeToCommon_raw", "Net Income Avl to Common $"},
        {"defaultKeyStatistics_nextFiscalYearEnd_fmt", "Fiscal Year Ends"},
        {"defaultKeyStatistics_pegRatio_raw", "PEG Ratio"},
        {"defaultKeyStatistics_priceToBook_raw", "Price/Book"},
        {"defaultKeyStatistics_priceToSalesTrailing12Months_raw", "Price/Sales"},
        {"defaultKeyStatistics_profitMargins_raw", "Profit Margin"},
        {"defaultKeyStatistics_revenueQuarterlyGrowth_raw", "Qtrly Revenue Growth"},
        {"defaultKeyStatistics_SandP52WeekChange_raw", "S&P500 52-Week Change"},
        {"defaultKeyStatistics_sharesOutstanding_fmt", "Shares Outstanding"},
        {"defaultKeyStatistics_sharesOutstanding_raw", "Shares Outstanding $"},
        {"defaultKeyStatistics_sharesShort_fmt", "Shares Short"},
        {"defaultKeyStatistics_sharesShort_raw", "Shares Short $"},
        {"defaultKeyStatistics_sharesShortPriorMonth_fmt", "Shares Short (prior month)"},
        {"defaultKeyStatistics_sharesShortPriorMonth_raw", "Shares Short (prior month) $"},
        {"defaultKeyStatistics_shortPercentOfFloat_raw", "Short % of Float"},
        {"defaultKeyStatistics_shortRatio_raw", "Short Ratio"},
        {"financialData_currentRatio_raw", "Current Ratio"},
        {"financialData_debtToEquity_raw", "Total Debt/Equity"},
        {"financialData_ebitda_fmt", "EBITDA"},
        {"financialData_ebitda_raw", "EBITDA $"},
        {"financialData_freeCashflow_fmt", "Levered Free Cash Flow"},
        {"financialData_freeCashflow_raw", "Levered Free Cash Flow $"},
        {"financialData_operatingMargins_raw", "Operating Margin"},
        {"financialData_grossProfits_fmt", "Gross Profit"},
        {"financialData_grossProfits_raw", "Gross Profit $"},
        {"financialData_operatingCashflow_fmt", "Operating Cash Flow"},
        {"financialData_operatingCashflow_raw", "Operating Cash Flow $"},
        {"financialData_returnOnAssets_raw", "Return on Assets"},
        {"financialData_returnOnEquity_raw", "Return on Equity"},
        {"financialData_revenuePerShare_raw", "Revenue Per Share"},
        {"financialData_totalCash_fmt", "Total Cash"},
        {"financialData_totalCash_raw", "Total Cash $"},
        {"financialData_totalCashPerShare_raw", "Total Cash Per Share"},
        {"financialData_totalDebt_fmt", "Total Debt"},
        {"financialData_totalDebt_raw", "Total Debt $"},
        {"financialData_totalRevenue_fmt", "Revenue"},
        {"financialData_totalRevenue_raw", "Revenue $"},
        {"calendarEvents_earnings_earningsDate_0_raw", "Earnings Date1"},
        {"calendarEvents_earnings_earningsDate_1_raw", "Earnings Date2"},
        {"financialData_targetHighPrice_raw", "Target High Price"},
        {"financialData_targetLowPrice_raw", "Target Low Price"},
        {"financialData_targetMeanPrice_raw", "Target Mean Price"},
        {"financialData_targetMedianPrice_raw", "Target Median Price"},
        {"financialData_recommendationMean_raw", "Recommendation Mean"},
        {"financialData_recommendationKey", "Recommendation Key"},
        {"financialData_numberOfAnalystOpinions_raw", "Number Of Analyst Opinions"}
    }
End Class
