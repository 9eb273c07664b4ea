Namespace starter
Module modCRC8
    ''' <summary>
    ''' Folds one byte into a running 8-bit CRC, least significant bit first. &amp;H8C is XORed into
    ''' the shifted register whenever the outgoing bits of crc and s differ.
    ''' </summary>
    Public Function crc_8(ByVal crc As Byte, ByVal s As Byte) As Byte
        Dim direct As Byte
        Dim x As Integer

        ' x counts the bits from 0 to 7
        For x = 0 To 7
            direct = (crc Xor s) And 1
            crc = crc >> 1
            If direct <> 0 Then
                crc = crc Xor &H8C
            End If
            s = s >> 1
        Next

        crc_8 = crc

    End Function
End Module
End Namespace
