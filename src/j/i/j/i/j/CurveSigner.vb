Option Strict On
Imports System.Runtime.InteropServices

Namespace j.i.j.i.j
''' <summary>
''' Key agreement and signatures on an elliptic curve.
''' </summary>
Friend Class CurveSigner
    Inherits Global.j.i.i.j.i.EllipticCurve

    ''' <summary>
    ''' This field is Shared, so every constructor call overwrites it with the bit length of the
    ''' latest instance's group order.
    ''' </summary>
    Private Shared orderBits As UInt32
    ''' <summary>
    ''' All instances share one generator, and NextRandom locks it around each read.
    ''' </summary>
    Private Shared randomSource As System.Security.Cryptography.RandomNumberGenerator
    ''' <summary>
    ''' The rows are indexed by level and filled once by the shared constructor before any instance
    ''' is built.
    ''' </summary>
    Private Shared parameterTable() As Global.j.i.i.j.j.CurveParameters
    ''' <summary>
    ''' Picks row level of the table, so only levels 0 to 9 work; other values raise
    ''' IndexOutOfRangeException.
    ''' </summary>
    Public Sub New(ByVal level As Integer)
        Me.New(parameterTable(level))
    End Sub

    Public Sub New(ByVal parameters As Global.j.i.i.j.j.CurveParameters)
        MyBase.New(parameters)
        ' GroupOrder is read only after MyBase.New has run with the parameters.
        CurveSigner.orderBits = GroupOrder.BitLength()
    End Sub


    Shared Sub New()
        CurveSigner.randomSource = System.Security.Cryptography.RandomNumberGenerator.Create()
        ' The columns follow the CurveParameters constructor. The field has m·d bits, so row 0
        ' gives 9·7 = 63 and row 9 gives 10·17 = 170, and every row has cofactor 1.
        Dim table As Global.j.i.i.j.j.CurveParameters() = New Global.j.i.i.j.j.CurveParameters(9) {}
        '      m, d, c, s, r, k, h
        table(0) = New Global.j.i.i.j.j.CurveParameters(9UI, 7UI, 1UI, 17UI, 43UI, 48UI, 1UI)
        table(1) = New Global.j.i.i.j.j.CurveParameters(12UI, 7UI, 1UI, 83UI, 2049UI, 10UI, 1UI)
        table(2) = New Global.j.i.i.j.j.CurveParameters(13UI, 7UI, 1UI, 27UI, 124UI, 52UI, 1UI)
        table(3) = New Global.j.i.i.j.j.CurveParameters(15UI, 7UI, 1UI, 3UI, 977UI, 110UI, 1UI)
        table(4) = New Global.j.i.i.j.j.CurveParameters(16UI, 7UI, 1UI, 45UI, 2902UI, 6UI, 1UI)
        table(5) = New Global.j.i.i.j.j.CurveParameters(10UI, 11UI, 2UI, 9UI, 139UI, 34UI, 1UI)
        table(6) = New Global.j.i.i.j.j.CurveParameters(12UI, 11UI, 2UI, 83UI, 2083UI, 66UI, 1UI)
        table(7) = New Global.j.i.i.j.j.CurveParameters(13UI, 11UI, 2UI, 27UI, 773UI, 48UI, 1UI)
        table(8) = New Global.j.i.i.j.j.CurveParameters(14UI, 11UI, 2UI, 43UI, 146UI, 40UI, 1UI)
        table(9) = New Global.j.i.i.j.j.CurveParameters(10UI, 17UI, 3UI, 9UI, 48UI, 28UI, 1UI)
        CurveSigner.parameterTable = table
    End Sub

    ''' <summary>
    ''' Random number below <paramref name="MaxValue"/>.
    ''' </summary>
    Public Function NextRandom(ByVal MaxValue As UInt32) As UInt32
        ' Reads four random bytes as a UInt32 and reduces them modulo MaxValue; with MaxValue 0
        ' the result stays 0.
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

        ' Appends 15 random bits per pass until the value reaches GroupOrder, then maps it into 2
        ' to GroupOrder − 2. With GroupOrder 101, scalar Mod 98 lies in 0 to 97, and adding 2
        ' gives 2 to 99.
        Dim scalar As Global.j.j.j.i.BigInteger = CType(0UI, Global.j.j.j.i.BigInteger)
        While scalar < GroupOrder
            scalar = (scalar << 15) + CType(Me.NextRandom(32768UI), Global.j.j.j.i.BigInteger)
        End While
        scalar = CType(2UI, Global.j.j.j.i.BigInteger) + scalar Mod (GroupOrder - CType(3UI, Global.j.j.j.i.BigInteger))
        Return scalar
    End Function

    Public Function ComputePublicKey(ByVal privateKey As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        ' ComputeSharedSecret and the verifiers read this value back through DecompressPoint.
        Return Global.j.i.i.j.i.EllipticCurve.CompressPoint(privateKey * Me.BasePoint)
    End Function

    ''' <summary>
    ''' Each call draws a fresh nonce. ephemeralKey carries nonce·BasePoint, and the secret is the x
    ''' coordinate of nonce·publicKey, which matches privateKey·ephemeralKey because both equal
    ''' nonce·privateKey·BasePoint.
    ''' </summary>
    Public Function CreateSharedSecret(ByVal publicKey As Global.j.j.j.i.BigInteger, <Out()> ByRef ephemeralKey As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        Dim nonce As Global.j.j.j.i.BigInteger = Me.RandomScalar()
        ephemeralKey = Global.j.i.i.j.i.EllipticCurve.CompressPoint(nonce * BasePoint)
        Return Global.j.i.i.j.i.EllipticCurve.GetX(nonce * MyBase.DecompressPoint(publicKey))
    End Function

    Public Function ComputeSharedSecret(ByVal privateKey As Global.j.j.j.i.BigInteger, ByVal ephemeralKey As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
        Return Global.j.i.i.j.i.EllipticCurve.GetX(privateKey * MyBase.DecompressPoint(ephemeralKey))
    End Function

    ''' <summary>
    ''' The challenge R comes from the x coordinate of nonce·BasePoint plus the message. With a hash
    ''' it is reduced by 2^bits − 1, without one by GroupOrder. A zero R is redrawn, since S would
    ''' then equal the nonce and leave out the private key.
    ''' </summary>
    Public Function SignSchnorr(ByVal message As Global.j.j.j.i.BigInteger, ByVal privateKey As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction, ByVal bits As UInt32) As Global.j.j.i.i.j.Signature
        Dim signature As New Global.j.j.i.i.j.Signature
        Dim nonce As Global.j.j.j.i.BigInteger
        Do
            nonce = Me.RandomScalar()
            Dim commitment As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(nonce * BasePoint)
            signature.R = If(hashFn IsNot Nothing, hashFn(commitment + message, GroupOrder) Mod (Global.j.j.j.i.BigInteger.FromBit(bits) - CType(1UI, Global.j.j.j.i.BigInteger)), (commitment + message) Mod GroupOrder)

        Loop While signature.R = CType(0UI, Global.j.j.j.i.BigInteger)

        ' S is nonce + privateKey·R mod GroupOrder, which lets VerifySchnorr rebuild
        ' nonce·BasePoint from public values.
        signature.S = (nonce + privateKey * signature.R) Mod GroupOrder

        Return signature
    End Function

    Public Function VerifySchnorr(ByVal message As Global.j.j.j.i.BigInteger, ByVal signature As Global.j.j.i.i.j.Signature, ByVal publicKey As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction, ByVal bits As UInt32) As Boolean
        ' S·BasePoint − R·publicKey equals nonce·BasePoint when publicKey is privateKey·BasePoint.
        ' This recovers the signer's commitment, and the challenge is recomputed as SignSchnorr
        ' did it, since message + commitment is the same sum.
        Dim commitment As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(signature.S * BasePoint - signature.R * MyBase.DecompressPoint(publicKey))

        Dim challenge As Global.j.j.j.i.BigInteger
        challenge = If(hashFn IsNot Nothing, hashFn(message + commitment, GroupOrder) Mod (Global.j.j.j.i.BigInteger.FromBit(bits) - CType(1UI, Global.j.j.j.i.BigInteger)), (message + commitment) Mod GroupOrder)
        If Not (challenge = signature.R) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Unlike the Schnorr pair, hashFn is called here without a Nothing check, so a hash function
    ''' must be passed.
    ''' </summary>
    Public Function SignDsa(ByVal message As Global.j.j.j.i.BigInteger, ByVal privateKey As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction) As Global.j.j.i.i.j.Signature
        Dim signature As New Global.j.j.i.i.j.Signature
        Dim nonce As Global.j.j.j.i.BigInteger
        Do
            nonce = Me.RandomScalar()
            Dim commitment As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(nonce * BasePoint)
            signature.R = commitment Mod GroupOrder
        Loop While signature.R = CType(0UI, Global.j.j.j.i.BigInteger)
        ' Multiplication binds tighter than Mod, so this is nonce⁻¹·(hash + privateKey·R) reduced
        ' once by GroupOrder.
        signature.S = Global.j.j.j.i.BigInteger.ModInverse(nonce, GroupOrder) * (hashFn(message, GroupOrder) + privateKey * signature.R) Mod GroupOrder
        Return signature
    End Function

    Public Function VerifyDsa(ByVal message As Global.j.j.j.i.BigInteger, ByVal signature As Global.j.j.i.i.j.Signature, ByVal publicKey As Global.j.j.j.i.BigInteger, ByVal hashFn As HashFunction) As Boolean
        Dim w As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.ModInverse(signature.S, GroupOrder)
        Dim u1 As Global.j.j.j.i.BigInteger = hashFn(message, GroupOrder) * w Mod GroupOrder

        Dim u2 As Global.j.j.j.i.BigInteger = signature.R * w Mod GroupOrder
        ' u1·BasePoint + u2·publicKey is w·(hash + R·privateKey)·BasePoint, which is
        ' nonce·BasePoint for a matching signature, so its x coordinate mod GroupOrder must equal
        ' R.
        Dim v As Global.j.j.j.i.BigInteger = Global.j.i.i.j.i.EllipticCurve.GetX(u1 * BasePoint + u2 * MyBase.DecompressPoint(publicKey)) Mod GroupOrder
        If Not (v = signature.R) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' The delegate takes a value and a modulus; every call in this class passes GroupOrder as the
    ''' modulus.
    ''' </summary>
    Public Delegate Function HashFunction(ByVal value As Global.j.j.j.i.BigInteger, ByVal modulus As Global.j.j.j.i.BigInteger) As Global.j.j.j.i.BigInteger
End Class

End Namespace
