Option Strict On

Namespace j.j.i.j.j
''' <summary>
''' Counts the points of the curves y² + xy = x³ + b over GF(2^bits).
''' </summary>
''' <remarks>
''' With y = xz, each x other than 0 with Tr(x + b/x²) = 0 gives two points; (0, √b) and the
''' point at infinity add two more. For the generator g = x, x = g^i and √b = g^j, Tr(b/x²) is
''' Tr(g^(j - i)), so the count for b is 2 + 2·#{i : Tr(g^i) = Tr(g^(j - i))}: a cyclic
''' correlation of the traces of the powers of g, taken here 64 bits at a time.
''' </remarks>
Friend Class PointCounter
    Private bitLength As Integer
    Private reductionTerms As UInteger

    ''' <summary>
    ''' The field is GF(2^<paramref name="bits"/>) modulo x^bits + <paramref name="reductionTerms"/>,
    ''' which must be primitive.
    ''' </summary>
    Public Sub New(ByVal bits As UInteger, ByVal reductionTerms As UInteger)
        bitLength = CInt(bits)
        Me.reductionTerms = reductionTerms
    End Sub

    ''' <summary>
    ''' Returns the point counts; entry b, from 1 to 2^bits - 1, is that of the curve with
    ''' coefficient b.
    ''' </summary>
    Public Function CountPoints() As UInteger()
        Dim order As Integer = (1 << bitLength) - 1
        Dim power(order - 1) As Integer
        Dim logarithm(order) As Integer
        Dim value As Integer = 1
        For i As Integer = 0 To order - 1
            power(i) = value
            logarithm(value) = i
            value <<= 1
            If value > order Then
                value = value Xor (order + 1) Xor CInt(reductionTerms)
            End If
        Next

        ' traceBits holds Tr(g^i) at bit i; mirrored holds Tr(g^(-p)) at bit p, for p below 2·order.
        Dim words As Integer = (order + 63) \ 64
        Dim traceBits(words - 1) As ULong
        Dim mirrored(2 * words) As ULong
        For i As Integer = 0 To order - 1
            Dim trace As Integer = 0
            Dim exponent As Integer = i
            For k As Integer = 1 To bitLength
                trace = trace Xor power(exponent)
                exponent = (2 * exponent) Mod order
            Next
            If trace <> 0 Then
                traceBits(i >> 6) = traceBits(i >> 6) Or (1UL << (i And 63))
                Dim p As Integer = (order - i) Mod order
                mirrored(p >> 6) = mirrored(p >> 6) Or (1UL << (p And 63))
                p += order
                mirrored(p >> 6) = mirrored(p >> 6) Or (1UL << (p And 63))
            End If
        Next

        Dim lastMask As ULong = (1UL << (order And 63)) - 1UL
        Dim counts(order) As UInteger
        For b As Integer = 1 To order
            ' Tr(g^(j - i)) is bit i + order - j of mirrored.
            Dim j As Integer = CInt(CLng(logarithm(b)) * ((order + 1) \ 2) Mod order)
            Dim start As Integer = order - j
            Dim differences As Integer = 0
            For w As Integer = 0 To words - 1
                Dim position As Integer = start + 64 * w
                Dim offset As Integer = position And 63
                Dim window As ULong = mirrored(position >> 6) >> offset
                If offset > 0 Then
                    window = window Or (mirrored((position >> 6) + 1) << (64 - offset))
                End If
                window = window Xor traceBits(w)
                If w = words - 1 Then
                    window = window And lastMask
                End If
                differences += System.Numerics.BitOperations.PopCount(window)
            Next
            counts(b) = CUInt(2 + 2 * (order - differences))
        Next
        Return counts
    End Function
End Class
End Namespace
