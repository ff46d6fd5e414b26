Imports System.Drawing
Imports System.Globalization
Imports System.IO
Imports Xunit

''' <summary>The grid's rows and what Convert Only, Image to HEX and TFT Preview make of them.</summary>
Public Class ConversionTests
    ''' <summary>
    ''' Points the service at the tools folder that holds ffmpeg and ffprobe for these tests.
    ''' </summary>
    Private ReadOnly _ffmpeg As New FfmpegService(TestFiles.ToolsFolder)
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own uniquely named temp
    ''' folder for its inputs.
    ''' </summary>
    Private ReadOnly _inputs As String = Directory.CreateTempSubdirectory("pmf-inputs").FullName

    ''' <summary>What ConvertJobToFinalOutputAsync does: the old output goes, then ffmpeg runs.</summary>
    Private Async Function ConvertAsync(job As ConversionJob, Optional backgroundColorHex As String = "#000000") As Task(Of String)
        ' Deleting first means a stale output from an earlier run can't pass the asserts that
        ' follow.
        If File.Exists(job.OutputPath) Then File.Delete(job.OutputPath)
        Dim result = Await _ffmpeg.RunAsync(_ffmpeg.BuildArguments(job, backgroundColorHex, 0), 0, Nothing)
        ' ffmpeg's error text becomes the failure message.
        Assert.True(result.Success, result.ErrorOutput)
        Return job.OutputPath
    End Function

    Private Function PatternRow(name As String, width As Integer, height As Integer) As ConversionJob
        Dim pattern = Path.Combine(AppPaths.TestPatternsFolder, name & ".bmp")
        ' Each row's input is a 64 x 48 colour-bar picture, whatever size the row asks for.
        TestPatternGenerator.GenerateColorBars(pattern, 64, 48)
        ' NativeWidth and NativeHeight stay 0, so the aspect lock is inactive and both sizes are
        ' kept as given.
        Return New ConversionJob() With {.InputPath = pattern, .WidthText = width.ToString(), .HeightText = height.ToString()}
    End Function

    <Fact>
    Public Sub Start_FindsFfmpegAndFfprobeOnlyInTheToolsFolder()
        Dim withTools As New FfmpegService(TestFiles.ToolsFolder)
        Assert.True(withTools.FfmpegExists AndAlso withTools.FfprobeExists)
        ' By default the program looks beside itself, where nothing was placed here: the start warns.
        Dim besideProgram As New FfmpegService()
        Assert.False(besideProgram.FfmpegExists OrElse besideProgram.FfprobeExists)
    End Sub

    <Fact>
    Public Async Function PickInput_ProbesTheNativeSize() As Task
        ' The row asks for 32 x 24, but the probe reports the picture's own 64 x 48.
        Dim job = PatternRow("Probe", 32, 24)
        Assert.Equal("Probe.bmp", job.FileNameOnly)
        Assert.Equal((64, 48), Await _ffmpeg.GetDimensionsAsync(job.InputPath))
        ' A file ffprobe can't read gives no size, so the row falls back to the default size.
        Dim text = Path.Combine(_inputs, "notes.txt")
        File.WriteAllText(text, "not a picture")
        ' All three probes answer 0 rather than failing.
        Assert.Equal((0, 0), Await _ffmpeg.GetDimensionsAsync(text))
        Assert.Equal(0.0, Await _ffmpeg.GetDurationSecondsAsync(text))
        Assert.Equal(0.0, Await _ffmpeg.GetFrameRateAsync(text))
    End Function

    <Fact>
    Public Sub AddFolder_TakesPicturesAndVideosByExtension()
        Assert.Equal(MediaKind.Picture, MediaTypeDetector.Detect("C:\cards\Logo.PNG"))
        Assert.Equal(MediaKind.Picture, MediaTypeDetector.Detect("scan.tiff"))
        Assert.Equal(MediaKind.Video, MediaTypeDetector.Detect("intro.MpeG"))
        Assert.Equal(MediaKind.Unknown, MediaTypeDetector.Detect("notes.txt"))
        ' No dot, so no extension.
        Assert.Equal(MediaKind.Unknown, MediaTypeDetector.Detect("png"))
        ' Nothing is read as an empty path.
        Assert.Equal(MediaKind.Unknown, MediaTypeDetector.Detect(Nothing))
    End Sub

    <Fact>
    Public Sub Rows_AnEmptyRowIsOnlyOneWithNothingInIt()
        Dim job As New ConversionJob()
        Assert.True(job.IsEmptyRow)
        ' A size alone keeps the row, so ValidateRows asks for its input file.
        job.WidthText = "320"
        Assert.False(job.IsEmptyRow)
        Dim width As Integer
        Assert.True(job.TryGetWidth(width))
        Assert.Equal(320, width)
        Dim height As Integer
        ' 0 and -4 parse but are not above 0; the others don't parse at all.
        For Each refused In {"0", "-4", "abc", "", Nothing}
            job.HeightText = refused
            Assert.False(job.TryGetHeight(height))
        Next
    End Sub

    <Fact>
    Public Sub LockAspectRatio_KeepsTheNativeShapeBothWays()
        ' With both native sides above 0 and the lock on by default, each size follows the other.
        Dim job As New ConversionJob() With {.NativeWidth = 1920, .NativeHeight = 1080}
        Dim announced As New List(Of String)
        AddHandler job.PropertyChanged, Sub(sender, e) announced.Add(e.PropertyName)
        job.WidthText = "160"
        ' 160 x 1080 / 1920 = 90.
        Assert.Equal("90", job.HeightText)
        Assert.Contains("HeightText", announced)
        job.HeightText = "240"
        ' 240 x 1920 / 1080 = 426.67, rounded to 427.
        Assert.Equal("427", job.WidthText)
        ' Text that is no size leaves the other side alone.
        job.WidthText = "wide"
        ' wide does not parse, so the height stays 240.
        Assert.Equal("240", job.HeightText)
        job.LockAspectRatio = False
        job.WidthText = "100"
        ' Unlocked, a valid width no longer touches the height.
        Assert.Equal("240", job.HeightText)
    End Sub

    <Fact>
    Public Sub OutputPath_IsInConvertedAndNeverTheInput()
        Dim job As New ConversionJob() With {.InputPath = Path.Combine(_inputs, "photo.png")}
        ' The output extension is added, not swapped: .bmp for a picture.
        Assert.Equal(Path.Combine(AppPaths.ConvertedFolder, "photo.png.bmp"), job.OutputPath)
        job.InputPath = Path.Combine(_inputs, "clip.mp4")
        ' .rgb for a video.
        Assert.Equal(Path.Combine(AppPaths.ConvertedFolder, "clip.mp4.rgb"), job.OutputPath)
        ' A converted picture picked again as input gets an output of its own.
        job.InputPath = Path.Combine(AppPaths.ConvertedFolder, "photo.png.bmp")
        ' photo.png.bmp as input gives photo.png.bmp.bmp.
        Assert.NotEqual(job.InputPath, job.OutputPath)
    End Sub

    <Fact>
    Public Sub Rotation_FoldsIntoQuarterTurns()
        Dim job As New ConversionJob() With {.InputPath = "clip.mp4", .WidthText = "240", .HeightText = "320"}
        ' -90 becomes transpose=2, a quarter turn anticlockwise; a video's chain then flips
        ' vertically and scales.
        Assert.Contains("-vf ""transpose=2,vflip,scale=240:320""", _ffmpeg.BuildArguments(job, "#000000", -90))
        ' 450 folds to 90, transpose=1, a quarter turn clockwise.
        Assert.Contains("-vf ""transpose=1,vflip,", _ffmpeg.BuildArguments(job, "#000000", 450))
        ' 45 is no quarter turn, so no transpose is added.
        Assert.Contains("-vf ""vflip,", _ffmpeg.BuildArguments(job, "#000000", 45))
        job.InputPath = "photo.png"
        ' A picture's chain works on input [1:v] of a filter graph; 180 is two clockwise turns
        ' before the scale.
        Assert.Contains("[1:v]transpose=1,transpose=1,scale=240:320,", _ffmpeg.BuildArguments(job, "#000000", 180))
    End Sub

    <Fact>
    Public Async Function Crop_CutsToTheRowsShapeOnlyWhenAsked() As Task
        Dim job = PatternRow("Crop", 32, 32)
        ' Without CropToAspect the arguments carry no crop filter.
        Assert.DoesNotContain("crop=", _ffmpeg.BuildArguments(job, "#000000", 0))
        job.CropToAspect = True
        Dim output = Await ConvertAsync(job)
        Dim bmp = File.ReadAllBytes(output)
        ' BMP header: width at offset 18, height at 22.
        Assert.Equal(32, BitConverter.ToInt32(bmp, 18))
        Assert.Equal(32, BitConverter.ToInt32(bmp, 22))
        ' The 64 x 48 bars keep their centre 48 x 48, so the top right corner is the red bar, not the
        ' blue one cut away. Rows are stored bottom-up, 64 bytes each.
        Assert.Equal(&HF800US, BitConverter.ToUInt16(bmp, BitConverter.ToInt32(bmp, 10) + 31 * 64 + 31 * 2))
    End Function

    <Fact>
    Public Async Function BackgroundColor_ShowsThroughTransparentPixels() As Task
        ' An 8 x 8 PNG of black at alpha 0, one frame.
        Dim clear = Await TestFiles.MakeMediaAsync("-f lavfi -i ""color=c=black@0:s=8x8,format=rgba"" -frames:v 1",
                                                   Path.Combine(_inputs, "clear.png"))
        Dim job As New ConversionJob() With {.InputPath = clear, .WidthText = "8", .HeightText = "8"}
        Dim bmp = File.ReadAllBytes(Await ConvertAsync(job, "#FF0000"))
        ' The first stored pixel comes out red, so the background colour shows where the picture
        ' is transparent.
        Assert.Equal(&HF800US, BitConverter.ToUInt16(bmp, BitConverter.ToInt32(bmp, 10)))
    End Function

    <Fact>
    Public Sub TestPatterns_DrawTheirColoursAtKnownPixels()
        Dim bars = Path.Combine(AppPaths.TestPatternsFolder, "TestPattern1.bmp")
        Assert.True(TestPatternGenerator.GenerateColorBars(bars, 320, 240))
        Using image As New Bitmap(bars)
            Assert.Equal(New Size(320, 240), image.Size)
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(23, 50).ToArgb())
            ' Samples sit at k x 46 + 23, the middle of 46-pixel columns, clear of their edges.
            Assert.Equal(Color.Red.ToArgb(), image.GetPixel(5 * 46 + 23, 50).ToArgb())
            Assert.Equal(Color.Magenta.ToArgb(), image.GetPixel(2 * 46 + 23, 170).ToArgb())
            Assert.Equal(Color.FromArgb(10, 10, 60).ToArgb(), image.GetPixel(10, 220).ToArgb())
            Assert.Equal(Color.FromArgb(20, 20, 20).ToArgb(), image.GetPixel(190, 220).ToArgb())
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(222, 220).ToArgb())
        End Using
        Dim tv = Path.Combine(AppPaths.TestPatternsFolder, "TestPattern2.bmp")
        Assert.True(TestPatternGenerator.GenerateClassicTv(tv, 320, 240))
        Using image As New Bitmap(tv)
            Assert.Equal(Color.FromArgb(210, 210, 210).ToArgb(), image.GetPixel(2, 2).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), image.GetPixel(160, 12).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), image.GetPixel(250, 105).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), image.GetPixel(20, 230).ToArgb())
            Assert.Equal(Color.White.ToArgb(), image.GetPixel(300, 230).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Async Function ConvertOnly_Picture_GivesA16BitBmpOfTheRowsSize() As Task
        ' Bytes 0 and 1 are the BM mark; offset 28 is bits per pixel.
        Dim bmp = File.ReadAllBytes(Await ConvertAsync(PatternRow("Picture", 40, 30)))
        Assert.Equal("BM", System.Text.Encoding.ASCII.GetString(bmp, 0, 2))
        Assert.Equal(40, BitConverter.ToInt32(bmp, 18))
        Assert.Equal(30, BitConverter.ToInt32(bmp, 22))
        Assert.Equal(16S, BitConverter.ToInt16(bmp, 28))
    End Function

    <Fact>
    Public Async Function ConvertOnly_Video_GivesWholeRgb565FramesThatPreviewUpright() As Task
        ' Red above blue, one second at 25 frames a second.
        Dim clip = Await TestFiles.MakeMediaAsync(
            "-f lavfi -i ""color=c=red:s=16x16:d=1[t];color=c=blue:s=16x16:d=1[b];[t][b]vstack""",
            Path.Combine(_inputs, "clip.mp4"))
        ' Two 16 x 16 colour sources stacked make a 16 x 32 clip.
        Assert.Equal((16, 32), Await _ffmpeg.GetDimensionsAsync(clip))
        Assert.Equal(25.0, Await _ffmpeg.GetFrameRateAsync(clip))
        ' ffprobe prints the duration with a dot, whatever the user's number format is.
        Dim commaDecimals = CType(CultureInfo.InvariantCulture.Clone(), CultureInfo)
        commaDecimals.NumberFormat.NumberDecimalSeparator = ","
        commaDecimals.NumberFormat.NumberGroupSeparator = "."
        ' With a comma for decimals and a dot for groups, a parse by the current culture would
        ' read a duration such as 1.000000 as a million, far outside the range below.
        CultureInfo.CurrentCulture = commaDecimals
        Assert.InRange(Await _ffmpeg.GetDurationSecondsAsync(clip), 0.9, 1.1)

        Dim job As New ConversionJob() With {.InputPath = clip, .WidthText = "16", .HeightText = "32"}
        Dim output = Await ConvertAsync(job)
        ' 25 frames x 16 x 32 pixels x 2 bytes = 25,600: whole frames and no header.
        Assert.Equal(25L * 16 * 32 * 2, New FileInfo(output).Length)
        ' Converting the row again overwrites the earlier output.
        Dim again = Await _ffmpeg.RunAsync(_ffmpeg.BuildArguments(job, "#000000", 0), 0, Nothing)
        Assert.True(again.Success, again.ErrorOutput)

        ' TFT Preview turns the bottom-up rows upright: red on top.
        Dim reader As New Rgb565VideoReader(output, 16, 32)
        ' 25,600 bytes at 1,024 a frame.
        Assert.Equal(25, reader.FrameCount)
        ' Frame 24 is the last; pixels come four bytes each in BGRA order, so index 2 is red and 0
        ' is blue.
        Dim frame = reader.DecodeFrameBgra32(24)
        Assert.True(frame(2) > 200 AndAlso frame(0) < 60, "top left should be red")
        ' Row 31, 16 pixels of 4 bytes each.
        Dim bottomLeft = 31 * 16 * 4
        Assert.True(frame(bottomLeft) > 200 AndAlso frame(bottomLeft + 2) < 60, "bottom left should be blue")
    End Function

    <Fact>
    Public Async Function RunAsync_ReportsTheTailOfFfmpegsErrors() As Task
        ' -v error keeps only errors; the input file doesn't exist.
        Dim result = Await _ffmpeg.RunAsync($"-v error -i ""{Path.Combine(_inputs, "missing.mp4")}"" out.rgb", 0, Nothing)
        Assert.False(result.Success)
        Assert.Contains("No such file", result.ErrorOutput)
    End Function

    <Fact>
    Public Async Function ImageToHex_Writes36ValuesALine() As Task
        Dim bmp = Await ConvertAsync(PatternRow("Hex", 10, 8))
        Dim txt = Path.ChangeExtension(bmp, ".txt")
        ' The exporter returns the text and writes the same text to the .txt path.
        Dim hex = Rgb565HexExporter.ExportBmpToFlash16(bmp, "bars", txt)
        Assert.Equal(hex, File.ReadAllText(txt))
        ' Width and height lead the values.
        Assert.StartsWith("Dim bars As Flash16 = 10,8,0x", hex)
        Dim lines = hex.Split(Environment.NewLine)
        ' 80 pixels over 3 lines.
        Assert.Equal(3, lines.Length)
        Assert.All(lines.Take(2), Sub(line) Assert.EndsWith(",_", line))
        ' A middle line holds 36 values, each followed by a comma, the last one before the _.
        Assert.Equal(36, lines(1).Split(","c).Length - 1)
        ' One 0x per pixel: 10 x 8 = 80.
        Assert.Equal(80, hex.Split("0x").Length - 1)
        Assert.False(hex.EndsWith(","))
    End Function

    <Fact>
    Public Sub ImageToHex_SkipsRowPaddingAndReadsTopDownFiles()
        ' 3 x 2 pixels, each 6-byte row padded to 8 bytes. A bottom-up file (positive height)
        ' stores the bottom row first, a top-down one (negative height) the top row.
        Dim bottomUp = ExportHex(2, {1US, 2US, 3US, 0US, 4US, 5US, 6US, 0US})
        ' The image's bottom row is 1, 2, 3 and its top row 4, 5, 6; the output lists the bottom
        ' row first and drops the zero pad words.
        Assert.Equal("Dim px As Flash16 = 3,2,0x0001,0x0002,0x0003,0x0004,0x0005,0x0006", bottomUp)
        ' The top-down file stores the top row first yet gives the same output.
        Assert.Equal(bottomUp, ExportHex(-2, {4US, 5US, 6US, 0US, 1US, 2US, 3US, 0US}))
    End Sub

    ''' <summary>A BMP 3 pixels wide; the exporter reads only its pixel offset, width and height.</summary>
    Private Function ExportHex(height As Integer, words As UShort()) As String
        ' 54 bytes of header, the usual 14-byte file header and 40-byte info header, then 2 bytes
        ' a word.
        Dim bmp(54 + words.Length * 2 - 1) As Byte
        ' Pixels start at 54, right after the header.
        BitConverter.TryWriteBytes(bmp.AsSpan(10), 54)
        BitConverter.TryWriteBytes(bmp.AsSpan(18), 3)
        BitConverter.TryWriteBytes(bmp.AsSpan(22), height)
        Buffer.BlockCopy(words, 0, bmp, 54, words.Length * 2)
        ' The height in the name keeps the bottom-up and top-down files apart.
        Dim bmpPath = Path.Combine(_inputs, $"px{height}.bmp")
        File.WriteAllBytes(bmpPath, bmp)
        Return Rgb565HexExporter.ExportBmpToFlash16(bmpPath, "px", bmpPath & ".txt")
    End Function
End Class
