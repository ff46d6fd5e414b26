' Shows a titled block of hex text in a WPF window, with buttons to copy that text to the
' clipboard or close the window.
Imports System.Windows

Public Class HexPreviewWindow
    Private _content As String = String.Empty

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub LoadContent(title As String, hexText As String)
        lblTitle.Text = title
        _content = hexText
        txtHex.Text = hexText
    End Sub

    Private Sub btnCopy_Click(sender As Object, e As RoutedEventArgs)
        ' Copies the text last passed to LoadContent, not what the text box shows, and does
        ' nothing if no text or empty text was loaded.
        If Not String.IsNullOrEmpty(_content) Then Clipboard.SetText(_content)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub
End Class
