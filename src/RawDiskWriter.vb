' Opens a Windows volume by drive letter as a raw device and reads or writes byte ranges on it
' through kernel32 calls. Open must succeed before any other member is used; it records whether
' the dismount succeeded so that Dispose knows whether to unlock. Each read and write first seeks
' to an absolute byte offset, so no call depends on the position left by an earlier one. Failures
' are reported as Nothing or as an (Ok, ErrorText) tuple that carries the Win32 error code.
Option Strict On

Imports System.Runtime.InteropServices

''' <summary>
'''   Reads and writes sectors straight on a removable volume. The handle is opened
'''   FILE_FLAG_WRITE_THROUGH, and the volume is locked and dismounted on open.
''' </summary>
Public Class RawDiskWriter
    Implements IDisposable

    Private Const GENERIC_READ As UInteger = &H80000000UI
    Private Const GENERIC_WRITE As UInteger = &H40000000UI
    Private Const FILE_SHARE_READ As UInteger = 1
    Private Const FILE_SHARE_WRITE As UInteger = 2
    Private Const OPEN_EXISTING As UInteger = 3
    Private Const FILE_FLAG_WRITE_THROUGH As Integer = &H80000000
    Private Const FILE_BEGIN As UInteger = 0
    ''' <summary>
    ''' CreateFile returns a handle of -1 on failure; IsOpen compares against this value.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Long = -1
    Private Const IOCTL_DISK_GET_LENGTH_INFO As UInteger = &H7405C
    Private Const FSCTL_LOCK_VOLUME As UInteger = &H90018
    Private Const FSCTL_UNLOCK_VOLUME As UInteger = &H9001C
    Private Const FSCTL_DISMOUNT_VOLUME As UInteger = &H90020

    ''' <summary>
    ''' Matches the single 64-bit length that IOCTL_DISK_GET_LENGTH_INFO fills in.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure GET_LENGTH_INFORMATION
        Public Length As Long
    End Structure

    ''' <summary>
    ''' CharSet.Auto selects the wide-character CreateFile on current Windows, so the \\.\ path is
    ''' passed as Unicode.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function CreateFile(lpFileName As String, dwDesiredAccess As UInteger,
                                       dwShareMode As UInteger, lpSecurityAttributes As IntPtr,
                                       dwCreationDisposition As UInteger, dwFlagsAndAttributes As Integer,
                                       hTemplateFile As IntPtr) As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function ReadFile(hFile As IntPtr, lpBuffer As Byte(),
                                     nNumberOfBytesToRead As Integer,
                                     ByRef lpNumberOfBytesRead As Integer,
                                     lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function WriteFile(hFile As IntPtr, lpBuffer As Byte(),
                                      nNumberOfBytesToWrite As Integer,
                                      ByRef lpNumberOfBytesWritten As Integer,
                                      lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The 64-bit distance lets seeks reach offsets past 4 GB.
    ''' </summary>
    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function SetFilePointerEx(hFile As IntPtr, liDistanceToMove As Long,
                                             ByRef lpNewFilePointer As Long,
                                             dwMoveMethod As UInteger) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function FlushFileBuffers(hFile As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function CloseHandle(hObject As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Private Shared Function DeviceIoControl(hDevice As IntPtr, dwIoControlCode As UInteger,
                                            lpInBuffer As IntPtr, nInBufferSize As UInteger,
                                            lpOutBuffer As IntPtr, nOutBufferSize As UInteger,
                                            ByRef lpBytesReturned As UInteger,
                                            lpOverlapped As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Starts invalid, so IsOpen is False and Dispose does nothing before a successful Open.
    ''' </summary>
    Private _handle As IntPtr = New IntPtr(INVALID_HANDLE_VALUE)
    Private _volumeLocked As Boolean

    Public Function Open(driveLetter As String) As (Ok As Boolean, ErrorText As String)
        ' "E", "E:" and "E:\" all become the volume device path \\.\E:.
        Dim path = "\\.\" & driveLetter.TrimEnd("\"c, ":"c) & ":"
        ' Read and write sharing lets the open succeed while other handles to the volume are still
        ' open.
        _handle = CreateFile(path, GENERIC_READ Or GENERIC_WRITE,
                             FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero,
                             OPEN_EXISTING, FILE_FLAG_WRITE_THROUGH, IntPtr.Zero)
        If Not IsOpen Then
            Return (False, $"Could not open {path} (Win32 error {Marshal.GetLastWin32Error()}). " &
                           "Confirm the drive letter and that the app is running as Administrator.")
        End If

        ' Lock and dismount the volume; the unlock in Dispose depends on the dismount result.
        Dim ignored As UInteger
        DeviceIoControl(_handle, FSCTL_LOCK_VOLUME, IntPtr.Zero, 0, IntPtr.Zero, 0, ignored, IntPtr.Zero)
        _volumeLocked = DeviceIoControl(_handle, FSCTL_DISMOUNT_VOLUME,
                                        IntPtr.Zero, 0, IntPtr.Zero, 0, ignored, IntPtr.Zero)
        ' Open reports success once the handle is valid, whatever the lock and dismount calls
        ' returned.
        Return (True, String.Empty)
    End Function

    ''' <summary>
    ''' Asks the device for its total length through an unmanaged buffer sized to
    ''' GET_LENGTH_INFORMATION; returns 0 when the control call fails.
    ''' </summary>
    Public Function GetSizeBytes() As Long
        Dim byteCount As UInteger
        Dim size = Marshal.SizeOf(GetType(GET_LENGTH_INFORMATION))
        Dim mem = Marshal.AllocHGlobal(size)
        Try
            If DeviceIoControl(_handle, IOCTL_DISK_GET_LENGTH_INFO, IntPtr.Zero, 0,
                               mem, CUInt(size), byteCount, IntPtr.Zero) Then
                Return Marshal.PtrToStructure(Of GET_LENGTH_INFORMATION)(mem).Length
            End If
            Return 0
        Finally
            ' The Finally block frees the buffer on both paths, including the Return inside Try.
            Marshal.FreeHGlobal(mem)
        End Try
    End Function

    ''' <summary>Writes length bytes starting at startByte. Both must be 512-aligned.</summary>
    Public Function WriteSectors(startByte As Long, data As Byte(), length As Integer) As (Ok As Boolean, ErrorText As String)
        ' Checked before seeking, so a misaligned request never reaches the device: start 1024
        ' with length 2048 passes, and start 1000 is refused.
        If startByte Mod 512 <> 0 OrElse length Mod 512 <> 0 Then
            Return (False, "Raw writes must be 512-byte aligned.")
        End If

        Dim newPosition As Long
        If Not SetFilePointerEx(_handle, startByte, newPosition, FILE_BEGIN) Then
            Return (False, $"Seek failed (Win32 error {Marshal.GetLastWin32Error()}).")
        End If

        Dim written As Integer
        ' A short write, where written is less than length, also counts as failure; data must hold
        ' at least length bytes.
        If Not WriteFile(_handle, data, length, written, IntPtr.Zero) OrElse written <> length Then
            Return (False, $"Write failed (Win32 error {Marshal.GetLastWin32Error()}).")
        End If
        Return (True, String.Empty)
    End Function

    ''' <summary>Reads length bytes starting at startByte into a freshly allocated buffer.</summary>
    Public Function ReadSectors(startByte As Long, length As Integer) As Byte()
        Dim newPosition As Long
        If Not SetFilePointerEx(_handle, startByte, newPosition, FILE_BEGIN) Then
            Return Nothing
        End If
        Dim buffer(length - 1) As Byte
        Dim readCount As Integer
        If Not ReadFile(_handle, buffer, length, readCount, IntPtr.Zero) Then
            Return Nothing
        End If
        Return buffer
    End Function

    Public ReadOnly Property IsOpen As Boolean
        Get
            ' Compares against the same -1 value that the field starts with and that Dispose
            ' restores.
            Return _handle <> New IntPtr(INVALID_HANDLE_VALUE)
        End Get
    End Property

    ''' <summary>
    ''' A second call finds the handle already invalid and only suppresses finalization again.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If IsOpen Then
            ' Best-effort unlock before closing the handle.
            If _volumeLocked Then
                Dim ignored As UInteger
                ' Unlocks only when the dismount succeeded, and its result is not checked before
                ' the handle is closed.
                DeviceIoControl(_handle, FSCTL_UNLOCK_VOLUME, IntPtr.Zero, 0, IntPtr.Zero, 0, ignored, IntPtr.Zero)
            End If
            CloseHandle(_handle)
            ' Resetting the handle makes IsOpen False, so later Dispose calls skip the unlock and
            ' close.
            _handle = New IntPtr(INVALID_HANDLE_VALUE)
        End If
        GC.SuppressFinalize(Me)
    End Sub
End Class
