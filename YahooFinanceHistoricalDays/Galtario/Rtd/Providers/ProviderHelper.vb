' Shared helpers for real-time data providers. They load a cached data file, parse numeric strings
' into doubles, add derived keys to value dictionaries, and build sample parameter sets.
' GetDataFromFile reads the file with GetFileText and passes the text to a caller-supplied
' GetDataFunction. It then checks DeletedDataFiles to choose the outcome. On a file's first
' failure it deletes the file and returns -10. After a later -10, it marks the values static and
' reports success. CheckFileValues applies the same policy to values that are already parsed. The
' number converters all build on TryParseNumber or the invariant-culture Double parser.
Imports System.Threading
Imports System.Globalization
Imports System.IO

Namespace Galtario.Rtd.Providers
    Friend Class ProviderHelper
        ''' <summary>
        ''' Shared by all callers and compared case-insensitively. A name is here while its file has
        ''' failed and been deleted, and it is removed on the next success.
        ''' </summary>
        Private Shared DeletedDataFiles As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' Returns -1 for missing input without touching the file. Otherwise it returns 0 on
        ''' success or -10 after a first failure that deleted the file; a -10 result on a file
        ''' already recorded also becomes 0, after marking the values static. Any other failing code
        ''' on a recorded file is passed through.
        ''' </summary>
        Friend Shared Function GetDataFromFile(keys As IList(Of String), values As IDictionary(Of String, Object), fileName As String, getData As GetDataFunction) As Integer
            If keys Is Nothing OrElse keys.Count = 0 OrElse values Is Nothing OrElse String.IsNullOrEmpty(fileName) Then
                Return -1
            End If

            ' Text may be Nothing if all read attempts failed, and getData must accept that.
            Dim text As String = GetFileText(fileName)
            Dim result As Integer = getData(keys, values, text)

            ' A success clears any earlier failure record, so a later failure will delete the file
            ' again.
            If result = 0 Then
                DeletedDataFiles.Remove(fileName)
            ElseIf Not DeletedDataFiles.Contains(fileName) Then
                Try
                    ' The name is recorded before the delete, so a delete that throws still counts
                    ' as the first failure.
                    DeletedDataFiles.Add(fileName)
                    File.Delete(fileName)
                Catch ex As Exception
                End Try
                Return -10
            ElseIf result = -10 Then
                values("rtd_StaticValues") = 1
                Return 0
            End If

            Return result
        End Function

        ''' <summary>
        ''' Same deletion policy as GetDataFromFile, applied to a dictionary the caller has already
        ''' filled. It returns 1 when there are values, -10 after deleting on the first empty
        ''' result, and 0 with rtd_StaticValues set on a repeat.
        ''' </summary>
        Friend Shared Function CheckFileValues(fileName As String, values As IDictionary(Of String, Object)) As Integer
            If values.Count = 0 Then
                If Not DeletedDataFiles.Contains(fileName) Then
                    Try
                        ' Here the delete runs before the name is recorded, so if it throws, the
                        ' next empty call tries to delete again.
                        File.Delete(fileName)
                        DeletedDataFiles.Add(fileName)
                    Catch ex As Exception
                    End Try
                    Return -10
                Else
                    values("rtd_StaticValues") = 1
                    Return 0
                End If
            Else
                ' Values came back, so the file is no longer treated as failed.
                DeletedDataFiles.Remove(fileName)
            End If

            Return 1
        End Function

        ''' <summary>
        ''' Makes at most three read attempts and returns Nothing for an empty name or when every
        ''' attempt fails.
        ''' </summary>
        Friend Shared Function GetFileText(fileName As String) As String
            If String.IsNullOrEmpty(fileName) Then Return Nothing

            ' The more specific exceptions above IOException are caught with empty handlers, so
            ' the loop retries them at once. Only a plain IOException, such as a sharing lock,
            ' waits 100 ms first.
            For i As Integer = 0 To 2
                Try
                    Return File.ReadAllText(fileName)
                Catch ex As FileNotFoundException
                Catch ex As DirectoryNotFoundException
                Catch ex As NotSupportedException
                Catch ex As UnauthorizedAccessException
                Catch ex As Security.SecurityException
                Catch ex As IOException
                    Thread.Sleep(100)
                End Try
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Each row maps column 0 (source key) to column 1 (alias), and the source value is copied
        ''' to the alias only when the source exists. Rows run in order, so a later row with the
        ''' same alias overwrites an earlier one.
        ''' </summary>
        Friend Shared Sub AddSynonyms(values As IDictionary(Of String, Object), synonyms As String(,))
            For i As Integer = 0 To synonyms.GetLength(0) - 1
                If values.ContainsKey(synonyms(i, 0)) Then
                    values(synonyms(i, 1)) = values(synonyms(i, 0))
                End If
            Next
        End Sub

        ''' <summary>
        ''' For each listed field holding a numeric string, Double or Integer, adds "name $" and,
        ''' when the name has no space, also "name$". For example, Price = "1.2K" gives Price$ =
        ''' 1200 and "Price $" = 1200. Unparsable strings and other numeric types, such as Long, are
        ''' left without derived keys.
        ''' </summary>
        Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object), fields As IList(Of String))
            Dim value As Object
            Dim v As Double

            For Each name As String In fields
                value = Nothing
                If values.TryGetValue(name, value) AndAlso value IsNot Nothing Then
                    If TypeOf value Is String Then
                        If TryParseNumber(CStr(value), v) Then
                            If name.IndexOf(" "c) < 0 Then
                                values(name & "$") = v
                            End If
                            values(name & " $") = v
                        End If
                    ElseIf TypeOf value Is Double OrElse TypeOf value Is Integer Then
                        If name.IndexOf(" "c) < 0 Then
                            values(name & "$") = value
                        End If
                        values(name & " $") = value
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Same as the overload above, but it covers every existing key and always adds both
        ''' suffixed forms, even for keys with spaces.
        ''' </summary>
        Friend Shared Sub AddNumberValues(values As IDictionary(Of String, Object))
            ' A snapshot is taken so that adding keys inside the loop does not change the
            ' collection being enumerated.
            Dim pairs As KeyValuePair(Of String, Object)() = values.ToArray()
            Dim v As Double

            For Each pair As KeyValuePair(Of String, Object) In pairs
                If TypeOf pair.Value Is String Then
                    If TryParseNumber(CStr(pair.Value), v) Then
                        values(pair.Key & "$") = v
                        values(pair.Key & " $") = v
                    End If
                ElseIf TypeOf pair.Value Is Double OrElse TypeOf pair.Value Is Integer Then
                    values(pair.Key & "$") = pair.Value
                    values(pair.Key & " $") = pair.Value
                End If
            Next
        End Sub

        ''' <summary>
        ''' For example, "Last Price" also becomes "LastPrice" unless that key already exists;
        ''' existing keys always win.
        ''' </summary>
        Friend Shared Sub AddNameWithoutSpaces(values As IDictionary(Of String, Object))
            Dim pairs As KeyValuePair(Of String, Object)() = values.ToArray()

            For Each pair As KeyValuePair(Of String, Object) In pairs
                ' The test is > 0 rather than >= 0, so a key whose only space is at position 0 is
                ' skipped.
                If pair.Key.IndexOf(" "c) > 0 Then
                    Dim name As String = pair.Key.Replace(" ", "")
                    If Not values.ContainsKey(name) Then
                        values(name) = pair.Value
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Missing names are ignored, since Remove just returns False.
        ''' </summary>
        Friend Shared Sub RemoveFields(values As IDictionary(Of String, Object), fields As IList(Of String))
            For Each name As String In fields
                values.Remove(name)
            Next
        End Sub

        ''' <summary>
        ''' Returns the parsed Double when TryParseNumber succeeds; otherwise the input string is
        ''' returned unchanged, including Nothing or empty.
        ''' </summary>
        Friend Shared Function GetNumberValue(value As String) As Object
            If String.IsNullOrEmpty(value) Then Return value

            Dim v As Double
            If TryParseNumber(value, v) Then
                Return v
            End If

            Return value
        End Function

        ''' <summary>
        ''' Strips at most one trailing suffix, matched case-sensitively, and scales the result. For
        ''' example, "1.5B" gives 1.5e9, "12%" gives 0.12 and "3k" fails because lowercase is not a
        ''' suffix.
        ''' </summary>
        Friend Shared Function TryParseNumber(value As String, ByRef v As Double) As Boolean
            Dim multiplier As Double = 1

            If value.EndsWith("B", StringComparison.Ordinal) Then
                multiplier = 1000000000
                value = value.Remove(value.Length - 1)
            ElseIf value.EndsWith("M", StringComparison.Ordinal) Then
                multiplier = 1000000
                value = value.Remove(value.Length - 1)
            ElseIf value.EndsWith("K", StringComparison.Ordinal) Then
                multiplier = 1000
                value = value.Remove(value.Length - 1)
            ElseIf value.EndsWith("T", StringComparison.Ordinal) Then
                multiplier = 1000000000000
                value = value.Remove(value.Length - 1)
            ElseIf value.EndsWith("%", StringComparison.Ordinal) Then
                multiplier = 0.01
                value = value.Remove(value.Length - 1)
            End If

            ' NumberStyles.Number allows a sign, thousands commas, a decimal point and surrounding
            ' spaces but no exponent, so "1e3" fails.
            If Double.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
                v *= multiplier
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Placeholder strings give Nothing. Plain numbers, including exponents, become Doubles.
        ''' For example, "2.5%" has every % stripped and gives 0.025. Anything else, including
        ''' "1.5B", is returned as the original string.
        ''' </summary>
        Friend Shared Function GetDouble(value As String) As Object
            Dim v As Double = 0

            If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
                Return Nothing
            ElseIf Double.TryParse(value, NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, v) Then
                Return v
            ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Number Or NumberStyles.AllowExponent, CultureInfo.InvariantCulture, v) Then
                Return v / 100
            End If

            Return value
        End Function

        ''' <summary>
        ''' The result is divided by 100 whether or not a % sign was present, so "2.5" and "2.5%"
        ''' both give 0.025.
        ''' </summary>
        Friend Shared Function GetPercent(value As String) As Object
            Dim v As Double = 0

            If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
                Return Nothing
            ElseIf Double.TryParse(value.Replace("%", ""), NumberStyles.Number, CultureInfo.InvariantCulture, v) Then
                Return v / 100
            End If

            Return value
        End Function

        ''' <summary>
        ''' Tries Integer first and falls back to Long for larger values, so "3,000,000,000" comes
        ''' back as a Long. Decimal points are not allowed, so "1.5" is returned as the string.
        ''' </summary>
        Friend Shared Function GetInteger(value As String) As Object
            Dim intValue As Integer = 0
            Dim longValue As Long = 0

            If String.IsNullOrEmpty(value) OrElse String.Equals(value, "N/A", StringComparison.Ordinal) OrElse String.Equals(value, "NaN", StringComparison.Ordinal) OrElse String.Equals(value, "-", StringComparison.Ordinal) Then
                Return Nothing
            ElseIf Integer.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, intValue) Then
                Return intValue
            ElseIf Long.TryParse(value, NumberStyles.AllowLeadingWhite Or NumberStyles.AllowTrailingWhite Or NumberStyles.AllowLeadingSign Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, longValue) Then
                Return longValue
            End If

            Return value
        End Function

        ''' <summary>
        ''' Matching ignores case because the name is upper-cased first. For example, "bs" and
        ''' "BalanceSheet" both give "bs_q". Unknown names give Nothing.
        ''' </summary>
        Friend Shared Function GetReportType(name As String) As String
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
        ''' Builds the reverse of AddSynonyms' mapping, from alias to source column, and does
        ''' nothing when the target dictionary is Nothing.
        ''' </summary>
        Friend Shared Sub GetSynonyms(synonyms As IDictionary(Of String, String), columnSynonyms As String(,))
            If synonyms IsNot Nothing Then
                For i As Integer = 0 To columnSynonyms.GetLength(0) - 1
                    synonyms(columnSynonyms(i, 1)) = columnSynonyms(i, 0)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Keys are case-insensitive, so "refreshinterval" finds the same entry.
        ''' </summary>
        Friend Shared Function GetSettings(refreshInterval As Integer, parameters As Object) As IDictionary(Of String, Object)
            Return New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"RefreshInterval", refreshInterval},
                {"Parameters", parameters}
            }

        End Function

        ''' <summary>
        ''' Each parameter builder returns case-insensitive entries keyed by a label. Each entry
        ''' holds rows whose first item is a parameter name, the second a Boolean flag, and the rest
        ''' sample values.
        ''' </summary>
        Friend Shared Function GetSymbolParameters() As Dictionary(Of String, IList(Of IList(Of Object)))
            Return GetSymbolParameters("AAPL")
        End Function

        Friend Shared Function GetSymbolParameters(symbol As String) As Dictionary(Of String, IList(Of IList(Of Object)))
            Return New Dictionary(Of String, IList(Of IList(Of Object)))(StringComparer.OrdinalIgnoreCase) From {
                {"Symbol", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, symbol}
                }}
            }
        End Function

        Friend Shared Function GetCurrencyParameters() As Dictionary(Of String, IList(Of IList(Of Object)))
            Return New Dictionary(Of String, IList(Of IList(Of Object)))(StringComparer.OrdinalIgnoreCase) From {
                {"Symbol", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "USDEUR=X", "USDEUR", "USD-EUR", "USD_EUR", "USD/EUR"}
                }}
            }
        End Function

        Friend Shared Function GetOptionParameters() As Dictionary(Of String, IList(Of IList(Of Object)))
            Return New Dictionary(Of String, IList(Of IList(Of Object)))(StringComparer.OrdinalIgnoreCase) From {
                {"Symbol", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Option Code", False, "AAPL180119C00150000"}
                }},
                {"Parts", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "AAPL"},
                    New List(Of Object) From {"Expiry", False, #1/19/2018#},
                    New List(Of Object) From {"Strike", False, 150},
                    New List(Of Object) From {"Type", True, "CALL", "PUT", "C", "P"}
                }}
            }
        End Function

        ''' <summary>
        ''' The "Date" sample is computed on each call from the current date through
        ''' GetLastTradeDate, so it changes from day to day.
        ''' </summary>
        Friend Shared Function GetHistoricalPricesParameters() As Dictionary(Of String, IList(Of IList(Of Object)))
            Return New Dictionary(Of String, IList(Of IList(Of Object)))(StringComparer.OrdinalIgnoreCase) From {
                {"Last Date", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "AAPL"}
                }},
                {"Zero Date", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "AAPL"},
                    New List(Of Object) From {"Date", True, 0}
                }},
                {"Date", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "AAPL"},
                    New List(Of Object) From {"Date", False, GetLastTradeDate(Today.AddDays(-1))}
                }},
                {"Trading days", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "AAPL"},
                    New List(Of Object) From {"Mode", True, "TradingDay"}
                }},
                {"Aggregates", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "AAPL"},
                    New List(Of Object) From {"Day", False, 1}
                }}
            }
        End Function

        Friend Shared Function GetFinancialParameters() As Dictionary(Of String, IList(Of IList(Of Object)))
            Return New Dictionary(Of String, IList(Of IList(Of Object)))(StringComparer.OrdinalIgnoreCase) From {
                {"Symbol", New List(Of IList(Of Object)) From {
                    New List(Of Object) From {"Symbol", False, "AAPL"},
                    New List(Of Object) From {"Report Type", True,
                        "BalanceSheet", "BS", "BS_Q", "BalanceSheetAnnual", "BS_A",
                        "CashFlow", "CF", "CF_Q", "CashFlowAnnual", "CF_A",
                        "IncomeStatement", "IS", "IS_Q", "IncomeStatementAnnual", "IS_A"},
                    New List(Of Object) From {"Column", True, 1, 2, 3, 4, 5}
                }}
            }
        End Function

        ''' <summary>
        ''' Steps back to the previous weekday, skipping weekends only; holidays are not considered
        ''' and the time part is kept. For example, Tuesday gives Monday, while Sunday and Monday
        ''' both give Friday.
        ''' </summary>
        Friend Shared Function GetLastTradeDate(dt As Date) As Date
            Select Case dt.DayOfWeek
                Case DayOfWeek.Sunday
                    Return dt.AddDays(-2)
                Case DayOfWeek.Monday
                    Return dt.AddDays(-3)
                Case Else
                    Return dt.AddDays(-1)
            End Select
        End Function

        ''' <summary>
        ''' Tries the exact formats first, then falls back to an OLE Automation serial number. "0"
        ''' and empty input always fail.
        ''' </summary>
        Friend Shared Function TryParseKeysDate(value As String, ByRef dt As Date) As Boolean
            If String.IsNullOrEmpty(value) OrElse value = "0" Then Return False
            ' Uses an ordinal string comparison, so short colon-free strings that sort above "0",
            ' such as "42", are rejected rather than read as serials. Strings starting with "-" or
            ' "." sort below "0" and skip this check.
            If value > "0" AndAlso value.IndexOf(":"c) < 0 AndAlso value.Length < 5 Then Return False

            ' With NoCurrentDateDefault, the time-only formats give a time on the minimum date
            ' instead of today's date.
            If Date.TryParseExact(value, {"yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "d-MMM-yy", "H:mm:ss", "H:mm"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, dt) Then
                Return True
            Else
                Dim v As Double
                If Double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, v) AndAlso v > -657435.0 AndAlso v < 2958466.0 Then
                    ' Any other number within the range that FromOADate accepts is read as an OLE
                    ' Automation serial.
                    dt = Date.FromOADate(v)
                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' The callback receives the requested keys, the dictionary to fill and the file text,
        ''' which may be Nothing. GetDataFromFile treats 0 as success and -10 as the failure that
        ''' triggers its delete-or-static handling.
        ''' </summary>
        Friend Delegate Function GetDataFunction(keys As IList(Of String), values As IDictionary(Of String, Object), text As String) As Integer
    End Class
End Namespace
