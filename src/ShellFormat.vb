Imports System.Runtime.InteropServices

''' <summary>
''' Wraps SHFormatDrive, which shows the standard Windows format dialog.
''' </summary>
Public Module ShellFormat
    Private Const SHFMT_ID_DEFAULT As UInteger = &HFFFFUI
    Private Const SHFMT_OPT_FULL As UInteger = 0UI

    Private Const SHFMT_ERROR As Long = -1L        ' (DWORD)-1
    Private Const SHFMT_CANCEL As Long = -2L       ' (DWORD)-2
    Private Const SHFMT_NOFORMAT As Long = -3L     ' (DWORD)-3

    ' SHFormatDrive returns a DWORD; reading it as a 32-bit Integer and widening
    ' it to Long sign-extends the error codes so they match the constants above.
    <DllImport("shell32.dll", SetLastError:=True)>
    Private Function SHFormatDrive(hwnd As IntPtr, drive As UInteger,
                                   fmtID As UInteger, options As UInteger) As Integer
    End Function

    Public Function ShowFormatDialog(ownerHandle As IntPtr, driveLetter As String) As Boolean
        ' Drive A is index 0. For example, "E:\" is trimmed to "E", giving 4. driveLetter must not
        ' be empty or consist only of the trimmed characters.
        Dim driveIndex As UInteger = CUInt(Asc(Char.ToUpperInvariant(driveLetter.TrimEnd("\"c, ":"c)(0))) - Asc("A"c))
        ' Widening the Integer to Long sign-extends it, so a DWORD of FFFFFFFF compares equal to
        ' -1.
        Dim result As Long = SHFormatDrive(ownerHandle, driveIndex, SHFMT_ID_DEFAULT, SHFMT_OPT_FULL)
        Return result <> SHFMT_ERROR AndAlso result <> SHFMT_CANCEL AndAlso result <> SHFMT_NOFORMAT
    End Function
End Module
