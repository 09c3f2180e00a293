Option Strict On

Public Class BinaryFieldTests
    <Theory>
    <InlineData(9UI, 7UI, 1UI, 17UI)>
    <InlineData(10UI, 17UI, 3UI, 9UI)>
    Public Sub InvertsTakesRootsAndSolvesQuadratics(ByVal m As UInteger, ByVal d As UInteger, ByVal c As UInteger, ByVal s As UInteger)
        Dim field As New BinaryField(New CurveParameters(m, d, c, s, 0UI, 0UI, 1UI))
        ' In the element layout of count then coefficients, {1, 1} is one coefficient word holding
        ' 1, the field's one.
        Dim one As UInteger() = {1UI, 1UI}
        Dim solved As Integer = 0
        For i As Integer = 1 To 20
            Dim a(BinaryField.ElementSize - 1) As UInteger
            field.NextElement(a)
            Dim product As UInteger() = field.Multiply(a, field.Inverse(a))
            field.Reduce(product)
            Assert.True(BinaryField.AreEqual(product, one))

            Dim root(BinaryField.ElementSize - 1) As UInteger
            field.SquareRoot(a, root)
            Dim square As UInteger() = field.Square(root)
            field.Reduce(square)
            Assert.True(BinaryField.AreEqual(square, a))

            ' In characteristic 2, z² + z = a has a solution only when a has trace 0, so
            ' SolveQuadratic is called just for those elements and its z is checked after
            ' reduction.
            If field.Trace(a) = 0 Then
                Dim z As UInteger() = field.SolveQuadratic(a)
                Dim zSquared As UInteger() = field.Square(z)
                field.Reduce(zSquared)
                Assert.True(BinaryField.AreEqual(field.Add(zSquared, z), a))
                solved += 1
            End If
        Next
        ' A count from 1 to 19 out of 20 draws requires both trace values to occur, so both
        ' branches run.
        Assert.InRange(solved, 1, 19)
    End Sub
End Class

Public Class EllipticCurveTests
    Public Shared ReadOnly Levels As New TheoryData(Of Integer)(Enumerable.Range(0, 10))

    ''' <summary>
    ''' Word 0 of each coordinate is its coefficient count, so both being 0 means x = y = 0, the
    ''' point at infinity.
    ''' </summary>
    Private Shared Function IsInfinity(ByVal point As CurvePoint) As Boolean
        Return point.X.Coefficients(0) = 0UI AndAlso point.Y.Coefficients(0) = 0UI
    End Function

    Private Shared Sub AssertSamePoint(ByVal expected As CurvePoint, ByVal actual As CurvePoint)
        Assert.True(BinaryField.AreEqual(expected.X.Coefficients, actual.X.Coefficients))
        Assert.True(BinaryField.AreEqual(expected.Y.Coefficients, actual.Y.Coefficients))
    End Sub

    <Theory>
    <MemberData(NameOf(Levels))>
    Public Sub DerivesItsGroupAndComputesOnPoints(ByVal level As Integer)
        Dim curve As New CurveSigner(level)
        Dim n As BigInteger = curve.GroupOrder
        Dim g As CurvePoint = curve.BasePoint
        Assert.False(IsInfinity(g))
        ' n times the base point gives infinity, consistent with n being the order of g.
        Assert.True(IsInfinity(n * g))
        AssertSamePoint(g + g + g, CType(3UI, BigInteger) * g)
        ' Infinity minus g is −g, which equals (n − 1)·g because n·g is infinity.
        AssertSamePoint(New CurvePoint(curve) - g, (n - CType(1UI, BigInteger)) * g)

        Dim a As BigInteger = curve.RandomScalar()
        Dim b As BigInteger = curve.RandomScalar()
        Dim p As CurvePoint = a * g
        Dim q As CurvePoint = b * g
        ' Random scalars check that scalar multiplication respects addition; adding n before
        ' subtracting b keeps the scalar from going negative before Mod n.
        AssertSamePoint((a + b) * g, p + q)
        AssertSamePoint((a + a) * g, p + p)
        AssertSamePoint(((a + n - b) Mod n) * g, p - q)
        Assert.True(IsInfinity(p - p))
        ' A parameterless BigInteger is zero, and zero times any point gives infinity.
        Assert.True(IsInfinity(New BigInteger() * p))

        ' Compressing then decompressing must give back the same coordinates, the point at
        ' infinity included.
        AssertSamePoint(p, curve.DecompressPoint(EllipticCurve.CompressPoint(p)))
        Assert.True(IsInfinity(curve.DecompressPoint(EllipticCurve.CompressPoint(New CurvePoint(curve)))))
    End Sub

    <Fact>
    Public Sub CurvesFromSeparateCopiesOfARowDeriveTheSameBasePoint()
        Dim row As New CurveParameters(9UI, 7UI, 1UI, 17UI, 43UI, 48UI, 1UI)
        ' The copy is taken before either curve is built, so second derives its values apart from
        ' anything first writes to row.
        Dim copy As CurveParameters = DirectCast(row.Clone(), CurveParameters)
        Dim first As New EllipticCurve(row)
        Dim second As New EllipticCurve(copy)
        Assert.Equal(EllipticCurve.CompressPoint(first.BasePoint), EllipticCurve.CompressPoint(second.BasePoint))
        ' Building first fills row's GroupOrder and BasePoint with the curve's own values, so a
        ' later clone of row carries them.
        Assert.Equal(first.GroupOrder, row.GroupOrder)
        Assert.Equal(EllipticCurve.CompressPoint(first.BasePoint), row.BasePoint)
        ' A curve built from a clone of the filled row must arrive at the same base point as the
        ' curve that derived it.
        Dim stored As New EllipticCurve(DirectCast(row.Clone(), CurveParameters))
        AssertSamePoint(first.BasePoint, stored.BasePoint)
    End Sub
