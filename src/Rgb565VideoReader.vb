Imports System.IO

''' <summary>
''' Decodes .rgb video files (raw concatenated RGB565 frames). Each pixel word
''' is stored high byte first: bits 15-11 = red, bits 10-5 = green, bits 4-0 = blue.
''' </summary>
Public Class Rgb565VideoReader
    Private ReadOnly _bytes As Byte()
    Private ReadOnly _frameSize As Integer

    Public ReadOnly Property FrameWidth As Integer
    Public ReadOnly Property FrameHeight As Integer
    Public ReadOnly Property FrameCount As Integer

    Public Sub New(path As String, width As Integer, height As Integer)
        FrameWidth = width
        FrameHeight = height
        _frameSize = width * height * 2
        _bytes = File.ReadAllBytes(path)
        ' Integer division drops a trailing partial frame. A zero frame size gives zero frames
        ' rather than a division by zero.
        FrameCount = If(_frameSize > 0, _bytes.Length \ _frameSize, 0)
    End Sub

    ''' <summary>Returns frame frameIndex (0-based) as BGRA32 rows ready for a WriteableBitmap.</summary>
    Public Function DecodeFrameBgra32(frameIndex As Integer) As Byte()
        Dim bgra(FrameWidth * FrameHeight * 4 - 1) As Byte
        ' The caller keeps frameIndex between 0 and FrameCount - 1. Nothing here checks the range
        ' against _bytes.
        Dim src = frameIndex * _frameSize

        For y As Integer = 0 To FrameHeight - 1
            ' the converter wrote each output row bottom-up; flip so it displays upright
            Dim dy = FrameHeight - 1 - y
            ' Source rows are read top to bottom, but each one is written to the mirrored row dy.
            For x As Integer = 0 To FrameWidth - 1
                Dim i = (y * FrameWidth + x) * 2
                ' High byte first. For example, bytes F8 00 make the word F800, which is full red
                ' with no green or blue.
                Dim pixel = CInt(_bytes(src + i)) << 8 Or CInt(_bytes(src + i + 1))

                Dim r5 = CUInt((pixel >> 11) And &H1F)
                Dim g6 = CUInt((pixel >> 5) And &H3F)
                Dim b5 = CUInt(pixel And &H1F)

                ' The top bits are copied into the empty low bits so full scale reaches 255. For
                ' example, red 31 gives (31 << 3) Or (31 >> 2) = 248 Or 7 = 255.
                Dim r8 = CByte((r5 << 3) Or (r5 >> 2))
                Dim g8 = CByte((g6 << 2) Or (g6 >> 4))
                Dim b8 = CByte((b5 << 3) Or (b5 >> 2))

                Dim o = (dy * FrameWidth + x) * 4
                bgra(o) = b8
                bgra(o + 1) = g8
                bgra(o + 2) = r8
                bgra(o + 3) = 255
            Next
        Next

        Return bgra
    End Function
End Class
