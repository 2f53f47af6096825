''' <summary>
''' Computes a 32-bit checksum of a byte array with a right-shifting, table-driven CRC. The shared
''' constructor fills a 256-entry lookup table once, and ComputeChecksum then folds in each input
''' byte with one table lookup.
''' </summary>
Public Class Crc32
    Shared table As UInt32()

    Shared Sub New()
        Dim poly As UInt32 = &HEDB88320UI
        table = New UInt32(255) {}
        Dim temp As UInt32 = 0
        For i As UInt32 = 0 To table.Length - 1
            temp = i
            For j As Integer = 8 To 1 Step -1
                If (temp And 1) = 1 Then
                    temp = (temp >> 1) Xor poly
                Else
                    temp >>= 1
                End If
            Next
            table(i) = temp
        Next
    End Sub

    Public Shared Function ComputeChecksum(bytes As Byte()) As UInt32
        Dim crc As UInt32 = UInt32.MaxValue
        For i As Integer = 0 To bytes.Length - 1
            Dim index As Byte = CByte((crc And &HFF) Xor bytes(i))
            crc = (crc >> 8) Xor table(index)
        Next
        ' Because the register starts at all ones and is inverted at the end, an empty array
        ' returns 0.
        Return Not crc
    End Function
End Class
