Imports System.IO
Imports Xunit

''' <summary>
''' What the tests share: a folder in which ffmpeg.exe and ffprobe.exe are links to Debian's
''' ffmpeg and ffprobe, and card images that the kernel32 stand-in of stubs/ opens as volumes.
''' </summary>
Friend Module TestFiles
    Public ReadOnly ToolsFolder As String = MakeToolsFolder()

    Private Function MakeToolsFolder() As String
        Dim folder = Directory.CreateTempSubdirectory("pmf-tools").FullName
        For Each tool In {"ffmpeg", "ffprobe"}
            File.CreateSymbolicLink(Path.Combine(folder, tool & ".exe"), "/usr/bin/" & tool)
        Next
        Return folder
    End Function

    ''' <summary>Makes letter.img, which RawDiskWriter.Open(letter) opens, every byte set to fill.</summary>
    Public Sub MakeCardImage(letter As String, sizeBytes As Integer, Optional fill As Byte = 0)
        Dim bytes(sizeBytes - 1) As Byte
        Array.Fill(bytes, fill)
        File.WriteAllBytes(letter & ".img", bytes)
    End Sub

    ''' <summary>Makes a test input with ffmpeg, through the program's own runner.</summary>
    Public Async Function MakeMediaAsync(arguments As String, outputPath As String) As Task(Of String)
        Dim result = Await New FfmpegService(ToolsFolder).RunAsync($"-y -v error {arguments} ""{outputPath}""", 0, Nothing)
        Assert.True(result.Success, result.ErrorOutput)
        Return outputPath
    End Function
End Module
