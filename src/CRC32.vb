''' <summary>
''' CRC-32 of DFU file suffixes: reflected polynomial &amp;HEDB88320, register starting at
''' &amp;HFFFFFFFF, no final inversion. Over a file that ends with the CRC of all the bytes before
''' it, stored low byte first, GetCrc32 returns 0.
''' </summary>
Public Class CRC32

    ''' <summary>
    ''' Reads the stream from its current position to the end.
    ''' </summary>
    Public Function GetCrc32(ByVal stream As IO.Stream) As Integer
        Dim crc As UInt32 = &HFFFFFFFFUI
        Dim value As Integer = stream.ReadByte()

        Do While value >= 0
            crc = crc Xor CUInt(value)
            For bit As Integer = 1 To 8
                crc = (crc >> 1) Xor If((crc And 1UI) = 1UI, &HEDB88320UI, 0UI)
            Next
            value = stream.ReadByte()
        Loop

        Return BitConverter.ToInt32(BitConverter.GetBytes(crc), 0)
    End Function

End Class
