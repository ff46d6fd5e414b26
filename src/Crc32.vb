Option Strict On

''' <summary>
''' The standard CRC-32 (reflected, polynomial EDB88320). Callers start the register at
''' UInteger.MaxValue, fold their bytes in with Update, piece by piece, and read the CRC with Finish.
''' </summary>
Public Module Crc32
    Private ReadOnly Table As UInteger() = BuildTable()

    Private Function BuildTable() As UInteger()
        Dim result(255) As UInteger
        For n = 0 To 255
            Dim c = CUInt(n)
            For bit = 1 To 8
                c = If((c And 1UI) <> 0, &HEDB88320UI Xor (c >> 1), c >> 1)
            Next
            result(n) = c
        Next
        Return result
    End Function

    Public Function Update(crc As UInteger, buffer As Byte(), offset As Integer, count As Integer) As UInteger
        For i = offset To offset + count - 1
            crc = Table(CInt((crc Xor buffer(i)) And &HFFUI)) Xor (crc >> 8)
        Next
        Return crc
    End Function

    ''' <summary>Inverts every bit of the register.</summary>
    Public Function Finish(crc As UInteger) As UInteger
        Return Not crc
    End Function
End Module
