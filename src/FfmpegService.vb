Imports System.Diagnostics
Imports System.IO
Imports System.Text.RegularExpressions

Public Class FfmpegService

    Private ReadOnly _ffmpegPath As String
    Private ReadOnly _ffprobePath As String

    Public Sub New(Optional toolsDirectory As String = Nothing)
        ' A null directory falls back to the executable's folder.
        Dim baseDirectory = If(toolsDirectory, AppPaths.ExeDirectory)
        _ffmpegPath = Path.Combine(baseDirectory, "ffmpeg.exe")
        _ffprobePath = Path.Combine(baseDirectory, "ffprobe.exe")
    End Sub

    Public ReadOnly Property FfmpegExists As Boolean
        Get
            Return File.Exists(_ffmpegPath)
        End Get
    End Property

    Public ReadOnly Property FfprobeExists As Boolean
        Get
            Return File.Exists(_ffprobePath)
        End Get
    End Property


    ''' <summary>
    ''' Builds the full ffmpeg argument string for the given job and background color.
    ''' Crop and scale use the job's target dimensions — no defaults.
    ''' Rotation is applied in the filter chain before crop and scale so that
    ''' non-square images are not distorted during the resize step.
    ''' </summary>
    Public Function BuildArguments(job As ConversionJob, backgroundColorHex As String, rotationDegrees As Integer) As String
        Dim tw As Integer = 0, th As Integer = 0
        job.TryGetWidth(tw)
        job.TryGetHeight(th)

        Dim inArg = Quote(job.InputPath)
        Dim outArg = Quote(job.OutputPath)
        Dim rotate = BuildRotateFilter(rotationDegrees)

        If job.Kind = MediaKind.Video Then
            ' Cuts the largest region with the target aspect ratio. If the source is at least as
            ' wide as the target, it keeps the full height; otherwise it keeps the full width. For
            ' example, 1920x1080 into 240x240 crops to 1080x1080. FFmpeg centres the crop by
            ' default.
            Dim crop = If(job.CropToAspect,
                $"crop='if(gte(iw/ih,{tw}/{th}),ih*{tw}/{th},iw):if(gte(iw/ih,{tw}/{th}),ih,iw*{th}/{tw})',",
                String.Empty)
            ' Rotation comes before crop, so the crop sees the rotated frame. -progress pipe:1
            ' sends progress to stdout, which RunAsync parses. Video is written as big-endian
            ' RGB565.
            Return $"-y -v error -i {inArg} -vf ""{rotate}{crop}vflip,scale={tw}:{th}"" -pix_fmt rgb565be -f rawvideo -an -sn {outArg} -progress pipe:1"
        Else
            Dim filterGraph As String
            If job.CropToAspect Then
                filterGraph = $"[1:v]{rotate}" &
                    $"crop='if(gte(iw/ih,{tw}/{th}),ih*{tw}/{th},iw):if(gte(iw/ih,{tw}/{th}),ih,iw*{th}/{tw})',scale={tw}:{th},format=rgba[fg];" &
                    "[0:v][fg]overlay=0:0"
            Else
                filterGraph = $"[1:v]{rotate}scale={tw}:{th},format=rgba[fg];" &
                    "[0:v][fg]overlay=0:0"
            End If
            ' Input 0 is a solid frame of the background colour at the target size. The image is
            ' scaled and converted to rgba, then overlaid at 0:0, so its transparent pixels show
            ' that colour. Only one frame is written, as little-endian RGB565.
            Return $"-y -v error -f lavfi -i color={backgroundColorHex}:s={tw}x{th} -i {inArg} -filter_complex ""{filterGraph}"" -pix_fmt rgb565le -frames:v 1 -f image2 {outArg} -progress pipe:1"
        End If
    End Function

    Private Shared Function BuildRotateFilter(degrees As Integer) As String
        ' Folds any integer into 0..359 because VB Mod keeps the dividend's sign; for example -90
        ' gives ((-90 Mod 360) + 360) Mod 360 = 270. Angles that are not a multiple of 90 add no
        ' rotation.
        Select Case ((degrees Mod 360) + 360) Mod 360
            ' transpose=1 turns 90 degrees clockwise, so two of them make 180; transpose=2 turns
            ' 90 degrees counter-clockwise, which covers 270.
            Case 90 : Return "transpose=1,"
            Case 180 : Return "transpose=1,transpose=1,"
            Case 270 : Return "transpose=2,"
            Case Else : Return String.Empty
        End Select
    End Function

    Private Shared Function Quote(value As String) As String
        Return """" & value & """"
    End Function


    ''' <summary>Returns the duration of the input file in seconds, or 0 if it cannot be determined.</summary>
    Public Async Function GetDurationSecondsAsync(inputFile As String) As Task(Of Double)
        Dim result = Await RunFfprobeAsync("-v error -show_entries format=duration -of default=noprint_wrappers=1:nokey=1", inputFile)
        Dim seconds As Double
        Return If(Double.TryParse(result, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, seconds), seconds, 0)
    End Function

    ''' <summary>Returns the frame rate of the primary video stream as a plain number (e.g. 24.0, 30.0, 29.97), or 0 if unavailable.</summary>
    Public Async Function GetFrameRateAsync(inputFile As String) As Task(Of Double)
        Dim result = Await RunFfprobeAsync(
            "-v error -select_streams v:0 -show_entries stream=r_frame_rate -of default=noprint_wrappers=1:nokey=1", inputFile)
        ' Output is a rational like "24/1" or "30000/1001"
        Dim parts = result.Split("/"c)
        Dim numerator As Double
        Dim denominator As Double
        If parts.Length = 2 AndAlso
           Double.TryParse(parts(0), numerator) AndAlso
           Double.TryParse(parts(1), denominator) AndAlso
           denominator <> 0 Then
            ' For example, "30000/1001" gives about 29.97.
            Return numerator / denominator
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns (Width, Height) of the primary video stream (index 0).
    ''' For multi-stream files (cover art), the first stream is the main video.
    ''' Returns (0, 0) if probing fails.
    ''' </summary>
    Public Async Function GetDimensionsAsync(inputFile As String) As Task(Of (Width As Integer, Height As Integer))
        Dim result = Await RunFfprobeAsync(
            "-v error -select_streams v:0 -show_entries stream=width,height -of csv=s=x:p=0", inputFile)
        ' Output format: "WIDTHxHEIGHT" e.g. "1920x1080"
        Dim parts = result.Split("x"c)
        Dim w As Integer
        Dim h As Integer
        ' A zero or unparsable size gives (0, 0), never a partial result.
        If parts.Length = 2 AndAlso Integer.TryParse(parts(0), w) AndAlso Integer.TryParse(parts(1), h) AndAlso w > 0 AndAlso h > 0 Then
            Return (w, h)
        End If
        Return (0, 0)
    End Function


    Private Async Function RunFfprobeAsync(arguments As String, inputFile As String) As Task(Of String)
        Dim args = $"{arguments} ""{inputFile}"""
        Using proc As New Process()
            proc.StartInfo.FileName = _ffprobePath
            proc.StartInfo.Arguments = args
            proc.StartInfo.RedirectStandardOutput = True
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.CreateNoWindow = True
            proc.Start()
            ' Only the first stdout line is used. Each query here asks for a single value.
            Dim output = Await proc.StandardOutput.ReadLineAsync()
            Await Task.Run(Sub() proc.WaitForExit())
            Return If(output, String.Empty)
        End Using
    End Function


    ''' <summary>
    ''' Runs ffmpeg asynchronously, parsing the progress output on stdout for time= values.
    ''' Returns (True, String.Empty) on success, or (False, last stderr lines or the exit code) on failure.
    ''' </summary>
    Public Async Function RunAsync(arguments As String,
                                   totalDurationSeconds As Double,
                                   progress As IProgress(Of Double)) As Task(Of (Success As Boolean, ErrorOutput As String))

        Using proc As New Process()
            proc.StartInfo.FileName = _ffmpegPath
            proc.StartInfo.Arguments = arguments
            proc.StartInfo.RedirectStandardOutput = True
            proc.StartInfo.RedirectStandardError = True
            proc.StartInfo.UseShellExecute = False
            proc.StartInfo.CreateNoWindow = True

            Dim timeRegex = New Regex("time=(\d{2}:\d{2}:\d{2}\.\d{2})", RegexOptions.Compiled)
            Dim errorLines As New List(Of String)

            AddHandler proc.OutputDataReceived, Sub(sender, e)
                                                    ' With no known duration, no progress is reported at
                                                    ' all. Ratios are capped at 1.0.
                                                    If e.Data Is Nothing OrElse totalDurationSeconds <= 0 Then Return
                                                    Dim timeMatch = timeRegex.Match(e.Data)
                                                    Dim ts As TimeSpan
                                                    If timeMatch.Success AndAlso TimeSpan.TryParse(timeMatch.Groups(1).Value, ts) Then
                                                        progress?.Report(Math.Min(ts.TotalSeconds / totalDurationSeconds, 1.0))
                                                    End If
                                                End Sub

            AddHandler proc.ErrorDataReceived, Sub(sender, e)
                                                   If Not String.IsNullOrEmpty(e.Data) Then
                                                       errorLines.Add(e.Data)
                                                   End If
                                               End Sub

            proc.Start()
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()

            ' The parameterless WaitForExit also waits for the redirected streams to finish. This
            ' means every stderr line is in errorLines before it is read below.
            Await Task.Run(Sub() proc.WaitForExit())

            proc.CancelOutputRead()
            proc.CancelErrorRead()

            If proc.ExitCode = 0 Then
                Return (True, String.Empty)
            Else
                ' Only the last six stderr lines are kept for the message. With no stderr output,
                ' the exit code is reported instead.
                Dim tail = errorLines.Skip(Math.Max(0, errorLines.Count - 6))
                Return (False, If(errorLines.Count > 0, String.Join(Environment.NewLine, tail), $"ffmpeg exited with code {proc.ExitCode}."))
            End If
        End Using
    End Function

End Class
