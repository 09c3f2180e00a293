Option Strict On
Namespace j.i.i.j.j
''' <summary>
''' Searches parameters for curves over a binary field of a given bit length.
''' </summary>
Friend Class CurveParameterSearch : Implements System.ICloneable
#Region " Member Variables"
    ''' <summary>
    ''' Bit length of the field.
    ''' </summary>
    Private bitLength As UInt32
    ''' <summary>
    ''' Holds the low terms of the primitive polynomial x^bitLength + reductionTerms over GF(2); it
    ''' is 0 when none was found.
    ''' </summary>
    Private reductionTerms As UInt32
    ''' <summary>
    ''' minimumOrder and maximumOrder span fieldSize ± 2·bound, the range of point counts that
    ''' orderTable covers.
    ''' </summary>
    Private minimumOrder As UInt32
    Private maximumOrder As UInt32
    ''' <summary>
    ''' Entry order − minimumOrder holds the first coefficient index whose count was that order, or
    ''' 0 when no index had it.
    ''' </summary>
    Private orderTable() As UInt32
    ''' <summary>
    ''' Product of the small primes.
    ''' </summary>
    Private smallPrimeProduct As Global.j.j.j.i.BigInteger
#End Region
#Region " Constructor"
    ''' <summary>
    ''' The array and the product are cloned, not shared, and the ?. operators let an instance whose
    ''' constructor stopped early be copied.
    ''' </summary>
    Protected Sub New(ByVal source As CurveParameterSearch)
        bitLength = source.bitLength
        reductionTerms = source.reductionTerms
        minimumOrder = source.minimumOrder
        maximumOrder = source.maximumOrder
        orderTable = DirectCast(source.orderTable?.Clone(), UInt32())
        smallPrimeProduct = DirectCast(source.smallPrimeProduct?.Clone(), Global.j.j.j.i.BigInteger)
    End Sub

    Public Sub New(ByVal bits As UInt32)
        bitLength = bits
        ' bound is 2^((bits + 1) \ 2). For bits 9, fieldSize is 512 and bound is 32, so orders run
        ' from 448 to 576, which is 129 table entries.
        Dim fieldSize As UInt32 = 1UI << CInt(bits)
        Dim bound As UInt32 = 1UI << CInt((bits + 1UI) \ 2UI)
        ' Above 16 bits orderTable stays Nothing, and FindParameters then returns False.
        If bits > 16UI Then Exit Sub

        ' It is cleared first so that the early exit below also leaves it Nothing.
        orderTable = Nothing

        reductionTerms = Me.FindReductionTerms(bits)

        If reductionTerms = 0UI Then Exit Sub

        ' PointCounter gets the same bit length and reduction terms. Its CountPoints result is
        ' read for coefficients 1 to fieldSize − 1, and each of those entries must lie between
        ' minimumOrder and maximumOrder, or the lookup below fails.
        Dim counter As New Global.j.j.i.j.j.PointCounter(bits, reductionTerms)

        minimumOrder = fieldSize - 2UI * bound
        maximumOrder = fieldSize + 2UI * bound
        Dim orders() As UInt32 = counter.CountPoints()

        ' The upper bound maximumOrder − minimumOrder gives one slot per order, both ends
        ' included.
        orderTable = New UInt32(CInt(maximumOrder - minimumOrder)) {}

        Dim order As UInt32 = minimumOrder
        While order <= maximumOrder
            orderTable(CInt(order - minimumOrder)) = 0UI
            order += 1UI
        End While

        Dim index As UInt32
        index = 1UI
        ' The loop starts at 1 so that 0 can mean an empty slot, and only the first, smallest
        ' index is kept for each order.
        While index < fieldSize
            order = orders(CInt(index))
            If orderTable(CInt(order - minimumOrder)) = 0UI Then
                orderTable(CInt(order - minimumOrder)) = index
            End If
            index += 1UI
        End While

        Dim primes As New Global.j.j.i.j.i.Primes(1000UI)
        ' This is the product of every prime the Primes object holds; FindParameters strips small
        ' factors from a group order with gcds against it.
        smallPrimeProduct = CType(1UI, Global.j.j.j.i.BigInteger)
        Dim k As UInt32 = 0UI
        While k < primes.Count
            smallPrimeProduct *= CType(primes.Prime(CInt(k)), Global.j.j.j.i.BigInteger)
            k += 1UI
        End While
    End Sub
#End Region
#Region " Methods"
    ''' <summary>
    ''' Returns a value indicating whether the passed number is prime.
    ''' </summary>
    ''' <param name="n">the integer to test for primality</param>
    Private Shared Function IsPrime(ByVal n As UInt32) As Boolean
        ' Tests by trial division up to the square root. 0 and 1 also return True, but
        ' FindParameters only passes degrees of 3 or more.
        Dim f As UInt32 = 2UI
        While f * f <= n
            If n Mod f = 0UI Then Return False
            f += 1UI
        End While
        Return True
    End Function

#Region " Helper Methods"
    ''' <summary>
    ''' Polynomial division with remainder.
    ''' </summary>
    ''' <returns>The remainder of the division.</returns>
    Private Shared Function PolynomialMod(ByVal dividend As Global.j.j.j.i.BigInteger, ByVal divisor As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        ' Bits are GF(2) coefficients, and each pass XORs in the divisor shifted under the top bit
        ' of f. For example, x^3 (1000) mod x^2+x+1 (111) gives 1000 Xor 1110 = 110, then 110 Xor
        ' 111 = 1.
        Dim n As UInt32 = divisor.BitLength() - 1UI
        Dim f As Global.j.j.j.i.BigInteger = dividend
        Do
            Dim length As UInt32 = f.BitLength()
            If length <= n Then Exit Do
            f = f Xor (divisor << (CInt(length - n) - 1))
        Loop
        Return f
    End Function

    ''' <summary>
    ''' Multiplies polynomial <paramref name="p"/> by polynomial <paramref name="n"/> over GF(2).
    ''' </summary>
    Private Shared Function PolynomialMultiply(ByVal p As Global.j.j.j.i.BigInteger, ByVal n As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        ' Multiplies without carries: for each set bit t of n, p shifted by t is XORed in. So
        ' (x+1)·(x+1), 11 times 11, gives 11 Xor 110 = 101, which is x^2 + 1.
        Dim f As Global.j.j.j.i.BigInteger = CType(0UI, Global.j.j.j.i.BigInteger)
        Dim o As UInt32 = n.BitLength()
        Dim t As UInt32 = 0UI
        While t < o
            If n.TestBit(t) <> 0 Then f = f Xor (p << CInt(t))
            t += 1UI
        End While
        Return f
    End Function

    ''' <summary>
    ''' Computes the greatest common divisor of the polynomials <paramref name="f"/> and <paramref name="g"/>.
    ''' </summary>
    Private Shared Function PolynomialGcd(ByVal f As Global.j.j.j.i.BigInteger, ByVal g As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        Dim x As Global.j.j.j.i.BigInteger = f
        Dim y As Global.j.j.j.i.BigInteger = g
        ' Runs Euclid's algorithm with PolynomialMod; a zero g returns f unchanged.
        Do While y <> CType(0UI, Global.j.j.j.i.BigInteger)
            Dim z As Global.j.j.j.i.BigInteger = CurveParameterSearch.PolynomialMod(x, y)
            x = y
            y = z
        Loop
        Return x

    End Function

    ''' <summary>
    ''' Determines whether a polynomial <paramref name="f"/> is irreducible over GF(2).
    ''' </summary>
    Private Shared Function IsIrreducible(ByVal f As Global.j.j.j.i.BigInteger) As Boolean
        ' k starts as x and is squared modulo f on each pass, so after pass i it is x^(2^i) mod f.
        ' An irreducible factor of degree i divides x^(2^i) − x, so a gcd other than 1 for any i
        ' below the degree shows a proper factor.
        Dim n As UInt32 = f.BitLength() - 1UI
        Dim k As Global.j.j.j.i.BigInteger = CType(2UI, Global.j.j.j.i.BigInteger)
        Dim i As UInt32 = 1UI
        While i < n
            k = CurveParameterSearch.PolynomialMod(CurveParameterSearch.PolynomialMultiply(k, k), f)
            Dim g As Global.j.j.j.i.BigInteger = CurveParameterSearch.PolynomialGcd(k Xor CType(2UI, Global.j.j.j.i.BigInteger), f)
            If g <> CType(1UI, Global.j.j.j.i.BigInteger) Then Return False
            i += 1UI
        End While
        Return True
    End Function

    ''' <summary>
    ''' Computes the power of a polynomial modulo another polynomial.
    ''' </summary>
    ''' <param name="a">Base polynomial</param>
    ''' <param name="n">Exponent</param>
    ''' <param name="m">The modulus to reduce to</param>
    Private Shared Function PolynomialPowerMod(ByVal a As Global.j.j.j.i.BigInteger, ByVal n As Global.j.j.j.i.BigInteger, ByVal m As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        ' Uses right-to-left square and multiply over the bits of n; reassigning a changes only
        ' the local copy.
        Dim p As Global.j.j.j.i.BigInteger = CType(1UI, Global.j.j.j.i.BigInteger)
        Dim t As UInt32 = 0UI
        While t < n.BitLength()
            If n.TestBit(t) <> 0 Then p = CurveParameterSearch.PolynomialMod(CurveParameterSearch.PolynomialMultiply(p, a), m)
            a = CurveParameterSearch.PolynomialMod(CurveParameterSearch.PolynomialMultiply(a, a), m)
            t += 1UI
        End While
        Return p
    End Function

    ''' <summary>
    ''' Tries x^bits + 1, x^bits + 3 and so on below x^(bits+1), always with constant term 1. An
    ''' irreducible candidate is returned once x^((2^bits − 1)/p) ≠ 1 for each prime p dividing
    ''' 2^bits − 1. For bits 4, 17 (x^4+1) fails, and 19 (x^4+x+1) passes for p = 3 and 5, giving 19
    ''' − 16 = 3.
    ''' </summary>
    Private Function FindReductionTerms(ByVal bits As UInt32) As UInt32
        Dim power As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.FromBit(bits)
        Dim candidate As Global.j.j.j.i.BigInteger = power + CType(1UI, Global.j.j.j.i.BigInteger)
        While candidate < CType(2UI, Global.j.j.j.i.BigInteger) * power
            If IsIrreducible(candidate) Then
                Dim divisor As Global.j.j.j.i.BigInteger
                Dim remaining As Global.j.j.j.i.BigInteger = power - CType(1UI, Global.j.j.j.i.BigInteger)
                divisor = CType(2UI, Global.j.j.j.i.BigInteger)
                Do
                    ' Trial-divides remaining, which starts as 2^bits − 1. The divisor equal to
                    ' 2^bits − 1 itself is skipped, since x^1 = 1 cannot hold, so a prime 2^bits −
                    ' 1 needs no test.
                    If divisor <> power - CType(1UI, Global.j.j.j.i.BigInteger) AndAlso remaining Mod divisor = CType(0UI, Global.j.j.j.i.BigInteger) Then
                        If PolynomialPowerMod(CType(2UI, Global.j.j.j.i.BigInteger), (power - CType(1UI, Global.j.j.j.i.BigInteger)) / divisor, candidate) = CType(1UI, Global.j.j.j.i.BigInteger) Then
                            ' Here x has a smaller order, so the candidate is not primitive, and
                            ' leaving the Do moves on to the next candidate.
                            Exit Do
                        End If
                        Do
                            remaining /= divisor
                        Loop While remaining Mod divisor = CType(0UI, Global.j.j.j.i.BigInteger)
                    End If
                    ' Once divisor reaches what is left, every prime factor has been tested.
                    If divisor >= remaining Then
                        Return CUInt(candidate - power)
                    End If
                    If divisor = CType(2UI, Global.j.j.j.i.BigInteger) Then
                        divisor = CType(3UI, Global.j.j.j.i.BigInteger)
                    Else
                        divisor += CType(2UI, Global.j.j.j.i.BigInteger)
                    End If
                    ' Past the square root, what remains is 1 or a prime, and it becomes the last
                    ' divisor tried.
                    If divisor * divisor > remaining Then
                        divisor = remaining
                    End If
                Loop
            End If
            candidate += CType(2UI, Global.j.j.j.i.BigInteger)
        End While
        ' No primitive candidate of this length exists, and the constructor treats 0 as failure.
        Return 0UI
    End Function
#End Region
#End Region
#Region " Interface ICloneable (Public Methods)"
    ''' <summary>
    ''' Creates a copy of the current <see cref="CurveParameterSearch"/> object.
    ''' </summary>
    ''' <returns>Returns a <see cref="CurveParameterSearch"/>.</returns>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New CurveParameterSearch(Me)
    End Function
#End Region
#Region " Parameter Search"
    Public Function FindParameters(ByVal degree As UInt32, ByVal parameters As Global.j.i.i.j.j.CurveParameters) As Boolean
        Dim exponent As UInt32 = 1UI
        ' A prime degree d that does not divide bitLength has gcd(d, bitLength) = 1. That keeps a
        ' trinomial that is irreducible over GF(2) irreducible over GF(2^bitLength).
        If orderTable Is Nothing OrElse (degree < 3UI OrElse Not CurveParameterSearch.IsPrime(degree) OrElse bitLength Mod degree = 0UI) Then Return False

        Do
            ' exponent becomes the smallest value from 1 to degree \ 2 that gives an irreducible
            ' trinomial; for degree 7 that leaves 1 to 3 to try.
            If Not CurveParameterSearch.IsIrreducible(CType(1UI, Global.j.j.j.i.BigInteger) + Global.j.j.j.i.BigInteger.FromBit(exponent) + Global.j.j.j.i.BigInteger.FromBit(degree)) Then
                exponent += 1UI
                If exponent <= degree \ 2UI Then Continue Do
                Return False
            End If
            Exit Do
        Loop

        ' lowerBound starts at 1000. Once a curve with cofactor above 1 is recorded, its group
        ' order becomes lowerBound, and later reductions stop when the remaining order falls to
        ' it.
        Dim lowerBound As Global.j.j.j.i.BigInteger = CType(1000UI, Global.j.j.j.i.BigInteger)
        Dim found As Boolean = False
        Dim order As UInt32 = minimumOrder
        While order <= maximumOrder
            Dim totalBits As UInt32 = bitLength * degree

            Dim coefficient As UInt32 = orderTable(CInt(order - minimumOrder))
            If coefficient <> 0UI Then
                Dim fieldSize As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.FromBit(bitLength)
                ' The count over the extension is 2^totalBits + 1 minus the LucasSequence term
                ' built from fieldSize − (order − 1), fieldSize and degree. Dividing by order then
                ' removes the subfield's points, whose count divides the extension's.
                Dim groupOrder As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.FromBit(totalBits) + CType(1UI, Global.j.j.j.i.BigInteger) - Global.j.i.i.j.i.EllipticCurve.LucasSequence(fieldSize - CType(order - 1UI, Global.j.j.j.i.BigInteger), fieldSize, degree)
                groupOrder /= CType(order, Global.j.j.j.i.BigInteger)
                Dim cofactor As Global.j.j.j.i.BigInteger = CType(1UI, Global.j.j.j.i.BigInteger)
                Dim factor As Global.j.j.j.i.BigInteger = smallPrimeProduct
                Do
                    ' Each gcd strips the small primes still dividing groupOrder. With 12·p and p
                    ' not in the product, gcd 6 leaves 2·p with cofactor 6, then gcd 2 leaves p
                    ' with cofactor 12, and gcd 1 sends p to the primality tests.
                    factor = Global.j.j.j.i.BigInteger.Gcd(groupOrder, factor)
                    If factor = CType(1UI, Global.j.j.j.i.BigInteger) Then
                        ' CheckOrder is given 10, 2^totalBits and groupOrder, and a result of 0
                        ' rejects this order.
                        If Not Global.j.j.i.j.i.Primes.IsProbablePrime(groupOrder) OrElse Global.j.i.i.j.i.EllipticCurve.CheckOrder(10UI, Global.j.j.j.i.BigInteger.FromBit(totalBits), groupOrder) = 0 Then
                            Exit Do
                        End If
                        parameters.FieldBits = bitLength
                        parameters.Degree = degree
                        parameters.Exponent = exponent
                        parameters.ReductionTerms = reductionTerms
                        parameters.OrderIndex = coefficient
                        ' OrderStep stores half the offset of order from minimumOrder, and
                        ' OrderIndex stores the first coefficient that had that order.
                        parameters.OrderStep = (order - minimumOrder) \ 2UI
                        parameters.Cofactor = CUInt(cofactor)
                        found = True
                        lowerBound = groupOrder
                        ' Cofactor 1 ends the search at once. Otherwise the search goes on to
                        ' later orders, and a later success overwrites parameters.
                        If parameters.Cofactor <> 1UI Then Exit Do
                        Return True
                    End If
                    cofactor *= factor
                    ' A cofactor above 65535 abandons this order.
                    If cofactor > CType(65535UI, Global.j.j.j.i.BigInteger) Then Exit Do
                    groupOrder /= factor
                Loop Until groupOrder <= lowerBound
            End If
            order += 1UI
        End While
        ' Returns True when some order was recorded with a cofactor above 1 and none had cofactor
        ' 1.
        Return found
    End Function
#End Region

End Class

''' <summary>
''' Parameters selected for a curve.
''' </summary>
Friend Class CurveParameters : Implements System.ICloneable
    ''' <summary>
    ''' The fields follow the constructor letters m, d, c, s, r, k and h: subfield bits, extension
    ''' degree, middle trinomial exponent, subfield reduction terms, order index, order step and
    ''' cofactor, as FindParameters fills them.
    ''' </summary>
    Public FieldBits As UInt32
    Public Degree As UInt32
    Public Exponent As UInt32
    Public ReductionTerms As UInt32
    Public OrderIndex As UInt32
    Public OrderStep As UInt32
    Public Cofactor As UInt32
    ''' <summary>
    ''' Order of the base point's group; zero until a curve has computed it.
    ''' </summary>
    Public GroupOrder As Global.j.j.j.i.BigInteger = CType(0UI, Global.j.j.j.i.BigInteger)
    ''' <summary>
    ''' Compressed base point; zero until a curve has computed it.
    ''' </summary>
    Public BasePoint As Global.j.j.j.i.BigInteger = CType(0UI, Global.j.j.j.i.BigInteger)
#Region " Constructors"
    ''' <summary>
    ''' Copy Constructor
    ''' </summary>
    ''' <param name="source">Instance of object to copy</param>
    Protected Sub New(ByVal source As CurveParameters)
        FieldBits = source.FieldBits
        Degree = source.Degree
        Exponent = source.Exponent
        ReductionTerms = source.ReductionTerms
        OrderIndex = source.OrderIndex
        OrderStep = source.OrderStep
        Cofactor = source.Cofactor
        GroupOrder = source.GroupOrder
        BasePoint = source.BasePoint
    End Sub

    Public Sub New(ByVal m As UInt32, ByVal d As UInt32, ByVal c As UInt32, ByVal s As UInt32, ByVal r As UInt32, ByVal k As UInt32, ByVal h As UInt32)
        FieldBits = m
        Degree = d
        Exponent = c
        ReductionTerms = s
        OrderIndex = r
        OrderStep = k
        Cofactor = h
    End Sub
#End Region

#Region " Interface ICloneable (Public Methods)"
    ''' <summary>
    ''' Creates a copy of the current <see cref="CurveParameters"/> object.
    ''' </summary>
    ''' <returns>Returns a <see cref="CurveParameters"/>.</returns>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Delegates to the copy constructor, which copies every field.
        Return New CurveParameters(Me)
    End Function
#End Region
End Class

End Namespace
