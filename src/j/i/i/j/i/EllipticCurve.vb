Option Strict On

Namespace j.i.i.j.i
''' <summary>
''' Group of points on an elliptic curve over a binary field.
''' </summary>
Friend Class EllipticCurve
    Inherits Global.j.i.j.j.i.BinaryField
    Implements System.ICloneable

#Region " Member Variables"
    Public BasePoint As Global.j.j.i.j.i.CurvePoint
    Public GroupOrder As Global.j.j.j.i.BigInteger
    Private curveCoefficient As Global.j.i.j.j.i.FieldElement = New Global.j.i.j.j.i.FieldElement()
#End Region

#Region " Constructors"
    ''' <summary>
    ''' Copy constructor used by Clone: it clones BasePoint (when set), GroupOrder and the curve
    ''' coefficient, so the copy can be changed without affecting the source.
    ''' </summary>
    Protected Sub New(ByVal source As EllipticCurve)
        MyBase.New(source)
        If source.BasePoint IsNot Nothing Then
            BasePoint = DirectCast(source.BasePoint.Clone(), Global.j.j.i.j.i.CurvePoint)
        End If
        GroupOrder = DirectCast(source.GroupOrder.Clone(), Global.j.j.j.i.BigInteger)
        curveCoefficient = DirectCast(source.curveCoefficient.Clone(), Global.j.i.j.j.i.FieldElement)
    End Sub

    ''' <summary>
    ''' Builds the curve from parameters: it computes GroupOrder if it is zero and generates
    ''' BasePoint if it is zero, writing both back into parameters so a later build from the same
    ''' parameters reuses them.
    ''' </summary>
    Public Sub New(ByVal parameters As Global.j.i.i.j.j.CurveParameters)
        MyBase.New(parameters)
        ' The coefficient is the constant term b in y² + xy = x³ + b, which SolveY and AddPoints
        ' assume: a one-word element holding OrderIndex.
        curveCoefficient.Field = Me
        curveCoefficient.Coefficients(0) = 1UI
        curveCoefficient.Coefficients(1) = parameters.OrderIndex
        ' For example, FieldBits = 13 gives (13 + 1) \ 2 = 7 and halfPower = 128.
        Dim halfPower As UInteger = 1UI << CInt((parameters.FieldBits + 1UI) \ 2UI)
        Dim lowerBound As UInteger = SubfieldSize - 2UI * halfPower
        ' candidateOrder starts at SubfieldSize − 2·halfPower and moves up in steps of two as
        ' OrderStep grows.
        Dim candidateOrder As UInteger = lowerBound + 2UI * parameters.OrderStep
        Dim divisor As Global.j.j.j.i.BigInteger = CType(candidateOrder * parameters.Cofactor, Global.j.j.j.i.BigInteger)
        GroupOrder = parameters.GroupOrder
        If GroupOrder = CType(0UI, Global.j.j.j.i.BigInteger) Then
            Dim fieldSize As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.FromBit(SubfieldBits)
            ' Order over the full field is 2^ElementBits + 1 − Vₙ, where Vₙ is the Lucas term
            ' built from fieldSize − candidateOrder + 1 and fieldSize over ExtensionDegree steps.
            GroupOrder = Global.j.j.j.i.BigInteger.FromBit(ElementBits) + CType(1UI, Global.j.j.j.i.BigInteger) - LucasSequence(fieldSize - CType(candidateOrder - 1UI, Global.j.j.j.i.BigInteger), fieldSize, ExtensionDegree)
            ' Dividing by candidateOrder·Cofactor leaves the order of the large subgroup that
            ' BasePoint is taken from.
            GroupOrder /= divisor
            parameters.GroupOrder = GroupOrder
        End If
        If parameters.BasePoint = CType(0UI, Global.j.j.j.i.BigInteger) Then
            GeneratorState = 0UI
            Do
                ' Multiplying a random point by divisor maps it into that subgroup; the loop
                ' repeats until the product is not the identity.
                BasePoint = divisor * Me.RandomPoint()
            Loop While BasePoint.X.Coefficients(0) + BasePoint.Y.Coefficients(0) = 0UI
            parameters.BasePoint = CompressPoint(BasePoint)
            Return
        End If
        BasePoint = Me.DecompressPoint(parameters.BasePoint)
    End Sub
#End Region

