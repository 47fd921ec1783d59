' A data provider finds a company's sector and industry. GetDataKey and GetDataUrl both use only
' the first key, giving a file name and a request URL for the assetProfile module. GetDataFromFile
' then reads the named file, whose text may be JSON or an HTML page, and stores the two values
' along with the symbol. The setting and synonym methods do nothing.
Imports System.Globalization

Public Class YahooFinanceIndustry : Implements IDataProvider3

    'IDataProvider interface

#Region "GetDataKey"
    Public Function GetDataKey(keys As IList(Of String)) As String Implements IDataProvider.GetDataKey
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
            Return Nothing
        End If

        Return keys(0) & ".json"
    End Function
#End Region

#Region "GetDataUrl"
    Public Function GetDataUrl(keys As IList(Of String)) As String Implements IDataProvider.GetDataUrl
        If keys Is Nothing OrElse keys.Count = 0 OrElse String.IsNullOrEmpty(keys(0)) Then
            Return Nothing
        End If

        Const BaseUrl As String = "https://query1.finance.yahoo.com/v10/finance/quoteSummary/{0}?modules=assetProfile"
        Return String.Format(CultureInfo.InvariantCulture, BaseUrl, keys(0))
    End Function
#End Region

#Region "GetDataFromFile"
    Public Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String) As Integer Implements IDataProvider.GetDataFromFile
        ' Exactly one key is required; -1 flags bad arguments, while -10 from the text check below
        ' means the file could not be read or was empty.
        If keys Is Nothing OrElse keys.Count = 0 OrElse keys.Count > 1 OrElse values Is Nothing _
            OrElse String.IsNullOrEmpty(fileName) Then
            Return -1
        End If

        Dim text As String = ProviderHelper.GetFileText(fileName)
        If String.IsNullOrEmpty(text) Then
            Return -10
        End If

        ' read values
        Dim sector As String, industry As String
        ' A leading brace selects JSON parsing; any other text is searched for the HTML labels.
        If text.StartsWith("{") Then
            sector = GetJsonValue(text, """sector"":")
            industry = GetJsonValue(text, """industry"":")
        Else
            sector = GetHtmlValue(text, ">Sector:<")
            industry = GetHtmlValue(text, ">Industry:<")
        End If

        'return result
        If String.IsNullOrEmpty(sector) AndAlso String.IsNullOrEmpty(industry) Then
            values("rtd_StaticValues") = 1
            Return 0
        End If

        ' If only one value was found, the other field is stored as Nothing.
        values("Symbol") = keys(0)
        values("Sector") = sector
        values("Industry") = industry

        Return 0
    End Function

    Private Shared Function GetHtmlValue(text As String, term As String) As String
        Dim i As Integer = text.IndexOf(term, StringComparison.Ordinal)
        If i < 0 Then Return Nothing
        ' From the label, find the next link tag and step past its closing bracket to the start of
        ' the link text.
        i = text.IndexOf("<a ", i + 1, StringComparison.Ordinal)
        i = text.IndexOf(">"c, i + 1) + 1
        ' The value is the text of the first link after the label, with &amp; turned back into &.
        Return text.Substring(i, text.IndexOf("<"c, i) - i).Replace("&amp;", "&")
    End Function

    Friend Shared Function GetJsonValue(text As String, term As String) As String
        Dim i As Integer = text.IndexOf(term, StringComparison.Ordinal)
        If i < 0 Then Return Nothing
        i += term.Length
        ' The value starts one character past the term, skipping its opening quote, and stops
        ' before the closing quote, so "sector":"Tech, Media", gives Tech, Media.
        Return text.Substring(i + 1, text.IndexOf(""""c, i + 1) - i - 1)
    End Function

#End Region

    'IDataProvider2 interface

#Region "Initialize"
    Public Sub Initialize(settings As IDictionary(Of String, Object)) Implements IDataProvider2.Initialize
        ' This data provider doesn't require any setting. 
    End Sub
#End Region

    'IDataProvider3 interface

#Region "GetSynonyms"
    ''' <summary>
    ''' No synonyms are added, so the dictionary passed in is left unchanged.
    ''' </summary>
    Public Sub GetSynonyms(synonyms As IDictionary(Of String, String)) Implements IDataProvider3.GetSynonyms
    End Sub
#End Region

End Class
