Option Strict On

Namespace j.i.i.j.i
''' <summary>
''' Group of points on an elliptic curve over a binary field.
''' </summary>
Friend Class EllipticCurve
    Inherits Global.j.i.j.j.i.jiiiji
    Implements System.ICloneable

#Region " Member Variables"
    Public BasePoint As Global.j.j.i.j.i.jijiji
    Public GroupOrder As Global.j.j.j.i.BigInteger
    Private curveCoefficient As Global.j.i.j.j.i.jiiijj = New Global.j.i.j.j.i.jiiijj()
#End Region

#Region " Constructors"
    Protected Sub New(ByVal source As EllipticCurve)
        MyBase.New(DirectCast(source, Global.j.i.j.j.i.jiiiji))
        If source.BasePoint IsNot Nothing Then
            BasePoint = DirectCast(source.BasePoint.Clone(), Global.j.j.i.j.i.jijiji)
        End If
        GroupOrder = DirectCast(source.GroupOrder.Clone(), Global.j.j.j.i.BigInteger)
        curveCoefficient = DirectCast(source.curveCoefficient.Clone(), Global.j.i.j.j.i.jiiijj)
    End Sub

    Public Sub New(ByVal parameters As Global.j.i.i.j.j.CurveParameters)
        MyBase.New(parameters)
        curveCoefficient.jjiiijj = Me
        curveCoefficient.jjiijii(0) = 1UI
        curveCoefficient.jjiijii(1) = parameters.OrderIndex
        Dim halfPower As UInteger = 1UI << CInt((parameters.FieldBits + 1UI) \ 2UI)
        Dim lowerBound As UInteger = jijiijji - 2UI * halfPower
        Dim candidateOrder As UInteger = lowerBound + 2UI * parameters.OrderStep
        Dim divisor As Global.j.j.j.i.BigInteger = CType(candidateOrder * parameters.Cofactor, Global.j.j.j.i.BigInteger)
        GroupOrder = parameters.GroupOrder
        If GroupOrder = CType(0UI, Global.j.j.j.i.BigInteger) Then
            Dim fieldSize As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.FromBit(jijiijij)
            GroupOrder = Global.j.j.j.i.BigInteger.FromBit(jijjjij) + CType(1UI, Global.j.j.j.i.BigInteger) - LucasSequence(fieldSize - CType(candidateOrder - 1UI, Global.j.j.j.i.BigInteger), fieldSize, jijjjji)
            GroupOrder /= divisor
            parameters.GroupOrder = GroupOrder
        End If
        If parameters.BasePoint = CType(0UI, Global.j.j.j.i.BigInteger) Then
            jjiiiii = 0UI
            Do
                BasePoint = divisor * Me.RandomPoint()
            Loop While BasePoint.jiijjiii.jjiijii(0) + BasePoint.jiijjiij.jjiijii(0) = 0UI
            parameters.BasePoint = CompressPoint(BasePoint)
            Return
        End If
        BasePoint = Me.DecompressPoint(parameters.BasePoint)
    End Sub
#End Region

#Region " Points"
    Public Function RandomPoint() As Global.j.j.i.j.i.jijiji
        Dim point As New Global.j.j.i.j.i.jijiji(Me)
        Do
            Me.jiji(point.jiijjiii.jjiijii)
        Loop While SolveYEven(point) = 0
        Return point
    End Function

    Public Shared Function CompressPoint(ByVal point As Global.j.j.i.j.i.jijiji) As Global.j.j.j.i.BigInteger
        Dim result As Global.j.j.j.i.BigInteger = CType(0UI, Global.j.j.j.i.BigInteger)
        If point.jiijjiii.jjiijii(0) <> 0UI Then
            result = GetX(point)
            result = result * CType(2UI, Global.j.j.j.i.BigInteger) + CType(LowBit(point.jiijjiij / point.jiijjiii), Global.j.j.j.i.BigInteger)
        ElseIf point.jiijjiij.jjiijii(0) <> 0UI Then
            result = CType(1UI, Global.j.j.j.i.BigInteger)
        Else
            result = CType(0UI, Global.j.j.j.i.BigInteger)
        End If
        Return result
    End Function

    Public Function DecompressPoint(ByVal compressed As Global.j.j.j.i.BigInteger) As Global.j.j.i.j.i.jijiji
        Dim value As Global.j.j.j.i.BigInteger = compressed
        Dim point As Global.j.j.i.j.i.jijiji
        Dim parity As UInteger = CUInt(value And CType(1UI, Global.j.j.j.i.BigInteger))
        point = New Global.j.j.i.j.i.jijiji(Me)
        value >>= 1
        Me.jiji(value, point.jiijjiii.jjiijii)
        If point.jiijjiii.jjiijii(0) <> 0UI OrElse parity <> 0UI Then
            Me.SolveY(point, parity)
        Else
            point.jiijjiij = point.jiijjiii
        End If
        Return point
    End Function

    Public Shared Function GetX(ByVal point As Global.j.j.i.j.i.jijiji) As Global.j.j.j.i.BigInteger
        Dim curve As EllipticCurve = point.jiijijjj
        Return curve.jiiij(point.jiijjiii.jjiijii)
    End Function

    Public Function AddPoints(ByVal first As Global.j.j.i.j.i.jijiji, ByVal second As Global.j.j.i.j.i.jijiji) As Global.j.j.i.j.i.jijiji
        Dim result As New Global.j.j.i.j.i.jijiji(first.jiijijjj)
        If first.jiijjiii.jjiijii(0) + first.jiijjiij.jjiijii(0) = 0UI Then
            result = second
        ElseIf second.jiijjiii.jjiijii(0) + second.jiijjiij.jjiijii(0) = 0UI Then
            result = first
        Else
            Dim p(385) As UInteger
            Dim o(385) As UInteger
            Dim q(385) As UInteger
            Dim r(385) As UInteger
            o = Me.jiji(first.jiijjiii.jjiijii, second.jiijjiii.jjiijii)
            If o(0) = 0UI Then
                If Global.j.i.j.j.i.jiiiji.jjii(first.jiijjiij.jjiijii, second.jiijjiij.jjiijii) Then
                    o = jjij(first.jiijjiii.jjiijii)
                    q = jjij(o, first.jiijjiij.jjiijii)
                    Me.jijj(q)
                    p = Me.jiji(q, first.jiijjiii.jjiijii)
                    o = jjii(p)
                    Me.jijj(o)
                    result.jiijjiii.jjiijii = Me.jiji(o, p)
                    o = jjii(first.jiijjiii.jjiijii)
                    q = jjij(p, result.jiijjiii.jjiijii)
                    r = Me.jiji(o, q)
                    Me.jijj(r)
                    result.jiijjiij.jjiijii = Me.jiji(r, result.jiijjiii.jjiijii)
                Else
                    result.jiijjiii.jjiijii(0) = 0UI
                    result.jiijjiij.jjiijii(0) = 0UI
                End If
            Else
                q = jjij(o)
                o = Me.jiji(first.jiijjiij.jjiijii, second.jiijjiij.jjiijii)
                p = jjij(o, q)
                Me.jijj(p)
                o = jjii(p)
                Me.jijj(o)
                q = Me.jiji(o, p)
                o = Me.jiji(q, first.jiijjiii.jjiijii)
                result.jiijjiii.jjiijii = Me.jiji(o, second.jiijjiii.jjiijii)
                o = Me.jiji(first.jiijjiii.jjiijii, result.jiijjiii.jjiijii)
                q = jjij(p, o)
                Me.jijj(q)
                o = Me.jiji(q, result.jiijjiii.jjiijii)
                result.jiijjiij.jjiijii = Me.jiji(o, first.jiijjiij.jjiijii)
            End If
        End If
        Return result
    End Function

    Public Function SubtractPoints(ByVal first As Global.j.j.i.j.i.jijiji, ByVal second As Global.j.j.i.j.i.jijiji) As Global.j.j.i.j.i.jijiji
        Dim negated As New Global.j.j.i.j.i.jijiji(Me)
        Global.j.i.j.j.i.jiiiji.jijj(second.jiijjiii.jjiijii, negated.jiijjiii.jjiijii)
        negated.jiijjiij.jjiijii = Me.jiji(second.jiijjiii.jjiijii, second.jiijjiij.jjiijii)
        Return Me.AddPoints(first, negated)
    End Function

    Public Shared Function MultiplyPoint(ByVal point As Global.j.j.i.j.i.jijiji, ByVal scalar As Global.j.j.j.i.BigInteger) As Global.j.j.i.j.i.jijiji
        Dim result As New Global.j.j.i.j.i.jijiji(point.jiijijjj)
        Dim tripled As Global.j.j.j.i.BigInteger = scalar * CType(3UI, Global.j.j.j.i.BigInteger)
        result.jiijjiii.jjiijii(0) = 0UI
        result.jiijjiij.jjiijii(0) = 0UI
        If tripled.BitLength() = 0UI Then
            Return result
        End If
        Dim lastBit, bitIndex As UInteger
        Dim addend As Global.j.j.i.j.i.jijiji = DirectCast(point.Clone(), Global.j.j.i.j.i.jijiji)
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

    Private Function SolveYEven(ByVal point As Global.j.j.i.j.i.jijiji) As Integer
        Return Me.SolveY(point, 0UI)
    End Function

    Private Function SolveY(ByVal point As Global.j.j.i.j.i.jijiji, ByVal parity As UInteger) As Integer
        If point.jiijjiii.jjiijii(0) = 0UI Then
            jjji(curveCoefficient.jjiijii, point.jiijjiij.jjiijii)
        Else
            Dim rightSide As Global.j.i.j.j.i.jiiijj = SquareElement(point.jiijjiii) * point.jiijjiii + curveCoefficient
            point.jiijjiij.jjiijii(0) = 0UI
            If rightSide.jjiijii(0) <> 0UI Then
                Dim quotient As Global.j.i.j.j.i.jiiijj
                Dim root As New Global.j.i.j.j.i.jiiijj(DirectCast(Me, Global.j.i.j.j.i.jiiiji))
                quotient = rightSide / SquareElement(point.jiijjiii)
                If jjji(quotient.jjiijii) <> 0 Then
                    Return 0
                End If
                root.jjiijii = jiiii(quotient.jjiijii)
                If LowBit(root) <> parity Then
                    root.jjiijii(1) = root.jjiijii(1) Xor 1UI
                End If
                point.jiijjiij = point.jiijjiii * root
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

    Private Shared Function LowBit(ByVal element As Global.j.i.j.j.i.jiiijj) As UInteger
        If element.jjiijii(0) = 0UI Then
            Return 0UI
        End If
        Return element.jjiijii(1) And 1UI
    End Function

    Private Shared Function SquareElement(ByVal element As Global.j.i.j.j.i.jiiijj) As Global.j.i.j.j.i.jiiijj
        Dim result As New Global.j.i.j.j.i.jiiijj(element.jjiiijj)
        result.jjiijii = element.jjiiijj.jjii(element.jjiijii)
        element.jjiiijj.jijj(result.jjiijii)
        Return result
    End Function
#End Region

#Region " Interface ICloneable (Public Methods)"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New EllipticCurve(Me)
    End Function
#End Region
End Class
End Namespace
