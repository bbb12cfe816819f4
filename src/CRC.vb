''' <summary>
''' Computes a bit-serial CRC, feeding each byte least significant bit first through a shift
''' register held in the seed. The register value is the result, so a returned CRC can seed the next
''' call and continue over a further buffer. The constructor fixes the width and trims the
''' polynomial, and example shows the same parameters that CodeFile uses.
''' </summary>
Public Class CRC
    Dim Table(255) As UInt64
    Dim ulPolynomial As UInt64
    Dim Order As Integer

    Public Function GenerateCRC(ByVal buff() As Byte, ByVal Seed As UInt32) As UInt32
        Dim word As Byte
        Dim pos As Integer
        Dim index As Integer

        ' A Nothing buffer leaves the function without a Return, so the caller gets 0.
        If buff Is Nothing Then Exit Function

        For pos = 0 To buff.Length() - 1
            word = buff(pos)

            For index = 0 To 7
                Dim bit As UInt32 = (word And &H1)
                ' The polynomial is applied when the incoming bit differs from register bit
                ' Order-1. For example, with Order 24, seed 0x555555 and first byte 1, bit 1
                ' differs from top bit 0, so the register becomes 0xAAAAAA Xor 0x65B = 0xAAACF1.
                If ((bit Xor (Seed >> (Order - 1))) And 1UL) = 1UL Then
                    Seed = (Seed << 1) Xor ulPolynomial
                    Seed = Seed And &HFFFFFF
                Else
                    Seed = Seed << 1
                    Seed = Seed And &HFFFFFF
                End If
                word = word >> 1
            Next index
        Next pos
        Return Seed
    End Function

    Public Sub New(ByVal CRCOrder As Integer, ByVal ulPoly As UInt64)
        Order = CRCOrder
        ' Keeps only the low Order bits of the polynomial, so 0x65B is unchanged at Order 24.
        ulPolynomial = ulPoly And (2 ^ Order) - 1
    End Sub

    Private Sub example()
        ' Example:     
        ' Order = 24 
        ' Polynomial = 0x65B
        ' Seed = 0x555555
        Dim Crc As New CRC(24, &H65B)

        Dim ulSeed As UInt32 = &H555555
        Dim Buff2(1) As Byte
        Buff2(0) = 1
        Buff2(1) = &H25

        Dim ulCrc As UInt32 = Crc.GenerateCRC(Buff2, ulSeed)

        ' This is just to check against Python algorithm
        Dim Buff3(36) As Byte
        For i As Integer = 0 To 36
            Buff3(i) = &HF0
        Next

        ' Seeding with ulCrc gives the CRC of Buff2 followed by Buff3.
        Dim ulCrc2 As UInt32 = Crc.GenerateCRC(Buff3, ulCrc)
    End Sub

End Class
