''' <summary>
''' Reads values from a saved Yahoo Finance key statistics page: the name and value cells of each
''' table row, and the special values that stand outside the tables.
''' </summary>
Friend NotInheritable Class HtmlHelper
    Private Sub New()
    End Sub

    Private Shared ReadOnly RowPattern As New Regex("<tr[^>]*>\s*<td[^>]*>(.*?)</td>\s*<td[^>]*>(.*?)</td>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private Shared ReadOnly TagPattern As New Regex("<[^>]*>")

    ''' <summary>
    ''' Each value is found after its search terms, in order, and ends before EndTerm.
    ''' </summary>
    Private Shared ReadOnly SpecialValueTasks As SpecialValueTask() = {
        New SpecialValueTask With {.ValueName = "CompanyName", .SearchTerms = {"<h1", ">"}, .EndTerm = "<"},
        New SpecialValueTask With {.ValueName = "Last", .SearchTerms = {"data-field=""regularMarketPrice""", ">"}, .EndTerm = "<"}
    }

    ''' <summary>
    ''' Sets htmlText to the file's text (Nothing when it can't be read) and adds each table row's
    ''' first cell as a name and its second cell as the value, e.g. "Market Cap:" and "1.2B".
    ''' </summary>
    Friend Shared Sub GetHtmlValues(ByVal fileName As String, ByVal values As IDictionary(Of String, Object), ByRef htmlText As String)
        htmlText = ProviderHelper.GetFileText(fileName)
        If String.IsNullOrEmpty(htmlText) Then Return
        For Each row As Match In RowPattern.Matches(htmlText)
            Dim name As String = GetText(row.Groups(1).Value).TrimEnd(":"c)
            If name.Length > 0 Then values(name) = GetText(row.Groups(2).Value)
        Next
    End Sub

    Friend Shared Sub ParseYahooFinanceSpecialValues(ByVal htmlText As String, ByVal values As IDictionary(Of String, Object))
        For Each task In SpecialValueTasks
            Dim index As Integer = 0
            For Each term In task.SearchTerms
                index = htmlText.IndexOf(term, index, StringComparison.OrdinalIgnoreCase)
                If index < 0 Then Exit For
                index += term.Length
            Next
            If index < 0 Then Continue For
            Dim endIndex As Integer = htmlText.IndexOf(task.EndTerm, index, StringComparison.OrdinalIgnoreCase)
            If endIndex > index Then values(task.ValueName) = GetText(htmlText.Substring(index, endIndex - index))
        Next
    End Sub

    Private Shared Function GetText(ByVal html As String) As String
        Return WebUtility.HtmlDecode(TagPattern.Replace(html, "")).Trim()
    End Function
End Class
