''' <summary>
''' Models the 4096-byte on-SD index: 1024 32-bit fields, each holding the
''' end sector (exclusive) of one file. The first file starts at
''' FirstDataSector; every following file starts at the previous file's end.
''' An empty field ends the list.
''' </summary>
Public Class SdCardFileIndex

    Public Const IndexByteSize As Integer = 4096
    Public Const FirstDataSector As Integer = 8

    Private ReadOnly _raw As Byte()

    Private Sub New(raw As Byte())
        _raw = raw
    End Sub

    ''' <summary>An empty index for a freshly formatted card.</summary>
    Public Shared Function CreateEmpty() As SdCardFileIndex
        ' All-zero bytes mean the first field is empty, so the card holds no files.
        Return New SdCardFileIndex(New Byte(IndexByteSize - 1) {})
    End Function

    ''' <summary>Wraps bytes that were already read off the card, padding or
    ''' truncating to exactly 4096 bytes so every field index 0-1023 is valid.</summary>
    Public Shared Function FromExistingBytes(raw As Byte()) As SdCardFileIndex
        Dim padded(IndexByteSize - 1) As Byte
        ' Missing bytes stay zero, so a short input reads as a shorter list. Bytes past 4096 are
        ' dropped.
        System.Array.Copy(raw, padded, Math.Min(raw.Length, IndexByteSize))
        Return New SdCardFileIndex(padded)
    End Function

    ''' <summary>
    ''' Walks past every existing file end to find where new data should start.
    ''' Stops at the first empty field. Returns the number of files present
    ''' (0 if the card is empty) and the end sector of the last file
    ''' (or FirstDataSector if empty).
    ''' </summary>
    Public Function ScanForAppend() As (FileCount As Integer, NextStartSector As Long)
        Dim fileCount = 0
        Dim nextStartSector As Long = FirstDataSector

        For i = 0 To IndexByteSize \ 4 - 1
            ' BitConverter reads in the machine's byte order.
            Dim endSector = BitConverter.ToInt32(_raw, i * 4)
            ' Zero marks the end of the list, so a real file can never end at sector 0. Fields
            ' after the first zero are ignored.
            If endSector = 0 Then Exit For
            nextStartSector = endSector
            fileCount += 1
        Next

        Return (fileCount, nextStartSector)
    End Function

    ''' <summary>Records the end sector of a newly written file into its slot
    ''' (file number = field index, 0-based).</summary>
    Public Sub SetEndSector(fileNumber As Integer, endSectorExclusive As Long)
        ' fileNumber must be between 0 and 1023, or Array.Copy throws. CInt throws
        ' OverflowException for sectors above Int32.MaxValue.
        Array.Copy(BitConverter.GetBytes(CInt(endSectorExclusive)), 0, _raw, fileNumber * 4, 4)
    End Sub

    ''' <summary>Lists every file entry currently recorded in the index,
    ''' in file-number order (Index, StartSector, EndSectorExclusive, SizeBytes).</summary>
    Public Function ListEntries() As List(Of (Index As Integer, StartSector As Long, EndSectorExclusive As Long, SizeBytes As Long))
        Dim result As New List(Of (Integer, Long, Long, Long))
        Dim prevEnd As Long = FirstDataSector

        For i = 0 To IndexByteSize \ 4 - 1
            Dim endSector = BitConverter.ToInt32(_raw, i * 4)
            If endSector = 0 Then Exit For
            ' Sectors are 512 bytes. For example, a file from sector 8 up to sector 20 is 12 x 512
            ' = 6144 bytes.
            result.Add((i, prevEnd, endSector, (endSector - prevEnd) * 512L))
            prevEnd = endSector
        Next

        Return result
    End Function

    Public Function ToBytes() As Byte()
        ' This returns the live array. Writing to it changes this index.
        Return _raw
    End Function

End Class
