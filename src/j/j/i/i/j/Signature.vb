Option Strict On

Namespace j.j.i.i.j
''' <summary>
''' Signature (r, s).
''' </summary>
Friend Class Signature
    Public R As Global.j.j.j.i.BigInteger
    Public S As Global.j.j.j.i.BigInteger
End Class
End Namespace
