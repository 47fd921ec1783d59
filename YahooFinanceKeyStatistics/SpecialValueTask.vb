''' <summary>
''' Groups a value name with an array of search terms and an end term.
''' </summary>
Friend Class SpecialValueTask

    Property ValueName As String

    Property SearchTerms As String()

    Property EndTerm As String

End Class
