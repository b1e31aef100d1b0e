Imports System.Security.Cryptography

Namespace csharp
    ''' <summary>
    ''' Pseudo random numbers by the WELL512 generator, seeded from the clock.
    ''' Next(Max) gives 0 to Max - 1, Next(Min, Max) gives Min to Max - 1, as System.Random does.
    ''' </summary>
    Public Class WELL512Generator
        Private State(15) As UInteger
        Private Index As Integer

        Public Sub New()
            Me.New(Environment.TickCount)
        End Sub

        Public Sub New(ByVal Seed As Integer)
            Dim r As New Random(Seed)
            For i As Integer = 0 To 15
                State(i) = CUInt(r.Next(0, 65536)) << 16 Or CUInt(r.Next(0, 65536))
            Next
        End Sub

        Private Function NextUInteger() As UInteger
            Dim a, b, c, d As UInteger
            a = State(Index)
            c = State((Index + 13) And 15)
            b = a Xor c Xor (a << 16) Xor (c << 15)
            c = State((Index + 9) And 15)
            c = c Xor (c >> 11)
            a = b Xor c
            State(Index) = a
            d = a Xor ((a << 5) And &HDA442D24UI)
            Index = (Index + 15) And 15
            a = State(Index)
            State(Index) = a Xor b Xor d Xor (a << 2) Xor (b << 18) Xor (c << 28)
            Return State(Index)
        End Function

        Public Function [Next](ByVal Max As Integer) As Integer
            Return [Next](0, Max)
        End Function

        Public Function [Next](ByVal Min As Integer, ByVal Max As Integer) As Integer
            If Max <= Min Then Return Min
            Return CInt(Min + Math.Floor(NextUInteger() / 4294967296.0 * (CLng(Max) - Min)))
        End Function
    End Class

    ''' <summary>
    ''' Random numbers from the system's cryptographic generator. Unlike WELL512Generator, Max is
    ''' included: Next(Max) gives 0 to Max, Next(Min, Max) gives Min to Max.
    ''' </summary>
    Public Class TrueRandomNumberGenerator
        Private Rng As New RNGCryptoServiceProvider

        Public Function [Next](ByVal Max As Integer) As Integer
            Return [Next](0, Max)
        End Function

        Public Function [Next](ByVal Min As Integer, ByVal Max As Integer) As Integer
            If Max <= Min Then Return Min
            Dim b(3) As Byte
            Rng.GetBytes(b)
            Return CInt(Min + Math.Floor(BitConverter.ToUInt32(b, 0) / 4294967296.0 * (CLng(Max) - Min + 1)))
        End Function
    End Class
End Namespace
