Option Strict On

Namespace j.j.i.j.i
''' <summary>
''' The primes below a limit, and a probable-prime test.
''' </summary>
Friend Class Primes
    Private primes() As UInteger
    ''' <summary>
    ''' The number of primes held.
    ''' </summary>
    Public Count As UInteger

    ''' <summary>
    ''' Sieves the primes below <paramref name="limit"/>.
    ''' </summary>
    Public Sub New(ByVal limit As UInteger)
        Dim composite(CInt(limit)) As Boolean
        Dim found As New System.Collections.Generic.List(Of UInteger)
        For n As Integer = 2 To CInt(limit) - 1
            If Not composite(n) Then
                found.Add(CUInt(n))
                For multiple As Integer = n * n To CInt(limit) - 1 Step n
                    composite(multiple) = True
                Next
            End If
        Next
        primes = found.ToArray()
        Count = CUInt(primes.Length)
    End Sub

    ''' <summary>
    ''' The prime at <paramref name="index"/>, from 0.
    ''' </summary>
    Public Function Prime(ByVal index As Integer) As UInteger
        Return primes(index)
    End Function

    ''' <summary>
    ''' Miller-Rabin test of an odd <paramref name="n"/> above 23 to the prime bases up to 23.
    ''' </summary>
    Public Shared Function IsProbablePrime(ByVal n As Global.j.j.j.i.BigInteger) As Boolean
        Dim one As Global.j.j.j.i.BigInteger = CType(1UI, Global.j.j.j.i.BigInteger)
        Dim nMinusOne As Global.j.j.j.i.BigInteger = n - one
        Dim shift As Integer = 0
        While nMinusOne.TestBit(CUInt(shift)) = 0
            shift += 1
        End While
        Dim oddPart As Global.j.j.j.i.BigInteger = nMinusOne >> shift
        For Each witness As UInteger In New UInteger() {2UI, 3UI, 5UI, 7UI, 11UI, 13UI, 17UI, 19UI, 23UI}
            Dim x As Global.j.j.j.i.BigInteger = Global.j.j.j.i.BigInteger.ModPow(CType(witness, Global.j.j.j.i.BigInteger), oddPart, n)
            Dim squarings As Integer = 0
            ' x must reach n - 1 within shift - 1 squarings, unless it starts at 1.
            While x <> nMinusOne AndAlso (squarings > 0 OrElse x <> one)
                squarings += 1
                If squarings = shift Then
                    Return False
                End If
                x = x * x Mod n
            End While
        Next
        Return True
    End Function
End Class
End Namespace