#Region " Points"
    ''' <summary>
    ''' Draws X values with NextElement until one gives a point on the curve, then returns that
    ''' point with its even-parity Y.
    ''' </summary>
    Public Function RandomPoint() As Global.j.j.i.j.i.CurvePoint
        Dim point As New Global.j.j.i.j.i.CurvePoint(Me)
        Do
            Me.NextElement(point.X.Coefficients)
        Loop While SolveYEven(point) = 0
        Return point
    End Function

    ''' <summary>
    ''' Encodes a point as 2·x plus the low bit of y/x. With x zero it gives 1 if y is nonzero and 0
    ''' for the identity, values DecompressPoint reads back.
    ''' </summary>
    Public Shared Function CompressPoint(ByVal point As Global.j.j.i.j.i.CurvePoint) As Global.j.j.j.i.BigInteger
        Dim result As Global.j.j.j.i.BigInteger = CType(0UI, Global.j.j.j.i.BigInteger)
        If point.X.Coefficients(0) <> 0UI Then
            result = GetX(point)
            result = result * CType(2UI, Global.j.j.j.i.BigInteger) + CType(LowBit(point.Y / point.X), Global.j.j.j.i.BigInteger)
        ElseIf point.Y.Coefficients(0) <> 0UI Then
            result = CType(1UI, Global.j.j.j.i.BigInteger)
        Else
            result = CType(0UI, Global.j.j.j.i.BigInteger)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Inverse of CompressPoint: the low bit picks the Y root and the remaining bits give X.
    ''' </summary>
    Public Function DecompressPoint(ByVal compressed As Global.j.j.j.i.BigInteger) As Global.j.j.i.j.i.CurvePoint
        Dim value As Global.j.j.j.i.BigInteger = compressed
        Dim point As Global.j.j.i.j.i.CurvePoint
        Dim parity As UInteger = CUInt(value And CType(1UI, Global.j.j.j.i.BigInteger))
        point = New Global.j.j.i.j.i.CurvePoint(Me)
        value >>= 1
        Me.FromInteger(value, point.X.Coefficients)
        ' When x and parity are both zero, the value 0 is the identity, so Y is set to zero by
        ' sharing X. For x zero and parity 1 (compressed value 1), SolveY returns Y = √b.
        If point.X.Coefficients(0) <> 0UI OrElse parity <> 0UI Then
            Me.SolveY(point, parity)
        Else
            point.Y = point.X
        End If
        Return point
    End Function

    Public Shared Function GetX(ByVal point As Global.j.j.i.j.i.CurvePoint) As Global.j.j.j.i.BigInteger
        Dim curve As EllipticCurve = point.Curve
        Return curve.ToInteger(point.X.Coefficients)
    End Function

    ''' <summary>
    ''' Adds points on y² + xy = x³ + b. A point whose X and Y both have a zero first entry is the
    ''' identity, and in that case the other argument object itself is returned, not a copy.
    ''' </summary>
    Public Function AddPoints(ByVal first As Global.j.j.i.j.i.CurvePoint, ByVal second As Global.j.j.i.j.i.CurvePoint) As Global.j.j.i.j.i.CurvePoint
        Dim result As New Global.j.j.i.j.i.CurvePoint(first.Curve)
        If first.X.Coefficients(0) + first.Y.Coefficients(0) = 0UI Then
            result = second
        ElseIf second.X.Coefficients(0) + second.Y.Coefficients(0) = 0UI Then
            result = first
        Else
            Dim slope(ElementSize - 1) As UInteger
            Dim o(ElementSize - 1) As UInteger
            Dim q(ElementSize - 1) As UInteger
            Dim r(ElementSize - 1) As UInteger
            o = Me.Add(first.X.Coefficients, second.X.Coefficients)
            ' Equal X values mean the points are either equal (doubling) or negatives of each
            ' other (sum is the identity).
            If o(0) = 0UI Then
                If Global.j.i.j.j.i.BinaryField.AreEqual(first.Y.Coefficients, second.Y.Coefficients) Then
                    ' Doubling: slope = x + y/x, new x = slope² + slope, new y = x² + slope·x₃ +
                    ' x₃.
                    o = Inverse(first.X.Coefficients)
                    q = Multiply(o, first.Y.Coefficients)
                    Me.Reduce(q)
                    slope = Me.Add(q, first.X.Coefficients)
                    o = Square(slope)
                    Me.Reduce(o)
                    result.X.Coefficients = Me.Add(o, slope)
                    o = Square(first.X.Coefficients)
                    q = Multiply(slope, result.X.Coefficients)
                    ' Addition is XOR, so the two unreduced products can be summed and reduced
                    ' once.
                    r = Me.Add(o, q)
                    Me.Reduce(r)
                    result.Y.Coefficients = Me.Add(r, result.X.Coefficients)
                Else
                    result.X.Coefficients(0) = 0UI
                    result.Y.Coefficients(0) = 0UI
                End If
            Else
                ' General case: slope = (y₁ + y₂)/(x₁ + x₂), x₃ = slope² + slope + x₁ + x₂, y₃ =
                ' slope·(x₁ + x₃) + x₃ + y₁.
                q = Inverse(o)
                o = Me.Add(first.Y.Coefficients, second.Y.Coefficients)
                slope = Multiply(o, q)
                Me.Reduce(slope)
                o = Square(slope)
                Me.Reduce(o)
                q = Me.Add(o, slope)
                o = Me.Add(q, first.X.Coefficients)
                result.X.Coefficients = Me.Add(o, second.X.Coefficients)
                o = Me.Add(first.X.Coefficients, result.X.Coefficients)
                q = Multiply(slope, o)
                Me.Reduce(q)
                o = Me.Add(q, result.X.Coefficients)
                result.Y.Coefficients = Me.Add(o, first.Y.Coefficients)
            End If
        End If
        Return result
    End Function

    Public Function SubtractPoints(ByVal first As Global.j.j.i.j.i.CurvePoint, ByVal second As Global.j.j.i.j.i.CurvePoint) As Global.j.j.i.j.i.CurvePoint
        ' The negative of (x, y) on this curve is (x, x + y).
        Dim negated As New Global.j.j.i.j.i.CurvePoint(Me)
        Global.j.i.j.j.i.BinaryField.Copy(second.X.Coefficients, negated.X.Coefficients)
        negated.Y.Coefficients = Me.Add(second.X.Coefficients, second.Y.Coefficients)
        Return Me.AddPoints(first, negated)
    End Function

    ''' <summary>
    ''' Scalar multiplication using signed digits: bit i of 3k and bit i of k decide whether the
    ''' addend 2^i·P is added, subtracted or skipped. For k = 3, 3k = 9 (1001b): bit 1 gives −P, bit
    ''' 2 skips, and bit 3 gives +4P, so the result is 3P.
    ''' </summary>
    Public Shared Function MultiplyPoint(ByVal point As Global.j.j.i.j.i.CurvePoint, ByVal scalar As Global.j.j.j.i.BigInteger) As Global.j.j.i.j.i.CurvePoint
        Dim result As New Global.j.j.i.j.i.CurvePoint(point.Curve)
        Dim tripled As Global.j.j.j.i.BigInteger = scalar * CType(3UI, Global.j.j.j.i.BigInteger)
        result.X.Coefficients(0) = 0UI
        result.Y.Coefficients(0) = 0UI
        ' A zero scalar gives a zero-length 3k, so the identity is returned.
        If tripled.BitLength() = 0UI Then
            Return result
        End If
        Dim lastBit, bitIndex As UInteger
        Dim addend As Global.j.j.i.j.i.CurvePoint = DirectCast(point.Clone(), Global.j.j.i.j.i.CurvePoint)
        lastBit = tripled.BitLength() - 1UI
        bitIndex = 1UI
        Do
            Dim tripledBit As Integer = tripled.TestBit(bitIndex)
            Dim scalarBit As Integer = scalar.TestBit(bitIndex)
            If tripledBit = 1 AndAlso scalarBit = 0 Then
                result += addend
            End If
            If tripledBit = 0 AndAlso scalarBit = 1 Then
                result -= addend
            End If
            If bitIndex = lastBit Then
                Exit Do
            End If
            bitIndex += 1UI
            addend += addend
        Loop
        Return result
    End Function

    Private Function SolveYEven(ByVal point As Global.j.j.i.j.i.CurvePoint) As Integer
        Return Me.SolveY(point, 0UI)
    End Function

    ''' <summary>
    ''' Finds Y for the given X, with the root chosen by parity, and returns 0 when X is not on the
    ''' curve. With x zero, y² = b gives y = √b.
    ''' </summary>
    Private Function SolveY(ByVal point As Global.j.j.i.j.i.CurvePoint, ByVal parity As UInteger) As Integer
        If point.X.Coefficients(0) = 0UI Then
            SquareRoot(curveCoefficient.Coefficients, point.Y.Coefficients)
        Else
            Dim rightSide As Global.j.i.j.j.i.FieldElement = SquareElement(point.X) * point.X + curveCoefficient
            point.Y.Coefficients(0) = 0UI
            If rightSide.Coefficients(0) <> 0UI Then
                Dim quotient As Global.j.i.j.j.i.FieldElement
                Dim root As New Global.j.i.j.j.i.FieldElement(Me)
                ' Writing y = x·z turns the equation into z² + z = (x³ + b)/x², which has a
                ' solution only when the trace of that value is zero.
                quotient = rightSide / SquareElement(point.X)
                If Trace(quotient.Coefficients) <> 0 Then
                    Return 0
                End If
                root.Coefficients = SolveQuadratic(quotient.Coefficients)
                ' The other solution is z + 1, so flipping the lowest bit selects the root with
                ' the requested parity.
                If LowBit(root) <> parity Then
                    root.Coefficients(1) = root.Coefficients(1) Xor 1UI
                End If
                point.Y = point.X * root
            End If
        End If
        Return 1
    End Function
