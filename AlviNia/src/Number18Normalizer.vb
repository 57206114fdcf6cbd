Imports System.Text

Namespace AlviNia
''' <summary>
''' Keeps at most 18 digits across the integer and fraction parts; the sign and the separator do not
''' count.
''' </summary>
Friend Module Number18Normalizer

    ' Tries to normalize any numeric input into a <= 18-digit representation.
    ' Returns True/False. Does NOT throw.
    Public Function TryNormalize18DigitNumber(input As String, ByRef normalized As String) As Boolean
        ' Catches every exception, including null input and overflow, and reports it as False with
        ' normalized set to Nothing.
        Try
            normalized = Normalize18DigitNumberOrThrow(input)
            Return True
        Catch
            normalized = Nothing
            Return False
        End Try
    End Function

    ' Same as above but throws on invalid input.
    Public Function Normalize18DigitNumberOrThrow(input As String) As String
        If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))

        Dim s As String = input.Trim()

        ' 1) Determine decimal separator so we can split int/frac correctly.
        '    Heuristic: if both '.' and ',' exist, the RIGHTMOST one is the decimal separator.
        '    Otherwise, if exactly one exists, treat it as decimal separator.
        Dim decChar As Char = ChrW(0)
        Dim posDot As Integer = InStrRev(s, ".")
        Dim posComma As Integer = InStrRev(s, ",")

        ' Example: "1.234,56" has its comma last, so the dots are dropped and "1234,56" continues
        ' with the comma as decimal separator.
        If posDot > 0 AndAlso posComma > 0 Then
            ' both exist: decimal is the one that appears last
            If posDot > posComma Then
                decChar = "."c
                s = RemoveAll(s, ",")   ' comma as thousands sep
            Else
                decChar = ","c
                s = RemoveAll(s, ".")   ' dot as thousands sep
            End If
        ElseIf posDot > 0 Then
            decChar = "."c
        ElseIf posComma > 0 Then
            decChar = ","c
        Else
            decChar = ChrW(0)
        End If

        ' 2) Remove remaining "digit group separators" (spaces, apostrophes, NBSP).
        s = RemoveAllSpacesAndApostrophes(s)

        ' 3) Handle sign
        Dim sign As String = ""
        ' Runs after spaces are removed, so "- 5" is accepted as "-5"; a sign anywhere else fails
        ' the digit check.
        If s.StartsWith("+") Then
            s = s.Substring(1)
        ElseIf s.StartsWith("-") Then
            sign = "-"
            s = s.Substring(1)
        End If

        If s.Length = 0 Then
            Throw New FormatException("Empty number after cleanup.")
        End If

        ' 4) Split integer and fractional part using the decimal char
        Dim intPart As String = s
        Dim fracPart As String = ""

        ' LastIndexOf splits at the last separator, so "1.234.567" leaves "1.234" as the integer
        ' part and fails validation.
        If decChar <> ChrW(0) Then
            Dim idx As Integer = s.LastIndexOf(decChar)
            If idx >= 0 Then
                intPart = s.Substring(0, idx)
                fracPart = s.Substring(idx + 1)
            End If
        End If

        If intPart.Length = 0 AndAlso fracPart.Length = 0 Then
            Throw New FormatException("No digits in number.")
        End If

        ' 5) Validate remaining parts: only 0-9
        If Not IsAllDigits(intPart) Then
            Throw New FormatException("Invalid characters in integer part.")
        End If
        If Not IsAllDigits(fracPart) Then
            Throw New FormatException("Invalid characters in fractional part.")
        End If

        ' 6) Trim "function zeros": leading zeros in int part and trailing zeros in frac part.
        intPart = TrimLeadingZeros(intPart)
        ' ".5" and "000" both leave an empty integer part, which becomes "0".
        If intPart.Length = 0 Then intPart = "0"   ' value is 0 some way
        fracPart = TrimTrailingZeros(fracPart)

        ' If fraction becomes empty, drop decimal point.
        If fracPart.Length = 0 Then decChar = ChrW(0)

        ' 7) If digits <= 18 we can return immediately
        Dim digitsTotal As Integer = intPart.Length + fracPart.Length
        ' Digits are counted after zero trimming: "0012.3400" has 4 digits, not 8.
        If digitsTotal <= 18 Then
            Return BuildResult(sign, intPart, fracPart, decChar)
        End If

        ' 8) Too many digits. Keep the integer if possible, and round the fraction.
        Dim maxFrac As Integer = 18 - intPart.Length
        ' The integer part is never rounded, so 19 or more integer digits always throw.
        If maxFrac < 0 Then
            Throw New OverflowException("Integer part exceeds 18 digits and cannot be shortened safely.")
        End If

        ' 8a) Round fractional part to maxFrac digits
        RoundFraction(intPart, fracPart, maxFrac)

        If fracPart.Length = 0 Then decChar = ChrW(0)

        ' A carry can add an integer digit: eighteen nines plus ".9" rounds up to a 19-digit
        ' integer and throws here.
        digitsTotal = intPart.Length + fracPart.Length
        If digitsTotal > 18 Then
            Throw New OverflowException("Rounding could not enforce the 18-digit limit.")
        End If

        Return BuildResult(sign, intPart, fracPart, decChar)
    End Function


    ' ===============================
    ' Helper methods
    ' ===============================

    Private Function RemoveAll(s As String, token As String) As String
        If String.IsNullOrEmpty(token) Then Return s
        Return s.Replace(token, "")
    End Function

    ''' <summary>
    ''' Strips space, tab, apostrophe and no-break space U+00A0, so "1'234" and "1 234" both become
    ''' "1234".
    ''' </summary>
    Private Function RemoveAllSpacesAndApostrophes(s As String) As String
        Dim sb As New StringBuilder(s.Length)
        For Each ch In s
            If ch = " "c OrElse ch = vbTab OrElse ch = "'"c OrElse ch = ChrW(&HA0) Then
                ' skip typical group separators
            Else
                sb.Append(ch)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' An empty string counts as all digits, which lets "5." pass with an empty fraction.
    ''' </summary>
    Private Function IsAllDigits(s As String) As Boolean
        If s Is Nothing Then Return False
        For Each ch In s
            If ch < "0"c OrElse ch > "9"c Then Return False
        Next
        Return True
    End Function

    Private Function TrimLeadingZeros(s As String) As String
        Dim i As Integer = 0
        While i < s.Length AndAlso s(i) = "0"c
            i += 1
        End While
        Return s.Substring(i)
    End Function

    Private Function TrimTrailingZeros(s As String) As String
        Dim i As Integer = s.Length - 1
        While i >= 0 AndAlso s(i) = "0"c
            i -= 1
        End While
        If i < 0 Then Return ""
        Return s.Substring(0, i + 1)
    End Function

    Private Function BuildResult(sign As String, intPart As String, fracPart As String, decChar As Char) As String
        If decChar = ChrW(0) OrElse fracPart.Length = 0 Then
            ' integer-only
            If intPart = "0" Then Return "0" ' drop sign for zero
            Return sign & intPart
        Else
            Return sign & intPart & decChar & fracPart
        End If
    End Function

    ' Rounds fracPart to at most maxFrac digits. If rounding causes carry,
    ' the integer part is incremented accordingly.
    Private Sub RoundFraction(ByRef intPart As String, ByRef fracPart As String, maxFrac As Integer)
        If maxFrac < 0 Then maxFrac = 0

        If fracPart.Length <= maxFrac Then
            ' No rounding needed
            Return
        End If

        ' Rounds half-up on the first dropped digit only: fraction "1249" cut to 2 digits gives
        ' "12", and "125" gives "13".
        Dim head As String = If(maxFrac > 0, fracPart.Substring(0, maxFrac), "")
        Dim firstRemoved As Char = fracPart(maxFrac)
        Dim roundUp As Boolean = (firstRemoved >= "5"c)

        If Not roundUp Then
            fracPart = head
            ' The kept head can end in zeros: "1204" cut to 3 digits becomes "120", then "12".
            fracPart = TrimTrailingZeros(fracPart)
            Return
        End If

        ' Need rounding up; handle carry if maxFrac = 0
        If maxFrac = 0 Then
            ' e.g. value 123.7 -> int part 123 then +1
            intPart = AddOneToNonNegativeIntegerString(intPart)
            fracPart = ""
            Return
        End If

        ' Add 1 to the fixed-length head string
        Dim inc As String = AddOneToFixedLengthFraction(head)

        ' Example: a 17-digit integer with fraction "96" gets maxFrac 1. "9" plus one is "10", so
        ' the integer is incremented and the fraction dropped.
        If inc.Length > maxFrac Then
            ' Carry into integer part: frac wraps to all zeros with length maxFrac
            intPart = AddOneToNonNegativeIntegerString(intPart)
            fracPart = New String("0"c, maxFrac)
            fracPart = TrimTrailingZeros(fracPart)
        Else
            fracPart = inc
            fracPart = TrimTrailingZeros(fracPart)
        End If
    End Sub

    ''' <summary>
    ''' Expects ASCII digits only, and empty input yields "1". For example, "999" becomes "1000".
    ''' </summary>
    Private Function AddOneToNonNegativeIntegerString(s As String) As String
        If s Is Nothing OrElse s.Length = 0 Then Return "1"

        Dim carry As Integer = 1
        Dim chars() As Char = s.ToCharArray()

        For i As Integer = chars.Length - 1 To 0 Step -1
            Dim d As Integer = AscW(chars(i)) - AscW("0"c) + carry
            If d >= 10 Then
                chars(i) = "0"c
                carry = 1
            Else
                chars(i) = ChrW(AscW("0"c) + d)
                carry = 0
                Exit For
            End If
        Next

        ' If carry = 1, we need an extra digit at the front
        If carry = 1 Then
            Return "1" & New String(chars)
        Else
            Return New String(chars)
        End If
    End Function

    ''' <summary>
    ''' Keeps the input length unless every digit carries: "99" becomes "100", and the longer result
    ''' tells the caller to carry.
    ''' </summary>
    Private Function AddOneToFixedLengthFraction(s As String) As String
        If s Is Nothing OrElse s.Length = 0 Then Return "1"

        Dim carry As Integer = 1
        Dim chars() As Char = s.ToCharArray()

        For i As Integer = chars.Length - 1 To 0 Step -1
            Dim d As Integer = AscW(chars(i)) - AscW("0"c) + carry
            If d >= 10 Then
                chars(i) = "0"c
                carry = 1
            Else
                chars(i) = ChrW(AscW("0"c) + d)
                carry = 0
                Exit For
            End If
        Next

        If carry = 1 Then
            ' The result is longer than the input; the caller carries into the integer part
            Return "1" & New String(chars)
        Else
            Return New String(chars)
        End If
    End Function

End Module
End Namespace
