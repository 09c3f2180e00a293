Option Strict On

Namespace BitTools
    ''' <summary>
    ''' Helper class providing means to read/write bit values from/to given array. 
    ''' The class encapsulates given array and allows reading/writing bits from/to it.
    ''' Bits counting is performed from right to left. This corresponds both to big- and
    ''' little- ending storage types.
    ''' </summary>
    ''' <notes>
    ''' Bit reader should be initialized using one of <b>Collect</b> method before using other methods.
    ''' </notes>
    Friend Class BitStorage

#Region "Private fields"

        ''' <summary>
        ''' Array of bytes which actually represents bits storage.
        ''' </summary>
        Protected bitsArray As Byte()

        ''' <summary>
        ''' Length of the bits storage.
        ''' </summary>
        Protected bitsLength As Integer

        ''' <summary>
        ''' Bits pointer.
        ''' </summary>
        Protected bitsPointer As Integer

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Create new bits storage of the given length
        ''' </summary>
        ''' <param name="bits">Number of bits to store</param>
        Public Sub Collect(ByVal bits As Integer)
            ' Rounds up to whole bytes: 13 bits need (13 + 7) >> 3 = 2 bytes.
            bitsArray = New Byte(((bits + 7) >> 3) - 1) {}
            bitsLength = bits
            bitsPointer = 0
        End Sub

        ''' <summary>
        ''' Create new bit reader for the given array fo data
        ''' </summary>
        ''' <param name="data">Array of data to encapsulate</param>
        ''' <param name="bits">Number of bits in the data</param>
        Public Sub Collect(ByVal data As Byte(), ByVal bits As Integer)
            ' The caller's array is kept by reference, so reads and writes act on it. bits must
            ' not exceed data.Length * 8.
            bitsArray = data
            bitsLength = bits
            bitsPointer = 0
        End Sub

#End Region

#Region "Read Methods"

        ''' <summary>
        ''' Read given amount of bits into the buffer at specified position.
        ''' </summary>
        ''' <param name="data">Buffer for data</param>
        ''' <param name="bits">Number of bits to read</param>
        ''' <returns>Number of bits really readed</returns>
        Public Function Read(ByVal data As Byte(), ByVal bits As Integer) As Integer
            ' Reading past Length returns fewer bits than asked, and 0 at the end.
            If bits + bitsPointer > bitsLength Then
                bits = bitsLength - bitsPointer
            End If

            If bits = 0 Then
                Return 0
            End If

            Dim total As Integer = bits
            Dim o1, o2 As Integer
            ' Keeps the low (total And 7) bits of the last output byte; for 13 bits it is &H1F. It
            ' is 0 when total is a multiple of 8, and then nothing is trimmed.
            Dim mask As Byte = CByte((1 << (total And 7)) - 1)
            Dim readPosit As Integer = bitsPointer >> 3
            Dim bytesToRead As Integer = (bits + 7) >> 3
            Dim writePosit As Integer = 0
            ' o1 is the bit offset in the current source byte and o2 the bits left in it. Bits are
            ' counted from the least significant end of each byte.
            o1 = bitsPointer And 7
            o2 = 8 - o1

            ' is given buffer byte-aligned, so we could copy whole bytes
            If o1 = 0 Then
                While bytesToRead > 0
                    bytesToRead -= 1
                    data(writePosit) = bitsArray(readPosit)
                    writePosit += 1
                    readPosit += 1
                End While
                bitsPointer += bits

                If mask > 0 Then
                    data(total >> 3) = data(total >> 3) And mask
                End If
                Return total
            End If

            Dim b1 As Byte = CByte(bitsArray(readPosit) >> o1)
            bitsPointer += bits
            ' make reading from bit reader perspective (shift to left edge)
            While bits > 8
                readPosit += 1
                Dim b2 As Byte = bitsArray(readPosit)
                ' Each output byte takes o2 bits from b1, with the low o1 bits of the next source
                ' byte above them. With o1 = 3, bits 3..7 of one byte and bits 0..2 of the next
                ' form one output byte.
                data(writePosit) = CByte((b1 Or (CInt(b2) << o2)) And &HFF)
                writePosit += 1
                b1 = CByte(b2 >> o1)
                bits -= 8
            End While

            If bits > 0 Then

                ' When the remaining bits fit in the o2 bits of b1, the next source byte is never
                ' read.
                If bits <= o2 Then
                    ' there are still some bits to read, which are less than we could get from
                    ' one byte. so the reader has all these bits in the current byte
                    data(writePosit) = b1
                    If mask > 0 Then
                        data(total >> 3) = data(total >> 3) And mask
                    End If
                    Return total
                End If

                data(writePosit) = CByte((b1 Or (CInt(bitsArray(readPosit + 1)) << o2)) And &HFF)
            End If

            If mask > 0 Then
                data(total >> 3) = data(total >> 3) And mask
            End If
            Return total
        End Function

#End Region

#Region "Write methods"

        ''' <summary>
        ''' Write given amount of bits from buffer to the current position of bit reader.
        ''' </summary>
        ''' <param name="data">Buffer with data</param>
        ''' <param name="bits">Number of bits to write</param>
        ''' <returns>Number of bits really written</returns>
        Public Function Write(ByVal data As Byte(), ByVal bits As Integer) As Integer
            ' number of all bits in this storage
            Dim bitsInStorage As Integer = ((bitsLength + 7) >> 3) << 3

            ' Clamp against whole-byte capacity, not Length. With Length 13, up to 16 bits can be
            ' written, so the padding bits of the last byte are writable.
            If bits + bitsPointer > bitsInStorage Then
                bits = bitsInStorage - bitsPointer
            End If
            If bits <= 0 Then
                Return 0
            End If

            Dim o1, o2 As Integer
            Dim total As Integer = bits
            o1 = bitsPointer And 7
            o2 = 8 - o1

            Dim readPosit As Integer = 0
            Dim writePosit As Integer = bitsPointer >> 3
            Dim mask As Byte

            If o2 >= bits Then
                ' all data to write will fit in this byte
                mask = CByte(((1 << bits) - 1) << o1)
                bitsArray(writePosit) = CByte((bitsArray(writePosit) And Not mask) Or ((CInt(data(readPosit)) << o1) And mask))
                bitsPointer += bits
                Return total
            End If

            ' several bytes to write
            Dim maskEnd As Byte
            If o1 = 0 Then
                bitsPointer += bits
                While bits >= 8
                    bitsArray(writePosit) = data(readPosit)
                    writePosit += 1
                    readPosit += 1
                    bits -= 8
                End While

                If bits > 0 Then
                    maskEnd = CByte((1 << bits) - 1)
                    bitsArray(writePosit) = CByte((data(readPosit) And maskEnd) Or (bitsArray(writePosit) And Not maskEnd))
                End If
                Return total
            End If

            ' b1 starts with the low o1 bits already stored in the first target byte, so bits
            ' before the pointer are kept.
            Dim b1 As Byte = CByte(bitsArray(writePosit) And (255 >> o2))
            ' b2 masks bit 0 up to the last written bit of the final target byte. If the write
            ' ends at bit 2 of that byte, b2 is &H07.
            Dim b2 As Byte = CByte(255 >> (7 - ((bitsPointer + bits - 1) And 7)))
            bitsPointer += bits

            Dim src As Byte
            Dim dst As Byte
            While bits >= 8
                src = data(readPosit)
                readPosit += 1
                ' The low o2 bits of each source byte go above b1 in the current target byte. Its
                ' high o1 bits carry over in b1 to the next one.
                bitsArray(writePosit) = CByte((b1 Or (CInt(src) << o1)) And &HFF)
                writePosit += 1
                b1 = CByte(src >> o2)
                bits -= 8
            End While

            If bits = 0 Then
                If writePosit < bitsArray.Length Then
                    bitsArray(writePosit) = CByte((bitsArray(writePosit) And Not b2) Or (b1 And b2))
                End If
                Return total
            End If

            If bits <= o2 Then
                ' rest of data can be in this byte
                If writePosit < bitsArray.Length Then
                    bitsArray(writePosit) = CByte((bitsArray(writePosit) And Not b2) Or ((b1 Or (CInt(data(readPosit)) << o1)) And b2))
                End If
                Return total
            End If

            ' The last source byte spans two target bytes. The first is filled completely and the
            ' second gets its high bits under b2.
            dst = data(readPosit)
            bitsArray(writePosit) = CByte((b1 Or (CInt(dst) << o1)) And &HFF)
            writePosit += 1
            bitsArray(writePosit) = CByte((bitsArray(writePosit) And Not b2) Or ((dst >> o2) And b2))
            Return total
        End Function

#End Region

#Region "Seek methods"

        ''' <summary>
        ''' Move bits pointer to the given absolute position.
        ''' </summary>
        ''' <param name="position">New position of bits pointer</param>
        ''' <returns>Previous position of bits pointer</returns>
        Public Function Seek(ByVal position As Integer) As Integer
            Return Seek(position, False)
        End Function

        ''' <summary>
        ''' Move bits pointer to the given absolute or relative position.
        ''' </summary>
        ''' <param name="offset">New position or offset of bits pointer</param>
        ''' <param name="relative">True to move relative to the current position</param>
        ''' <returns>Previous position of bits pointer</returns>
        Public Function Seek(ByVal offset As Integer, ByVal relative As Boolean) As Integer
            ' The position is stored unchecked; only Read and Write compare it with the storage
            ' size.
            Dim oldPointer As Integer = bitsPointer
            bitsPointer = If(relative, bitsPointer + offset, offset)
            Return oldPointer
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Length of bits storage.
        ''' </summary>
        Public ReadOnly Property Length() As Integer
            Get
                Return bitsLength
            End Get
        End Property

        ''' <summary>
        ''' Bits storage, repesents by array of bytes.
        ''' </summary>
        Public ReadOnly Property Buffer() As Byte()
            Get
                ' Returns the array itself, so changes through it affect this storage.
                Return bitsArray
            End Get
        End Property

        ''' <summary>
        ''' Length of bits storage.
        ''' </summary>
        Public ReadOnly Property BitCount() As Integer
            Get
                Return bitsLength
            End Get
        End Property

#End Region

#Region "Methods"

        ''' <summary>
        ''' Fill the rest of the current byte with zero bits.
        ''' </summary>
        Public Sub Align()
            Dim padding As Byte() = New Byte(0) {}
            ' At most 7 bits are written, so one zero byte is enough as source. Pointer 11 writes
            ' 5 bits and ends at 16.
            If (bitsPointer And 7) > 0 Then
                Write(padding, 8 - (bitsPointer And 7))
            End If
        End Sub

        ''' <summary>
        ''' Set all bits of the storage to zero.
        ''' </summary>
        Public Sub Clear()
            ' Only the bytes covering Length are zeroed. A larger array passed to Collect keeps
            ' its later bytes.
            For j As Integer = 0 To ((bitsLength + 7) >> 3) - 1
                bitsArray(j) = 0
            Next
        End Sub

        ''' <summary>
        ''' Fill the storage with random bits.
        ''' </summary>
        Public Sub FillRandom()
            ' Fills the whole array, padding bits included.
            Dim r As New Random()
            r.NextBytes(bitsArray)
        End Sub

#End Region
    End Class

End Namespace
