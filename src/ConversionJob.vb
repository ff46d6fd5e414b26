Imports System.ComponentModel
Imports System.IO

''' <summary>
''' One row of the grid: the input file, its alias, the size to convert to and the row's status.
''' The grid shows the row while the program changes it, so every bound property is announced.
''' </summary>
Public Class ConversionJob
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _inputPath As String
    Private _aliasText As String
    Private _widthText As String
    Private _heightText As String
    Private _statusText As String
    Private _lockAspectRatio As Boolean = True
    Private _cropToAspect As Boolean

    Public Property IsBusy As Boolean
    Public Property IsDone As Boolean
    Public Property NativeWidth As Integer
    Public Property NativeHeight As Integer

    Public Property InputPath As String
        Get
            Return _inputPath
        End Get
        Set(value As String)
            _inputPath = value
            Announce(NameOf(InputPath), NameOf(Kind), NameOf(FileNameOnly), NameOf(OutputPath))
        End Set
    End Property

    Public ReadOnly Property Kind As MediaKind
        Get
            Return MediaTypeDetector.Detect(InputPath)
        End Get
    End Property

    Public ReadOnly Property FileNameOnly As String
        Get
            Return If(Path.GetFileName(InputPath), String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' The converted file in AppPaths.ConvertedFolder: the input's file name with ".rgb" added for a
    ''' video and ".bmp" for anything else, so it is never the input itself, a .bmp included.
    ''' </summary>
    Public ReadOnly Property OutputPath As String
        Get
            Return Path.Combine(AppPaths.ConvertedFolder, FileNameOnly & If(Kind = MediaKind.Video, ".rgb", ".bmp"))
        End Get
    End Property

    Public Property AliasText As String
        Get
            Return _aliasText
        End Get
        Set(value As String)
            _aliasText = value
            Announce(NameOf(AliasText))
        End Set
    End Property

    ''' <summary>While the aspect ratio is locked, a valid width sets the height to match.</summary>
    Public Property WidthText As String
        Get
            Return _widthText
        End Get
        Set(value As String)
            _widthText = value
            Announce(NameOf(WidthText))
            Dim width As Integer
            If IsAspectLocked AndAlso TryGetWidth(width) Then
                ' The field is set, not the property, so the height does not set the width back.
                _heightText = Scale(width, NativeHeight, NativeWidth)
                Announce(NameOf(HeightText))
            End If
        End Set
    End Property

    ''' <summary>While the aspect ratio is locked, a valid height sets the width to match.</summary>
    Public Property HeightText As String
        Get
            Return _heightText
        End Get
        Set(value As String)
            _heightText = value
            Announce(NameOf(HeightText))
            Dim height As Integer
            If IsAspectLocked AndAlso TryGetHeight(height) Then
                _widthText = Scale(height, NativeWidth, NativeHeight)
                Announce(NameOf(WidthText))
            End If
        End Set
    End Property

    Public Property StatusText As String
        Get
            Return _statusText
        End Get
        Set(value As String)
            _statusText = value
            Announce(NameOf(StatusText))
        End Set
    End Property

    Public Property LockAspectRatio As Boolean
        Get
            Return _lockAspectRatio
        End Get
        Set(value As Boolean)
            _lockAspectRatio = value
            Announce(NameOf(LockAspectRatio))
        End Set
    End Property

    Public Property CropToAspect As Boolean
        Get
            Return _cropToAspect
        End Get
        Set(value As Boolean)
            _cropToAspect = value
            Announce(NameOf(CropToAspect))
        End Set
    End Property

    ''' <summary>A row with only a size set is not empty, so ValidateRows still asks for its file.</summary>
    Public ReadOnly Property IsEmptyRow As Boolean
        Get
            Return String.IsNullOrWhiteSpace(InputPath) AndAlso String.IsNullOrWhiteSpace(AliasText) AndAlso
                   String.IsNullOrWhiteSpace(WidthText) AndAlso String.IsNullOrWhiteSpace(HeightText)
        End Get
    End Property

    ''' <summary>True when the width text is a whole number above 0.</summary>
    Public Function TryGetWidth(ByRef width As Integer) As Boolean
        Return Integer.TryParse(WidthText, width) AndAlso width > 0
    End Function

    ''' <summary>True when the height text is a whole number above 0.</summary>
    Public Function TryGetHeight(ByRef height As Integer) As Boolean
        Return Integer.TryParse(HeightText, height) AndAlso height > 0
    End Function

    Private ReadOnly Property IsAspectLocked As Boolean
        Get
            Return LockAspectRatio AndAlso NativeWidth > 0 AndAlso NativeHeight > 0
        End Get
    End Property

    ''' <summary>value x toSide / fromSide, rounded; for example 160 of a 1920 x 1080 file gives 90.</summary>
    Private Shared Function Scale(value As Integer, toSide As Integer, fromSide As Integer) As String
        Return CInt(Math.Round(CDbl(value) * toSide / fromSide)).ToString()
    End Function

    Private Sub Announce(ParamArray names As String())
        For Each name In names
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        Next
    End Sub
End Class
