Option Strict On

Namespace j.j.i.i.j
''' <summary>
''' Signature (r, s).
''' </summary>
Friend Class jijiij
    Public jiijijij As Global.j.j.j.i.BigInteger
    Public jiijijji As Global.j.j.j.i.BigInteger
End Class
End Namespace
