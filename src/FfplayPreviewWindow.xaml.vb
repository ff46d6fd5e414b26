Imports System.Windows

''' <summary>
''' Plays a file downloaded from the card in ffplay.exe, which opens its own video window. This
''' window tells what ffplay plays, and closing it ends ffplay.
''' </summary>
Partial Public Class FfplayPreviewWindow
    Private _ffplay As Process

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub LoadAndPlay(path As String, isRawVideo As Boolean, width As Integer, height As Integer)
        ' Raw video carries no header, so ffplay is told its format and size. The converter writes
        ' the rows bottom-up, so vflip turns them upright; -loop 0 plays the clip forever.
        Dim rawInput = If(isRawVideo,
                          $"-f rawvideo -pixel_format rgb565be -video_size {width}x{height} -vf vflip -loop 0 ",
                          String.Empty)
        Dim fileName = IO.Path.GetFileName(path)
        _ffplay = Process.Start(New ProcessStartInfo(AppPaths.FfplayPath,
                                                     $"{rawInput}-window_title ""{fileName}"" ""{path}""") With {
                                    .UseShellExecute = False, .CreateNoWindow = True})
        lblPlaying.Text = If(isRawVideo,
                             $"Playing {fileName} ({width} x {height}, looping) in ffplay.",
                             $"Showing {fileName} in ffplay.")
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' An ffplay that the user already closed is left alone.
        If _ffplay IsNot Nothing AndAlso Not _ffplay.HasExited Then _ffplay.Kill()
        _ffplay?.Dispose()
        MyBase.OnClosed(e)
    End Sub
End Class
