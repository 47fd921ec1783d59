' Turns JSON text into nested Dictionary(Of String, Object) and List(Of Object) trees, or into
' flat name/value dictionaries, and converts raw value text into typed values. Both parsers scan
' the characters once. They keep a stack of open containers and the start index of the pending
' text, and they do not check that the JSON is well formed. Values stay raw substrings until a
' convert function or GetJsonTypedValue types them. GetJsonObject and its wrappers walk a parsed
' tree by keys and indexes. AddJsonToDictionary flattens a tree one level into a row, and
' PrintJsonObject writes a tree to the console.
Imports System.Globalization

Friend NotInheritable Class JsonHelper

    ''' <summary>
    ''' Every member is shared, and the private constructor stops instances from being created.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function ParseJson(json As String) As Object
        Return ParseJson(json, Nothing)
    End Function

    ''' <summary>
    ''' Returns the first container opened. Scalar values are the raw substrings between separators,
    ''' untrimmed and with their quotes, unless convertFunction maps them. For example,
    ''' {"a":[1,2],"b":"x"} gives a dictionary whose a is a list of the strings 1 and 2, and whose b
    ''' is x still wrapped in double quotes.
    ''' </summary>
    Friend Shared Function ParseJson(json As String, convertFunction As Func(Of String, Object)) As Object

        If String.IsNullOrEmpty(json) Then
            Return Nothing
        End If

        Dim output As Object = Nothing
        ' Holds the open containers with the innermost last; each value goes into the last entry.
        Dim dataStack As New List(Of Object)
        Dim insideString As Boolean = False
        Dim dataValue As Object = Nothing
        Dim dataName As String = Nothing
        Dim ch As Char
        Dim container As Object = Nothing
        ' Marks where the pending name or value text begins: one past the last bracket, colon or
        ' comma, or -1 after a closing bracket.
        Dim startIndex As Integer = 0

        For i As Integer = 0 To json.Length - 1

            ch = json.Chars(i)

            ' Every double quote that no backslash escapes flips the string state, so brackets,
            ' commas and colons inside quotes are ignored.
            If insideString AndAlso ch = "\"c Then
                ' Skips the character after a backslash, so an escaped quote does not end the
                ' string; the backslash stays in the raw text.
                i += 1
            ElseIf ch = """"c Then
                insideString = Not insideString
            ElseIf Not insideString Then

                Select Case json.Chars(i)

                    Case ":"c
                        ' The name is the text from startIndex to the colon. Its quotes are
                        ' removed by dropping the first and last character, so "a" becomes a.
                        dataName = json.Substring(startIndex, i - startIndex).Trim()
                        If dataName.StartsWith("""", StringComparison.Ordinal) Then
                            dataName = dataName.Substring(1, dataName.Length - 2)
                        End If
                        startIndex = i + 1

                    Case ","c, "]"c, "}"c

                        ' startIndex is -1 right after a closing bracket, so the ',' or '}'
                        ' following a nested container stores nothing; nor does an empty one.
                        If startIndex > 0 AndAlso (ch = ","c OrElse json.Substring(startIndex, i - startIndex).Trim().Length > 0) Then

                            ' The value is not trimmed, so in {"a": 1} it is " 1" with the space,
                            ' and convertFunction receives that text.
                            dataValue = json.Substring(startIndex, i - startIndex)
                            If convertFunction IsNot Nothing Then
                                dataValue = convertFunction(CStr(dataValue))
                            End If

                            If TypeOf dataStack(dataStack.Count - 1) Is IDictionary(Of String, Object) Then
                                ' Inside a dictionary, a value with no name before it is dropped.
                                If Not String.IsNullOrEmpty(dataName) Then
                                    CType(dataStack(dataStack.Count - 1), IDictionary(Of String, Object))(dataName) = dataValue
                                End If
                            ElseIf TypeOf dataStack(dataStack.Count - 1) Is List(Of Object) Then
                                CType(dataStack(dataStack.Count - 1), IList(Of Object)).Add(dataValue)
                            End If

                        End If

                        If ch = ","c Then
                            startIndex = i + 1
                        Else
                            ' Popping makes the parent the target of the following values again.
                            dataStack.RemoveAt(dataStack.Count - 1)
                            startIndex = -1
                        End If

                    Case "["c, "{"c

                        If ch = "["c Then
                            container = New List(Of Object)
                        Else
                            container = New Dictionary(Of String, Object)
                        End If

                        ' The first container becomes the result. A nested one is stored in its
                        ' parent under the current name, or appended to the parent list, before it
                        ' is pushed.
                        If dataStack.Count = 0 Then
                            output = container
                        ElseIf TypeOf dataStack(dataStack.Count - 1) Is IDictionary(Of String, Object) Then
                            CType(dataStack(dataStack.Count - 1), IDictionary(Of String, Object))(dataName) = container
                        ElseIf TypeOf dataStack(dataStack.Count - 1) Is List(Of Object) Then
                            CType(dataStack(dataStack.Count - 1), IList(Of Object)).Add(container)
                        End If
                        dataStack.Add(container)
                        startIndex = i + 1
                        ' Cleared so that a value in the new container cannot reuse the parent's
                        ' key.
                        dataName = Nothing

                End Select

            End If

        Next

        ' With no bracket outside quotes nothing was built, so the input comes back unchanged; 42
        ' is returned as the string 42 without convertFunction.
        If output Is Nothing Then
            Return json
        End If

        Return output
    End Function

    ''' <summary>
    ''' Returns Nothing when the walk fails or ends on something that is not a list.
    ''' </summary>
    Public Shared Function GetJsonList(json As Object, ParamArray paths As Object()) As IList(Of Object)
        Dim data = GetJsonObject(json, paths)
        Return TryCast(data, IList(Of Object))
    End Function

    ''' <summary>
    ''' paths is a plain array here, not a ParamArray, so callers must pass an array.
    ''' </summary>
    Public Shared Function GetJsonDictionary(json As Object, paths As Object()) As IDictionary(Of String, Object)
        Dim data = GetJsonObject(json, paths)
        Return TryCast(data, IDictionary(Of String, Object))
    End Function

    ''' <summary>
    ''' Each step indexes a list with CInt(path) or looks up a dictionary key with CStr(path). A
    ''' missing key, an index past the end, a null, or a scalar reached before the last step returns
    ''' Nothing. With no steps the input itself comes back. For the tree above, the steps "a", 1
    ''' give the string 2.
    ''' </summary>
    Public Shared Function GetJsonObject(json As Object, ParamArray paths As Object()) As Object
        Dim data As Object = json

        For Each path As Object In paths
            If data Is Nothing Then
                Return Nothing
            End If
            If TypeOf data Is IList(Of Object) Then
                Dim list = CType(data, IList(Of Object))
                Dim i = CInt(path)
                If i >= list.Count Then
                    Return Nothing
                End If
                data = list(i)
            ElseIf TypeOf data Is IDictionary(Of String, Object) Then
                ' TryGetValue writes straight into data, which moves the walk one level down.
                If Not CType(data, IDictionary(Of String, Object)).TryGetValue(CStr(path), data) Then
                    Return Nothing
                End If
            Else
                'cannot parse path
                Return Nothing
            End If
        Next

        Return data

    End Function

    ''' <summary>
    ''' Writes a tree to the console, indenting two spaces per level.
    ''' </summary>
    Friend Shared Sub PrintJsonObject(value As Object)
        PrintJsonObject(value, Nothing, "")
    End Sub

    Private Shared Sub PrintJsonObject(value As Object, name As String, offset As String)
        ' A null value prints nothing, not even its name.
        If value Is Nothing Then
            Return
        End If
        If TypeOf value Is IDictionary(Of String, Object) Then
            Console.WriteLine("{0}{1}{{", offset, name + If(String.IsNullOrEmpty(name), "", " "))
            For Each kvp In CType(value, IDictionary(Of String, Object))
                PrintJsonObject(kvp.Value, kvp.Key, offset & "  ")
            Next
            Console.WriteLine("{0}}}", offset)
        ElseIf TypeOf value Is List(Of Object) Then
            Console.WriteLine("{0}{1}[", offset, name + If(String.IsNullOrEmpty(name), "", " "))
            For Each kvp In CType(value, List(Of Object))
                PrintJsonObject(kvp, Nothing, offset & "  ")
            Next
            Console.WriteLine("{0}]", offset)
        Else
            If String.IsNullOrEmpty(name) Then
                Console.WriteLine("{0}{1}", offset, value)
            Else
                Console.WriteLine("{0}{1}:{2}", offset, name, value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes True, so dictionaries inside lists are flattened too.
    ''' </summary>
    Public Shared Sub AddJsonToDictionary(row As IDictionary(Of String, Object), json As IDictionary(Of String, Object))
        AddJsonToDictionary(row, json, True)
    End Sub

    ''' <summary>
    ''' Copies json into row one level deep and overwrites existing row keys. A scalar keeps its
    ''' key, and a nested dictionary's scalar fields become key_field. With includeListValues, each
    ''' dictionary item of a list gives key_index_field. Deeper lists and dictionaries are skipped,
    ''' and an empty dictionary sets its key to Nothing. For example,
    ''' {"q":{"raw":5},"l":[{"x":1},{"x":2}]} adds q_raw=5, l_0_x=1 and l_1_x=2.
    ''' </summary>
    Public Shared Sub AddJsonToDictionary(row As IDictionary(Of String, Object), json As IDictionary(Of String, Object), includeListValues As Boolean)
        For Each kvp In json
            If kvp.Value Is Nothing Then
                row(kvp.Key) = kvp.Value
            ElseIf TypeOf kvp.Value Is IList(Of Object) Then
                If includeListValues Then
                    Dim list = CType(kvp.Value, IList(Of Object))
                    For i As Integer = 0 To list.Count - 1
                        Dim item = list(i)
                        ' Only dictionary items are flattened. The index still counts skipped
                        ' items, so each name keeps the item's position in the list.
                        If item Is Nothing OrElse TypeOf item Is IList(Of Object) OrElse Not TypeOf item Is IDictionary(Of String, Object) Then
                            'skip
                        Else
                            For Each field In CType(item, IDictionary(Of String, Object))
                                If field.Value Is Nothing Then
                                    row(kvp.Key & "_" & i.ToString("G", CultureInfo.InvariantCulture) & "_" & field.Key) = field.Value
                                ElseIf TypeOf field.Value Is IList(Of Object) OrElse TypeOf field.Value Is IDictionary(Of String, Object) Then
                                    'skip
                                Else
                                    row(kvp.Key & "_" & i.ToString("G", CultureInfo.InvariantCulture) & "_" & field.Key) = field.Value
                                End If
                            Next
                        End If
                    Next
                End If
            ElseIf TypeOf kvp.Value Is IDictionary(Of String, Object) Then
                Dim dict = CType(kvp.Value, IDictionary(Of String, Object))
                If dict.Count = 0 Then
                    row(kvp.Key) = Nothing
                Else
                    For Each field In dict
                        If field.Value Is Nothing Then
                            row(kvp.Key & "_" & field.Key) = field.Value
                        ElseIf TypeOf field.Value Is IList(Of Object) OrElse TypeOf field.Value Is IDictionary(Of String, Object) Then
                            'skip
                        Else
                            row(kvp.Key & "_" & field.Key) = field.Value
                        End If
                    Next
                End If
            Else
                row(kvp.Key) = kvp.Value
            End If
        Next
    End Sub

    'key value parsing to dictionary

    <DebuggerDisplay("{Name}")>
    Private Class JsonElementInfo

        ''' <summary>
        ''' The enclosing element's FullName plus an underscore, or empty for the root.
        ''' </summary>
        Public Parent As String
        Public Name As String
        Public IsArray As Boolean
        ''' <summary>
        ''' Counts the commas seen in this element. FullName uses it only for arrays; objects use
        ''' Name, which is set at each colon.
        ''' </summary>
        Public Index As Integer = 0

        ''' <summary>
        ''' The second item of an array under key a has FullName a_1, and key c of an object under b
        ''' has b_c.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                If IsArray Then
                    Return Parent & Index.ToString("G", CultureInfo.InvariantCulture)
                End If
                Return Parent & Name
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Flattens like the string overload, then types each raw value with GetJsonTypedValue; keys
    ''' already in values are overwritten.
    ''' </summary>
    Friend Shared Sub ParseJsonToDictionary(json As String, values As IDictionary(Of String, Object), removePrefixes As IList(Of String))
        Dim dict As New Dictionary(Of String, String)
        ParseJsonToDictionary(json, dict, removePrefixes)
        For Each kvp In dict
            values(kvp.Key) = GetJsonTypedValue(kvp.Value)
        Next
    End Sub

    ''' <summary>
    ''' Stores every scalar under a name built from the keys and array indexes on its path, joined
    ''' by underscores; containers get no entry of their own. For {"a":[1,2],"b":{"c":3}} the result
    ''' is a_0=1, a_1=2 and b_c=3, with the values kept as raw text.
    ''' </summary>
    Friend Shared Sub ParseJsonToDictionary(json As String, values As IDictionary(Of String, String), removePrefixes As IList(Of String))

        If String.IsNullOrEmpty(json) Then
            Return
        End If

        Dim dataStack As New List(Of JsonElementInfo)
        Dim insideString As Boolean = False
        Dim dataName As String = Nothing
        Dim ch As Char
        Dim element As JsonElementInfo = Nothing
        Dim startIndex As Integer = 0
        For i As Integer = 0 To json.Length - 1
            ch = json.Chars(i)
            If insideString AndAlso ch = "\"c Then
                i += 1
            ElseIf ch = """"c Then
                insideString = Not insideString
            ElseIf Not insideString Then
                Select Case json.Chars(i)

                    Case ":"c
                        dataName = json.Substring(startIndex, i - startIndex).Trim()
                        If dataName.StartsWith("""", StringComparison.Ordinal) Then
                            dataName = dataName.Substring(1, dataName.Length - 2)
                        End If
                        ' The key is stored on the open element, so its FullName names the current
                        ' member.
                        dataStack(dataStack.Count - 1).Name = dataName
                        startIndex = i + 1

                    Case ","c, "]"c, "}"c

                        ' An empty container stores nothing.
                        If startIndex > 0 AndAlso (ch = ","c OrElse json.Substring(startIndex, i - startIndex).Trim().Length > 0) Then

                            Dim value As String = json.Substring(startIndex, i - startIndex)
                            Dim name As String = dataStack(dataStack.Count - 1).FullName
                            If removePrefixes IsNot Nothing Then
                                For Each prefix As String In removePrefixes
                                    ' Prefixes are tried in list order, each on the already
                                    ' shortened name, so more than one can be removed.
                                    If Not String.IsNullOrEmpty(prefix) AndAlso name.StartsWith(prefix, StringComparison.Ordinal) Then
                                        name = name.Remove(0, prefix.Length)
                                    End If
                                Next
                            End If
                            ' A later value with the same name overwrites the earlier one.
                            values(name) = value

                        End If


                        If ch = ","c Then
                            startIndex = i + 1
                            ' Moves to the next array index. Objects are incremented too, but
                            ' their names do not use the index.
                            dataStack(dataStack.Count - 1).Index += 1
                        Else
                            dataStack.RemoveAt(dataStack.Count - 1)
                            ' -1 makes the separator after a nested container store nothing, since
                            ' that container has no value of its own.
                            startIndex = -1
                        End If

                    Case "["c, "{"c

                        element = New JsonElementInfo
                        ' Taken from the current element's FullName when the bracket opens; an
                        ' object at index 0 of list l gets the Parent l_0_.
                        element.Parent = If(dataStack.Count = 0, "", dataStack(dataStack.Count - 1).FullName & "_")
                        If ch = "["c Then
                            element.IsArray = True
                        End If
                        dataStack.Add(element)
                        startIndex = i + 1

                End Select

            End If

        Next

    End Sub

    ''' <summary>
    ''' Works like GetJsonTypedValue, except that a lone hyphen, quoted or not, becomes Nothing.
    ''' </summary>
    Friend Shared Function GetJsonFinanceTypedValue(s As String) As Object
        Dim value As Object = GetJsonTypedValue(s)
        If "-".Equals(value) Then
            Return Nothing
        End If
        Return value
    End Function

    ''' <summary>
    ''' Quotes are stripped first. Then percent, decimal, Boolean, Integer, Long and date forms are
    ''' tried in that order, and anything else is returned as text. Because quotes go first, a
    ''' quoted 42 also becomes the Integer 42.
    ''' </summary>
    Friend Shared Function GetJsonTypedValue(s As String) As Object

        If String.IsNullOrEmpty(s) Then
            Return s
        End If

        ' An empty quoted string gives String.Empty; only an unquoted null gives Nothing.
        If s.Length > 1 AndAlso s.StartsWith("""", StringComparison.Ordinal) AndAlso s.EndsWith("""", StringComparison.Ordinal) Then
            If s.Length = 2 Then
                Return String.Empty
            End If
            s = s.Substring(1, s.Length - 2)
        ElseIf String.Equals(s, "null", StringComparison.Ordinal) Then
            Return Nothing
        End If

        ' 12.5% gives 0.125. If the text before the percent sign does not parse, the text is
        ' returned.
        If s.EndsWith("%", StringComparison.Ordinal) Then
            Dim v As Double
            If Double.TryParse(s.Substring(0, s.Length - 1), NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
                Return v / 100
            Else
                Return s
            End If
        End If

        ' A dot after the first character selects Double parsing, with exponent and thousands
        ' separators allowed, so 1.5E3 gives 1500.0.
        If s.IndexOf("."c) > 0 Then
            Dim v As Double
            If Double.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint Or NumberStyles.AllowThousands Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, v) Then
                Return v
            Else
                Return s
            End If
        End If
        If "true".Equals(s) Then
            Return True
        End If
        If "false".Equals(s) Then
            Return False
        End If
        Dim i As Integer
        ' Whole numbers that fit stay Integer; larger ones such as 3000000000 fall through to
        ' Long.
        If Integer.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, i) Then
            Return i
        End If
        Dim l As Long
        If Long.TryParse(s, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, l) Then
            Return l
        End If
        Dim hyphen As Integer = s.IndexOf("-"c)
        ' Two hyphens with the first one past position 0 mark a date candidate. Only yyyy-MM-dd,
        ' optionally followed by HH:mm:ss, is accepted; otherwise the text is returned.
        If hyphen > 0 AndAlso s.LastIndexOf("-"c) > hyphen Then
            Dim dt As DateTime
            If DateTime.TryParseExact(s, New String() {"yyyy-MM-dd", "yyyy-MM-dd HH:mm:ss"}, CultureInfo.InvariantCulture, DateTimeStyles.None, dt) Then
                Return dt
            Else
                Return s
            End If
        ElseIf s.EndsWith(")\/", StringComparison.Ordinal) AndAlso s.StartsWith("\/Date(", StringComparison.OrdinalIgnoreCase) Then
            ' "\/Date(" and ")\/" take 7 and 3 characters, leaving the milliseconds and any time
            ' zone offset, which is left out. Long.Parse throws if the rest is not a plain integer.
            Dim ms As String = s.Substring(7, s.Length - 10)
            ' The search for an offset sign starts at index 1, so the minus of a negative count is
            ' kept; 1000+0100 becomes 1000.
            If ms.IndexOfAny(New Char() {"+"c, "-"c}, 1) > 0 Then ms = ms.Remove(ms.IndexOfAny(New Char() {"+"c, "-"c}, 1))
            Dim milliseconds As Long = Long.Parse(ms, NumberStyles.Integer, CultureInfo.InvariantCulture)
            ' These ticks are the Unix epoch, so 86400000 milliseconds gives one day after it,
            ' with DateTimeKind left unspecified.
            Return New DateTime(621355968000000000).AddMilliseconds(milliseconds)
        Else
            Return s
        End If

    End Function


End Class
