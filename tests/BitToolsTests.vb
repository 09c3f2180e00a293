Option Strict On

Public Class BitStorageTests
    ''' <summary>
    ''' Bit indexes count from the least significant bit of byte 0, so bit 10 is bit 2 of byte 1.
    ''' </summary>
    Private Shared Function BitAt(ByVal data As Byte(), ByVal index As Integer) As Integer
        Return (data(index >> 3) >> (index And 7)) And 1
    End Function

    <Fact>
    Public Sub WritesAndReadsBitsFromEveryOffsetLeavingTheRestAlone()
        ' A fixed seed makes the random data, and any failure, repeat between runs.
        Dim random As New Random(7)
        ' Every start offset within a byte and every count up to 24 bits together cover writes
        ' spanning one to four bytes, as offset 7 with 24 bits ends at bit 30.
        For offset As Integer = 0 To 7
            For bits As Integer = 1 To 24
                Dim storage As New BitStorage()
                storage.Collect(48)
                storage.FillRandom()
                ' The snapshot taken after the random fill lets the check tell that bits outside
                ' the written range keep their old values.
                Dim before As Byte() = CType(storage.Buffer.Clone(), Byte())
                Dim data(3) As Byte
                random.NextBytes(data)
                storage.Seek(offset)
                Assert.Equal(bits, storage.Write(data, bits))
                For i As Integer = 0 To 47
                    ' Inside the written range bit i holds data bit i − offset; everywhere else it
                    ' must match the snapshot.
                    Dim expected As Integer = If(i >= offset AndAlso i < offset + bits, BitAt(data, i - offset), BitAt(before, i))
                    Assert.Equal(expected, BitAt(storage.Buffer, i))
                Next
                Dim back(3) As Byte
                storage.Seek(offset)
                Assert.Equal(bits, storage.Read(back, bits))
                For i As Integer = 0 To 31
                    ' back starts zeroed, so bits past the requested count must still be 0 after
                    ' Read.
                    Assert.Equal(If(i < bits, BitAt(data, i), 0), BitAt(back, i))
                Next
            Next
        Next
    End Sub

    <Fact>
    Public Sub SeeksAbsoluteAndRelative()
        Dim storage As New BitStorage()
        storage.Collect(New Byte() {&H0, &HF0}, 16)
        ' Seek returns the position it left: the absolute call reports 0, and the relative step of
        ' −6 from 10 reports 10 and lands on 4.
        Assert.Equal(0, storage.Seek(10))
        Assert.Equal(10, storage.Seek(-6, True))
        Dim data(0) As Byte
        ' Bits 4 to 11 are the high nibble of 00 and the low nibble of F0, all zero, and the read
        ' leaves the position at 12.
        storage.Read(data, 8)
        Assert.Equal(&H0, CInt(data(0)))
        Assert.Equal(12, storage.Seek(-2, True))
        ' From 10, bits 10 to 13 are bits 2 to 5 of F0, read as 0, 0, 1, 1, which packs to C.
        storage.Read(data, 4)
        Assert.Equal(&HC, CInt(data(0)))
    End Sub

    <Fact>
    Public Sub AlignClearAndFillRandom()
        Dim storage As New BitStorage()
        storage.Collect(New Byte() {&HFF, &HFF, &HFF}, 20)
        storage.Seek(11)
        ' Align moves from 11 to the byte boundary at 16 and zeroes bits 11 to 15, so the middle
        ' byte FF becomes 07.
        storage.Align()
        Assert.Equal(11 + 5, storage.Seek(0))
        Assert.Equal(New Byte() {&HFF, &H7, &HFF}, storage.Buffer)
        storage.Clear()
        Assert.Equal(New Byte() {0, 0, 0}, storage.Buffer)
        storage.Collect(256)
        storage.FillRandom()
        Assert.Contains(storage.Buffer, Function(b) b <> 0)
    End Sub

    <Fact>
    Public Sub ReadsShortAtTheEnd()
        Dim storage As New BitStorage()
        storage.Collect(New Byte() {&H0, &HFF}, 13)
        storage.Seek(8)
        Dim data(0) As Byte
        ' Only bits 8 to 12 remain of the 13 collected, so Read returns 5 and sets the low five
        ' bits, 1F; a further Read at the end returns 0.
        Assert.Equal(5, storage.Read(data, 8))
        Assert.Equal(&H1F, CInt(data(0)))
        Assert.Equal(0, storage.Read(data, 8))
    End Sub
End Class

Public Class BitStreamTests
    <Fact>
    Public Sub WritesThenReadsBitsBytesAndWords()
        Dim writer As New BitStream(128)
        ' Byte fields come from their high bits: the 3-bit write of A0 reads back under mask E0,
        ' and the 5-bit write of F0 reads back as F0.
        writer.Write(CByte(&HA0), 3)
        writer.Write(CByte(&HF0), 5)
        writer.Write(&H12345678UI)
        writer.Write(CUShort(&HBEEF))
        ' The 2-bit field puts the following values at bit 58, off any byte boundary, so
        ' multi-byte values are also checked unaligned; all fields together use 114 of the 128
        ' bits.
        writer.Write(CByte(&HC0), 2)
        writer.Write(CUShort(&HCAFE))
        writer.Write(&H9ABCDEF0UI)
        writer.Write(CByte(&H5A), 8)

        Dim reader As New BitStream()
        reader.Collect(writer.Buffer, 128)
        Dim bits(0) As Byte
        Dim word As UInteger
        Dim half As UShort
        reader.Read(bits, 3)
        Assert.Equal(&HA0, bits(0) And &HE0)
        reader.Read(bits, 5)
        Assert.Equal(&HF0, CInt(bits(0)))
        reader.Read(word)
        Assert.Equal(&H12345678UI, word)
        reader.Read(half)
        Assert.Equal(&HBEEFUS, half)
        reader.Read(bits, 2)
        Assert.Equal(&HC0, bits(0) And &HC0)
        reader.Read(half)
        Assert.Equal(&HCAFEUS, half)
        reader.Read(word)
        Assert.Equal(&H9ABCDEF0UI, word)
        reader.Read(bits, 8)
        Assert.Equal(&H5A, CInt(bits(0)))
    End Sub
End Class

Public Class KeyUtilitiesConversionTests
    <Fact>
    Public Sub ConvertsWordsToBytesAndBack()
        Dim bytes As Byte() = Nothing
        ' 51 bits need 7 bytes, taken low byte first from each word, so the high byte of the
        ' second word is not emitted.
        KeyUtilities.WordsToBytes(New UInteger() {&H4030201UI, &H70605UI}, 51UI, bytes)
        Assert.Equal(New Byte() {1, 2, 3, 4, 5, 6, 7}, bytes)
        ' 64 bits ask for 8 bytes from a single word, and the absent second word gives zeros.
        KeyUtilities.WordsToBytes(New UInteger() {&H4030201UI}, 64UI, bytes)
        Assert.Equal(New Byte() {1, 2, 3, 4, 0, 0, 0, 0}, bytes)

        Dim words As UInteger() = Nothing
        ' Starting at index 1 skips the 9; the seven bytes leave the second word filled only in
        ' its low three bytes.
        KeyUtilities.BytesToWords(New Byte() {9, 1, 2, 3, 4, 5, 6, 7}, 1, 7, words)
        Assert.Equal(New UInteger() {&H4030201UI, &H70605UI}, words)
        KeyUtilities.BytesToWords(New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, 0, 8, words)
        Assert.Equal(New UInteger() {&H4030201UI, &H8070605UI}, words)
    End Sub
End Class
