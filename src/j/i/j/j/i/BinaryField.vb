Option Strict On

Namespace j.i.j.j.i
''' <summary>
''' Binary field GF(2^(m·d)), a degree-d extension of GF(2^m) taken modulo x^d + x^c + 1.
''' </summary>
''' <remarks>
''' An element is a UInteger array: entry 0 is the number of coefficients in use (0 for zero,
''' the top one nonzero), entries 1 to n the coefficients from the constant term up, and the
''' entries above n are zero. Each coefficient is a GF(2^m) value in polynomial form, taken
''' modulo x^m + ReductionTerms, which is primitive, so x generates its log and antilog tables.
''' </remarks>
Friend Class BinaryField
#Region " Member Variables"
    ''' <summary>
    ''' Length of every element array: room for an unreduced product.
    ''' </summary>
    Public Const ElementSize As Integer = 386
    ''' <summary>
    ''' 2^m, the number of values a coefficient takes.
    ''' </summary>
    Public SubfieldSize As UInteger
    ''' <summary>
    ''' m, the bit length of a coefficient.
    ''' </summary>
    Public SubfieldBits As UInteger
    ''' <summary>
    ''' m·d, the bit length of the field.
    ''' </summary>
    Public ElementBits As UInteger
    ''' <summary>
    ''' d, the degree of the extension.
    ''' </summary>
    Public ExtensionDegree As UInteger
    ''' <summary>
    ''' State of the field's deterministic pseudo-random generator.
    ''' </summary>
    Public GeneratorState As UInteger
    Private exponent As Integer
    Private logTable() As Integer
    ''' <summary>
    ''' Powers of x, stored twice over so that two logarithms can be added without a modulus.
    ''' </summary>
    Private antilogTable() As UInteger
    ''' <summary>
    ''' An element of trace 1, found when the quadratic solver first needs it.
    ''' </summary>
    Private traceOne() As UInteger
#End Region

#Region " Constructors"
    Protected Sub New(ByVal source As BinaryField)
        SubfieldSize = source.SubfieldSize
        SubfieldBits = source.SubfieldBits
        ElementBits = source.ElementBits
        ExtensionDegree = source.ExtensionDegree
        GeneratorState = source.GeneratorState
        exponent = source.exponent
        logTable = source.logTable
        antilogTable = source.antilogTable
        traceOne = source.traceOne
    End Sub

    Public Sub New(ByVal parameters As Global.j.i.i.j.j.CurveParameters)
        SubfieldBits = parameters.FieldBits
        ExtensionDegree = parameters.Degree
        ElementBits = SubfieldBits * ExtensionDegree
        SubfieldSize = 1UI << CInt(SubfieldBits)
        exponent = CInt(parameters.Exponent)
        Dim order As Integer = CInt(SubfieldSize) - 1
        logTable = New Integer(order) {}
        antilogTable = New UInteger(2 * order - 1) {}
        Dim value As UInteger = 1UI
        For i As Integer = 0 To order - 1
            antilogTable(i) = value
            antilogTable(i + order) = value
            logTable(CInt(value)) = i
            value <<= 1
            If value >= SubfieldSize Then
                value = value Xor SubfieldSize Xor parameters.ReductionTerms
            End If
        Next
    End Sub
#End Region

#Region " Elements"
    ''' <summary>
    ''' Fills <paramref name="a"/> with the generator's next element.
    ''' </summary>
    Public Sub NextElement(ByVal a() As UInteger)
        For i As Integer = 1 To CInt(ExtensionDegree)
            GeneratorState = GeneratorState * 1664525UI + 1013904223UI
            a(i) = (GeneratorState >> 16) And (SubfieldSize - 1UI)
        Next
        a(0) = ExtensionDegree
        Normalize(a)
    End Sub

    ''' <summary>
    ''' Sets <paramref name="a"/> to the element whose coefficient i is bits i·m to i·m + m - 1
    ''' of <paramref name="value"/>.
    ''' </summary>
    Public Sub FromInteger(ByVal value As Global.j.j.j.i.BigInteger, ByVal a() As UInteger)
        Dim bits As Integer = CInt(SubfieldBits)
        For i As Integer = 1 To CInt(ExtensionDegree)
            a(i) = 0UI
            For bit As Integer = 0 To bits - 1
                a(i) = a(i) Or (CUInt(value.TestBit(CUInt((i - 1) * bits + bit))) << bit)
            Next
        Next
        a(0) = ExtensionDegree
        Normalize(a)
    End Sub

    ''' <summary>
    ''' The integer whose bits i·m to i·m + m - 1 are coefficient i of <paramref name="a"/>.
    ''' </summary>
    Public Function ToInteger(ByVal a() As UInteger) As Global.j.j.j.i.BigInteger
        Dim bits As Integer = CInt(SubfieldBits)
        Dim result As New Global.j.j.j.i.BigInteger()
        For i As Integer = 1 To CInt(a(0))
            For bit As Integer = 0 To bits - 1
                If ((a(i) >> bit) And 1UI) <> 0UI Then
                    result = result Xor Global.j.j.j.i.BigInteger.FromBit(CUInt((i - 1) * bits + bit))
                End If
            Next
        Next
        Return result
    End Function

    Public Shared Function AreEqual(ByVal a() As UInteger, ByVal b() As UInteger) As Boolean
        For i As Integer = 0 To CInt(a(0))
            If a(i) <> b(i) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Copies <paramref name="source"/> into <paramref name="target"/>.
    ''' </summary>
    Public Shared Sub Copy(ByVal source() As UInteger, ByVal target() As UInteger)
        Array.Copy(source, target, source.Length)
    End Sub
