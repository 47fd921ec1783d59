' Helpers for provider values held in string-keyed dictionaries. They read a data file with
' retries, track data files deleted after an empty result, and derive extra entries from existing
' ones: aliases, numeric copies under name$ and name $ keys, and names without spaces. Parsing
' helpers turn text such as 1.5B, 12% or N/A into Double, Integer, Long or Nothing, and fall back
' to the original text. The derive methods change the dictionary passed in, so their call order
' decides which keys the next one sees.
Imports System.Globalization
Imports System.IO
Imports System.Security
Imports System.Threading

Friend Class ProviderHelper

    ''' <summary>
    ''' Names of files deleted after an empty result. Names are compared case-insensitively, and the
    ''' set is shared by all calls to CheckFileValues.
    ''' </summary>
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' For an empty result, the first call deletes the file and returns -10. A later empty call for
    ''' the same file, once the deletion was recorded, sets rtd_StaticValues and returns 0. A
    ''' non-empty result forgets the file and returns 1. If Delete throws, the name is not recorded,
    ''' so the next empty call tries again and also returns -10.
    ''' </summary>
    Friend Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer
        If values.Count = 0 Then
            If Not DeletedDataFiles.Contains(fileName) Then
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
        DeletedDataFiles.Remove(fileName)
        Return 1
    End Function

    Friend Shared Function GetFileText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If
        ' Makes up to three reads. Only a plain IOException waits 100 ms before the next try,
        ' because the more specific exceptions are caught by their own empty handlers. After three
        ' failures, Nothing is returned.
        For tryCount = 0 To 2
            Try
                Return File.ReadAllText(fileName)
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            Catch ex As NotSupportedException
                'fileName contains a colon (:) in the middle of the string, fileName is invalid
            Catch ex As UnauthorizedAccessException
            Catch ex As SecurityException
            Catch ex As IOException
                Thread.Sleep(100)
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Each row copies the value under the key in column 0 to the key in column 1, overwriting it.
    ''' Rows run in order, so a later row can read a key that an earlier row created.
    ''' </summary>
    Friend Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))
        For i = 0 To synonyms.GetLength(0) - 1
            If values.ContainsKey(synonyms(i, 0)) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies only Double or Integer values, or strings that TryParseNumber accepts. Market Cap =
    ''' 1.5B adds only Market Cap $ = 1500000000.0, because that name has a space; Beta would also
    ''' get Beta$.
    ''' </summary>
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))
        Dim name As String
        Dim value As Object
        Dim v As Double
        For Each name In fields
            value = Nothing
            If (values.TryGetValue(name, value) AndAlso Not (value Is Nothing)) Then
                If TypeOf value Is String Then
                    If TryParseNumber(CStr(value), v) Then
                        If name.IndexOf(" "c) < 0 Then values(name & "$") = v
                        values(name & " $") = v
                    End If
                ElseIf TypeOf value Is Double OrElse TypeOf value Is Integer Then
                    If name.IndexOf(" "c) < 0 Then values(name & "$") = value
                    values(name & " $") = value
                End If
            End If
        Next
    End Sub

    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object))
        Dim pairs As KeyValuePair(Of String, Object)()
        Dim v As Double
        ' The loop runs over a snapshot because new keys are added inside it; the added keys are
        ' not visited again.
        pairs = values.ToArray()
        For Each kvp In pairs
            If TypeOf kvp.Value Is String Then
                If TryParseNumber(CStr(kvp.Value), v) Then
                    values(kvp.Key & "$") = v
                    values(kvp.Key & " $") = v
                End If
            ElseIf TypeOf kvp.Value Is Double OrElse TypeOf kvp.Value Is Integer Then
                values(kvp.Key & "$") = kvp.Value
                values(kvp.Key & " $") = kvp.Value
            End If
        Next
    End Sub

    Friend Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))
        Dim pairs As KeyValuePair(Of String, Object)()
        Dim name As String
        pairs = values.ToArray()
        For Each kvp In pairs
            ' A key whose first space is at position 0 is skipped, and an existing space-free key
            ' is never overwritten.
            If kvp.Key.IndexOf(" "c) > 0 Then
                name = kvp.Key.Replace(" ", "")
                If Not values.ContainsKey(name) Then
                    values(name) = kvp.Value
                End If
            End If
        Next
    End Sub

    Friend Shared Sub RemoveFields(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each name As String In fields
            values.Remove(name)
        Next
    End Sub

    Friend Shared Function GetNumberValue(value As String) As Object
        Dim v As Double
        If String.IsNullOrEmpty(value) Then
            Return value
        End If
        If TryParseNumber(value, v) Then
            Return v
        End If
        Return value
    End Function

    ''' <summary>
    ''' value must not be Nothing. At most one case-sensitive suffix is removed and scales the
    ''' result: 2.5M gives 2500000, 3K gives 3000 and 12% gives 0.12. Without a suffix the text is
    ''' parsed as is, with thousands separators allowed.
    ''' </summary>
    Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
        Dim factor As Double = 1
        If value.EndsWith("B", StringComparison.Ordinal) Then
            factor = 1000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
            factor = 1000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
            factor = 1000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
            factor = 1000000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
            factor = 0.01
            value = value.Remove(value.Length - 1)
        End If
        If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            v *= factor
            Return True
        End If
        Return False
    End Function

    Friend Shared Function GetDouble(value As String) As Object
        Dim v As Double = 0
        ' Placeholders and empty text become Nothing. A percent value fails the first parse, loses
        ' its percent signs and is divided by 100, so 3.4% gives 0.034.
        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Double.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, v) Then
            Return v
        ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, v) Then
            Return v / 100
        End If
        Return value
    End Function

    Friend Shared Function GetPercent(value As String) As Object
        Dim v As Double = 0
        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
            Return v / 100
        End If
        Return value
    End Function

    Friend Shared Function GetInteger(value As String) As Object
        Dim i As Integer = 0
        Dim l As Long = 0
        If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        ElseIf Integer.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, i) Then
            Return i
        ElseIf Long.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, l) Then
            Return l
        End If
        Return value
    End Function

End Class
