Option Strict On

Public Class BigIntegerTests
    Private Shared ReadOnly A As Numeric = Hex("19D8F16ADF91B7584A")
    Private Shared ReadOnly B As Numeric = Hex("414C343C")
    ''' <summary>
    ''' Serves as the prime modulus for the inverse and power checks below.
    ''' </summary>
    Private Shared ReadOnly Prime As Numeric = Hex("FFFFFFFFFFFFFFC5")

    <Fact>
    Public Sub OperatorsAgreeWithSystemNumerics()
        ' Each operation below runs on both the class under test and System.Numerics with the same
        ' values, and the converted results must match.
        Dim x As BigInteger = ToBig(A)
        Dim y As BigInteger = ToBig(B)
        Assert.Equal(A * B, FromBig(x * y))
        Assert.Equal(A + B, FromBig(x + y))
        Assert.Equal(A - B, FromBig(x - y))
        Assert.Equal(B - A, FromBig(y - x))
        Assert.Equal(A / B, FromBig(x / y))
        Assert.Equal(A Mod B, FromBig(x Mod y))
        ' A negative dividend checks the sign rules: System.Numerics truncates the quotient toward
        ' zero and gives the remainder the dividend's sign, as in -7 / 2 = -3 and -7 Mod 2 = -1.
        Assert.Equal(-A / B, FromBig(ToBig(-A) / y))
        Assert.Equal(-A Mod B, FromBig(ToBig(-A) Mod y))
        Assert.Equal(A Xor B, FromBig(x Xor y))
        Assert.Equal(A And B, FromBig(x And y))
        Assert.Equal(A << 37, FromBig(x << 37))
        Assert.Equal(A >> 37, FromBig(x >> 37))
        Assert.True(x > y AndAlso y < x AndAlso x >= ToBig(A) AndAlso y <= ToBig(B) AndAlso x <> y AndAlso x = ToBig(A))
        Assert.Equal(&H414C343CUI, CType(y, UInteger))
        Assert.Equal(CUInt(A.GetBitLength()), x.BitLength())
        ' TestBit answers 1 or 0: A ends in hex digit A, binary 1010, so bit 3 is set, and bit 200
        ' lies past the value's length and reads 0.
        Assert.Equal(1, x.TestBit(3UI))
        Assert.Equal(0, x.TestBit(200UI))
    End Sub

    <Fact>
    Public Sub GcdModInverseAndModPow()
        ' gcd(48, 18) is 6, and the scaled operands on the next line share at least the factor 7.
        Assert.Equal(New Numeric(6), FromBig(BigInteger.Gcd(ToBig(48), ToBig(18))))
        Assert.Equal(Numeric.GreatestCommonDivisor(A * 35, B * 21), FromBig(BigInteger.Gcd(ToBig(A * 35), ToBig(B * 21))))
        ' 3 · 5 = 15 = 2 · 7 + 1, so 5 is the inverse of 3 modulo 7.
        Assert.Equal(New Numeric(5), FromBig(BigInteger.ModInverse(ToBig(3), ToBig(7))))
        Assert.Equal(Numeric.One, (A Mod Prime) * FromBig(BigInteger.ModInverse(ToBig(A Mod Prime), ToBig(Prime))) Mod Prime)
        Assert.Equal(Numeric.ModPow(A, B, Prime), FromBig(BigInteger.ModPow(ToBig(A), ToBig(B), ToBig(Prime))))
        ' A zero exponent, from the parameterless constructor, must give 1.
        Assert.Equal(Numeric.One, FromBig(BigInteger.ModPow(ToBig(A), New BigInteger(), ToBig(Prime))))
    End Sub

    ''' <summary>
    ''' The three moduli are primes in different classes modulo 8: 7, 5 and 1.
    ''' </summary>
    <Theory>
    <InlineData(7)>
    <InlineData(5)>
    <InlineData(41)>
    Public Sub ModSqrtGivesARootOfEachResidue(ByVal p As Integer)
        For k As Integer = 1 To p - 1
            Dim square As Integer = k * k Mod p
            Dim root As Numeric = FromBig(BigInteger.ModSqrt(ToBig(square), ToBig(p)))
            Assert.InRange(root, Numeric.Zero, New Numeric(p - 1))
            ' The root need only square back to the residue, not equal k: for p = 7 and k = 3 the
            ' residue is 2, and both 3 and 4 pass.
            Assert.Equal(New Numeric(square), root * root Mod p)
        Next
    End Sub

    <Fact>
    Public Sub LucasSequenceFollowsItsRecurrence()
        ' The reference starts V0 = 2, V1 = P and steps V(k+1) = P·V(k) − Q·V(k−1) without
        ' reduction; for P = 1, Q = 2 that gives V2 = 1 − 4 = −3, so terms are compared modulo the
        ' modulus rather than directly.
        Dim modulus As New Numeric(1000003)
        For Each pq As Integer() In {New Integer() {3, 1}, New Integer() {1, 2}}
            Dim previous As New Numeric(2)
            Dim current As New Numeric(pq(0))
            For k As Integer = 1 To 40
                Dim v As Numeric = FromBig(BigInteger.LucasSequence(ToBig(pq(0)), ToBig(pq(1)), ToBig(k), ToBig(modulus)))
                Assert.Equal(Numeric.Zero, (current - v) Mod modulus)
                Dim nextTerm As Numeric = pq(0) * current - pq(1) * previous
                previous = current
                current = nextTerm
            Next
        Next
    End Sub

    <Fact>
    Public Sub RotatesDigitsAndFormats()
        ' The expected values match a one-bit rotation within the low four bits: 1001 becomes
        ' 0011, 0011 becomes 1001 and 0010 becomes 0001.
        Assert.Equal(New Numeric(3), FromBig(ToBig(9).RotateLeft(4UI)))
        Assert.Equal(New Numeric(9), FromBig(ToBig(3).RotateRight(4UI)))
        Assert.Equal(New Numeric(1), FromBig(ToBig(2).RotateRight(4UI)))

        Dim value As New BigInteger()
        Assert.Equal("(0)", value.ToString())
        ' Only the first three of the four given digits are taken.
        value.SetDigits(New UInteger() {5UI, 0UI, &H7AUI, 9UI}, 3UI)
        Dim digits As UInteger() = Nothing
        value.GetDigits(digits)
        Assert.Equal(New UInteger() {5UI, 0UI, &H7AUI}, digits)
        ' The format is the bit length in decimal, then the digits in hex from the lowest: 7A
        ' fills 7 bits of the third word, and 64 + 7 = 71.
        Assert.Equal("(71,5,0,7A)", value.ToString())
        value = New BigInteger()
        value.GetDigits(digits)
        ' Zero has no digits in use, so GetDigits gives an empty array.
        Assert.Empty(digits)
    End Sub
End Class
