Imports System.IO

''' <summary>
''' The folder of the running program, where the user puts ffmpeg.exe, ffprobe.exe and ffplay.exe,
''' and the folders beside it that the program writes into. Each folder is created when it is
''' asked for.
''' </summary>
Public Module AppPaths
    Public ReadOnly Property ExeDirectory As String = AppContext.BaseDirectory

    Public ReadOnly Property TestPatternsFolder As String
        Get
            Return EnsureFolder("TestPatterns")
        End Get
    End Property

    ''' <summary>The reports of Convert &amp; Write, named REPORTS\*.txt by BuildCardReport.</summary>
    Public ReadOnly Property ReportsFolder As String
        Get
            Return EnsureFolder("REPORTS")
        End Get
    End Property

    ''' <summary>Files read back from the card by Verify Card.</summary>
    Public ReadOnly Property DownloadFolder As String
        Get
            Return EnsureFolder("Downloaded")
        End Get
    End Property

    ''' <summary>The .bmp and .rgb files that ffmpeg writes for the grid's rows.</summary>
    Public ReadOnly Property ConvertedFolder As String
        Get
            Return EnsureFolder("Converted")
        End Get
    End Property

    Public ReadOnly Property FfplayPath As String
        Get
            Return Path.Combine(ExeDirectory, "ffplay.exe")
        End Get
    End Property

    Public ReadOnly Property FfplayExists As Boolean
        Get
            Return File.Exists(FfplayPath)
        End Get
    End Property

    Private Function EnsureFolder(name As String) As String
        ' CreateDirectory does nothing when the folder is already there.
        Return Directory.CreateDirectory(Path.Combine(ExeDirectory, name)).FullName
    End Function
End Module
