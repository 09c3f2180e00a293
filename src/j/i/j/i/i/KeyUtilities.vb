Option Strict On
Imports System.Runtime.InteropServices

Namespace j.i.j.i.i
''' <summary>
''' Key pair generation and conversions between word arrays and byte arrays.
''' </summary>
Friend NotInheritable Class KeyUtilities

    Public Shared Sub GenerateKeyPair(ByVal strength As KeyUtilities.KeyStrength, <Out()> ByRef privateKey As Global.j.j.i.i.i.Key, <Out()> ByRef publicKey As Global.j.j.i.i.i.Key)
        Dim signer As New Global.j.i.j.i.j.CurveSigner(CInt(strength))
        privateKey = New Global.j.j.i.i.i.Key : privateKey.SetStrength(strength) : privateKey.SetValue(signer.RandomScalar())
        publicKey = New Global.j.j.i.i.i.Key : publicKey.SetStrength(strength) : publicKey.SetValue(signer.ComputePublicKey(privateKey.GetValue()))
    End Sub

    ''' <summary>
    ''' Converts an array of words to its byte representation, least significant byte first.
    ''' </summary>
    ''' <param name="words">The array to convert.</param>
    ''' <param name="bits">The bit length.</param>
    ''' <param name="bytes">Returns the byte array.</param>
    Public Shared Sub WordsToBytes(ByVal words() As UInt32, ByVal bits As UInt32, <Out()> ByRef bytes() As Byte)
        Dim length As Int32 = (CInt(bits) + 7) >> 3
        bytes = New Byte(length - 1) {}
        Dim byteIndex As Int32 = 0
        Dim wordIndex As Int32 = 0

        Dim word As UInt32
        If (length > 3) Then
            While byteIndex < (length - 3)
                word = If(wordIndex < words.Length, words(wordIndex), 0UI)
                bytes(byteIndex + 3) = CByte(word >> 24)
                bytes(byteIndex + 2) = CByte((word >> 16) And &HFFUI)
                bytes(byteIndex + 1) = CByte((word >> 8) And &HFFUI)
                bytes(byteIndex) = CByte(word And &HFFUI)
                byteIndex += 4
                wordIndex += 1
            End While
        End If
        word = If(wordIndex < words.Length, words(wordIndex), 0UI)
        If byteIndex < length Then bytes(byteIndex) = CByte(word And &HFFUI)
        byteIndex += 1
        If byteIndex < length Then bytes(byteIndex) = CByte((word >> 8) And &HFFUI)
        byteIndex += 1
        If byteIndex < length Then bytes(byteIndex) = CByte((word >> 16) And &HFFUI)
    End Sub

    ''' <summary>
    ''' Converts a section of a byte array to an array of words, least significant byte first.
    ''' </summary>
    ''' <param name="bytes">The array to convert.</param>
    ''' <param name="start">The position to start in <paramref name="bytes"/>.</param>
    ''' <param name="count">The length of the section to convert.</param>
    ''' <param name="words">Returns the array containing the converted section.</param>
    Public Shared Sub BytesToWords(ByVal bytes() As Byte, ByVal start As Int32, ByVal count As Int32, <Out()> ByRef words() As UInt32)
        Dim wordCount As Int32 = (count + 4 - 1) \ 4
        words = New UInt32(wordCount - 1) {}
        Dim wordIndex As Int32 = 0
        Dim byteIndex As Int32 = start
        While wordIndex < wordCount - 1
            words(wordIndex) = (CUInt(bytes(byteIndex + 3)) << 24) Or (CUInt(bytes(byteIndex + 2)) << 16) Or (CUInt(bytes(byteIndex + 1)) << 8) Or bytes(byteIndex)
            wordIndex += 1
            byteIndex += 4
        End While
        words(wordCount - 1) = 0UI
        Dim finish As Int32 = (start + count)
        If byteIndex < finish Then words(wordCount - 1) = bytes(byteIndex)
        byteIndex += 1
        If byteIndex < finish Then words(wordCount - 1) = words(wordCount - 1) Or (CUInt(bytes(byteIndex)) << 8)
        byteIndex += 1
        If byteIndex < finish Then words(wordCount - 1) = words(wordCount - 1) Or (CUInt(bytes(byteIndex)) << 16)
        byteIndex += 1
        If byteIndex < finish Then words(wordCount - 1) = words(wordCount - 1) Or (CUInt(bytes(byteIndex)) << 24)
    End Sub

    Friend Enum KeyStrength As Integer
        Level0 = 0
        Level1 = 1
        Level2 = 2
        Level3 = 3
        Level4 = 4
        Level5 = 5
        Level6 = 6
        Level7 = 7
        Level8 = 8
        Level9 = 9
        Level10 = 10
        Level11 = 11
    End Enum

End Class
End Namespace
