Option Strict On
Imports System.Runtime.InteropServices

Namespace j.i.j.i.i
''' <summary>
''' Key pair generation and conversions between word arrays and byte arrays.
''' </summary>
Friend NotInheritable Class KeyUtilities

    Public Shared Sub GenerateKeyPair(ByVal e As KeyUtilities.KeyStrength, <Out()> ByRef i As Global.j.j.i.i.i.Key, <Out()> ByRef n As Global.j.j.i.i.i.Key)
        Dim f As New Global.j.i.j.i.j.CurveSigner(CInt(e))
        i = New Global.j.j.i.i.i.Key : i.SetStrength(e) : i.SetValue(f.RandomScalar())
        n = New Global.j.j.i.i.i.Key : n.SetStrength(e) : n.SetValue(f.ComputePublicKey(i.GetValue()))
    End Sub

    ''' <summary>
    ''' Converts an array of words to its byte representation, least significant byte first.
    ''' </summary>
    ''' <param name="e">The array to convert.</param>
    ''' <param name="i">The bit length.</param>
    ''' <param name="n">Returns the byte array.</param>
    Public Shared Sub WordsToBytes(ByVal e() As UInt32, ByVal i As UInt32, <Out()> ByRef n() As Byte)
        Dim f As Int32 = (CInt(i) + 7) >> 3
        n = New Byte(f - 1) {}
        Dim p As Int32 = 0
        Dim q As Int32 = 0

        Dim z As UInt32
        If (f > 3) Then
            While p < (f - 3)
                z = If(q < e.Length, e(q), 0UI)
                n(p + 3) = CByte(z >> 24)
                n(p + 2) = CByte((z >> 16) And &HFFUI)
                n(p + 1) = CByte((z >> 8) And &HFFUI)
                n(p) = CByte(z And &HFFUI)
                p += 4
                q += 1
            End While
        End If
        z = If(q < e.Length, e(q), 0UI)
        If p < f Then n(p) = CByte(z And &HFFUI)
        p += 1
        If p < f Then n(p) = CByte((z >> 8) And &HFFUI)
        p += 1
        If p < f Then n(p) = CByte((z >> 16) And &HFFUI)
    End Sub

    ''' <summary>
    ''' Converts a section of a byte array to an array of words, least significant byte first.
    ''' </summary>
    ''' <param name="e">The array to convert.</param>
    ''' <param name="i">The position to start in <paramref name="e"/>.</param>
    ''' <param name="n">The length of the section to convert.</param>
    ''' <param name="o">Returns the array containing the converted section.</param>
    Public Shared Sub BytesToWords(ByVal e() As Byte, ByVal i As Int32, ByVal n As Int32, <Out()> ByRef o() As UInt32)
        Dim p As Int32 = (n + 4 - 1) \ 4
        o = New UInt32(p - 1) {}
        Dim q As Int32 = 0
        Dim r As Int32 = i
        While q < p - 1
            o(q) = (CUInt(e(r + 3)) << 24) Or (CUInt(e(r + 2)) << 16) Or (CUInt(e(r + 1)) << 8) Or e(r)
            q += 1
            r += 4
        End While
        o(p - 1) = 0UI
        Dim s As Int32 = (i + n)
        If r < s Then o(p - 1) = e(r)
        r += 1
        If r < s Then o(p - 1) = o(p - 1) Or (CUInt(e(r)) << 8)
        r += 1
        If r < s Then o(p - 1) = o(p - 1) Or (CUInt(e(r)) << 16)
        r += 1
        If r < s Then o(p - 1) = o(p - 1) Or (CUInt(e(r)) << 24)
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
