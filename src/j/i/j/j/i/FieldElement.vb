Option Strict On

Namespace j.i.j.j.i
''' <summary>
''' Element of a binary field <see cref="jiiiji"/>, in the field's array layout.
''' </summary>
Friend Class jiiijj
    Implements System.ICloneable

    ''' <summary>
    ''' The field of the element.
    ''' </summary>
    Public jjiiijj As jiiiji
    ''' <summary>
    ''' The element's array: its count of coefficients, then the coefficients.
    ''' </summary>
    Public jjiijii() As UInteger = New UInteger(jiiiji.ElementSize - 1) {}

#Region " Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal field As jiiiji)
        jjiiijj = field
    End Sub
#End Region

#Region " Operators"
    Public Shared Operator +(ByVal left As jiiijj, ByVal right As jiiijj) As jiiijj
        Dim result As New jiiijj(left.jjiiijj)
        result.jjiijii = left.jjiiijj.jiji(left.jjiijii, right.jjiijii)
        Return result
    End Operator

    Public Shared Operator *(ByVal left As jiiijj, ByVal right As jiiijj) As jiiijj
        Dim result As New jiiijj(left.jjiiijj)
        result.jjiijii = left.jjiiijj.jjij(left.jjiijii, right.jjiijii)
        left.jjiiijj.jijj(result.jjiijii)
        Return result
    End Operator

    Public Shared Operator /(ByVal left As jiiijj, ByVal right As jiiijj) As jiiijj
        Dim result As New jiiijj(left.jjiiijj)
        result.jjiijii = left.jjiiijj.jjij(left.jjiijii, left.jjiiijj.jjij(right.jjiijii))
        left.jjiiijj.jijj(result.jjiijii)
        Return result
    End Operator
#End Region

#Region " Interface ICloneable (Public Methods)"
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim copy As New jiiijj(jjiiijj)
        jiiiji.jijj(jjiijii, copy.jjiijii)
        Return copy
    End Function
#End Region
End Class
End Namespace
