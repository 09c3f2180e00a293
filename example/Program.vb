Option Strict On

''' <summary>
''' Generates a key pair at a strength level, signs a message both ways and verifies it and a
''' changed copy, then agrees a secret from both sides. Arguments: LEVEL (0 to 9) and MESSAGE.
''' </summary>
Module Program
    ''' <summary>
    ''' Returns 1 when the argument count is wrong and 0 after a full run. Integer.Parse throws on a
    ''' LEVEL that is not a number, and a level outside 0 to 9 has no row in CurveSigner's parameter
    ''' table.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("usage: Example LEVEL MESSAGE")
            Return 1
        End If
        Dim level As Integer = Integer.Parse(args(0))
        ' Both texts become integers through FromBytes, least significant byte first. The copy
        ' only gains a trailing "!", so it differs from the message in its top byte.
        Dim message As BigInteger = FromBytes(Text.Encoding.UTF8.GetBytes(args(1)))
        Dim changed As BigInteger = FromBytes(Text.Encoding.UTF8.GetBytes(args(1) & "!"))

        Dim privateKey As Key = Nothing
        Dim publicKey As Key = Nothing
        KeyUtilities.GenerateKeyPair(CType(level, KeyUtilities.KeyStrength), privateKey, publicKey)
        ' This second signer uses the same level, so its group order and base point match those
        ' the key pair was made with.
        Dim signer As New CurveSigner(level)
        ' The Schnorr calls reduce the hashed challenge by 2^bits − 1; for bits = 63 that is 2^63
        ' − 1.
        Dim bits As UInteger = signer.GroupOrder.BitLength()
        Console.WriteLine("level {0}: group order of {1} bits, public key {2}", level, bits, publicKey.GetValue())

        Dim schnorr As Signature = signer.SignSchnorr(message, privateKey.GetValue(), AddressOf Hash, bits)
        Console.WriteLine("Schnorr signature verifies: {0}", signer.VerifySchnorr(message, schnorr, publicKey.GetValue(), AddressOf Hash, bits))
        Console.WriteLine("Schnorr signature verifies the changed message: {0}", signer.VerifySchnorr(changed, schnorr, publicKey.GetValue(), AddressOf Hash, bits))

        Dim dsa As Signature = signer.SignDsa(message, privateKey.GetValue(), AddressOf Hash)
        Console.WriteLine("DSA signature verifies: {0}", signer.VerifyDsa(message, dsa, publicKey.GetValue(), AddressOf Hash))
        Console.WriteLine("DSA signature verifies the changed message: {0}", signer.VerifyDsa(changed, dsa, publicKey.GetValue(), AddressOf Hash))

        ' The sending side uses only the public key, and CreateSharedSecret fills ephemeral. The
        ' receiving side combines ephemeral with the private key alone.
        Dim ephemeral As BigInteger = Nothing
        Dim sent As BigInteger = signer.CreateSharedSecret(publicKey.GetValue(), ephemeral)
        Dim received As BigInteger = signer.ComputeSharedSecret(privateKey.GetValue(), ephemeral)
        Console.WriteLine("shared secret {0}, the same on both sides: {1}", sent, sent = received)
        Return 0
    End Function

    ''' <summary>
    ''' SHA-256 of the value's bytes, reduced by the modulus.
    ''' </summary>
    Private Function Hash(ByVal value As BigInteger, ByVal modulus As BigInteger) As BigInteger
        ' GetDigits fills the words, and WordsToBytes cuts them to (BitLength + 7) \ 8 bytes, so a
        ' 20-bit value hashes as 3 bytes with no zero padding.
        Dim words As UInteger() = Nothing
        Dim bytes As Byte() = Nothing
        value.GetDigits(words)
        KeyUtilities.WordsToBytes(words, value.BitLength(), bytes)
        Return FromBytes(SHA256.HashData(bytes)) Mod modulus
    End Function

    Private Function FromBytes(ByVal bytes As Byte()) As BigInteger
        ' On zero bytes, BytesToWords would size an empty word array and then write its entry −1,
        ' so empty input returns a new BigInteger directly.
        If bytes.Length = 0 Then Return New BigInteger()
        Dim words As UInteger() = Nothing
        KeyUtilities.BytesToWords(bytes, 0, bytes.Length, words)
        Dim result As New BigInteger()
        result.SetDigits(words, CUInt(words.Length))
        Return result
    End Function
End Module
