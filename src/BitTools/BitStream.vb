Option Strict On
Option Explicit On

Namespace BitTools
    ''' <summary>
    ''' Helper class providing means to deal with bits stream as with byte stream.
    ''' Only sequential read/write are supported.
    ''' </summary>
    ''' <remarks>
    ''' Bit stream deals only with byte arrays, which is specified by user. User must pass the 
    ''' byte array to use. If <b>New(Integer)</b> constructor is used user must than read
    ''' the array by <b>Buffer</b> property.
    ''' </remarks>
    Friend Class BitStream

#Region "Private fields"

        Private bitsBuffer As Byte()
        Private bytePosition As Integer
        Private bitPosition As Integer

        ''' <summary>
        ''' leftMasks(n) has the top n bits set and rightMasks(n) the low n, for n from 0 to 8.
        ''' Unlike BitStorage, this stream fills each byte from its most significant bit.
        ''' </summary>
        Private leftMasks As Byte() = New Byte() {&H0, &H80, &HC0, &HE0, &HF0, &HF8, &HFC, &HFE, &HFF}
        Private rightMasks As Byte() = New Byte() {&H0, &H1, &H3, &H7, &HF, &H1F, &H3F, &H7F, &HFF}

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Initializes a new instance of the <see cref="BitStream"/> class.
        ''' </summary>
        ''' <remarks>Default constructor, which does not perform bits array initialization.</remarks>
        Public Sub New()
            ' bitsBuffer stays Nothing here; Collect must supply it before reading or writing.
            bytePosition = 0
            bitPosition = 0
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="BitStream"/> class with storage for the given number of bits.
        ''' </summary>
        ''' <param name="bits">Number of bits to store</param>
        Public Sub New(ByVal bits As Integer)
            ' Rounds up to whole bytes: 20 bits give 3 bytes.
            Me.New()
            bitsBuffer = New Byte(((bits + 7) >> 3) - 1) {}
        End Sub

#End Region

#Region "Write methods"

        Public Sub Collect(ByVal data As Byte(), ByVal bits As Integer)
            ' Only the array reference is kept, and bits is not stored. Access starts again at bit 0.
            bitsBuffer = data
            bytePosition = 0
            bitPosition = 0
        End Sub

        ''' <summary>
        ''' Write specified byte to the bits stream.
        ''' </summary>
        ''' <param name="value">Byte value to write</param>
        ''' <param name="bits">Number of bits to write</param>
        ''' <returns>Number of bits really written</returns>
        ''' <remarks>
        ''' If the parameter <b>bits</b> is 8, then the provided value is written into
        ''' bit stream without any transformation. If the parameter <b>bits</b> is less
        ''' than 8, then the specified amount of lower bits is taken from the provided value and
        ''' write into the bits stream.
        ''' </remarks>
        Public Function Write(ByVal value As Byte, ByVal bits As Integer) As Integer
            Dim b(0) As Byte
            b(0) = value
            ' Write(Byte(), Integer) takes the bits from the most significant end of value.
            Return Write(b, bits)
        End Function

        ''' <summary>
        ''' Write specified number of bits from buffer to bit stream.
        ''' </summary>
        ''' <param name="data">Buffer containing data to write</param>
        ''' <param name="bits">Number of bits to write</param>
        ''' <returns>Number of bits really written</returns>
        Public Function Write(ByVal data As Byte(), ByVal bits As Integer) As Integer
            ' leftoverBitsPerByte is the number of bits already used in the current byte;
            ' neededbits is the number still free.
            Dim leftoverBitsPerByte As Integer = bitPosition And 7
            Dim bitsLeft As Integer
            Dim neededbits As Integer = 8 - leftoverBitsPerByte

            Dim bufferOffset As Integer = 0
            bitsLeft = bits

            While bitsLeft > 0
                ' Keeps the used high bits of the current byte and puts the top neededbits of the
                ' source byte below them.
                bitsBuffer(bytePosition) = CByte((bitsBuffer(bytePosition) And leftMasks(leftoverBitsPerByte)) Or (data(bufferOffset) >> leftoverBitsPerByte))

                bitsLeft = If(bitsLeft > neededbits, bitsLeft - neededbits, 0)
                If bitsLeft > 0 Then
                    bytePosition += 1
                    ' The low leftoverBitsPerByte bits of the source byte start the next byte at
                    ' its top. The byte is assigned, not merged, so its earlier content is lost.
                    ' At bit 3, &HB5 leaves &H16 in the current byte's low five bits and &HA0 in
                    ' the next.
                    bitsBuffer(bytePosition) = CByte((CInt(data(bufferOffset)) << neededbits) And &HFF)
                    bitsLeft = If(bitsLeft > leftoverBitsPerByte, bitsLeft - leftoverBitsPerByte, 0)
                End If
                bufferOffset += 1
            End While

            bitPosition += bits
            bytePosition = bitPosition >> 3

            Return bits
        End Function

        ''' <summary>
        ''' Write single 32-bit unsigned integer to this bit stream.
        ''' </summary>
        ''' <param name="value">32-bit unsigned integer to write</param>
        ''' <returns>Number of bits really written</returns>
        Public Function Write(ByVal value As UInteger) As Integer
            Dim bytes(3) As Byte

            ' Most significant byte first: &H12345678 is written as &H12, &H34, &H56, &H78.
            bytes(0) = CByte(value >> 24)
            bytes(1) = CByte((value >> 16) And &HFFUI)
            bytes(2) = CByte((value >> 8) And &HFFUI)
            bytes(3) = CByte(value And &HFFUI)

            Return Write(bytes, 32)
        End Function

        ''' <summary>
        ''' Write single 16-bit unsigned integer to this bit stream.
        ''' </summary>
        ''' <param name="value">16-bit unsigned integer</param>
        ''' <returns>Number of bits really written</returns>
        Public Function Write(ByVal value As UShort) As Integer
            Dim bytes(1) As Byte

            bytes(0) = CByte(value >> 8)
            bytes(1) = CByte(value And &HFFUS)

            Return Write(bytes, 16)
        End Function

#End Region

#Region "Read methods"

        ''' <summary>
        ''' Read specified number of bits from bit stream to buffer.
        ''' </summary>
        ''' <param name="data">Buffer for read data</param>
        ''' <param name="bits">Number of bits to read</param>
        ''' <returns>Number of bits really read</returns>
        Public Function Read(ByVal data As Byte(), ByVal bits As Integer) As Integer
            ' Here leftoverBitsPerByte counts unread bits of the current byte and neededbits the
            ' bits already consumed, the reverse of Write.
            Dim leftoverBitsPerByte As Integer = 8 - (bitPosition And 7)
            Dim bufferOffset As Integer
            Dim neededbits As Integer = 8 - leftoverBitsPerByte

            Dim bitsLeft As Integer = bits
            bufferOffset = 0
            ' No check against the array length; reading past its end throws
            ' IndexOutOfRangeException.
            While bitsLeft > 0
                ' Unread bits move to the top of the output byte, and the top bits of the next
                ' byte fill the gap below. At bit 3, bytes &H16 and &HA0 read back as &HB5.
                data(bufferOffset) = CByte((CInt(bitsBuffer(bytePosition)) << neededbits) And &HFF)
                bitsLeft = If(bitsLeft > leftoverBitsPerByte, bitsLeft - leftoverBitsPerByte, 0)
                If bitsLeft > 0 Then
                    bytePosition += 1
                    data(bufferOffset) = CByte(data(bufferOffset) Or (CInt(bitsBuffer(bytePosition)) >> leftoverBitsPerByte))
                    bitsLeft = If(bitsLeft > neededbits, bitsLeft - neededbits, 0)
                End If
                bufferOffset += 1
            End While

            bitPosition += bits
            bytePosition = bitPosition >> 3

            Return bits
        End Function

        ''' <summary>
        ''' Read 16-bit unsigned integer from the bit stream.
        ''' </summary>
        ''' <param name="value">Read 16-bit unsigned integer</param>
        ''' <returns>Number of bits read from the bits stream</returns>
        Public Function Read(<System.Runtime.InteropServices.Out()> ByRef value As UShort) As Integer
            Return Read(value, 16)
        End Function

        ''' <summary>
        ''' Read 16-bit unsigned integer from the bit stream.
        ''' </summary>
        ''' <param name="value">Read 16-bit unsigned integer</param>
        ''' <param name="bits">Number of bits to read</param>
        ''' <returns>Number of bits really read from the bits stream</returns>
        Public Function Read(<System.Runtime.InteropServices.Out()> ByRef value As UShort, ByVal bits As Integer) As Integer
            Dim array As Byte() = New Byte(1) {}
            Dim bitsRead As Integer = Read(array, bits)

            ' Bytes combine most significant first. With fewer than 16 bits, the bits read sit at
            ' the high end of value, as Read fills each byte from its top.
            value = CUShort((CInt(array(0)) << 8) Or array(1))

            Return bitsRead
        End Function

        ''' <summary>
        ''' Read 32-bit unsigned integer from the bit stream.
        ''' </summary>
        ''' <param name="value">Read 32-bit unsigned integer</param>
        ''' <returns>Number of bits read from the bits stream</returns>
        Public Function Read(<System.Runtime.InteropServices.Out()> ByRef value As UInteger) As Integer
            Return Read(value, 32)
        End Function

        ''' <summary>
        ''' Read 32-bit unsigned integer from the bit stream.
        ''' </summary>
        ''' <param name="value">Read 32-bit unsigned integer</param>
        ''' <param name="bits">Number of bits to read</param>
        ''' <returns>Number of bits really read from the bits stream</returns>
        Public Function Read(<System.Runtime.InteropServices.Out()> ByRef value As UInteger, ByVal bits As Integer) As Integer
            Dim array As Byte() = New Byte(3) {}
            Dim bitsRead As Integer = Read(array, bits)

            ' Same order as Write(UInteger): bytes &H12, &H34, &H56, &H78 give &H12345678.
            value = (CUInt(array(0)) << 24) Or (CUInt(array(1)) << 16) Or (CUInt(array(2)) << 8) Or array(3)

            Return bitsRead
        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Get reference to the underlying bytes storage.
        ''' </summary>
        Public ReadOnly Property Buffer() As Byte()
            Get
                ' Returns the array itself. After New(Integer) this is the only way to get the
                ' written bits.
                Return bitsBuffer
            End Get
        End Property

#End Region
    End Class
End Namespace
