Option Strict On

''' <summary>
'''   Produces the FLASH16 array text for one RGB565 BMP, 36 values per line
'''   with an underscore line continuation.
''' </summary>
Public Module Rgb565HexExporter
    Private Const PixelOffsetOffset As Integer = 10
    Private Const WidthOffset As Integer = 18
    Private Const HeightOffset As Integer = 22

    Public Function ExportBmpToFlash16(bmpPath As String, aliasName As String, outputTxtPath As String) As String
        Dim fileBytes = System.IO.File.ReadAllBytes(bmpPath)
        ' BMP header fields are little-endian: pixel data offset at byte 10, width at 18, height
        ' at 22.
        Dim pixelOffset As Integer = BitConverter.ToInt32(fileBytes, PixelOffsetOffset)
        Dim width As Integer = BitConverter.ToInt32(fileBytes, WidthOffset)
        Dim height As Integer = BitConverter.ToInt32(fileBytes, HeightOffset)
        ' A negative height marks a top-down file. Its rows are read from the last, so the bottom
        ' row comes first as in a bottom-up file.
        Dim topDown = height < 0
        height = Math.Abs(height)
        ' Each row is padded to a multiple of 4 bytes, so a row 3 pixels wide takes 8.
        Dim rowStride As Integer = ((width * 2 + 3) \ 4) * 4
        Dim pixelCount As Integer = width * height

        Dim builder As New System.Text.StringBuilder(pixelCount * 8)
        Dim valuesOnLine = 0
        For i = 0 To pixelCount - 1
            ' Pixels are 2-byte values, read row by row and skipping each row's padding.
            Dim row = If(topDown, height - 1 - i \ width, i \ width)
            Dim byteIndex As Integer = pixelOffset + row * rowStride + (i Mod width) * 2
            ' Stops early when the file holds fewer than width × height pixels.
            If byteIndex + 1 >= fileBytes.Length Then
                Exit For
            End If
            Dim pixel16 = BitConverter.ToUInt16(fileBytes, byteIndex)
            builder.Append("0x").Append(pixel16.ToString("X4"))
            If i < pixelCount - 1 Then
                builder.Append(","c)
            End If

            valuesOnLine += 1
            ' Every 36 values end with "_" and a line break, except after the last value.
            If valuesOnLine = 36 AndAlso i < pixelCount - 1 Then
                builder.AppendLine("_")
                valuesOnLine = 0
            End If
        Next

        ' Width and height lead the array values.
        Dim arrayText As String = $"Dim {aliasName} As Flash16 = {width},{height},{builder}"
        System.IO.File.WriteAllText(outputTxtPath, arrayText, System.Text.Encoding.ASCII)
        Return arrayText
    End Function
End Module
