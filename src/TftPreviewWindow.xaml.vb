' Previews converted jobs one at a time on a canvas sized to cover both the panel and the placed
' image. Initialize stores the job list and the panel size, then calls LoadCurrent. LoadCurrent
' either shows a static image or starts a looping video decoded by Rgb565VideoReader, writes a
' centered start position into the position boxes, and calls UpdatePreviewLayout. Editing either
' position box reruns the layout for the current job. Prev and Next move the index and reload, and
' playback is stopped before each reload and when the window closes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Shapes
Imports System.Windows.Threading

''' <summary>
''' Popup preview of a converted image/video, sized to the configured panel so
''' overflow past the screen edges is visible. The image is drawn at the
''' library-convention position (positive X/Y, origin bottom-left), and
''' every part of the image that would fall outside panelWidth x panelHeight is shaded.
''' </summary>
Partial Public Class TftPreviewWindow
    ''' <summary>
    ''' LoadCurrent and UpdateNavButtons index _jobs with _index without checks, so Initialize must
    ''' supply a non-empty list and a start index inside it.
    ''' </summary>
    Private _jobs As List(Of ConversionJob)
    Private _index As Integer
    Private _panelWidth As Integer
    Private _panelHeight As Integer
    ''' <summary>
    ''' Set while LoadCurrent fills both position boxes, so PosText_Changed does not lay out with a
    ''' new X and a stale Y; LoadCurrent then lays out once itself.
    ''' </summary>
    Private _suppressPosTextChanged As Boolean

    ''' <summary>
    ''' _videoReader is set for every video job, even one with zero frames; _videoBitmap and
    ''' _videoTimer are set only when at least one whole frame exists.
    ''' </summary>
    Private _videoReader As Rgb565VideoReader
    Private _videoBitmap As WriteableBitmap
    Private _videoTimer As DispatcherTimer
    Private _videoFrameIndex As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Initialize(jobs As List(Of ConversionJob), startIndex As Integer,
                          panelWidth As Integer, panelHeight As Integer)
        _jobs = jobs
        _index = startIndex
        ' Clamped to 1 so a zero or negative panel size still yields a positive canvas and a
        ' drawable panel rectangle.
        _panelWidth = Math.Max(panelWidth, 1)
        _panelHeight = Math.Max(panelHeight, 1)
        LoadCurrent()
    End Sub

    Private Sub LoadCurrent()
        ' Stopping first halts the previous video's timer and drops its reader and bitmap before
        ' the next job replaces them.
        StopVideoPlayback()
        Dim job = _jobs(_index)

        lblTitle.Text = If(String.IsNullOrWhiteSpace(job.AliasText), job.FileNameOnly, job.AliasText)
        UpdateNavButtons()

        If Not IO.File.Exists(job.OutputPath) Then
            imgPreview.Source = Nothing
            overflowOverlay.Data = Nothing
            previewCanvas.Width = 0
            previewCanvas.Height = 0
            lblNotConverted.Visibility = Visibility.Visible
            lblInfo.Text = String.Empty
            Return
        End If
        lblNotConverted.Visibility = Visibility.Collapsed

        Dim width As Integer
        job.TryGetWidth(width)
        Dim height As Integer
        job.TryGetHeight(height)
        ' Any non-positive size is forced to 1 so the reader's frame size and the canvas stay
        ' positive.
        If width <= 0 Then width = 1
        If height <= 0 Then height = 1

        If job.Kind = MediaKind.Video Then
            StartVideoPlayback(job.OutputPath, width, height)
        Else
            LoadStaticImage(job.OutputPath, width, height)
        End If

        _suppressPosTextChanged = True
        ' Centers the image on the panel, e.g. panel 320 and image 241 gives 39.5, which
        ' Math.Round takes to the even 40; an image wider than the panel gets a negative position.
        txtPosX.Text = CInt(Math.Round((_panelWidth - width) / 2.0)).ToString()
        txtPosY.Text = CInt(Math.Round((_panelHeight - height) / 2.0)).ToString()
        _suppressPosTextChanged = False

        UpdatePreviewLayout(width, height)
        ' A video with no whole frame keeps the warning that StartVideoPlayback showed.
        If _videoReader IsNot Nothing AndAlso _videoReader.FrameCount = 0 Then Return
        lblInfo.Text = $"{width} x {height} px on a {_panelWidth} x {_panelHeight} panel"
    End Sub

    Private Sub LoadStaticImage(path As String, width As Integer, height As Integer)
        Dim bmp As New BitmapImage()
        bmp.BeginInit()
        ' OnLoad decodes the whole file during EndInit, so the preview no longer depends on the
        ' file, and Freeze makes the bitmap read-only.
        bmp.CacheOption = BitmapCacheOption.OnLoad
        bmp.UriSource = New Uri(path, UriKind.Absolute)
        bmp.EndInit()
        bmp.Freeze()
        imgPreview.Source = bmp
        imgPreview.Width = width
        imgPreview.Height = height
    End Sub

    Private Sub StartVideoPlayback(path As String, width As Integer, height As Integer)
        _videoReader = New Rgb565VideoReader(path, width, height)
        ' Zero frames means the file is shorter than one width x height x 2 frame; _videoReader
        ' stays set so LoadCurrent keeps this message, and RenderVideoFrame does nothing without a
        ' bitmap.
        If _videoReader.FrameCount = 0 Then
            imgPreview.Source = Nothing
            lblInfo.Text = "This .rgb file is empty or doesn't match the row's Width/Height."
            Return
        End If

        ' Bgra32 matches the byte order DecodeFrameBgra32 produces, 4 bytes per pixel.
        _videoBitmap = New WriteableBitmap(width, height, 96, 96, PixelFormats.Bgra32, Nothing)
        imgPreview.Source = _videoBitmap
        imgPreview.Width = width
        imgPreview.Height = height

        _videoFrameIndex = 0
        ' The first frame is drawn now so the image is not blank until the first tick.
        RenderVideoFrame()

        _videoTimer = New DispatcherTimer(DispatcherPriority.Render)
        ' One frame every 0.04 s, i.e. at most 25 frames per second.
        _videoTimer.Interval = TimeSpan.FromSeconds(0.04)
        AddHandler _videoTimer.Tick, AddressOf VideoTimer_Tick
        _videoTimer.Start()
    End Sub

    Private Sub VideoTimer_Tick(sender As Object, e As EventArgs)
        If _videoReader Is Nothing OrElse _videoReader.FrameCount = 0 Then Return
        ' Playback loops: with 3 frames the index runs 0, 1, 2, 0.
        _videoFrameIndex = (_videoFrameIndex + 1) Mod _videoReader.FrameCount
        RenderVideoFrame()
    End Sub

    Private Sub RenderVideoFrame()
        If _videoReader Is Nothing OrElse _videoBitmap Is Nothing Then Return
        Dim frameBytes = _videoReader.DecodeFrameBgra32(_videoFrameIndex)
        Dim rect = New Int32Rect(0, 0, _videoReader.FrameWidth, _videoReader.FrameHeight)
        ' The stride is width x 4 because each decoded row is packed with no padding.
        _videoBitmap.WritePixels(rect, frameBytes, _videoReader.FrameWidth * 4, 0)
    End Sub

    Private Sub StopVideoPlayback()
        If _videoTimer IsNot Nothing Then
            _videoTimer.Stop()
            RemoveHandler _videoTimer.Tick, AddressOf VideoTimer_Tick
            _videoTimer = Nothing
        End If
        _videoReader = Nothing
        _videoBitmap = Nothing
    End Sub

    Private Sub UpdatePreviewLayout(imageWidth As Integer, imageHeight As Integer)
        ' A box that does not parse as a number counts as position 0.
        Dim posX = ParseOrDefault(txtPosX.Text, 0)
        Dim posY = ParseOrDefault(txtPosY.Text, 0)

        ' Everything outside the panel at the library geometry gets shaded.
        ' Expand the canvas to the union of the panel and the image rect,
        ' translated so any negative image coordinates fit inside the canvas;
        ' the panel outline then sits at the library origin (bottom-left)
        ' automatically, and negative coordinates spill into the shaded band.
        Dim minEdgeX = Math.Min(0.0, posX)
        ' Example: panel 320x240 and image 400x300 at (-40, -30) give mins (-40, -30), maxes (360,
        ' 270) and a 400x300 canvas.
        Dim minEdgeY = Math.Min(0.0, posY)
        Dim maxEdgeX = Math.Max(CDbl(_panelWidth), posX + imageWidth)
        Dim maxEdgeY = Math.Max(CDbl(_panelHeight), posY + imageHeight)
        Dim canvasW = maxEdgeX - minEdgeX
        Dim canvasH = maxEdgeY - minEdgeY

        previewCanvas.Width = canvasW
        previewCanvas.Height = canvasH
        Dim imageRect = LibraryRectToCanvas(posX, posY, imageWidth, imageHeight,
                                            minEdgeX, minEdgeY, canvasH)
        Canvas.SetLeft(imgPreview, imageRect.X)
        Canvas.SetTop(imgPreview, imageRect.Y)

        Dim panelRect = LibraryRectToCanvas(0, 0, _panelWidth, _panelHeight,
                                            minEdgeX, minEdgeY, canvasH)
        Canvas.SetLeft(overflowOverlay, 0)
        Canvas.SetTop(overflowOverlay, 0)
        Dim imageGeom = New RectangleGeometry(imageRect)
        Dim panelGeom = New RectangleGeometry(panelRect)
        ' Exclude keeps the parts of the image rectangle the panel does not cover, so only the
        ' overflow is shaded.
        overflowOverlay.Data = New CombinedGeometry(GeometryCombineMode.Exclude, imageGeom, panelGeom)
    End Sub

    Private Shared Function LibraryRectToCanvas(bottomLeftX As Double, bottomLeftY As Double,
                                                width As Double, height As Double,
                                                unionMinX As Double, unionMinY As Double,
                                                containerHeight As Double) As Rect
        Dim canvasX = bottomLeftX - unionMinX
        ' Flips the bottom-up Y into canvas top-down Y; in the example above the image lands at
        ' canvas Y 0 and the panel at canvas (40, 30).
        Dim canvasY = containerHeight - (bottomLeftY + height - unionMinY)
        Return New Rect(canvasX, canvasY, width, height)
    End Function

    Private Shared Function ParseOrDefault(text As String, fallback As Double) As Double
        Dim value As Double
        ' Double.TryParse uses the current culture, so the accepted decimal separator follows the
        ' system setting.
        If Double.TryParse(text, value) Then Return value
        Return fallback
    End Function

    Private Sub PosText_Changed(sender As Object, e As TextChangedEventArgs)
        ' Ignores programmatic edits made by LoadCurrent and any edit before Initialize has
        ' supplied jobs.
        If _suppressPosTextChanged OrElse _jobs Is Nothing Then Return
        Dim job = _jobs(_index)
        ' A missing output file leaves the canvas LoadCurrent cleared untouched.
        If Not IO.File.Exists(job.OutputPath) Then Return
        Dim width As Integer
        job.TryGetWidth(width)
        Dim height As Integer
        job.TryGetHeight(height)
        If width <= 0 Then width = 1
        If height <= 0 Then height = 1
        UpdatePreviewLayout(width, height)
    End Sub

    Private Sub UpdateNavButtons()
        btnPrev.IsEnabled = _index > 0
        btnNext.IsEnabled = _index < _jobs.Count - 1
    End Sub

    Private Sub btnPrev_Click(sender As Object, e As RoutedEventArgs)
        If _index > 0 Then
            _index -= 1
            LoadCurrent()
        End If
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs)
        If _index < _jobs.Count - 1 Then
            _index += 1
            LoadCurrent()
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        ' Stops the timer so it cannot keep ticking and writing frames after the window has
        ' closed.
        StopVideoPlayback()
        MyBase.OnClosed(e)
    End Sub
End Class
