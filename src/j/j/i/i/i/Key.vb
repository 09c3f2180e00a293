Option Strict On

Namespace j.j.i.i.i
''' <summary>
''' Private or public key: its strength level and its value.
''' </summary>
Friend Class Key
    Private strength As Global.j.i.j.i.i.KeyUtilities.KeyStrength
    Private value As Global.j.j.j.i.BigInteger

    Public Sub SetStrength(ByVal level As Global.j.i.j.i.i.KeyUtilities.KeyStrength)
        strength = level
    End Sub

    Public Sub SetValue(ByVal key As Global.j.j.j.i.BigInteger)
        value = key
    End Sub

    Public Function GetValue() As Global.j.j.j.i.BigInteger
        Return value
    End Function
End Class
End Namespace
