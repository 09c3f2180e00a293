' Arbitrary-precision signed integers, stored as a sign flag plus a little-endian array of 32-bit
' digits of which only the first usedLength count. Most operators clone the left operand and
' change the clone through private in-place helpers, so the operands are left unchanged.
' Multiplication runs through MultiplyTruncated and MultiplyAddDigit, and division is binary
' shift-and-subtract. Modular helpers (Gcd, ModInverse, ModPow through the nested Montgomery
' reducer, the Lucas sequence and ModSqrt) are written with these operators. Comparison and
' equality operators look only at magnitudes, so sign handling rests on the Negative flag that
' each operator sets.
#Region " Namespace Imports "
Option Explicit On
Option Strict On
Imports System, System.Text
#End Region


#Region " j.j.j.i::BigInteger "
Namespace j.j.j.i
    Partial Friend Class BigInteger
        Implements System.ICloneable

#Region " BigInteger.Fields "
        ''' <summary>
        ''' Width of one digit; bit index b lives in digit b \ 32 at position b Mod 32.
        ''' </summary>
        Private Const BitsPerDigit As UInteger = 32UI
        ''' <summary>
        ''' Sign kept apart from the magnitude; magnitude helpers never read or change it, and the
        ''' signed operators set it themselves.
        ''' </summary>
        Public Negative As Boolean
        ''' <summary>
        ''' Count of significant digits; entries at or above it are ignored and read as 0 through
        ''' GetDigit. SetDigit trims trailing zero digits, so zero has length 0.
        ''' </summary>
        Private usedLength As UInteger
        ''' <summary>
        ''' Magnitude digits, least significant first; the array may be longer than usedLength and
        ''' hold stale values past it.
        ''' </summary>
        Private digits() As UInteger
        ''' <summary>
        ''' Allocated length of digits, kept equal to the array length by EnsureCapacity; it only
        ''' grows.
        ''' </summary>
        Private capacity As UInteger

        ''' <summary>
        ''' Lookup used by BitLength, indexed by the top digit after it has been reduced below 256;
        ''' the entry found is added to the bit count.
        ''' </summary>
        Private Shared bitCountTable() As Byte = New Byte() {
            0, 1, 2, 2, 3, 3, 3, 3, 4, 4, 4, 4, 4, 4, 4, 4,
            5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5, 5,
            6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6,
            6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6, 6,
            7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7,
            7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7,
            7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7,
            7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7, 7,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8,
            8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8, 8}
#End Region

        '/ <remarks>
        '/ This constructor creates a copy of the provided BigInteger.
        '/ </remarks>
        Protected Sub New(ByVal value As BigInteger)
            ' Deep copy: the new object gets its own digit array, so in-place changes to it never
            ' reach the source.
            capacity = value.capacity

            ' A value that never grew has no array; its usedLength is 0, so no digit is ever read
            ' from it.
            If Not value.digits Is Nothing Then
                digits = CType(value.digits.Clone, UInteger())
            End If

            usedLength = value.usedLength
            Negative = value.Negative
        End Sub


#Region " BigInteger.OperatorOverloading "
        ''' <summary>
        ''' Wraps a single digit; this is how literals like CType(2UI, BigInteger) enter the
        ''' arithmetic below.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal value As UInteger) As BigInteger
            Return New BigInteger(value)
        End Operator


        ''' <summary>
        ''' Returns only the lowest digit; higher digits and the sign are dropped, and zero gives 0.
        ''' </summary>
        Public Shared Widening Operator CType(ByVal value As BigInteger) As UInteger
            Return value.GetDigit(0UI)
        End Operator


        Shared Operator +(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            ' The left operand is cloned so AddSigned, which works in place, leaves it unchanged;
            ' AddSigned picks add or subtract from the two signs.
            Dim res As BigInteger = CType(left.Clone, BigInteger)
            res.AddSigned(right)

            Return res
        End Operator


        Shared Operator -(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            ' Same pattern as +, with SubtractSigned choosing the magnitude operation from the
            ' signs.
            Dim res As BigInteger = CType(left.Clone, BigInteger)
            res.SubtractSigned(right)

            Return res
        End Operator


        Shared Operator *(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            ' Multiply works on magnitudes only, so the sign is set afterwards from the two input
            ' signs.
            Dim res As New BigInteger()
            res.Multiply(left, right)
            res.Negative = left.Negative Xor right.Negative

            Return res
        End Operator


        ''' <summary>
        ''' Quotient is truncated toward zero: -7 / 2 gives magnitude 3 from Divide, then Negative
        ''' True, so -3; the remainder object is discarded.
        ''' </summary>
        Shared Operator /(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            Dim quotient As New BigInteger()
            Dim remainder As New BigInteger()

            quotient.Divide(left, right, remainder)
            quotient.Negative = left.Negative Xor right.Negative

            Return quotient
        End Operator


        ''' <summary>
        ''' Remainder takes the sign of the dividend: -7 Mod 2 gives magnitude 1 with Negative True,
        ''' so -1. ModInverse and ModSqrt add the modulus back when they see a negative result.
        ''' </summary>
        Shared Operator Mod(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            Dim remainder As New BigInteger()
            Dim quotient As New BigInteger()

            quotient.Divide(left, right, remainder)
            remainder.Negative = left.Negative

            Return remainder
        End Operator


        ''' <summary>
        ''' Digit-wise on magnitudes; the result keeps the sign of the left operand from the clone.
        ''' </summary>
        Shared Operator Xor(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            Dim res As BigInteger = CType(left.Clone, BigInteger)
            res.XorWith(right)

            Return res
        End Operator


        ''' <summary>
        ''' Digit-wise on magnitudes; digits past the shorter operand read as 0, and the left sign
        ''' is kept.
        ''' </summary>
        Shared Operator And(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            Dim res As BigInteger = CType(left.Clone, BigInteger)
            res.AndWith(right)

            Return res
        End Operator


        ''' <summary>
        ''' Each step doubles by adding the value to itself, so shifting by n costs n full
        ''' additions; a count of zero or less returns an unchanged copy.
        ''' </summary>
        Shared Operator <<(ByVal left As BigInteger, ByVal right As Integer) As BigInteger
            Dim res As BigInteger = CType(left.Clone, BigInteger)

            While right > 0
                right -= 1
                res += res
            End While

            Return res
        End Operator


        Shared Operator >>(ByVal left As BigInteger, ByVal right As Integer) As BigInteger
            ' Shifts the magnitude right; the sign stays as cloned from the left operand.
            Dim res As BigInteger = CType(left.Clone, BigInteger)
            res.ShiftRightBits(CUInt(right))

            Return res
        End Operator


        ''' <summary>
        ''' All comparisons use magnitudes only: -5 = 5 is True and -7 &lt; 2 is False.
        ''' </summary>
        Shared Operator <>(ByVal left As BigInteger, ByVal right As BigInteger) As Boolean
            Return Not (left.CompareMagnitude(right) = 0)
        End Operator


        Shared Operator =(ByVal left As BigInteger, ByVal right As BigInteger) As Boolean
            Return (left.CompareMagnitude(right) = 0)
        End Operator


        Shared Operator >=(ByVal left As BigInteger, ByVal right As BigInteger) As Boolean
            Return left.CompareMagnitude(right) >= 0
        End Operator


        Shared Operator <=(ByVal left As BigInteger, ByVal right As BigInteger) As Boolean
            Return left.CompareMagnitude(right) <= 0
        End Operator


        Shared Operator >(ByVal left As BigInteger, ByVal right As BigInteger) As Boolean
            Return left.CompareMagnitude(right) > 0
        End Operator


        Shared Operator <(ByVal left As BigInteger, ByVal right As BigInteger) As Boolean
            Return left.CompareMagnitude(right) < 0
        End Operator
#End Region


#Region " BigInteger.OverrideFunctions "
        ''' <summary>
        ''' Format is "(" + bit length + "," followed by each used digit in hex, least significant
        ''' first, comma separated. For zero no digits are added, so the Remove drops the comma
        ''' after the 0 and the text is "(0)".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s As New System.Text.StringBuilder("(" & Me.BitLength().ToString() & ",")

            For n As Integer = 0 To CInt(Me.usedLength) - 1
                s.Append(Me.digits(n).ToString("X"))
                s.Append(","c)
            Next n

            s.Remove((s.Length - 1), 1)
            s.Append(")"c)

            Return s.ToString
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Built from the magnitude alone, as Equals compares magnitudes.
            Return Me.GetDigit(0UI).GetHashCode() Xor Me.usedLength.GetHashCode()
        End Function


        ''' <summary>
        ''' Goes through the = operator, so values differing only in sign are equal; a
        ''' non-BigInteger argument makes CType throw InvalidCastException.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            Return Me = CType(obj, BigInteger)
        End Function
#End Region


#Region " BigInteger.ClassGetFunctions "
        ''' <summary>
        ''' Reading past usedLength gives 0, which lets the loops below walk past the end of a
        ''' shorter operand without bounds checks.
        ''' </summary>
        Public Function GetDigit(ByVal index As UInteger) As UInteger
            If index >= Me.usedLength Then
                Return 0UI
            End If

            Return Me.digits(CInt(index))
        End Function


        ''' <summary>
        ''' Counts all digits below the top one at 32 bits each, then finds the width of the top
        ''' digit by halving: test 16 bits, then 8, shifting top down whenever it is at least that
        ''' large. For a top digit of 0x12345 the 16-bit test passes (bits += 16, top becomes 1),
        ''' the 8-bit test fails, and the table entry for 1 is added. Zero returns 0.
        ''' </summary>
        Public Function BitLength() As UInteger
            Dim bits As UInteger = Me.usedLength

            If bits > 0UI Then
                Dim shift As UInteger = BitsPerDigit
                Dim top As UInteger = Me.GetDigit(bits - 1UI)

                bits = (bits - 1UI) * BitsPerDigit

                Do
                    shift >>= 1

                    ' The loop stops once shift reaches 8, so top is always below 256 when the
                    ' table is indexed.
                    If top >= (1UI << CInt(shift)) Then
                        bits += shift
                        top >>= CInt(shift)
                    End If
                Loop While shift > 8UI

                bits += bitCountTable(CInt(top))
            End If

            Return bits
        End Function


        ''' <summary>
        ''' Returns 1 or 0 rather than a Boolean. Bit 40 reads digit 1 with mask 1 &lt;&lt; 8; bits
        ''' past usedLength read as 0.
        ''' </summary>
        Public Function TestBit(ByVal bit As UInteger) As Integer
            If (Me.GetDigit(bit \ BitsPerDigit) And (1UI << CInt(bit Mod BitsPerDigit))) <> 0UI Then
                Return 1
            End If

            Return 0
        End Function
#End Region


#Region " BigInteger.PublicFunctions "
        ''' <summary>
        ''' Builds 2^bit by setting one bit in a zero value.
        ''' </summary>
        Public Shared Function FromBit(ByVal bit As UInteger) As BigInteger
            Dim result As New BigInteger()
            result.SetBit(bit)

            Return result
        End Function


        Public Shared Function Abs(ByVal value As BigInteger) As BigInteger
            ' Clone with the sign cleared; the magnitude is shared by value, not by reference.
            Dim result As BigInteger = CType(value.Clone, BigInteger)
            result.Negative = False

            Return result
        End Function


        ''' <summary>
        ''' Euclid's algorithm, reducing the two values against each other in turn and returning the
        ''' other when one reaches zero. For 12 and 18: 12 Mod 18 = 12, 18 Mod 12 = 6, 12 Mod 6 = 0,
        ''' so 6 is returned. With both inputs zero the first (zero) comes back.
        ''' </summary>
        Public Shared Function Gcd(ByVal left As BigInteger, ByVal right As BigInteger) As BigInteger
            Dim first As BigInteger = CType(left.Clone, BigInteger)
            Dim second As BigInteger = CType(right.Clone, BigInteger)

            Do
                If second = CType(0UI, BigInteger) Then
                    Return first
                End If

                first = first Mod second

                If first = CType(0UI, BigInteger) Then
                    Return second
                End If

                second = second Mod first
            Loop
        End Function


        ''' <summary>
        ''' Here bits is a width, not a count: the value shifts right one place and the bit that
        ''' fell out of bit 0 goes to bit bits-1. With width 8, 0x03 becomes 0x01 plus bit 7, giving
        ''' 0x81.
        ''' </summary>
        Public Function RotateRight(ByVal bits As UInteger) As BigInteger
            Dim result As BigInteger = CType(Me.Clone, BigInteger)
            Dim carried As Boolean = Not (result.ShiftRightOne() = 0)

            If carried AndAlso bits > 0UI Then
                result.SetBit(bits - 1UI)
            End If

            Return result
        End Function


        ''' <summary>
        ''' One-place left rotation inside a width of bits: the bit at bits-1 is cleared before the
        ''' shift so it cannot leave the width, then reinserted at bit 0. With width 8, 0x81 becomes
        ''' 0x01, then 0x02, then 0x03.
        ''' </summary>
        Public Function RotateLeft(ByVal bits As UInteger) As BigInteger
            Dim result As BigInteger = CType(Me.Clone, BigInteger)
            Dim topBit As Integer = result.TestBit(bits - 1UI)

            If topBit <> 0 Then
                result.ClearBit(bits - 1UI)
            End If

            result.ShiftLeftOne()

            If topBit <> 0 Then
                result.SetBit(0UI)
            End If

            Return result
        End Function


        ''' <summary>
        ''' Loads count digits, least significant first, from values, which must hold at least count
        ''' entries; trailing zeros are trimmed by SetDigit, and the sign is left as it was.
        ''' </summary>
        Public Sub SetDigits(ByVal values() As UInteger, ByVal count As UInteger)
            Me.Clear()

            Dim n As UInteger = 0UI

            While n < count
                Me.SetDigit(n, values(CInt(n)))
                n += 1UI
            End While
        End Sub


        Public Sub GetDigits(<System.Runtime.InteropServices.Out()> ByRef values() As UInteger)
            ' The array size is BitLength rounded up to whole digits, which matches usedLength
            ' because the top used digit is never zero; zero gives an empty array.
            values = New UInteger(CInt((Me.BitLength() + BitsPerDigit - 1UI) \ BitsPerDigit) - 1) {}

            Dim i As UInteger = 0UI

            While i < Me.usedLength
                values(CInt(i)) = Me.GetDigit(i)
                i += 1UI
            End While
        End Sub


        ''' <summary>
        ''' Extended Euclid that tracks only the coefficient of value: previous and current run the
        ''' remainder sequence from (modulus, value), and lastX ends as the coefficient whose
        ''' product with value is congruent to the final gcd. When that gcd is 1 this is the
        ''' inverse. For 3 mod 7 the loop leaves lastX = -2, which becomes 5, and 3 * 5 = 15 leaves
        ''' 1 mod 7.
        ''' </summary>
        Public Shared Function ModInverse(ByVal value As BigInteger, ByVal modulus As BigInteger) As BigInteger
            Dim current, quotient, temp As BigInteger
            Dim x As New BigInteger(1UI)
            Dim lastX As New BigInteger(0UI)
            Dim previous As BigInteger = CType(modulus.Clone, BigInteger)

            current = CType(value.Clone, BigInteger)
            quotient = New BigInteger()
            temp = New BigInteger()

            While Not current.IsZero()
                quotient = previous / current
                ' Relies on the signed operators; the coefficients alternate in sign, so x and
                ' lastX are often negative.
                temp = previous - quotient * current
                previous = current
                current = temp
                temp = x
                x = lastX - x * quotient
                lastX = temp
            End While

            ' A single addition of the modulus lifts the coefficient into range.
            If lastX.Negative Then
                lastX += modulus
            End If

            Return lastX
        End Function


        Public Shared Function ModPow(ByVal value As BigInteger, ByVal exponent As BigInteger, ByVal modulus As BigInteger) As BigInteger
            ' A new reducer is built on each call, so its R and inverse setup is repeated every
            ' time.
            Dim reducer As New MontgomeryReducer(modulus)

            Return reducer.Power(value, exponent)
        End Function


        ''' <summary>
        ''' Divides by 2 modulo an odd modulus: an even value is halved directly, and an odd value
        ''' has the modulus added first so the sum is even. Mod 7, 3 becomes (3 + 7) / 2 = 5, and 2
        ''' * 5 = 10 leaves 3.
        ''' </summary>
        Public Shared Function HalveMod(ByVal value As BigInteger, ByVal modulus As BigInteger) As BigInteger
            If value.TestBit(0UI) = 0 Then
                Return value / CType(2UI, BigInteger)
            End If

            Return (value + modulus) / CType(2UI, BigInteger)
        End Function


        ''' <summary>
        ''' Returns V_k of the Lucas sequence for parameters p and q, modulo modulus, by walking k's
        ''' bits from the top. Starting from U_1 = 1 and V_1 = p, each lower bit doubles the index
        ''' with U_2k = U*V and V_2k = (V^2 + D*U^2) / 2, and a set bit then steps the index by one
        ''' with U = (p*U + V) / 2 and V = (p*V + D*U) / 2. For k = 5 (binary 101) the index goes 1,
        ''' 2, then 4 and 5.
        ''' </summary>
        Public Shared Function LucasSequence(ByVal p As BigInteger, ByVal q As BigInteger, ByVal k As BigInteger, ByVal modulus As BigInteger) As BigInteger
            Dim bitIndex As UInteger
            ' D = p^2 - 4q, the discriminant used in both step formulas.
            Dim d As BigInteger = p * p - CType(4UI, BigInteger) * q
            Dim u As BigInteger = CType(1UI, BigInteger)
            Dim v As New BigInteger(p)

            ' The top bit of k is already covered by the starting pair, so the loop starts one bit
            ' lower.
            bitIndex = k.BitLength() - 1UI

            While bitIndex > 0UI
                bitIndex -= 1UI

                Dim nextU As BigInteger = u * v
                Dim nextV As BigInteger = v * v + d * u * u

                u = nextU Mod modulus
                v = HalveMod(nextV Mod modulus, modulus)

                If k.TestBit(bitIndex) <> 0 Then
                    nextU = p * u + v
                    nextV = p * v + d * u
                    u = HalveMod(nextU Mod modulus, modulus)
                    v = HalveMod(nextV Mod modulus, modulus)
                End If
            End While

            Return v
        End Function


        ''' <summary>
        ''' Square root modulo a prime, chosen by the prime's residue. For p = 3 mod 4 the root is
        ''' value^((p+1)/4); prime / 4 + 1 gives that exponent, so for 7 it is 1 + 1 = 2. For p = 5
        ''' mod 8, with v = (2a)^((p-5)/8), root = a*v*(2a*v^2 - 1); prime / 8 truncates to (p-5)/8.
        ''' Other primes take a Lucas-sequence search.
        ''' </summary>
        Public Shared Function ModSqrt(ByVal value As BigInteger, ByVal prime As BigInteger) As BigInteger
            Dim root As BigInteger

            If prime Mod CType(4UI, BigInteger) = CType(3UI, BigInteger) Then
                root = ModPow(value, prime / CType(4UI, BigInteger) + CType(1UI, BigInteger), prime)
            ElseIf prime Mod CType(8UI, BigInteger) = CType(5UI, BigInteger) Then
                Dim power As BigInteger = ModPow(CType(2UI, BigInteger) * value, prime / CType(8UI, BigInteger), prime)
                Dim factor As BigInteger = CType(2UI, BigInteger) * value * power * power - CType(1UI, BigInteger)

                root = value * power * factor
            Else
                ' The value itself serves as the Lucas parameter q, so D = p^2 - 4*value.
                Dim q As New BigInteger(value)
                Dim p As BigInteger = CType(1UI, BigInteger)

                Do
                    Dim d As BigInteger = (p * p - CType(4UI, BigInteger) * value) Mod prime

                    ' Mod keeps the sign of its left operand, so a negative D is lifted into
                    ' range; zero is skipped so it is not turned into prime.
                    If d.Negative AndAlso Not d.IsZero() Then
                        d += prime
                    End If

                    ' D = 0 means value = (p/2)^2 modulo prime, so p halved is the root.
                    If d = CType(0UI, BigInteger) Then
                        root = HalveMod(p, prime)
                        Exit Do
                    End If

                    ' Euler's test: D is taken once it is not a square modulo prime, and the root
                    ' is V_((prime+1)/2) halved.
                    If ModPow(d, (prime - CType(1UI, BigInteger)) / CType(2UI, BigInteger), prime) <> CType(1UI, BigInteger) Then
                        root = HalveMod(LucasSequence(p, q, (prime + CType(1UI, BigInteger)) / CType(2UI, BigInteger), prime), prime)
                        Exit Do
                    End If

                    ' Tries the next p until one gives a usable D.
                    p += CType(1UI, BigInteger)
                Loop
            End If

            ' The two closed-form branches leave products that may exceed prime, so every path is
            ' reduced here and then lifted out of negative range.
            root = root Mod prime

            If root.Negative AndAlso Not root.IsZero() Then
                root += prime
            End If

            Return root
        End Function
#End Region


#Region " BigInteger.ClassSetFunctions "

        ''' <summary>
        ''' Only the length is reset: the array, capacity and sign stay, and old digits remain past
        ''' the new length.
        ''' </summary>
        Private Sub Clear()
            Me.usedLength = 0UI
        End Sub


        ''' <summary>
        ''' Writes one digit and keeps usedLength trimmed. Inside the used range a zero write drops
        ''' any trailing zero digits; past it zero writes are ignored, as those digits already read
        ''' as 0. A nonzero write past the end grows the array, zero-fills the gap (stale digits
        ''' left by Clear would otherwise reappear) and extends the length: with usedLength 1,
        ''' SetDigit(3, 5) zeros digits 1 and 2 and sets usedLength to 4.
        ''' </summary>
        Private Sub SetDigit(ByVal index As UInteger, ByVal value As UInteger)
            If index < Me.usedLength Then
                Me.digits(CInt(index)) = value

                If value = 0UI Then
                    ' Only trailing zeros are trimmed; a zero written below a nonzero top digit
                    ' stays in place.
                    While (Me.usedLength > 0UI) AndAlso (Me.digits(CInt(Me.usedLength - 1UI)) = 0UI)
                        Me.usedLength -= 1UI
                    End While
                End If
            ElseIf value > 0UI Then
                Me.EnsureCapacity(index + 1UI)

                Dim i As UInteger = Me.usedLength

                While i < index
                    Me.digits(CInt(i)) = 0UI
                    i += 1UI
                End While

                Me.digits(CInt(index)) = value
                Me.usedLength = index + 1UI
            End If
        End Sub


        ''' <summary>
        ''' Grows to exactly size digits with no spare room and copies only the used digits; smaller
        ''' requests do nothing.
        ''' </summary>
        Private Sub EnsureCapacity(ByVal size As UInteger)
            If size > Me.capacity Then
                Dim newArr() As UInteger = New UInteger(CInt(size) - 1) {}
                Dim i As UInteger = 0UI

                While i < Me.usedLength
                    newArr(CInt(i)) = Me.digits(CInt(i))
                    i += 1UI
                End While

                Me.digits = newArr
                Me.capacity = size
            End If
        End Sub
#End Region


#Region " BigInteger.ClassfunctionsA "
        ''' <summary>
        ''' Adds multiplyBy(0 .. length-1) * value into result starting at index d and returns the
        ''' carry out of the last column. Each 32 by 32 product is split into four 16 by 16 parts
        ''' that each fit in 32 bits: low*low goes into z, the cross products put their low halves
        ''' (shifted up 16) into z and their high halves into c, and high*high goes into c. Every
        ''' wrap of z is caught by comparing z with what was just added.
        ''' </summary>
        Private Shared Function MultiplyAddDigit(ByVal length As UInteger, ByVal value As UInteger, ByVal result() As UInteger, ByVal d As UInteger, ByVal multiplyBy() As UInteger) As UInteger
            Dim k As UInteger = d
            Dim i As UInteger = 0UI
            Dim c As UInteger = 0UI

            While length > 0UI
                length -= 1UI

                Dim m As UInteger
                Dim z As UInteger = result(CInt(k))

                m = multiplyBy(CInt(i))
                i += 1UI
                z += c
                c = If(z < c, 1UI, 0UI)

                Dim t As UInteger = LowHalf(m) * LowHalf(value)

                z += t
                c += If(z < t, 1UI, 0UI)

                t = LowHalf(m) * HighHalf(value)
                c += HighHalf(t)
                t = ShiftUpHalf(t)
                z += t
                c += If(z < t, 1UI, 0UI)

                t = HighHalf(m) * LowHalf(value)
                c += HighHalf(t)
                t = ShiftUpHalf(t)
                z += t
                c += If(z < t, 1UI, 0UI)

                c += HighHalf(m) * HighHalf(value)
                result(CInt(k)) = z
                k += 1UI
            End While

            Return c
        End Function


        ''' <summary>
        ''' Computes (left * right) mod 2^bits into this object: size digits are zeroed, each left
        ''' digit adds one row through MultiplyAddDigit with columns cut at size, and the row carry
        ''' ripples upward until size. This object is zeroed before the inputs are read, so it must
        ''' not be the same object as left or right; the sign is not touched.
        ''' </summary>
        Private Sub MultiplyTruncated(ByVal left As BigInteger, ByVal right As BigInteger, ByVal bits As UInteger)
            Dim size As UInteger = (bits + BitsPerDigit - 1UI) \ BitsPerDigit

            Me.EnsureCapacity(size)

            Dim p As UInteger = 0UI

            While p < size
                Me.digits(CInt(p)) = 0UI
                p += 1UI
            End While

            Dim count As UInteger = left.usedLength

            If count > size Then
                count = size
            End If

            p = 0UI

            While p < count
                Dim digit As UInteger = left.digits(CInt(p))
                ' Columns at or above size are outside the 2^bits window and are skipped.
                Dim last As UInteger = p + right.usedLength

                If last > size Then
                    last = size
                End If

                Dim carry As UInteger = MultiplyAddDigit(last - p, digit, Me.digits, p, right.digits)
                Dim u As UInteger = last

                While carry > 0UI AndAlso u < size
                    Me.digits(CInt(u)) += carry
                    carry = If(Me.digits(CInt(u)) < carry, 1UI, 0UI)
                    u += 1UI
                End While

                p += 1UI
            End While

            ' Keeps only the low bits Mod 32 of the top digit: for bits = 40, size is 2 and digit
            ' 1 keeps 8 bits.
            bits = bits Mod BitsPerDigit

            If bits > 0UI Then
                Me.digits(CInt(size - 1UI)) = Me.digits(CInt(size - 1UI)) And ((1UI << CInt(bits)) - 1UI)
            End If

            ' Trims zero digits so the length invariant holds after the direct array writes.
            While size > 0UI AndAlso Me.digits(CInt(size - 1UI)) = 0UI
                size -= 1UI
            End While

            Me.usedLength = size
        End Sub
#End Region


#Region " BigInteger.ClassfunctionsB "
        ''' <summary>
        ''' Sound only because the length is kept trimmed; the sign is ignored.
        ''' </summary>
        Private Function IsZero() As Boolean
            Return Me.usedLength = 0UI
        End Function
#End Region


#Region " BigInteger.ClassSetFunctions "
        ''' <summary>
        ''' Read-modify-write of the containing digit, so SetDigit can grow the array when the bit
        ''' is past the end.
        ''' </summary>
        Private Sub SetBit(ByVal index As UInteger)
            Me.SetDigit(index \ BitsPerDigit, Me.GetDigit(index \ BitsPerDigit) Or (1UI << CInt(index Mod BitsPerDigit)))
        End Sub

        ''' <summary>
        ''' Clearing the top bit may zero the top digit, and SetDigit then shortens the length.
        ''' </summary>
        Private Sub ClearBit(ByVal index As UInteger)
            Me.SetDigit(index \ BitsPerDigit, Me.GetDigit(index \ BitsPerDigit) And Not (1UI << CInt(index Mod BitsPerDigit)))
        End Sub

#End Region


#Region " BigInteger.ClassfunctionsC "
        ''' <summary>
        ''' Compares magnitudes only, returning -1, 0 or 1. A longer length means a larger value
        ''' because the top used digit is never zero; equal lengths compare digit by digit from the
        ''' most significant.
        ''' </summary>
        Private Function CompareMagnitude(ByVal other As BigInteger) As Integer
            If Me.usedLength > other.usedLength Then
                Return 1
            ElseIf Me.usedLength < other.usedLength Then
                Return -1
            End If


            Dim i As UInteger = Me.usedLength

            While i > 0UI
                i -= 1UI

                If Me.GetDigit(i) > other.GetDigit(i) Then
                    Return 1
                ElseIf Me.GetDigit(i) < other.GetDigit(i) Then
                    Return -1
                End If
            End While

            Return 0
        End Function

        ''' <summary>
        ''' Each digit's top bit becomes the carry into the next digit. The For limit is evaluated
        ''' once, so index usedLength is included even if SetDigit trims along the way: 0x80000000
        ''' first drops to length 0, then digit 1 is written as 1, giving 2^32.
        ''' </summary>
        Private Sub ShiftLeftOne()
            Dim overflow As UInteger = 0UI

            For i As UInteger = 0UI To Me.usedLength
                Dim digit As UInteger = Me.GetDigit(i)

                Me.SetDigit(i, (digit << 1) + overflow)
                overflow = (digit >> 31)
            Next i
        End Sub

        ''' <summary>
        ''' Runs from the top digit down so each digit's low bit, kept at bit 31 in overflow, can
        ''' enter the next lower digit. Returns 1 when the bit shifted out of digit 0 was set, which
        ''' RotateRight uses.
        ''' </summary>
        Private Function ShiftRightOne() As Integer
            Dim overflow As UInteger = 0UI
            Dim i As UInteger = Me.usedLength

            While i > 0UI
                i -= 1UI

                Dim digit As UInteger = Me.GetDigit(i)

                Me.SetDigit(i, ((digit >> 1) + overflow))
                overflow = (digit << 31)
            End While

            If (overflow = 0UI) Then
                Return 0
            End If

            Return 1
        End Function

        ''' <summary>
        ''' Splits the shift into whole digits (index) and leftover bits (sh). For 40: index 1 and
        ''' sh 8, so output digit 0 is digit 1 &gt;&gt; 8 plus digit 2 &lt;&lt; 24. Digits read past
        ''' the end are 0, so the upper digits clear and SetDigit trims them.
        ''' </summary>
        Private Sub ShiftRightBits(ByVal sh As UInteger)
            Dim index As UInteger = sh \ BitsPerDigit
            sh = sh Mod BitsPerDigit

            Dim i As UInteger = 0UI

            While i < Me.usedLength
                Dim temp As UInteger = Me.GetDigit(i + index)

                ' .NET masks shift counts to five bits, so a zero sh would make << 32 act as << 0
                ' and add the whole next digit; the branch avoids that.
                If sh > 0UI Then
                    temp >>= CInt(sh)
                    temp += Me.GetDigit(i + index + 1UI) << CInt(BitsPerDigit - sh)
                End If

                Me.SetDigit(i, temp)
                i += 1UI
            End While
        End Sub

        ''' <summary>
        ''' Adds magnitudes in place, leaving the sign as it is. The loop runs to length inclusive
        ''' so a final carry lands in a new top digit; the carry comes from two separate wrap
        ''' checks, first adding the incoming carry and then the other digit.
        ''' </summary>
        Private Sub AddMagnitude(ByVal value As BigInteger)
            Dim length As UInteger
            Dim carry As UInteger = 0UI

            length = Me.usedLength

            If length < value.usedLength Then
                length = value.usedLength
            End If

            Me.EnsureCapacity(length)

            For j As UInteger = 0UI To length
                Dim sum As UInteger = Me.GetDigit(j)

                sum = sum + carry

                If sum < carry Then
                    carry = 1UI
                Else
                    carry = 0UI
                End If


                Dim digit As UInteger = value.GetDigit(j)


                sum = sum + digit

                If sum < digit Then
                    carry = carry + 1UI
                End If

                Me.SetDigit(j, sum)
            Next j
        End Sub

        ''' <summary>
        ''' Equal signs add magnitudes. Opposite signs subtract the smaller magnitude from the
        ''' larger: when this one is larger its sign stays, otherwise this takes a copy of value and
        ''' adds back the old self, so the recursive call subtracts with value's sign. 3 + (-5)
        ''' becomes -5 + 3 = -2.
        ''' </summary>
        Private Sub AddSigned(ByVal value As BigInteger)
            If Me.Negative = value.Negative Then
                Me.AddMagnitude(value)
            Else
                If Me.CompareMagnitude(value) >= 0 Then
                    Me.SubtractMagnitude(value)
                Else
                    ' The copy is needed because CopyFrom overwrites this object before the
                    ' recursive call reads the old value.
                    Dim pcopy As New BigInteger(Me)

                    Me.CopyFrom(value)
                    Me.AddSigned(pcopy)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Opposite signs add magnitudes and keep this sign: 5 - (-3) = 8. With equal signs and a
        ''' smaller magnitude here, the operands are swapped and the sign flipped afterwards: 3 - 5
        ''' becomes 5 - 3 = 2, then -2.
        ''' </summary>
        Private Sub SubtractSigned(ByVal value As BigInteger)
            If Me.Negative <> value.Negative Then
                Me.AddMagnitude(value)
            Else
                If Me.CompareMagnitude(value) >= 0 Then
                    Me.SubtractMagnitude(value)
                Else
                    Dim tmp As New BigInteger(Me)

                    Me.CopyFrom(value)
                    Me.SubtractSigned(tmp)
                    Me.Negative = Not Me.Negative
                End If
            End If
        End Sub

        ''' <summary>
        ''' Digit-wise over the longer length, with missing digits read as 0; equal top digits
        ''' cancel and are trimmed by SetDigit. The sign is not touched.
        ''' </summary>
        Private Sub XorWith(ByVal value As BigInteger)
            Dim length As UInteger = Me.usedLength

            If length < value.usedLength Then
                length = value.usedLength
            End If

            Me.EnsureCapacity(length)

            Dim i As UInteger = 0UI

            While i < length
                Me.SetDigit(i, Me.GetDigit(i) Xor value.GetDigit(i))
                i += 1UI
            End While
        End Sub

        ''' <summary>
        ''' Digit-wise over the longer length; digits past the shorter operand read as 0, so the
        ''' upper part clears and is trimmed.
        ''' </summary>
        Private Sub AndWith(ByVal value As BigInteger)
            Dim length As UInteger = Me.usedLength

            If length < value.usedLength Then
                length = value.usedLength
            End If

            Me.EnsureCapacity(length)

            Dim i As UInteger = 0UI

            While i < length
                Me.SetDigit(i, Me.GetDigit(i) And value.GetDigit(i))
                i += 1UI
            End While
        End Sub

        ''' <summary>
        ''' Subtracts magnitudes in place and needs this magnitude to be at least value's; every
        ''' caller checks that first, or, in Divide, keeps it true by construction.
        ''' </summary>
        Private Sub SubtractMagnitude(ByVal value As BigInteger)
            Dim borrow As UInteger = 0UI
            Dim len As UInteger = Me.usedLength
            Dim i As UInteger = 0UI

            While i < len
                Dim subtrahend As UInteger = value.GetDigit(i)

                subtrahend = subtrahend + borrow

                ' If value's digit is 0xFFFFFFFF and borrow is 1 the sum wraps to 0, which means
                ' subtracting exactly 2^32 at this position: the digit is left alone and the
                ' borrow of 1 carries on.
                If subtrahend >= borrow Then
                    Dim x As UInteger = Me.GetDigit(i)
                    Dim y As UInteger = (x - subtrahend)

                    borrow = If(y > x, 1UI, 0UI)
                    Me.SetDigit(i, y)
                End If

                i += 1UI
            End While
        End Sub

        ''' <summary>
        ''' Replaces the magnitude with a single digit; a zero argument leaves length 0, and the
        ''' sign is not touched.
        ''' </summary>
        Private Sub SetValue(ByVal i As UInteger)
            Me.Clear()
            Me.SetDigit(0UI, i)
        End Sub

        ''' <summary>
        ''' Digits are copied from the top down so the first nonzero write grows the array once to
        ''' full size and every later write falls inside the used range. The sign is copied too.
        ''' </summary>
        Private Sub CopyFrom(ByVal value As BigInteger)
            Dim len As UInteger = value.usedLength

            Me.Clear()
            While len > 0UI
                len -= 1UI
                Me.SetDigit(len, value.GetDigit(len))
            End While

            Me.Negative = value.Negative
        End Sub
#End Region


#Region " BigInteger.ClassfunctionsD "
        ''' <summary>
        ''' Same digit as the UInteger conversion, without the sign.
        ''' </summary>
        Public Function LowDigit() As UInteger
            Return Me.GetDigit(0UI)
        End Function


        Private Sub Multiply(ByVal left As BigInteger, ByVal right As BigInteger)
            ' An a-bit number times a b-bit number is below 2^(a+b), so truncating to that many
            ' bits keeps the whole product.
            Me.MultiplyTruncated(left, right, left.BitLength() + right.BitLength())
        End Sub

        ''' <summary>
        ''' Binary long division on magnitudes; signs are left to the callers. A shifted copy of the
        ''' divisor is doubled, together with a one-bit marker, until it reaches the remainder, then
        ''' walked back down, subtracting wherever it fits and adding the marker to the quotient.
        ''' This object and remainder are overwritten before the inputs are fully read, so neither
        ''' may be the same object as dividend or divisor.
        ''' </summary>
        Private Sub Divide(ByVal dividend As BigInteger, ByVal divisor As BigInteger, ByVal remainder As BigInteger)
            Dim shifted As New BigInteger()
            Dim bit As New BigInteger()

            Me.SetValue(0UI)
            remainder.CopyFrom(dividend)
            shifted.CopyFrom(divisor)
            bit.SetValue(1UI)

            ' For 13 / 3, shifted runs 3, 6, 12, 24 while the marker runs 1, 2, 4, 8.
            While remainder.CompareMagnitude(shifted) > 0
                shifted.ShiftLeftOne()
                bit.ShiftLeftOne()
            End While

            While remainder.CompareMagnitude(divisor) >= 0
                ' After this walk shifted is at most the remainder and the remainder is below
                ' twice shifted, so each subtraction leaves less than shifted and no marker bit is
                ' added twice. For 13 / 3: 24 goes back to 12, 13 - 12 = 1, the quotient becomes
                ' 4, and 1 < 3 ends the loop.
                While remainder.CompareMagnitude(shifted) < 0
                    shifted.ShiftRightOne()
                    bit.ShiftRightOne()
                End While

                remainder.SubtractMagnitude(shifted)
                Me.AddMagnitude(bit)
            End While
        End Sub
#End Region


#Region " BigInteger.IClonable "
        ''' <summary>
        ''' Every operator that clones its left operand depends on this deep copy to leave its
        ''' inputs unchanged.
        ''' </summary>
        Public Function Clone() As Object Implements System.ICloneable.Clone
            Return New BigInteger(Me)
        End Function
#End Region


#Region " BigInteger.ClassfunctionsE "
        ''' <summary>
        ''' Low and high 16-bit halves, so MultiplyAddDigit can multiply in pieces whose products
        ''' fit in 32 bits.
        ''' </summary>
        Private Shared Function LowHalf(ByVal i As UInteger) As UInteger
            Return (i And 65535UI)
        End Function

        Private Shared Function HighHalf(ByVal i As UInteger) As UInteger
            Return (i >> 16)
        End Function

        Private Shared Function ShiftUpHalf(ByVal i As UInteger) As UInteger
            Return (i << 16)
        End Function
#End Region


#Region " BigInteger.MontgomeryReducer "
        ''' <summary>
        ''' Montgomery arithmetic for an odd modulus N with R = 2^rBits, the smallest power of two
        ''' not below N. Numbers are kept as x*R mod N, and a multiply divides by R through shifting
        ''' instead of a full division. product and reduction are scratch values reused by every
        ''' multiply on one instance.
        ''' </summary>
        Private Class MontgomeryReducer
            Private rValue As BigInteger
            Private rInverse As BigInteger
            Private modulus As BigInteger
            Private nPrime As BigInteger
            Private product As BigInteger
            Private reduction As BigInteger
            Private rBits As UInteger

            Public Sub New(ByVal value As BigInteger)
                modulus = CType(value.Clone, BigInteger)
                rValue = CType(1UI, BigInteger)
                product = New BigInteger()
                reduction = New BigInteger()

                ' Doubling stops at the first power of two not below the modulus, so R - N is
                ' below N.
                While rValue < value
                    rValue += rValue
                    rBits += 1UI
                End While

                ' R - N is congruent to R modulo N, so this is R^-1 mod N, used to leave
                ' Montgomery form.
                rInverse = BigInteger.ModInverse(rValue - modulus, modulus)
                ' N' = -N^-1 mod R; the inverse mod a power of two exists only for an odd modulus.
                nPrime = rValue - BigInteger.ModInverse(modulus, rValue)
            End Sub


            Public Function Power(ByVal value As BigInteger, ByVal exponent As BigInteger) As BigInteger
                ' Enters Montgomery form by multiplying by R mod N, raises to the power there,
                ' then multiplies by R^-1 and reduces to get back a plain residue.
                Return (MontgomeryPower((value * rValue) Mod modulus, exponent) * rInverse) Mod modulus
            End Function


            ''' <summary>
            ''' Right-to-left binary exponentiation: result starts as R - N, the Montgomery form of
            ''' 1, and takes in the current square for every set exponent bit; the square is squared
            ''' after every bit except the last. For exponent 5 (101) result takes a, then a^4,
            ''' giving a^5. A zero exponent returns the Montgomery 1.
            ''' </summary>
            Public Function MontgomeryPower(ByVal value As BigInteger, ByVal exponent As BigInteger) As BigInteger
                Dim bitIndex As UInteger
                Dim result As BigInteger = rValue - modulus
                Dim square As BigInteger = CType(value.Clone, BigInteger)
                Dim exponentBits As UInteger = exponent.BitLength()

                bitIndex = 0UI

                Do
                    If exponent.TestBit(bitIndex) <> 0 Then
                        MontgomeryMultiply(result, square)
                    End If

                    bitIndex += 1UI

                    If bitIndex >= exponentBits Then
                        Exit Do
                    End If

                    MontgomeryMultiply(square, square)
                Loop

                Return result
            End Function


            ''' <summary>
            ''' Montgomery reduction in place: T = target*factor, m = (T mod R)*N' mod R, then
            ''' target = (T + m*N) / R. T + m*N is a multiple of R, so the shift is exact, and the
            ''' result is below 2N, so one subtraction brings it under N. target and factor may be
            ''' the same object, since T is formed before target is overwritten.
            ''' </summary>
            Private Sub MontgomeryMultiply(ByVal target As BigInteger, ByVal factor As BigInteger)
                product.MultiplyTruncated(target, factor, rBits * 2UI)
                ' Truncating to rBits uses only T mod R, which is all the formula for m needs.
                reduction.MultiplyTruncated(product, nPrime, rBits)
                target.MultiplyTruncated(reduction, modulus, rBits * 2UI)
                target.AddMagnitude(product)
                target.ShiftRightBits(rBits)

                If target >= modulus Then
                    target.SubtractMagnitude(modulus)
                End If
            End Sub
        End Class
#End Region

    End Class
End Namespace
#End Region
