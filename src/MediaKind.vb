''' <summary>
''' Classifies media as a picture or a video, with -1 for an unknown kind.
''' </summary>
Public Enum MediaKind As Integer
    Unknown = -1
    Picture = 0
    Video = 1
End Enum