#End Region

#Region " Helper Methods"
    ''' <summary>
    ''' Returns 0 if <paramref name="value"/> raised to a power below <paramref name="limit"/> gives 1 modulo <paramref name="modulus"/>, 1 otherwise.
    ''' </summary>
    Public Shared Function CheckOrder(ByVal limit As UInteger, ByVal value As Global.j.j.j.i.BigInteger, ByVal modulus As Global.j.j.j.i.BigInteger) As Integer
        ' Limits of 0 or 1 skip the loop and return 1. For example, limit 3, value 4 and modulus
        ' 5: the first power is 4, the second is 16 mod 5 = 1, so it returns 0.
        Dim power As Global.j.j.j.i.BigInteger = CType(1UI, Global.j.j.j.i.BigInteger)
        Dim exponent As UInteger = 1UI
        While exponent < limit
            power = power * value Mod modulus
            If power = CType(1UI, Global.j.j.j.i.BigInteger) Then
                Return 0
            End If
            exponent += 1UI
        End While
        Return 1
    End Function

    ''' <summary>
    ''' Computes V_count where V₀ = 2, V₁ = p and Vₖ₊₁ = p·Vₖ − q·Vₖ₋₁; a count of 0 or 1 returns p.
    ''' For p = 3, q = 2: V₂ = 9 − 4 = 5 and V₃ = 15 − 6 = 9.
    ''' </summary>
    Public Shared Function LucasSequence(ByVal p As Global.j.j.j.i.BigInteger, ByVal q As Global.j.j.j.i.BigInteger, ByVal count As UInteger) As Global.j.j.j.i.BigInteger
        Dim previous As Global.j.j.j.i.BigInteger = CType(2UI, Global.j.j.j.i.BigInteger)
        Dim current As Global.j.j.j.i.BigInteger = DirectCast(p.Clone(), Global.j.j.j.i.BigInteger)
        While count > 1UI
            Dim nextTerm As Global.j.j.j.i.BigInteger = p * current - q * previous
            previous = current
            current = nextTerm
            count -= 1UI
        End While
        Return current
    End Function

    ''' <summary>
    ''' A zero first entry marks the zero element, whose low bit is 0; otherwise bit 0 of the lowest
    ''' word is returned.
    ''' </summary>
    Private Shared Function LowBit(ByVal element As Global.j.i.j.j.i.FieldElement) As UInteger
        If element.Coefficients(0) = 0UI Then
            Return 0UI
        End If
        Return element.Coefficients(1) And 1UI
    End Function

    Private Shared Function SquareElement(ByVal element As Global.j.i.j.j.i.FieldElement) As Global.j.i.j.j.i.FieldElement
        Dim result As New Global.j.i.j.j.i.FieldElement(element.Field)
        ' Square returns an unreduced result, so the Reduce call is needed before the element can
        ' be used.
        result.Coefficients = element.Field.Square(element.Coefficients)
        element.Field.Reduce(result.Coefficients)
        Return result
    End Function
#End Region

#Region " Interface ICloneable (Public Methods)"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Returns a deep copy through the copy constructor.
        Return New EllipticCurve(Me)
    End Function
#End Region
End Class
End Namespace
