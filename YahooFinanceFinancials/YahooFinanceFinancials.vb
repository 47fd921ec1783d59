' Reads a downloaded financial-statement file for one ticker key and turns one statement period
' into named values for the host's data interface. The host gets a file name from GetDataKey and a
' download address from GetDataUrl, then calls GetDataFromFile with that file. The file is parsed
' as JSON when it begins with a brace and as an HTML table otherwise. GetReportType maps the
' second key to one of six statement kinds, and the optional third key picks the period column, 1
' to 6. GetSynonyms exposes ColumnSynonyms so display labels resolve to the JSON field names that
' ParseJson writes, and the shared DeletedDataFiles set tracks sparse files across all instances.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Globalization
Imports System.Text
Imports System.IO
Imports System.Threading

Public Class YahooFinanceFinancials
    Implements IDataProvider3
    ''' <summary>
    ''' Each row pairs a JSON field name (column 0) with a display label (column 1). A field may
    ''' appear with several labels, as netIncomeApplicableToCommonShares and effectOfExchangeRate
    ''' do, so each of those labels resolves to the one field. Repeated rows such as netIncome are
    ''' harmless because GetSynonyms just writes the same pair again. ParseJson also walks column 0
    ''' to zero-fill fields a statement lacks.
    ''' </summary>
    Private Shared ColumnSynonyms(,) As String = New String(,) {
    {"endDate", "Period Ending"},
    {"netIncome", "Net Income"},
    {"depreciation", "Depreciation"},
    {"changeToNetincome", "Adjustments To Net Income"},
    {"changeToAccountReceivables", "Changes In Accounts Receivables"},
    {"changeToLiabilities", "Changes In Liabilities"},
    {"changeToInventory", "Changes In Inventories"},
    {"changeToOperatingActivities", "Changes In Other Operating Activities"},
    {"totalCashFromOperatingActivities", "Total Cash Flow From Operating Activities"},
    {"capitalExpenditures", "Capital Expenditures"},
    {"investments", "Investments"},
    {"otherCashflowsFromInvestingActivities", "Other Cash flows from Investing Activities"},
    {"totalCashflowsFromInvestingActivities", "Total Cash Flows From Investing Activities"},
    {"dividendsPaid", "Dividends Paid"},
    {"salePurchaseOfStock", "Sale Purchase of Stock"},
    {"netBorrowings", "Net Borrowings"},
    {"otherCashflowsFromFinancingActivities", "Other Cash Flows from Financing Activities"},
    {"totalCashFromFinancingActivities", "Total Cash Flows From Financing Activities"},
    {"changeInCash", "Change In Cash and Cash Equivalents"},
    {"totalRevenue", "Total Revenue"},
    {"costOfRevenue", "Cost of Revenue"},
    {"grossProfit", "Gross Profit"},
    {"researchDevelopment", "Research Development"},
    {"sellingGeneralAdministrative", "Selling General and Administrative"},
    {"nonRecurring", "Non Recurring"},
    {"otherOperatingExpenses", "Others"}, 'new
    {"totalOperatingExpenses", "Total Operating Expenses"},
    {"operatingIncome", "Operating Income or Loss"},
    {"totalOtherIncomeExpenseNet", "Total Other Income/Expenses Net"},
    {"ebit", "Earnings Before Interest and Taxes"},
    {"interestExpense", "Interest Expense"},
    {"incomeBeforeTax", "Income Before Tax"},
    {"incomeTaxExpense", "Income Tax Expense"},
    {"minorityInterest", "Minority Interest"}, '-- balance sheet
    {"netIncomeFromContinuingOps", "Net Income From Continuing Ops"},
    {"discontinuedOperations", "Discontinued Operations"},
    {"extraordinaryItems", "Extraordinary Items"},
    {"effectOfAccountingCharges", "Effect Of Accounting Charges"},
    {"otherItems", "Other Items"}, 'new
    {"netIncome", "Net Income"},
    {"netIncomeApplicableToCommonShares", "Income Available to Common Shares"},
    {"netIncomeApplicableToCommonShares", "Net Income Available to Common Shares"},
    {"netIncomeApplicableToCommonShares", "Net Income Applicable to Common Shares"},
    {"cash", "Cash And Cash Equivalents"},
    {"shortTermInvestments", "Short Term Investments"},
    {"netReceivables", "Net Receivables"},
    {"inventory", "Inventory"},
    {"otherCurrentAssets", "Other Current Assets"},
    {"totalCurrentAssets", "Total Current Assets"},
    {"longTermInvestments", "Long Term Investments"},
    {"propertyPlantEquipment", "Property Plant and Equipment"},
    {"goodWill", "Goodwill"},
    {"intangibleAssets", "Intangible Assets"},
    {"otherAssets", "Other Assets"},
    {"totalAssets", "Total Assets"},
    {"accountsPayable", "Accounts Payable"},
    {"shortLongTermDebt", "Short/Current Long Term Debt"},
    {"longTermDebt", "Long Term Debt"},
    {"otherCurrentLiab", "Other Current Liabilities"},
    {"otherLiab", "Other Liabilities"},
    {"deferredLongTermLiab", "Deferred Long Term Liability Charges"},
    {"totalCurrentLiabilities", "Total Current Liabilities"},
    {"totalLiab", "Total Liabilities"}, 'new
    {"commonStock", "Common Stock"},
    {"retainedEarnings", "Retained Earnings"},
    {"otherStockholderEquity", "Other Stockholder Equity"},
    {"totalStockholderEquity", "Total Stockholder Equity"},
    {"netTangibleAssets", "Net Tangible Assets"},
    {"effectOfExchangeRate", "Foreign Exchange Effects"},
    {"effectOfExchangeRate", "Effect Of Exchange Rate Changes"},
    {"capitalSurplus", "Capital Surplus"},
    {"deferredLongTermAssetCharges", "Deferred Long Term Asset Charges"},
    {"redeemablePreferredStock", "Redeemable Preferred Stock"},
    {"stockOptionWarrants", "Misc Stocks Options Warrants"},
    {"stockOptionWarrants", "Stocks Options Warrants"},
    {"treasuryStock", "Treasury Stock"},
    {"negativeGoodwill", "Negative Goodwill"},
    {"accumulatedAmortization", "Accumulated Amortization"},
    {"preferredStock", "Preferred Stock"},
    {"effectOfAccountingChanges", "Effect Of Accounting Changes"},
    {"preferredStockAndOtherAdjustments", "Preferred Stock And Other Adjustments"}
   }

    ''' <summary>
    ''' Names of files that GetDataFromFile deleted because they yielded fewer than five values. A
    ''' second sparse read of the same name is then reported as static instead of being deleted
    ''' again. Names compare without regard to case.
    ''' </summary>
    Private Shared DeletedDataFiles As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Maps a report name to the short code that ParseJson switches on. Input is upper-cased first,
    ''' so "bs", "Bs_q" and "BALANCESHEET" all give "bs_q". Names without ANNUAL or _A choose the
    ''' quarterly series. Anything unknown gives Nothing, which GetDataFromFile treats as a request
    ''' it can't answer.
    ''' </summary>
    Private Shared Function GetReportType(name As String) As String

        Select Case name.ToUpperInvariant()
            Case "BALANCESHEET", "BS", "BS_Q"
                Return "bs_q"
            Case "BALANCESHEETANNUAL", "BS_A"
                Return "bs_a"
            Case "CASHFLOW", "CF", "CF_Q"
                Return "cf_q"
            Case "CASHFLOWANNUAL", "CF_A"
                Return "cf_a"
            Case "INCOMESTATEMENT", "IS", "IS_Q"
                Return "is_q"
            Case "INCOMESTATEMENTANNUAL", "IS_A"
                Return "is_a"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' No settings are read.
    ''' </summary>
    Public Sub Initialize(settings As IDictionary(Of String, Object)) Implements IDataProvider3.Initialize
    End Sub

    Public Sub GetSynonyms(synonyms As IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms
        For i As Integer = 0 To ColumnSynonyms.GetLength(0) - 1
            ' Keys are display labels and values are field names, so several labels can map to one
            ' field.
            synonyms(ColumnSynonyms(i, 1)) = ColumnSynonyms(i, 0)
        Next
    End Sub

    ''' <summary>
    ''' Only the first key names the file, so requests that differ in report type or column share
    ''' one file. This works because GetDataUrl asks for every statement module at once; for
    ''' example, keys {"ABC","IS_A","2"} give "ABC.json".
    ''' </summary>
    Function GetDataKey(keys As IList(Of String)) As String Implements IDataProvider3.GetDataKey
        If keys Is Nothing OrElse keys.Count = 0 OrElse keys.Count > 3 OrElse String.IsNullOrEmpty(keys(0)) Then Return Nothing
        Return keys(0) & ".json"
    End Function

    Public Function GetDataUrl(keys As IList(Of String)) As String Implements IDataProvider3.GetDataUrl
        If keys Is Nothing OrElse keys.Count = 0 OrElse keys.Count > 3 OrElse String.IsNullOrEmpty(keys(0)) Then Return Nothing
        ' One response carries annual and quarterly income, cash-flow and balance-sheet histories
        ' plus earnings.
        Const UrlFormat As String = "https://query1.finance.yahoo.com/v10/finance/quoteSummary/{0}?modules=incomeStatementHistory,cashflowStatementHistory,balanceSheetHistory,incomeStatementHistoryQuarterly,cashflowStatementHistoryQuarterly,balanceSheetHistoryQuarterly,earnings"
        Return String.Format(CultureInfo.InvariantCulture, UrlFormat, keys(0))
    End Function

    ''' <summary>
    ''' Returns 0 on success and -1 for a request that can't be answered, often also setting
    ''' rtd_StaticValues to 1. It returns -10 when the file is unreadable or empty, or was just
    ''' deleted for being too sparse. Unlike GetDataKey it needs at least two keys, because the
    ''' second selects the statement.
    ''' </summary>
    Public Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider3.GetDataFromFile
        If keys Is Nothing OrElse keys.Count < 2 OrElse keys.Count > 3 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then Return -1
        Try
            Dim text As String = GetFileText(fileName)
            If String.IsNullOrEmpty(text) Then Return -10
            Dim reportType As String = GetReportType(keys(1))
            If String.IsNullOrEmpty(reportType) Then
                values("rtd_StaticValues") = 1
                Return -1
            End If
            Dim column As Integer
            ' Column defaults to 1; an explicit value that doesn't parse or lies outside 1 to 6 is
            ' rejected.
            If keys.Count < 3 Then
                column = 1
            ElseIf Not Integer.TryParse(keys(2), NumberStyles.Integer, CultureInfo.InvariantCulture, column) OrElse column < 1 OrElse column > 6 Then
                values("rtd_StaticValues") = 1
                Return -1
            End If
            ' A leading brace marks the JSON response; any other text is treated as an HTML page
            ' holding a statement table.
            If text.StartsWith("{") Then
                ParseJson(text, reportType, column, values)
            Else
                If text.IndexOf("There is no Balance Sheet data available", StringComparison.Ordinal) > 0 Then
                    values("rtd_StaticValues") = 1
                    Return -1
                End If
                ParseHtml(text, column, values)
            End If
            ' Symbol is added only when parsing produced something, so an empty result stays
            ' empty.
            If values.Count > 0 Then
                values("Symbol") = keys(0)
            End If
            ' Fewer than five entries, Symbol included, counts as a failed read. The first failure
            ' for a file name deletes the file and returns -10; a later failure for that name
            ' returns -1 with the static flag. If the delete throws, the name is not recorded, so
            ' the next failure tries again. A good read clears the name, so a later failure starts
            ' over.
            If values.Count < 5 Then
                If Not DeletedDataFiles.Contains(fileName) Then
                    Try
                        File.Delete(fileName)
                        DeletedDataFiles.Add(fileName)
                    Catch ex As Exception
                        'Do nothing
                    End Try
                    Return -10
                Else
                    values("rtd_StaticValues") = 1
                    Return -1
                End If
            Else
                DeletedDataFiles.Remove(fileName)
            End If
            Return 0
        Catch ex As FileNotFoundException
        Catch ex As DirectoryNotFoundException
        Catch ex As UriFormatException
        Catch ex As InvalidOperationException
        Catch ex As NotSupportedException
        End Try
        ' Reached only after one of the listed exceptions, which are swallowed.
        Return -1
    End Function


    Private Shared Function GetFileText(fileName As String) As String
        ' Makes up to three reads, pausing 100 ms after each IO or access failure. After the third
        ' failure it returns Nothing, and the caller gives -10.
        For i As Integer = 0 To 2
            Try
                Return File.ReadAllText(fileName)
            Catch ex As IOException
                Thread.Sleep(100)
            Catch ex As UnauthorizedAccessException
                Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function

    Private Shared Sub ParseJson(text As String, reportType As String, column As Integer, values As IDictionary(Of String, Object))
        Dim json As Object = JsonHelper.ParseJson(text)
        If json Is Nothing Then Exit Sub
        Dim path As Object()
        ' Each path walks quoteSummary.result[0], then the module and its statement list, and ends
        ' at index column - 1, so column 1 selects element 0.
        Select Case reportType
            Case "bs_q"
                path = New Object() {"quoteSummary", "result", 0, "balanceSheetHistoryQuarterly", "balanceSheetStatements", column - 1}
            Case "bs_a"
                path = New Object() {"quoteSummary", "result", 0, "balanceSheetHistory", "balanceSheetStatements", column - 1}
            Case "cf_q"
                path = New Object() {"quoteSummary", "result", 0, "cashflowStatementHistoryQuarterly", "cashflowStatements", column - 1}
            Case "cf_a"
                path = New Object() {"quoteSummary", "result", 0, "cashflowStatementHistory", "cashflowStatements", column - 1}
            Case "is_q"
                path = New Object() {"quoteSummary", "result", 0, "incomeStatementHistoryQuarterly", "incomeStatementHistory", column - 1}
            Case "is_a"
                path = New Object() {"quoteSummary", "result", 0, "incomeStatementHistory", "incomeStatementHistory", column - 1}
            Case Else
                Exit Sub
        End Select
        Dim statement As IDictionary(Of String, Object) = JsonHelper.GetJsonDictionary(json, path)
        If statement Is Nothing Then Exit Sub
        Dim value As Object = Nothing
        For Each pair As KeyValuePair(Of String, Object) In statement
            ' A field that is not an object is stored as 0. An object field without a raw member
            ' is skipped here and later zero-filled if its name appears in ColumnSynonyms.
            Dim field As IDictionary(Of String, Object) = TryCast(pair.Value, IDictionary(Of String, Object))
            If field Is Nothing Then
                values(pair.Key) = 0
            ElseIf field.TryGetValue("raw", value) Then
                Select Case pair.Key
                    Case "endDate"
                        ' The raw endDate holds seconds since the Unix epoch and becomes a UTC
                        ' DateTime.
                        values(pair.Key) = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(CType(value, Integer))
                    Case Else
                        Dim amount As Double
                        ' Numeric raw values are divided by 1000, so 1234000 becomes 1234.0.
                        If Double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, amount) Then
                            values(pair.Key) = amount / 1000.0#
                        ElseIf "-".Equals(value) Then
                            values(pair.Key) = 0
                        Else
                            values(pair.Key) = value
                        End If
                End Select
            End If
        Next

        ' Zero-filling runs only when at least two values were found, so a missing statement stays
        ' below the five-value threshold in GetDataFromFile. Otherwise every synonym field except
        ' endDate is set to 0 when absent, which leaves that date-valued field alone and gives
        ' callers a full set of fields.
        If values.Count < 2 Then Exit Sub
        For i As Integer = 0 To ColumnSynonyms.GetLength(0) - 1
            Select Case ColumnSynonyms(i, 0)
                Case "endDate"
                Case Else
                    If Not values.ContainsKey(ColumnSynonyms(i, 0)) Then values(ColumnSynonyms(i, 0)) = 0
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Scans tags from one '&lt;' to the next, with j marking the end of the previous tag so the
    ''' text between them can be appended to the open cell. Tags nested inside a cell therefore drop
    ''' out and their text is joined. Each completed row with more than two cells becomes one
    ''' label-value pair.
    ''' </summary>
    Private Shared Sub ParseHtml(text As String, column As Integer, values As IDictionary(Of String, Object))
        Dim cell As StringBuilder = New StringBuilder()
        Dim row As List(Of String) = New List(Of String)()
        Dim inCell As Boolean = False
        Dim count As Integer = 0
        Dim i As Integer = text.IndexOf("<"c)
        Dim j As Integer = i - 1
        While (i >= 0)
            If inCell AndAlso i > j + 1 Then cell.Append(Trim(text.Substring(j + 1, i - j - 1)))
            ' Mid is 1-based, hence i + 1. The first four characters identify the tag regardless
            ' of case.
            Select Case Mid(text, i + 1, 4).ToLowerInvariant()
                Case "<td ", "<td>", "<th ", "<th>"
                    cell.Clear()
                    inCell = True
                Case "<tr ", "<tr>"
                    count += 1
                    row.Clear()
                    inCell = False
                Case "</td", "</th"
                    row.Add(cell.ToString())
                    inCell = False
                Case "</tr"
                    ' Cell 0 holds the label and cell column holds the value, so row {"Total
                    ' Revenue","100","90"} with column 2 stores 90. When the first cell is blank,
                    ' the row is read one place over: label from cell 1 and value from cell column
                    ' + 1.
                    If row.Count > 2 Then

                        Dim label As String = FormatName(row(0))
                        If Not String.IsNullOrEmpty(label) Then
                            If column < row.Count Then values(label) = FormatValue(row(column))
                        Else
                            label = FormatName(row(1)) '1st column was empty
                            If Not String.IsNullOrEmpty(label) AndAlso column < row.Count - 1 Then values(label) = FormatValue(row(column + 1))
                        End If
                    End If
                    row.Clear()
                    inCell = False
                Case "<tab"
                    count = 0
            End Select
            ' The search resumes after the closing '>' so that the next pass finds the following
            ' tag and the text before it.
            j = text.IndexOf(">"c, i + 1)
            ' A tag left open at the end of the text ends the read.
            If j < 0 Then Exit While
            i = text.IndexOf("<"c, j + 1)
        End While
    End Sub

    Private Shared Function FormatName(s As String) As String
        ' Decodes &nbsp; and &amp;, replaces each pair of spaces with one, and trims, so labels
        ' compare with the display names in ColumnSynonyms.
        Return s.Trim().Replace("&nbsp;", " ").Replace("&amp;", "&").Replace("  ", " ").Trim()
    End Function

    Private Shared Function FormatValue(s As String) As Object
        s = s.Trim().Replace("&nbsp;", " ").Replace("&amp;", "&").Replace("  ", " ").Trim()

        ' For example "(1,234)" becomes "-1,234". The integer parse rejects it because
        ' AllowThousands permits no sign, so the double parse returns -1234.0, while a plain
        ' "1,234" returns the Integer 1234.
        If s.Length > 2 AndAlso s.StartsWith("(", StringComparison.Ordinal) AndAlso s.EndsWith(")", StringComparison.Ordinal) Then
            'negative number in parentheses
            s = "-" & s.Substring(1, s.Length - 2)
        End If
        Dim i As Integer
        If Integer.TryParse(s, NumberStyles.AllowThousands, CultureInfo.InvariantCulture, i) Then Return i
        Dim number As Double
        If Double.TryParse(s, NumberStyles.Number, CultureInfo.InvariantCulture, number) Then Return number
        Dim dt As DateTime
        ' Period headers in "MMM d, yyyy" form become DateTime values.
        If DateTime.TryParseExact(s, "MMM d, yyyy", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then Return dt

        ' Percentages become fractions, so "12.5%" returns 0.125.
        If s.EndsWith("%", StringComparison.Ordinal) AndAlso Double.TryParse(s.Substring(0, s.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, number) Then
            Return number / 100
        End If

        ' N/A yields Nothing and a lone dash yields 0; any other text is returned unchanged.
        If String.Equals(s, "N/A", StringComparison.Ordinal) Then Return Nothing
        If String.Equals(s, "-", StringComparison.Ordinal) Then Return 0
        Return s
    End Function
End Class
