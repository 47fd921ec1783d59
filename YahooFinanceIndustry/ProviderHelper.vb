' Shared helpers read a data file's text with retries, delete a file whose parsed result is empty,
' and turn scraped text values into numbers, all using the invariant culture. TryParseNumber
' underlies GetNumberValue and both AddNumberValues overloads, which copy parsed numbers to extra
' keys ending in "$" and " $". The set of deleted file names is the only state, and every caller
' shares it for the life of the process.
Imports System.IO
Imports System.Globalization
Imports System.Threading

Friend Class ProviderHelper
    ' This variable keeps information about deleted files; this allows
    ' to track invalid symbols and avoid periodic symbols updates (reads).
    Private Shared DeletedDataFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ' This function checks if the dictionary with data is empty.
    ' If it is the case, then the data file is removed (if not already) and
    ' we report this as the static error -10, otherwise function
    ' reports that values are not static (return value 1).
    Friend Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer
        If values.Count = 0 Then
            If Not DeletedDataFiles.Contains(fileName) Then
                Try
                    File.Delete(fileName)
                    ' The name is recorded only after a successful delete, so if File.Delete
                    ' throws, the next empty result tries again and still returns -10.
                    DeletedDataFiles.Add(fileName)
                Catch ex As Exception
                End Try
                Return -10
            End If

            values("rtd_StaticValues") = 1
            Return 0
        End If

        ' Non-empty data clears any deletion record, so a later empty result deletes the file
        ' again.
        DeletedDataFiles.Remove(fileName)
        Return 1
    End Function

    Friend Shared Function GetFileText(fileName As String) As String
        If String.IsNullOrEmpty(fileName) Then
            Return Nothing
        End If

        ' There are three attempts. Only a general IOException, such as a locked file, waits 100
        ' ms before retrying, while the more specific exceptions caught above retry at once.
        For attempt As Integer = 0 To 2
            Try
                Return File.ReadAllText(fileName)
            Catch ex As FileNotFoundException
            Catch ex As DirectoryNotFoundException
            Catch ex As NotSupportedException
            Catch ex As UnauthorizedAccessException
            Catch ex As System.Security.SecurityException
            Catch ex As IOException
                Thread.Sleep(100)
            End Try
        Next

        Return Nothing
    End Function

    Friend Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))
        ' Each row pairs an existing key in column 0 with an alias in column 1, which gets that
        ' key's value and overwrites any earlier alias value.
        For i As Integer = 0 To synonyms.GetLength(0) - 1
            If values.ContainsKey(synonyms(i, 0)) Then
                values(synonyms(i, 1)) = values(synonyms(i, 0))
            End If
        Next
    End Sub

    ''' <summary>
    ''' For a field Market Cap holding "1.5B", only Market Cap $ is added, as 1500000000, because
    ''' the name contains a space; strings that do not parse and values of other types such as Long
    ''' are left alone.
    ''' </summary>
    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each name In fields
            Dim value As Object = Nothing
            If values.TryGetValue(name, value) AndAlso value IsNot Nothing Then
                Dim s As String = TryCast(value, String)
                If s IsNot Nothing Then
                    Dim d As Double
                    If TryParseNumber(s, d) Then
                        If name.IndexOf(" "c) < 0 Then
                            values(name & "$") = d
                        End If
                        values(name & " $") = d
                    End If
                ElseIf TypeOf (value) Is Double OrElse TypeOf (value) Is Integer Then
                    If name.IndexOf(" "c) < 0 Then
                        values(name & "$") = value
                    End If
                    values(name & " $") = value
                End If
            End If
        Next
    End Sub

    Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object))
        ' Iterating over a snapshot lets keys be added inside the loop; unlike the overload above,
        ' every key gets both suffixed forms.
        For Each kvp In values.ToArray
            Dim s As String = TryCast(kvp.Value, String)
            If s IsNot Nothing Then
                Dim d As Double
                If TryParseNumber(s, d) Then
                    values(kvp.Key & "$") = d
                    values(kvp.Key & " $") = d
                End If
            ElseIf TypeOf (kvp.Value) Is Double OrElse TypeOf (kvp.Value) Is Integer Then
                values(kvp.Key & "$") = kvp.Value
                values(kvp.Key & " $") = kvp.Value
            End If
        Next
    End Sub

    Friend Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))
        For Each kvp In values.ToArray
            ' A key that starts with a space is skipped, and an existing key with the joined name
            ' keeps its own value.
            If kvp.Key.IndexOf(" "c) > 0 Then
                Dim name As String = kvp.Key.Replace(" ", "")
                If Not values.ContainsKey(name) Then values(name) = kvp.Value
            End If
        Next
    End Sub

    Friend Shared Sub RemoveFields(values As IDictionary(Of String, Object), fields As IList(Of String))
        For Each name In fields
            values.Remove(name)
        Next
    End Sub

    Friend Shared Function GetNumberValue(value As String) As Object
        ' Null or empty input comes back unchanged; otherwise the result is a Double when
        ' TryParseNumber accepts the text, and the original string when it does not.
        If String.IsNullOrEmpty(value) Then Return value

        Dim d As Double
        If TryParseNumber(value, d) Then Return d

        Return value
    End Function

    Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
        Dim ratio As Double = 1
        ' Only one trailing suffix is removed and the match is case-sensitive, so "3K" gives 3000
        ' and "12.5%" gives 0.125, but "3k" fails.
        If value.EndsWith("B", StringComparison.Ordinal) Then
            ratio = 1000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
            ratio = 1000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
            ratio = 1000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
            ratio = 1000000000000
            value = value.Remove(value.Length - 1)
        ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
            ratio = 0.01
            value = value.Remove(value.Length - 1)
        End If

        ' NumberStyles.Number allows signs, a decimal point and comma separators but no exponent,
        ' so "1,234.5M" gives 1234500000.
        If Double.TryParse(value, NumberStyles.Number,
                CultureInfo.InvariantCulture, v) Then
            v = v * ratio
            Return True
        End If

        Return False
    End Function

    Friend Shared Function GetDouble(value As String) As Object
        Dim d As Double = 0

        ' Placeholders for missing data give Nothing rather than zero.
        If String.IsNullOrEmpty(value) _
            OrElse String.Equals(value, "N/A", StringComparison.Ordinal) _
            OrElse String.Equals(value, "NaN", StringComparison.Ordinal) _
            OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        End If

        If Double.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent,
            CultureInfo.InvariantCulture, d) Then
            Return d
        End If

        ' Try ratio
        If Double.TryParse(value.Replace("%", ""), NumberStyles.Number Or NumberStyles.AllowExponent,
            CultureInfo.InvariantCulture, d) Then
            ' This point is reached when the text parses only after percent signs are removed, so
            ' "4.2%" gives 0.042; suffixed text such as "1.5B" is returned as the original string.
            Return d / 100
        End If

        Return value
    End Function

    Friend Shared Function GetPercent(value As String) As Object
        Dim d As Double = 0

        If String.IsNullOrEmpty(value) _
            OrElse String.Equals(value, "N/A", StringComparison.Ordinal) _
            OrElse String.Equals(value, "NaN", StringComparison.Ordinal) _
            OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        End If

        ' Unlike GetDouble, the value is always divided by 100, so "5" and "5%" both give 0.05.
        If Double.TryParse(value.Replace("%", ""), NumberStyles.Number,
            CultureInfo.InvariantCulture, d) Then
            Return d / 100
        End If

        Return value
    End Function

    Friend Shared Function GetInteger(value As String) As Object
        Dim i As Integer = 0
        Dim l As Int64 = 0

        If String.IsNullOrEmpty(value) _
            OrElse String.Equals(value, "N/A", StringComparison.Ordinal) _
            OrElse String.Equals(value, "NaN", StringComparison.Ordinal) _
            OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
            Return Nothing
        End If

        ' No decimal point is allowed, so "1.5" falls through both attempts and is returned as
        ' text.
        If Integer.TryParse(value,
            NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands,
            CultureInfo.InvariantCulture, i) Then
            Return i
        End If

        ' Try Long
        If Int64.TryParse(value,
            NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands,
            CultureInfo.InvariantCulture, l) Then
            Return l
        End If

        Return value
    End Function
End Class
