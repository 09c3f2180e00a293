Option Strict On

Namespace j.j.i.j.i
''' <summary>
''' Point on an <see cref="Global.j.i.i.j.i.EllipticCurve"/>; x = y = 0 is the point at infinity.
''' </summary>
Friend Class CurvePoint
    Implements System.ICloneable

    ''' <summary>
    ''' The curve of the point.
    ''' </summary>
    Public Curve As Global.j.i.i.j.i.EllipticCurve
    ''' <summary>
    ''' The x coordinate.
    ''' </summary>
    Public X As Global.j.i.j.j.i.FieldElement
    ''' <summary>
    ''' The y coordinate.
    ''' </summary>
    Public Y As Global.j.i.j.j.i.FieldElement

    Public Sub New(ByVal curve As Global.j.i.i.j.i.EllipticCurve)
        Me.Curve = curve
        X = New Global.j.i.j.j.i.FieldElement(curve)
        Y = New Global.j.i.j.j.i.FieldElement(curve)
    End Sub

#Region " Operators"
    Public Shared Operator +(ByVal left As CurvePoint, ByVal right As CurvePoint) As CurvePoint
        Return left.Curve.AddPoints(left, right)
    End Operator

    Public Shared Operator -(ByVal left As CurvePoint, ByVal right As CurvePoint) As CurvePoint
        Return left.Curve.SubtractPoints(left, right)
    End Operator

    Public Shared Operator *(ByVal scalar As Global.j.j.j.i.BigInteger, ByVal point As CurvePoint) As CurvePoint
        Return Global.j.i.i.j.i.EllipticCurve.MultiplyPoint(point, scalar)
    End Operator
#End Region

#Region " Interface ICloneable (Public Methods)"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim copy As New CurvePoint(Curve)
        copy.X = DirectCast(X.Clone(), Global.j.i.j.j.i.FieldElement)
        copy.Y = DirectCast(Y.Clone(), Global.j.i.j.j.i.FieldElement)
        Return copy
    End Function
#End Region
End Class
End Namespace
