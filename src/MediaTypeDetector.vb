''' <summary>
''' Tells pictures from videos by the file's extension, ignoring case. The lists are those of
''' BrowseInput_Click's file filter.
''' </summary>
Public Module MediaTypeDetector
    Private ReadOnly PictureExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".webp", ".tif", ".tiff"}
    Private ReadOnly VideoExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        ".mp4", ".mov", ".avi", ".mkv", ".webm", ".wmv", ".flv", ".mpg", ".mpeg"}

    ''' <summary>Anything else, or no path at all, is Unknown.</summary>
    Public Function Detect(path As String) As MediaKind
        Dim extension = IO.Path.GetExtension(If(path, String.Empty))
        If PictureExtensions.Contains(extension) Then Return MediaKind.Picture
        If VideoExtensions.Contains(extension) Then Return MediaKind.Video
        Return MediaKind.Unknown
    End Function
End Module
