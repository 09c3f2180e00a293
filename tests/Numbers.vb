Option Strict On

''' <summary>
''' Conversions between the library's BigInteger and System.Numerics.BigInteger, the reference
''' that the tests compare with.
''' </summary>
Friend Module Numbers
    Public Function Hex(ByVal digits As String) As Numeric
        ' The leading "0" keeps a first digit of 8 to F from being read as a sign, so "FF" gives
        ' 255, not -1.
        Return Numeric.Parse("0" & digits, Globalization.NumberStyles.HexNumber)
    End Function

    Public Function ToBig(ByVal value As Numeric) As BigInteger
        ' Only the magnitude is packed, unsigned and least significant byte first, and the sign is
        ' set separately.
        Dim bytes As Byte() = Numeric.Abs(value).ToByteArray(True)
        Dim words((bytes.Length + 3) \ 4 - 1) As UInteger
        For i As Integer = 0 To bytes.Length - 1
            ' Byte i goes into word i \ 4 at shift 8 * (i Mod 4), so five bytes fill two words.
            words(i \ 4) = words(i \ 4) Or (CUInt(bytes(i)) << (8 * (i Mod 4)))
        Next
        Dim result As New BigInteger()
        result.SetDigits(words, CUInt(words.Length))
        result.Negative = value.Sign < 0
        Return result
    End Function

    Public Function FromBig(ByVal value As BigInteger) As Numeric
        Dim words As UInteger() = Nothing
        value.GetDigits(words)
        Dim result As Numeric = Numeric.Zero
        ' Words are least significant first, so the loop starts from the top word.
        For i As Integer = words.Length - 1 To 0 Step -1
            result = (result << 32) + words(i)
        Next
        Return If(value.Negative, -result, result)
    End Function
End Module
