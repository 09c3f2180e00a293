Option Strict On

Public Class CurveParameterSearchTests
    <Theory>
    <InlineData(9UI, 7UI, 1UI, 17UI, 43UI, 48UI)>
    <InlineData(10UI, 11UI, 2UI, 9UI, 139UI, 34UI)>
    <InlineData(10UI, 17UI, 3UI, 9UI, 48UI, 28UI)>
    <InlineData(16UI, 7UI, 1UI, 45UI, 2902UI, 6UI)>
    Public Sub FindsTheRowsOfTheSignersTable(ByVal bits As UInteger, ByVal degree As UInteger, ByVal exponent As UInteger, ByVal terms As UInteger, ByVal index As UInteger, ByVal orderStep As UInteger)
        ' FindParameters must write its result into found, because found's fields are read after
        ' the call.
        Dim found As New CurveParameters(0UI, 0UI, 0UI, 0UI, 0UI, 0UI, 0UI)
        Assert.True(New CurveParameterSearch(bits).FindParameters(degree, found))
        ' Comparing whole arrays reports all seven fields at once on failure. Every row expects a
        ' cofactor of 1.
        Assert.Equal(New UInteger() {bits, degree, exponent, terms, index, orderStep, 1UI},
                     New UInteger() {found.FieldBits, found.Degree, found.Exponent, found.ReductionTerms, found.OrderIndex, found.OrderStep, found.Cofactor})
    End Sub

    <Fact>
    Public Sub RefusesDegreesAndBitLengthsItCannotServe()
        Dim found As New CurveParameters(0UI, 0UI, 0UI, 0UI, 0UI, 0UI, 0UI)
        Dim search As New CurveParameterSearch(10UI)
        ' Degrees 2, 9 and 5 are all refused at ten bits.
        Assert.False(search.FindParameters(2UI, found))
        Assert.False(search.FindParameters(9UI, found))
        Assert.False(search.FindParameters(5UI, found))
        ' Degree 7 is found at 9 and 16 bits in the theory above, but not at 17.
        Assert.False(New CurveParameterSearch(17UI).FindParameters(7UI, found))
    End Sub

    <Fact>
    Public Sub CountsThePointsOfEachCurve()
        Const bits As Integer = 7
        ' With terms = 3, the reduction polynomial is x^7 + x + 1 over the 128-element field.
        Const terms As Integer = 3
        Dim counts As UInteger() = New PointCounter(CUInt(bits), CUInt(terms)).CountPoints()
        Dim multiply As Func(Of Integer, Integer, Integer) =
            Function(a, b)
                Dim product As Integer = 0
                While b <> 0
                    If (b And 1) <> 0 Then product = product Xor a
                    b >>= 1
                    a <<= 1
                    ' Once a reaches bit 7, it is reduced: 0x80 becomes 0x80 Xor 0x80 Xor 3 = 3.
                    If a >> bits <> 0 Then a = a Xor (1 << bits) Xor terms
                End While
                Return product
            End Function
        For b As Integer = 1 To (1 << bits) - 1
            ' Counting starts at 1 for the point at infinity.
            Dim points As Integer = 1
            For x As Integer = 0 To (1 << bits) - 1
                Dim right As Integer = multiply(multiply(x, x), x) Xor b
                For y As Integer = 0 To (1 << bits) - 1
                    ' Brute force over all 128 by 128 pairs checks y^2 + xy = x^3 + b, with Xor as
                    ' field addition. counts(0) is never checked.
                    If (multiply(y, y) Xor multiply(x, y)) = right Then points += 1
                Next
            Next
            Assert.Equal(CUInt(points), counts(b))
        Next
    End Sub

    <Fact>
    Public Sub HoldsSmallPrimesAndTestsLargeOnes()
        Dim table As New Primes(1000UI)
        Assert.Equal(168UI, table.Count)
        Assert.Equal(2UI, table.Prime(0))
        ' There are 168 primes below 1000, and the last of them is 997.
        Assert.Equal(997UI, table.Prime(167))
        ' 2^89 - 1 is a Mersenne prime, while the product of the primes 2^61 - 1 and 2^31 - 1 is
        ' composite.
        Assert.True(Primes.IsProbablePrime(ToBig(Numeric.Pow(2, 89) - 1)))
        Assert.False(Primes.IsProbablePrime(ToBig((Numeric.Pow(2, 61) - 1) * (Numeric.Pow(2, 31) - 1))))
    End Sub
End Class
