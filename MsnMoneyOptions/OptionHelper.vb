' Turns option request keys into a symbol, an expiry, a strike and a type, and builds the
' canonical option code from them. A single key is split by ParseOptionCode, while four keys are
' parsed one by one and the code is rebuilt by GetYahooOptionCode, so both paths produce the same
' code form. Outputs are ByRef and left unset on failure, and callers treat an empty symbol as
' failure.
#Region "Imports"

Imports System.Collections.Generic
Imports System.Globalization

#End Region ' Imports

Public Class OptionHelper

    ''' <summary>
    ''' Key counts other than 1 or 4 leave every output untouched. With four keys the date may be in
    ''' one of four patterns or be a number read as an OLE Automation date, and the type letter is
    ''' case-insensitive. The symbol is assigned last, so an unknown type or an unparseable date or
    ''' strike leaves it unset.
    ''' </summary>
    Friend Shared Sub GetOptionParameters( _
        ByVal keys As IList(Of String), _
        ByRef optionCode As String, _
        ByRef symbol As String, _
        ByRef expDate As DateTime, _
        ByRef strike As Double, _
        ByRef optionType As String)

        If (keys.Count = 1) Then
            ' YHOO140215C00010000
            optionCode = keys(0).Replace(vbCr, "").Replace(vbLf, "")
            ParseOptionCode(optionCode, symbol, expDate, strike, optionType)

            Return
        End If

        If (keys.Count = 4) Then
            ' YHOO
            ' 2014-02-15
            ' 10
            ' C

            '1	Symbol	   YHOO	 GOOG	 %SPX	  ^VIX
            '2	ExpDate	   yymmdd  MMMdd,yy  yy-mm-dd  MMMdd'yy	":2014-02-15"	AutoConvert
            '3	Strike	   10
            '4	OptionType  C

            Dim serialDate As Double = 0
            If (Not DateTime.TryParseExact(keys(1), _
                {"yyyy-MM-dd", _
                 "yyMMdd", _
                 "MMMdd,yy", _
                 "MMMdd\'yy"}, _
                CultureInfo.InvariantCulture, _
                DateTimeStyles.NoCurrentDateDefault, expDate)) Then

                If (Not Double.TryParse(keys(1), NumberStyles.Float, CultureInfo.InvariantCulture, serialDate)) Then
                    Return
                End If

                expDate = DateTime.FromOADate(serialDate)
            End If

            If (String.Equals(keys(3), "C", StringComparison.OrdinalIgnoreCase) OrElse _
                String.Equals(keys(3), "CALL", StringComparison.OrdinalIgnoreCase)) Then

                optionType = "CALL"
            ElseIf (String.Equals(keys(3), "P", StringComparison.OrdinalIgnoreCase) OrElse _
                String.Equals(keys(3), "PUT", StringComparison.OrdinalIgnoreCase)) Then

                optionType = "PUT"
            Else
                Return
            End If

            If (Double.TryParse(keys(2), NumberStyles.Float, CultureInfo.InvariantCulture, strike)) Then
                symbol = keys(0)
                optionCode = GetYahooOptionCode(symbol, expDate, strike, optionType)
            End If
        End If
    End Sub ' GetOptionParameters

    ''' <summary>
    ''' For example, "ABC140215C00010000": the first 1 or 2 is at index 3, and the first C or P
    ''' after it is at index 9. The index check of at least 7 requires six date digits plus at least
    ''' one symbol character. The date is the six characters before the letter. The strike
    ''' "00010000" has 8 digits, so 10000 / 1000 gives 10; 7 digits divide by 100 and 6 by 10. The
    ''' symbol keeps a leading "^", because that is stripped from optionCode only after the symbol
    ''' is cut.
    ''' </summary>
    Friend Shared Sub ParseOptionCode(ByRef optionCode As String, ByRef symbol As String, ByRef expDate As DateTime, ByRef strike As Double, ByRef optionType As String)
        If (String.IsNullOrEmpty(optionCode)) Then
            Return
        End If

        Dim i As Integer = optionCode.IndexOfAny(New Char() {"1"c, "2"c})
        If (i < 0) Then
            Return
        End If
        i = optionCode.IndexOfAny(New Char() {"C"c, "P"c}, i)
        If (i < 7) Then
            Return
        End If

        If (optionCode.Substring(i, 1) = "C") Then
            optionType = "CALL"
        Else
            optionType = "PUT"
        End If

        If ((Not DateTime.TryParseExact(optionCode.Substring(i - 6, 6), _
            "yyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, expDate)) OrElse _
            (Not Double.TryParse(optionCode.Substring(i + 1), NumberStyles.AllowLeadingWhite, CultureInfo.InvariantCulture, strike))) Then

            Return
        End If

        Select Case optionCode.Substring(i + 1).Length
            Case 8
                strike = strike / 1000
            Case 7
                strike = strike / 100

            Case 6
                strike = strike / 10
        End Select

        symbol = optionCode.Substring(0, i - 6)
        If (symbol.Length > 1) AndAlso _
            symbol.StartsWith(".", StringComparison.Ordinal) Then

            symbol = symbol.Substring(1)
        End If

        If (optionCode.StartsWith("^", StringComparison.Ordinal)) Then
            optionCode = optionCode.Substring(1)
        End If
    End Sub ' ParseOptionCode

    ''' <summary>
    ''' Gives the inverse of ParseOptionCode for 8-digit strikes. ABC, 2014-02-15, 10 and CALL give
    ''' "ABC140215C00010000", and a strike of 12.5 is written as "00012500". A symbol with four
    ''' dot-separated parts uses its third part.
    ''' </summary>
    Friend Shared Function GetYahooOptionCode(ByVal symbol As String, ByVal expDate As DateTime, ByVal strike As Double, ByVal optionType As String) As String
        If (String.IsNullOrEmpty(symbol)) Then
            Return Nothing
        End If

        If (symbol.StartsWith("^", StringComparison.Ordinal)) Then
            symbol = symbol.Substring(1)
        End If

        Dim items As String() = symbol.Split(New String() {"."}, StringSplitOptions.None)
        If (items.Length = 4) Then
            symbol = items(2)
        End If

        Return symbol.ToUpperInvariant() & _
            expDate.ToString("yyMMdd", CultureInfo.InvariantCulture) & _
            optionType.Substring(0, 1).ToUpperInvariant() & _
            (strike * 1000).ToString("00000000", CultureInfo.InvariantCulture)
    End Function ' GetYahooOptionCode

    ''' <summary>
    ''' Returns the third part of a symbol with four dot-separated parts, so "a.b.ABC.d" gives
    ''' "ABC". Any other symbol is returned unchanged.
    ''' </summary>
    Friend Shared Function GetMsnMoneyStockSymbol(ByVal symbol As String) As String
        If (String.IsNullOrEmpty(symbol)) Then
            Return symbol
        End If

        Dim items As String() = symbol.Split(New String() {"."}, StringSplitOptions.None)
        If (items.Length = 4) Then
            symbol = items(2)
        End If

        Return symbol
    End Function ' GetMsnMoneyStockSymbol

    ''' <summary>
    ''' Drops exactly one trailing 7 or 1, so "ABC7" gives "ABC" and "ABC71" gives "ABC7".
    ''' </summary>
    Friend Shared Function GetStockSymbol(ByVal symbol As String) As String
        If (String.IsNullOrEmpty(symbol)) Then
            Return symbol
        End If

        If (symbol.EndsWith("7", StringComparison.Ordinal) OrElse _
            symbol.EndsWith("1", StringComparison.Ordinal)) Then

            Return symbol.Substring(0, symbol.Length - 1)
        End If

        Return symbol
    End Function ' GetStockSymbol

End Class ' OptionHelper
