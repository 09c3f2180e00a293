Option Strict On

Namespace j.j.i.j.i
''' <summary>
''' Point on an <see cref="Global.j.i.i.j.i.EllipticCurve"/>; x = y = 0 is the point at infinity.
''' </summary>
Friend Class jijiji
    Implements System.ICloneable

    ''' <summary>
    ''' The curve of the point.
    ''' </summary>
    Public jiijijjj As Global.j.i.i.j.i.EllipticCurve
    ''' <summary>
    ''' The x coordinate.
    ''' </summary>
    Public jiijjiii As Global.j.i.j.j.i.jiiijj
    ''' <summary>
    ''' The y coordinate.
    ''' </summary>
    Public jiijjiij As Global.j.i.j.j.i.jiiijj

    Public Sub New(ByVal curve As Global.j.i.i.j.i.EllipticCurve)
        jiijijjj = curve
        jiijjiii = New Global.j.i.j.j.i.jiiijj(curve)
        jiijjiij = New Global.j.i.j.j.i.jiiijj(curve)
    End Sub

#Region " Operators"
    Public Shared Operator +(ByVal left As jijiji, ByVal right As jijiji) As jijiji
        Return left.jiijijjj.AddPoints(left, right)
    End Operator

    Public Shared Operator -(ByVal left As jijiji, ByVal right As jijiji) As jijiji
        Return left.jiijijjj.SubtractPoints(left, right)
    End Operator

    Public Shared Operator *(ByVal scalar As Global.j.j.j.i.BigInteger, ByVal point As jijiji) As jijiji
        Return Global.j.i.i.j.i.EllipticCurve.MultiplyPoint(point, scalar)
    End Operator
#End Region

#Region " Interface ICloneable (Public Methods)"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim copy As New jijiji(jiijijjj)
        copy.jiijjiii = DirectCast(jiijjiii.Clone(), Global.j.i.j.j.i.jiiijj)
        copy.jiijjiij = DirectCast(jiijjiij.Clone(), Global.j.i.j.j.i.jiiijj)
        Return copy
    End Function
#End Region
End Class
End Namespace
