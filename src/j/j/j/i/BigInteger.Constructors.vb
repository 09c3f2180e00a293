Option Explicit On
Option Strict On

Namespace j.j.j.i
    Partial Friend Class BigInteger

#Region " BigInteger.Constructors "
        ''' <summary>
        ''' Zero: no digits in use.
        ''' </summary>
        Public Sub New()
        End Sub


        Public Sub New(ByVal value As UInteger)
            Me.SetValue(value)
        End Sub
#End Region

    End Class
End Namespace