End Class

Public Class CurveSignerTests
    ''' <summary>
    ''' A deterministic function of value and modulus, (value² + 7) mod modulus, stands in as the
    ''' hash for signing and verifying.
    ''' </summary>
    Private Shared ReadOnly Hash As CurveSigner.HashFunction = Function(value, modulus) (value * value + CType(7UI, BigInteger)) Mod modulus

    Private Shared Sub NewKeyPair(ByVal level As Integer, ByRef privateKey As BigInteger, ByRef publicKey As BigInteger)
        ' GenerateKeyPair fills first with the private key and second with the public one.
        Dim first As j.j.i.i.i.Key = Nothing
        Dim second As j.j.i.i.i.Key = Nothing
        KeyUtilities.GenerateKeyPair(CType(level, KeyUtilities.KeyStrength), first, second)
        privateKey = first.GetValue()
        publicKey = second.GetValue()
    End Sub

    <Theory>
    <MemberData(NameOf(EllipticCurveTests.Levels), MemberType:=GetType(EllipticCurveTests))>
    Public Sub GeneratesKeyPairsThatAgreeOnASecret(ByVal level As Integer)
        Dim privateKey As BigInteger = Nothing
        Dim publicKey As BigInteger = Nothing
        NewKeyPair(level, privateKey, publicKey)
        Dim signer As New CurveSigner(level)
        ' The private key must lie between 2 and n − 2.
        Assert.InRange(FromBig(privateKey), New Numeric(2), FromBig(signer.GroupOrder) - 2)
        Assert.Equal(signer.ComputePublicKey(privateKey), publicKey)

        Dim ephemeral As BigInteger = Nothing
        ' CreateSharedSecret fills ephemeral; the private key with that ephemeral value must
        ' rebuild the same secret, while a private key off by one must not.
        Dim secret As BigInteger = signer.CreateSharedSecret(publicKey, ephemeral)
        Assert.Equal(secret, signer.ComputeSharedSecret(privateKey, ephemeral))
        Assert.NotEqual(secret, signer.ComputeSharedSecret(privateKey + CType(1UI, BigInteger), ephemeral))
    End Sub

    <Theory>
    <InlineData(0)>
    <InlineData(9)>
    Public Sub SignaturesVerifyOnlyForTheirMessageAndKey(ByVal level As Integer)
        Dim privateKey As BigInteger = Nothing
        Dim publicKey As BigInteger = Nothing
        Dim otherPrivate As BigInteger = Nothing
        Dim otherPublic As BigInteger = Nothing
        NewKeyPair(level, privateKey, publicKey)
        NewKeyPair(level, otherPrivate, otherPublic)
        Dim signer As New CurveSigner(level)
        Dim message As BigInteger = ToBig(Hex("5EC0DE5EC0DE"))
        Dim changed As BigInteger = message + CType(1UI, BigInteger)
        Dim bits As UInteger = signer.GroupOrder.BitLength()

        ' Schnorr signing runs once with no hash function and once with Hash, each time over a bit
        ' count equal to the group order's bit length.
        For Each hashFn As CurveSigner.HashFunction In {Nothing, Hash}
            Dim schnorr As j.j.i.i.j.Signature = signer.SignSchnorr(message, privateKey, hashFn, bits)
            Assert.True(signer.VerifySchnorr(message, schnorr, publicKey, hashFn, bits))
            ' A signature must fail for a message changed by one and for another key pair's public
            ' key.
            Assert.False(signer.VerifySchnorr(changed, schnorr, publicKey, hashFn, bits))
            Assert.False(signer.VerifySchnorr(message, schnorr, otherPublic, hashFn, bits))
        Next

        ' DSA is checked with Hash only, against the same message change and the other public key.
        Dim dsa As j.j.i.i.j.Signature = signer.SignDsa(message, privateKey, Hash)
        Assert.True(signer.VerifyDsa(message, dsa, publicKey, Hash))
        Assert.False(signer.VerifyDsa(changed, dsa, publicKey, Hash))
        Assert.False(signer.VerifyDsa(message, dsa, otherPublic, Hash))
    End Sub
End Class
