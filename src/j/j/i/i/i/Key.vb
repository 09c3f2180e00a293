Option Strict On

Namespace j.j.i.i.i
''' <summary>
''' Private or public key: its strength level and its value.
''' </summary>
Friend Class jiijji
    Private strength As Global.j.i.j.i.i.KeyUtilities.KeyStrength
    Private value As Global.j.j.j.i.BigInteger

    Public Sub jijj(ByVal level As Global.j.i.j.i.i.KeyUtilities.KeyStrength)
        strength = level
    End Sub

    Public Sub jiji(ByVal key As Global.j.j.j.i.BigInteger)
        value = key
    End Sub

    Public Function jjii() As Global.j.j.j.i.BigInteger
        Return value
    End Function
End Class
End Namespace
