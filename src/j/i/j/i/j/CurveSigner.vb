Option Strict On
Imports System.Runtime.InteropServices

Namespace j.i.j.i.j
''' <summary>
''' Key agreement and signatures on an elliptic curve.
''' </summary>
Friend Class CurveSigner
    Inherits Global.j.i.i.j.i.EllipticCurve

    Private Shared orderBits As UInt32
    Private Shared randomSource As System.Security.Cryptography.RandomNumberGenerator
    Private Shared parameterTable() As Global.j.i.i.j.j.CurveParameters
    Public Sub New(ByVal level As Integer)
        Me.New(parameterTable(level))
    End Sub

    Public Sub New(ByVal dfg As Global.j.i.i.j.j.CurveParameters)
        MyBase.New(dfg)
        CurveSigner.orderBits = GroupOrder.BitLength()
    End Sub


    Shared Sub New()
        CurveSigner.randomSource = System.Security.Cryptography.RandomNumberGenerator.Create()
        Dim hl As Global.j.i.i.j.j.CurveParameters() = New Global.j.i.i.j.j.CurveParameters(9) {}
        '      m, d, c, s, r, k
        hl(0) = New Global.j.i.i.j.j.CurveParameters(9UI, 7UI, 1UI, 17UI, 43UI, 48UI, 1UI)
        hl(1) = New Global.j.i.i.j.j.CurveParameters(12UI, 7UI, 1UI, 83UI, 2049UI, 10UI, 1UI)
        hl(2) = New Global.j.i.i.j.j.CurveParameters(13UI, 7UI, 1UI, 27UI, 124UI, 52UI, 1UI)
        hl(3) = New Global.j.i.i.j.j.CurveParameters(15UI, 7UI, 1UI, 3UI, 977UI, 110UI, 1UI)
        hl(4) = New Global.j.i.i.j.j.CurveParameters(16UI, 7UI, 1UI, 45UI, 2902UI, 6UI, 1UI)
        hl(5) = New Global.j.i.i.j.j.CurveParameters(10UI, 11UI, 2UI, 9UI, 139UI, 34UI, 1UI)
        hl(6) = New Global.j.i.i.j.j.CurveParameters(12UI, 11UI, 2UI, 83UI, 2083UI, 66UI, 1UI)
        hl(7) = New Global.j.i.i.j.j.CurveParameters(13UI, 11UI, 2UI, 27UI, 773UI, 48UI, 1UI)
        hl(8) = New Global.j.i.i.j.j.CurveParameters(14UI, 11UI, 2UI, 43UI, 146UI, 40UI, 1UI)
        hl(9) = New Global.j.i.i.j.j.CurveParameters(10UI, 17UI, 3UI, 9UI, 48UI, 28UI, 1UI)
        CurveSigner.parameterTable = hl
    End Sub

    ''' <summary>
    ''' Random number below <paramref name="MaxValue"/>.
    ''' </summary>
    Public Function NextRandom(ByVal MaxValue As UInt32) As UInt32
        Dim rint As UInt32
        Dim buffer(3) As Byte
        SyncLock randomSource
            randomSource.GetBytes(buffer)
        End SyncLock
        If MaxValue <> 0UI Then rint = BitConverter.ToUInt32(buffer, 0) Mod MaxValue
        Return rint
    End Function

    ''' <summary>
    ''' Random scalar between 2 and the group order minus 2.
    ''' </summary>
    Public Function RandomScalar() As Global.j.j.j.i.BigInteger

        Dim scalar As Global.j.j.j.i.BigInteger = CType(0UI, Global.j.j.j.i.BigInteger)
        While scalar < GroupOrder
            scalar = (scalar << 15) + CType(Me.NextRandom(32768UI), Global.j.j.j.i.BigInteger)
        End While
        scalar = CType(2UI, Global.j.j.j.i.BigInteger) + scalar Mod (GroupOrder - CType(3UI, Global.j.j.j.i.BigInteger))
        Return scalar
    End Function

    Public Function ComputePublicKey(ByVal a As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        Dim exp As Global.j.j.j.i.BigInteger = a

        Return Global.j.i.i.j.i.EllipticCurve.CompressPoint(exp * Me.BasePoint)
    End Function

    Public Function CreateSharedSecret(ByVal m As Global.j.j.j.i.BigInteger, <Out()> ByRef y As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        Dim r As Global.j.j.j.i.BigInteger = Me.RandomScalar()
        y = Global.j.i.i.j.i.EllipticCurve.CompressPoint(r * BasePoint)
        Return Global.j.i.i.j.i.EllipticCurve.GetX(r * MyBase.DecompressPoint(m))
    End Function

    Public Function ComputeSharedSecret(ByVal a As Global.j.j.j.i.BigInteger, ByVal m As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        Dim j As Global.j.j.i.j.i.CurvePoint = a * MyBase.DecompressPoint(m)
        Return Global.j.i.i.j.i.EllipticCurve.GetX(j)
    End Function

    Public Function SignSchnorr(ByVal a As Global.j.j.j.i.BigInteger, ByVal m As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction, ByVal l As UInt32) As Global.j.j.i.i.j.Signature
        Dim e As New Global.j.j.i.i.j.Signature
        Dim b As Global.j.j.j.i.BigInteger
        Do
            b = Me.RandomScalar()
            Dim h As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(b * BasePoint)
            e.R = If(hashFn IsNot Nothing, hashFn(h + a, GroupOrder) Mod (Global.j.j.j.i.BigInteger.FromBit(l) - CType(1UI, Global.j.j.j.i.BigInteger)), (h + a) Mod GroupOrder)

        Loop While e.R = CType(0UI, Global.j.j.j.i.BigInteger)

        e.S = (b + m * e.R) Mod GroupOrder

        Return e
    End Function

    Public Function VerifySchnorr(ByVal a As Global.j.j.j.i.BigInteger, ByVal h As Global.j.j.i.i.j.Signature, ByVal m As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction, ByVal l As UInt32) As Boolean
        Dim u As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(h.S * BasePoint - h.R * MyBase.DecompressPoint(m))

        Dim v As Global.j.j.j.i.BigInteger
        v = If(hashFn IsNot Nothing, hashFn(a + u, GroupOrder) Mod (Global.j.j.j.i.BigInteger.FromBit(l) - CType(1UI, Global.j.j.j.i.BigInteger)), (a + u) Mod GroupOrder)
        If Not (v = h.R) Then Return False
        Return True
    End Function

    Public Function SignDsa(ByVal a As Global.j.j.j.i.BigInteger, ByVal l As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction) As Global.j.j.i.i.j.Signature
        Dim e As New Global.j.j.i.i.j.Signature
        Dim y As Global.j.j.j.i.BigInteger
        Do
            y = Me.RandomScalar()
            Dim h As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(y * BasePoint)
            e.R = h Mod GroupOrder
        Loop While e.R = CType(0UI, Global.j.j.j.i.BigInteger)
        e.S = Global.j.j.j.i.BigInteger.ModInverse(y, GroupOrder) * (hashFn(a, GroupOrder) + l * e.R) Mod GroupOrder
        Return e
    End Function

    Public Function VerifyDsa(ByVal a As Global.j.j.j.i.BigInteger, ByVal h As Global.j.j.i.i.j.Signature, ByVal m As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction) As Boolean
        Dim n As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.ModInverse(h.S, GroupOrder)
        Dim s As Global.j.j.j.i.BigInteger = hashFn(a, GroupOrder) * n Mod GroupOrder

        Dim t As Global.j.j.j.i.BigInteger = h.R * n Mod GroupOrder
        Dim c As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(s * BasePoint + t * MyBase.DecompressPoint(m)) Mod GroupOrder
        If Not (c = h.R) Then Return False
        Return True
    End Function

    Public Delegate Function HashFunction(ByVal value As Global.j.j.j.i.BigInteger, ByVal modulus As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
End Class

End Namespace
