Option Strict On

''' <summary>
'''   Composes the two pieces of text the firmware source needs for each card
'''   entry: the $define line with its trailing comment, and the call statement.
''' </summary>
Public Module PositronDefineFormatter
    ''' <summary>Pads a value to a fixed width; wider values are left untouched.</summary>
    Private Function PadRight(value As String, width As Integer) As String
        ' Longer values are not trimmed, so a long alias pushes the value and comment to the
        ' right.
        Return If(value.Length < width, value.PadRight(width), value)
    End Function

    ''' <summary>
    '''   "$define bmp001                     48530'1,11,222,48530,48911,file.bmp"
    '''   The value is the START sector; the single-quoted tail is a comment.
    ''' </summary>
    Public Function FormatPictureLine(aliasName As String,
                                      startSector As Long,
                                      endSectorInclusive As Long,
                                      width As Integer,
                                      height As Integer,
                                      fileSequence As Integer,
                                      fileName As String) As String
        ' The alias pads to column 32, then a space and the value. The whole define pads to 64, so
        ' for short aliases the quote comment starts at column 65.
        Dim defineText = PadRight(PadRight("$define " & aliasName, 32) & " " & startSector.ToString(), 64)
        Return $"{defineText}'{fileSequence},{width},{height},{startSector},{endSectorInclusive},{fileName}"
    End Function

    ''' <summary>
    '''   Video writes the 4-number window "width,height,start,end" as the $define's value.
    ''' </summary>
    Public Function FormatVideoLine(aliasName As String,
                                    startSector As Long,
                                    endSectorInclusive As Long,
                                    width As Integer,
                                    height As Integer,
                                    fileSequence As Integer,
                                    fileName As String) As String
        ' Video puts both dimensions and the sector range in the value, while the comment tail
        ' keeps the picture order.
        Dim windowText = $"{width},{height},{startSector},{endSectorInclusive}"
        Dim defineText = PadRight(PadRight("$define " & aliasName, 32) & " " & windowText, 64)
        Return $"{defineText}'{fileSequence},{width},{height},{startSector},{endSectorInclusive},{fileName}"
    End Function

    ''' <summary>The call statement text for a picture.</summary>
    Public Function FormatPictureCall(aliasName As String) As String
        ' wX_Pos, wY_Pos and wFrameDelayUs are written as literal names for the firmware source to
        ' supply.
        Return $"TftBmpFromSdRaw(wX_Pos,wY_Pos,{aliasName})"
    End Function

    Public Function FormatVideoCall(aliasName As String) As String
        Return $"TftRgbFromSdRaw(wX_Pos,wY_Pos,{aliasName},wFrameDelayUs)"
    End Function
End Module