#End Region

#Region " Arithmetic"
    ''' <summary>
    ''' The sum; unreduced operands give an unreduced sum.
    ''' </summary>
    Public Function Add(ByVal a() As UInteger, ByVal b() As UInteger) As UInteger()
        Dim result(ElementSize - 1) As UInteger
        result(0) = Math.Max(a(0), b(0))
        For i As Integer = 1 To CInt(result(0))
            result(i) = a(i) Xor b(i)
        Next
        Normalize(result)
        Return result
    End Function

    ''' <summary>
    ''' The square, unreduced: coefficient i moves to 2i, as the cross terms cancel.
    ''' </summary>
    Public Function Square(ByVal a() As UInteger) As UInteger()
        Dim result(ElementSize - 1) As UInteger
        For i As Integer = 1 To CInt(a(0))
            result(2 * i - 1) = Multiply(a(i), a(i))
        Next
        result(0) = If(a(0) = 0UI, 0UI, 2UI * a(0) - 1UI)
        Normalize(result)
        Return result
    End Function

    ''' <summary>
    ''' The product, unreduced.
    ''' </summary>
    Public Function Multiply(ByVal a() As UInteger, ByVal b() As UInteger) As UInteger()
        Dim result(ElementSize - 1) As UInteger
        For i As Integer = 1 To CInt(a(0))
            For j As Integer = 1 To CInt(b(0))
                result(i + j - 1) = result(i + j - 1) Xor Multiply(a(i), b(j))
            Next
        Next
        result(0) = If(a(0) = 0UI OrElse b(0) = 0UI, 0UI, a(0) + b(0) - 1UI)
        Normalize(result)
        Return result
    End Function

    ''' <summary>
    ''' Reduces <paramref name="a"/> in place: x^d = x^c + 1 moves each coefficient from the top
    ''' down to d into two lower ones.
    ''' </summary>
    Public Sub Reduce(ByVal a() As UInteger)
        Dim degree As Integer = CInt(ExtensionDegree)
        For i As Integer = CInt(a(0)) To degree + 1 Step -1
            Dim coefficient As UInteger = a(i)
            a(i) = 0UI
            a(i - degree + exponent) = a(i - degree + exponent) Xor coefficient
            a(i - degree) = a(i - degree) Xor coefficient
        Next
        a(0) = Math.Min(a(0), ExtensionDegree)
        Normalize(a)
    End Sub

    ''' <summary>
    ''' The inverse, by the extended Euclidean algorithm over GF(2^m)[x]. It keeps g·a = u and
    ''' h·a = v modulo the field polynomial while u and v fall in degree, until u is a nonzero
    ''' constant.
    ''' </summary>
    Public Function Inverse(ByVal a() As UInteger) As UInteger()
        Dim u(ElementSize - 1) As UInteger
        Dim v(ElementSize - 1) As UInteger
        Dim g(ElementSize - 1) As UInteger
        Dim h(ElementSize - 1) As UInteger
        Dim result(ElementSize - 1) As UInteger
        Copy(a, u)
        v(0) = ExtensionDegree + 1UI
        v(1) = 1UI
        v(exponent + 1) = 1UI
        v(CInt(ExtensionDegree) + 1) = 1UI
        g(0) = 1UI
        g(1) = 1UI
        While u(0) > 1UI
            If u(0) < v(0) Then
                Dim swap() As UInteger = u
                u = v
                v = swap
                swap = g
                g = h
                h = swap
            End If
            Dim factor As UInteger = Multiply(u(CInt(u(0))), Inverse(v(CInt(v(0)))))
            Dim shift As Integer = CInt(u(0) - v(0))
            AddMultiple(u, v, factor, shift)
            AddMultiple(g, h, factor, shift)
        End While
        AddMultiple(result, g, Inverse(u(1)), 0)
        Return result
    End Function

    ''' <summary>
    ''' The trace, 0 or 1: the sum of a^(2^i) for i from 0 to m·d - 1.
    ''' </summary>
    Public Function Trace(ByVal a() As UInteger) As Integer
        Dim power() As UInteger = a
        Dim sum() As UInteger = a
        For i As Integer = 2 To CInt(ElementBits)
            power = SquareReduced(power)
            sum = Add(sum, power)
        Next
        Return If(sum(0) = 0UI, 0, CInt(sum(1)))
    End Function

    ''' <summary>
    ''' Sets <paramref name="r"/> to the square root of <paramref name="a"/>, a^(2^(m·d - 1)).
    ''' </summary>
    Public Sub SquareRoot(ByVal a() As UInteger, ByVal r() As UInteger)
        Dim root() As UInteger = a
        For i As Integer = 2 To CInt(ElementBits)
            root = SquareReduced(root)
        Next
        Copy(root, r)
    End Sub

    ''' <summary>
    ''' Returns z with z² + z = <paramref name="a"/>, for <paramref name="a"/> of trace 0. With t
    ''' of trace 1, n - 1 rounds of z = z² + w²·t and w = w² + a, from z = 0 and w = a, give such
    ''' a z for odd and even n = m·d; a half-trace would serve odd n only.
    ''' </summary>
    Public Function SolveQuadratic(ByVal a() As UInteger) As UInteger()
        If traceOne Is Nothing Then
            traceOne = FindTraceOne()
        End If
        Dim z(ElementSize - 1) As UInteger
        Dim w() As UInteger = a
        For i As Integer = 2 To CInt(ElementBits)
            Dim wSquared() As UInteger = SquareReduced(w)
            Dim product() As UInteger = Multiply(wSquared, traceOne)
            Reduce(product)
            z = Add(SquareReduced(z), product)
            w = Add(wSquared, a)
        Next
        Return z
    End Function
#End Region

#Region " Helper Methods"
    Private Function Multiply(ByVal a As UInteger, ByVal b As UInteger) As UInteger
        If a = 0UI OrElse b = 0UI Then
            Return 0UI
        End If
        Return antilogTable(logTable(CInt(a)) + logTable(CInt(b)))
    End Function

    Private Function Inverse(ByVal a As UInteger) As UInteger
        Return antilogTable(CInt(SubfieldSize) - 1 - logTable(CInt(a)))
    End Function

    Private Function SquareReduced(ByVal a() As UInteger) As UInteger()
        Dim result() As UInteger = Square(a)
        Reduce(result)
        Return result
    End Function

    ''' <summary>
    ''' Adds <paramref name="factor"/>·x^<paramref name="shift"/>·<paramref name="source"/> to
    ''' <paramref name="target"/>, unreduced.
    ''' </summary>
    Private Sub AddMultiple(ByVal target() As UInteger, ByVal source() As UInteger, ByVal factor As UInteger, ByVal shift As Integer)
        For i As Integer = 1 To CInt(source(0))
            target(i + shift) = target(i + shift) Xor Multiply(factor, source(i))
        Next
        target(0) = Math.Max(target(0), source(0) + CUInt(shift))
        Normalize(target)
    End Sub

    ''' <summary>
    ''' The first element of the polynomial basis, bit by bit, whose trace is 1.
    ''' </summary>
    Private Function FindTraceOne() As UInteger()
        Dim candidate(ElementSize - 1) As UInteger
        For i As Integer = 1 To CInt(ExtensionDegree)
            candidate(0) = CUInt(i)
            For bit As Integer = 0 To CInt(SubfieldBits) - 1
                candidate(i) = 1UI << bit
                If Trace(candidate) = 1 Then
                    Return candidate
                End If
            Next
            candidate(i) = 0UI
        Next
        Return candidate
    End Function

    Private Shared Sub Normalize(ByVal a() As UInteger)
        While a(0) > 0UI AndAlso a(CInt(a(0))) = 0UI
            a(0) -= 1UI
        End While
    End Sub
#End Region
End Class
End Namespace
