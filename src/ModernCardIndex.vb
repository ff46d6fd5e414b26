' Holds the card's 2 MB file table in memory and converts between its fixed 128-byte slots and the
' Entry structure. A table is created empty, copied from a byte array, or read from the card
' through RawDiskWriter in 64 kB chunks. SetEntry edits only the in-memory bytes, and WriteTo
' pushes the whole table back to the start of the volume. ListEntries treats the used slots as a
' packed prefix ending at the first never-used or zero-start slot, and ScanForAppend and
' FindReusableSlot both work from that list to choose where a new file goes. MarkSlotFree is
' shared and works directly on the card, rewriting one 512-byte sector without touching any
' in-memory copy.
Option Strict On

Public Class ModernCardIndex
    ' ─────────────────────────────────────────────────────────────────────────
    '  Layout of the card's file table
    ' ─────────────────────────────────────────────────────────────────────────
    Public Const EntrySize As Integer = 128                  ' bytes per entry
    ''' <summary>
    ''' MaxEntries * EntrySize equals HeaderByteSize, so every slot offset slot * 128 lies inside
    ''' the buffer; the last slot, 16383, starts at byte 2,097,024.
    ''' </summary>
    Public Const MaxEntries As Integer = 16_384              ' 2 MB / 128
    Public Const HeaderByteSize As Integer = 2_097_152       ' 2 MB
    ''' <summary>
    ''' File data begins right after the table: 4096 sectors of 512 bytes is exactly HeaderByteSize,
    ''' so on an empty card the first file starts at sector 4096.
    ''' </summary>
    Public Const FirstDataSector As Integer = 4096           ' 2 MB / 512

    ' Media type byte values (entry offset 0)
    Public Const MediaTypeBmp As Integer = 0
    Public Const MediaTypeRgb As Integer = 1
    ''' <summary>
    ''' ListEntries does not stop at a free slot, so freed files stay listed and their runs stay
    ''' available to FindReusableSlot.
    ''' </summary>
    Public Const FreeMediaType As Integer = 64               ' 0x40 - slot once held
    ''' <summary>
    ''' CreateEmpty stamps this into every slot, and ListEntries stops at the first slot that
    ''' carries it.
    ''' </summary>
    Public Const EmptyMediaType As Integer = 128             ' 0x80 - slot never used

    ' Offsets inside one 128-byte entry (byte offset, length)
    '   + 0   1 byte   type (0=BMP, 1=RGB, 64=free, 128=empty)
    '   + 1   4 bytes  start sector (BE)
    '   + 5   4 bytes  stop sector inclusive (BE)
    '   + 9   4 bytes  allocated stop sector (BE) - >= stop when the file kept its original run
    '   +13   2 bytes  width (BE)
    '   +15   2 bytes  height (BE)
    '   +17   4 bytes  file data length in bytes (BE)
    '   +21   4 bytes  frame count for RGB video clips (BE)
    '   +25   2 bytes  frame rate of the clip, in hundredths (BE)
    '   +27   4 bytes  CRC32 (BE)
    '   +31   1 byte   written day
    '   +32   1 byte   written month
    '   +33   2 bytes  written year (BE)
    '   +35   1 byte   written hour
    '   +36   1 byte   written minute
    '   +37   1 byte   written second
    '   +38  40 bytes  alias, 39 chars max + NUL terminator
    '   +78  40 bytes  original file name, 39 chars max + NUL terminator
    Private Const StartSectorOffset As Integer = 1
    Private Const StopSectorOffset As Integer = 5
    Private Const AllocatedStopOffset As Integer = 9
    Private Const WidthOffset As Integer = 13
    Private Const HeightOffset As Integer = 15
    Private Const DataLengthOffset As Integer = 17
    Private Const FrameCountOffset As Integer = 21
    Private Const FrameRateOffset As Integer = 25
    Private Const CrcOffset As Integer = 27
    Private Const DayOffset As Integer = 31
    Private Const MonthOffset As Integer = 32
    Private Const YearOffset As Integer = 33
    Private Const HourOffset As Integer = 35
    Private Const MinuteOffset As Integer = 36
    Private Const SecondOffset As Integer = 37
    Private Const AliasFieldOffset As Integer = 38
    Private Const AliasFieldSize As Integer = 40
    Private Const NameFieldOffset As Integer = 78
    Private Const NameFieldSize As Integer = 40

    ' 39 visible characters each - one fewer than the 40-byte field, leaving the
    ' NUL terminator.
    Public Const AliasMaxChars As Integer = 39
    Public Const NameMaxChars As Integer = 39

    ''' <summary>
    ''' HeaderByteSize is exactly 32 of these chunks, so ReadFrom and WriteTo never issue a partial
    ''' chunk.
    ''' </summary>
    Private Const IoChunk As Integer = 65536                 ' 64 kB per card IO

    ''' <summary>
    ''' The whole 2 MB table; ToBytes returns this same array, so changes made through that
    ''' reference show up here.
    ''' </summary>
    Private ReadOnly _raw As Byte()

    Private Sub New(raw As Byte())
        _raw = raw
    End Sub

    Public Shared Function CreateEmpty() As ModernCardIndex
        ' Every byte except each slot's media byte stays zero, which is enough for ListEntries to
        ' see an empty table.
        Dim buffer(HeaderByteSize - 1) As Byte
        For slot = 0 To MaxEntries - 1
            buffer(slot * EntrySize) = EmptyMediaType
        Next
        Return New ModernCardIndex(buffer)
    End Function

    Public Shared Function FromExistingBytes(raw As Byte()) As ModernCardIndex
        ' Shorter input is zero-padded and longer input is cut off, so the buffer is always
        ' exactly HeaderByteSize; padded slots have start sector 0 and end ListEntries.
        Dim buffer(HeaderByteSize - 1) As Byte
        Array.Copy(raw, buffer, Math.Min(raw.Length, HeaderByteSize))
        Return New ModernCardIndex(buffer)
    End Function

    ''' <returns>Nothing on a read error.</returns>
    Public Shared Function ReadFrom(writer As RawDiskWriter) As ModernCardIndex
        Dim buffer(HeaderByteSize - 1) As Byte
        ' Offsets run 0, 65536, … 2,031,616; one failed chunk returns Nothing and discards
        ' everything read so far.
        For offset = 0 To HeaderByteSize - 1 Step IoChunk
            Dim chunk = writer.ReadSectors(offset, IoChunk)
            If chunk Is Nothing Then
                Return Nothing
            End If
            ' A full IoChunk is copied because ReadSectors always allocates a buffer of the
            ' requested length.
            Array.Copy(chunk, 0, buffer, offset, IoChunk)
        Next
        Return New ModernCardIndex(buffer)
    End Function

    ''' <summary>
    ''' Writes the table in 32 chunks from byte 0 of the volume; on the first failure it returns
    ''' that chunk's error, and the earlier chunks are already on the card.
    ''' </summary>
    Public Function WriteTo(writer As RawDiskWriter) As (Success As Boolean, ErrorText As String)
        For offset = 0 To HeaderByteSize - 1 Step IoChunk
            Dim chunk(IoChunk - 1) As Byte
            Array.Copy(_raw, offset, chunk, 0, IoChunk)
            Dim writeResult = writer.WriteSectors(offset, chunk, IoChunk)
            If Not writeResult.Ok Then
                ' WriteSectors' (Ok, ErrorText) tuple converts by position to this method's
                ' (Success, ErrorText).
                Return writeResult
            End If
        Next
        Return (True, String.Empty)
    End Function

    Public Function ListEntries() As List(Of Entry)
        Dim entries As New List(Of Entry)
        For slot = 0 To MaxEntries - 1
            Dim offset = slot * EntrySize
            Dim mediaType = _raw(offset)
            Dim startSector = ReadUInt32BigEndian(offset + StartSectorOffset)
            ' Slots after the first empty or zero-start slot are never listed, so Count is the
            ' length of the leading run of used and free slots, in slot order.
            If mediaType = EmptyMediaType OrElse startSector = 0 Then
                Exit For
            End If
            entries.Add(DecodeEntry(slot))
        Next
        Return entries
    End Function

    Private Function DecodeEntry(slot As Integer) As Entry
        Dim offset = slot * EntrySize
        Dim stopSector = ReadUInt32BigEndian(offset + StopSectorOffset)
        Dim allocatedStop = ReadUInt32BigEndian(offset + AllocatedStopOffset)
        ' Raising allocatedStop to at least stopSector keeps CapacitySectors from undercounting: a
        ' stop of 5000 with an allocated field of 0 decodes as 5000.
        If allocatedStop < stopSector Then
            allocatedStop = stopSector
        End If

        ' FrameRate is stored in hundredths, so a stored 2500 decodes as 25.0.
        Return New Entry With {
            .Slot = slot,
            .MediaType = _raw(offset),
            .StartSector = ReadUInt32BigEndian(offset + StartSectorOffset),
            .StopSectorInclusive = stopSector,
            .AllocatedStopSector = allocatedStop,
            .Width = ReadUInt16BigEndian(offset + WidthOffset),
            .Height = ReadUInt16BigEndian(offset + HeightOffset),
            .Alias = ReadFixedString(offset + AliasFieldOffset, AliasFieldSize),
            .OriginalName = ReadFixedString(offset + NameFieldOffset, NameFieldSize),
            .WrittenAt = ReadTimestamp(offset),
            .DataLength = ReadUInt32BigEndian(offset + DataLengthOffset),
            .FrameCount = ReadUInt32BigEndian(offset + FrameCountOffset),
            .FrameRate = ReadUInt16BigEndian(offset + FrameRateOffset) / 100.0,
            .Crc = ReadUInt32BigEndian(offset + CrcOffset)
        }
    End Function

    ''' <summary>Next free slot and the sector an appended file should start on.</summary>
    Public Function ScanForAppend() As (SlotCount As Integer, NextFreeSector As Long)
        ' The highest allocated stop over all listed entries, free ones included, sets the append
        ' point, so an append never overlaps a freed run: runs ending at 9000 and 12000 give
        ' 12001. SlotCount is also the index of the first unlisted slot.
        Dim entries = ListEntries()
        If entries.Count = 0 Then
            ' With nothing listed, the new file takes slot 0 and the first data sector, 4096.
            Return (0, CLng(FirstDataSector))
        End If
        Dim lastSectorUsed = entries.Max(Function(e) CLng(e.AllocatedStopSector))
        Return (entries.Count, lastSectorUsed + 1)
    End Function

    ''' <summary>Finds a FREE slot whose allocated run holds at least sectorsNeeded sectors.</summary>
    Public Function FindReusableSlot(sectorsNeeded As Long) As Integer
        ' First fit in slot order, not best fit; a run from 4096 to 4195 has a capacity of 100
        ' sectors. Returns -1 when no free run is large enough.
        For Each entry In ListEntries()
            If entry.IsFree AndAlso entry.CapacitySectors >= sectorsNeeded Then
                Return entry.Slot
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Decodes any slot, listed or not; a slot outside 0..16383 fails on array indexing.
    ''' </summary>
    Public Function GetEntry(slot As Integer) As Entry
        Return DecodeEntry(slot)
    End Function

    Public Sub SetEntry(slot As Integer,
                        mediaType As Integer,
                        startSector As Long,
                        stopSectorInclusive As Long,
                        allocatedStopSector As Long,
                        width As Integer,
                        height As Integer,
                        dataLength As Long,
                        frameCount As Long,
                        frameRate As Double,
                        crc As UInteger,
                        writtenAt As Date,
                        aliasText As String,
                        originalName As String)
        Dim offset = slot * EntrySize
        ' Clearing all 128 bytes first leaves every byte not written below, such as 118..127, as
        ' zero instead of left over from the previous occupant.
        Array.Clear(_raw, offset, EntrySize)

        _raw(offset) = CByte(mediaType)
        WriteUInt32BigEndian(offset + StartSectorOffset, CUInt(startSector))
        WriteUInt32BigEndian(offset + StopSectorOffset, CUInt(stopSectorInclusive))
        WriteUInt32BigEndian(offset + AllocatedStopOffset, CUInt(allocatedStopSector))
        WriteUInt16BigEndian(offset + WidthOffset, CUShort(width))
        WriteUInt16BigEndian(offset + HeightOffset, CUShort(height))
        ' Clamped to 0..UInt32.MaxValue, so a negative length is stored as 0 and anything larger
        ' as 4,294,967,295.
        WriteUInt32BigEndian(offset + DataLengthOffset, CUInt(Math.Min(Math.Max(dataLength, 0), CLng(UInt32.MaxValue))))
        WriteUInt32BigEndian(offset + FrameCountOffset, CUInt(Math.Min(Math.Max(frameCount, 0), CLng(UInt32.MaxValue))))
        ' 25 fps becomes 2500; CInt rounds, so 29.97 becomes 2997, and rates above 655.35 are
        ' capped at 65535.
        Dim frameRateHundredths = CInt(Math.Max(frameRate, 0.0) * 100.0)
        WriteUInt16BigEndian(offset + FrameRateOffset, CUShort(Math.Min(frameRateHundredths, UShort.MaxValue)))
        WriteUInt32BigEndian(offset + CrcOffset, crc)

        ' Day, month and time parts each fit one byte, and the two-byte year covers Date's full
        ' range of 1..9999.
        _raw(offset + DayOffset) = CByte(writtenAt.Day)
        _raw(offset + MonthOffset) = CByte(writtenAt.Month)
        WriteUInt16BigEndian(offset + YearOffset, CUShort(writtenAt.Year))
        _raw(offset + HourOffset) = CByte(writtenAt.Hour)
        _raw(offset + MinuteOffset) = CByte(writtenAt.Minute)
        _raw(offset + SecondOffset) = CByte(writtenAt.Second)

        ' WriteFixedString cuts both strings to 39 characters, so each field keeps its NUL.
        WriteFixedString(offset + AliasFieldOffset, AliasFieldSize, aliasText)
        WriteFixedString(offset + NameFieldOffset, NameFieldSize, originalName)
    End Sub

    ''' <summary>
    ''' Returns the live buffer rather than a copy.
    ''' </summary>
    Public Function ToBytes() As Byte()
        Return _raw
    End Function

    ''' <summary>
    '''   Turns one slot from a real file into a recoverable hole, writing only that
    '''   slot's 512-byte file-table sector to the card. The media byte changes to
    '''   <see cref="FreeMediaType"/>; the 32-bit start sector and the media byte are
    '''   re-read first so a slot that changed since this list was built is refused
    '''   rather than freed in error.
    ''' </summary>
    Public Shared Function MarkSlotFree(writer As RawDiskWriter,
                                        slot As Integer,
                                        expectedStartSector As UInteger) As (Success As Boolean, ErrorText As String)
        ' Four slots share each 512-byte sector: slot 10 is at byte 1280, in the sector starting
        ' at byte 1024, at index 256.
        Dim absoluteOffset = CLng(slot) * EntrySize
        Dim sectorStart = absoluteOffset \ 512 * 512
        Dim indexInSector = CInt(absoluteOffset - sectorStart)

        Dim sector = writer.ReadSectors(sectorStart, 512)
        If sector Is Nothing Then
            Return (False, "Could not read the file table from the card.")
        End If

        ' Decodes the big-endian start sector from the freshly read sector, not from any in-memory
        ' table.
        Dim actualStart = CInt(sector(indexInSector + StartSectorOffset)) << 24 Or
                          CInt(sector(indexInSector + StartSectorOffset + 1)) << 16 Or
                          CInt(sector(indexInSector + StartSectorOffset + 2)) << 8 Or
                          CInt(sector(indexInSector + StartSectorOffset + 3))
        ' Refuses unless the slot still has the expected start sector and still holds a BMP or RGB
        ' file, so a free or empty slot is never re-marked.
        Dim actualMedia = sector(indexInSector)
        If actualStart <> CInt(expectedStartSector) OrElse
           (actualMedia <> MediaTypeBmp AndAlso actualMedia <> MediaTypeRgb) Then
            Return (False, "This slot changed on the card since the list was read - " &
                           "close Verify Card and open it again.")
        End If

        ' Only the media byte changes; the start, stop and allocated stop stay in place, which
        ' lets FindReusableSlot reuse the run and ScanForAppend still count it.
        sector(indexInSector) = FreeMediaType
        Return writer.WriteSectors(sectorStart, sector, 512)
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing for any stored values Date would reject, such as year 0,
    ''' month 13, 31 February or hour 24.
    ''' </summary>
    Private Function ReadTimestamp(offset As Integer) As Date?
        ' OrElse short-circuits, so DaysInMonth is called only after year and month have passed
        ' their range checks.
        Dim year = ReadUInt16BigEndian(offset + YearOffset)
        Dim month = _raw(offset + MonthOffset)
        Dim day = _raw(offset + DayOffset)
        If year < 1 OrElse year > 9999 OrElse month < 1 OrElse month > 12 OrElse
           day < 1 OrElse day > Date.DaysInMonth(year, month) Then
            Return Nothing
        End If
        Dim hour = _raw(offset + HourOffset)
        Dim minute = _raw(offset + MinuteOffset)
        Dim second = _raw(offset + SecondOffset)
        If hour > 23 OrElse minute > 59 OrElse second > 59 Then
            Return Nothing
        End If
        Return New Date(year, month, day, hour, minute, second)
    End Function

    ''' <summary>
    ''' Big-endian: bytes 00 00 12 00 give 4608.
    ''' </summary>
    Private Function ReadUInt32BigEndian(offset As Integer) As UInteger
        Return CUInt(_raw(offset)) << 24 Or
               CUInt(_raw(offset + 1)) << 16 Or
               CUInt(_raw(offset + 2)) << 8 Or
               CUInt(_raw(offset + 3))
    End Function

    Private Sub WriteUInt32BigEndian(offset As Integer, value As UInteger)
        _raw(offset) = CByte((value >> 24) And &HFFUI)
        _raw(offset + 1) = CByte((value >> 16) And &HFFUI)
        _raw(offset + 2) = CByte((value >> 8) And &HFFUI)
        _raw(offset + 3) = CByte(value And &HFFUI)
    End Sub

    ''' <summary>
    ''' The result is always in 0..65535.
    ''' </summary>
    Private Function ReadUInt16BigEndian(offset As Integer) As Integer
        Return CInt(_raw(offset)) << 8 Or CInt(_raw(offset + 1))
    End Function

    Private Sub WriteUInt16BigEndian(offset As Integer, value As UShort)
        _raw(offset) = CByte((value >> 8) And &HFFUS)
        _raw(offset + 1) = CByte(value And &HFFUS)
    End Sub

    Private Function ReadFixedString(offset As Integer, fieldSize As Integer) As String
        ' The name ends at the first NUL inside the field; a field with no NUL yields all 40
        ' bytes.
        Dim terminator = Array.IndexOf(_raw, CByte(0), offset, fieldSize)
        Dim length = If(terminator >= 0, terminator - offset, fieldSize)
        ' ASCII decoding turns any byte above 127 into '?'.
        Return System.Text.Encoding.ASCII.GetString(_raw, offset, length)
    End Function

    Private Sub WriteFixedString(offset As Integer, fieldSize As Integer, text As String)
        ' Clearing the whole field guarantees the NUL terminator is always present.
        Array.Clear(_raw, offset, fieldSize)
        ' Nothing writes an empty field, which is all NULs after the clear.
        Dim safeText = If(text, String.Empty)
        If safeText.Length > fieldSize - 1 Then
            safeText = safeText.Substring(0, fieldSize - 1)
        End If
        ' ASCII gives one byte per character, so at most fieldSize - 1 bytes are copied; non-ASCII
        ' characters become '?'.
        Dim bytes = System.Text.Encoding.ASCII.GetBytes(safeText)
        Array.Copy(bytes, 0, _raw, offset, bytes.Length)
    End Sub

    ''' <summary>
    ''' Each returned name is added to used, so repeated calls with one set yield distinct names:
    ''' "logo" twice gives "logo", then "logo0001".
    ''' </summary>
    Public Shared Function MakeUnique(rawText As String, maxChars As Integer,
                                      used As HashSet(Of String)) As String
        Dim text = If(rawText, String.Empty)
        If text.Length <= maxChars AndAlso Not used.Contains(text) Then
            used.Add(text)
            Return text
        End If
        ' Long text is cut to maxChars - 4 so the four-digit suffix keeps the total at maxChars: a
        ' 45-character name with maxChars 39 becomes its first 35 characters plus "0001".
        Dim stem = If(text.Length > maxChars - 4,
                      text.Substring(0, Math.Max(maxChars - 4, 0)),
                      text)
        ' After 9999 taken suffixes the method throws rather than return a duplicate.
        For suffix = 1 To 9999
            Dim candidate = stem & suffix.ToString("0000")
            If Not used.Contains(candidate) Then
                used.Add(candidate)
                Return candidate
            End If
        Next
        Throw New InvalidOperationException($"Could not find a unique name for ""{rawText}"" after 9999 attempts.")
    End Function

    ''' <summary>
    ''' A decoded copy of one slot; changing it does not change the table, which only SetEntry
    ''' writes.
    ''' </summary>
    Public Structure Entry
        Public Property Slot As Integer
        Public Property MediaType As Integer
        Public Property StartSector As UInteger
        Public Property StopSectorInclusive As UInteger
        Public Property AllocatedStopSector As UInteger
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property [Alias] As String
        Public Property OriginalName As String
        Public Property WrittenAt As Date?
        Public Property DataLength As Long
        Public Property FrameCount As Long
        Public Property FrameRate As Double
        Public Property Crc As UInteger
        Public Property CrcCheck As String

        ''' <summary>"12.5", or empty when no frame rate is stored.</summary>
        Public ReadOnly Property FrameRateText As String
            Get
                ' Written as Not (> 0) so a NaN rate is also treated as absent.
                If Not (FrameRate > 0) Then
                    Return String.Empty
                End If
                Return FrameRate.ToString("0.##")
            End Get
        End Property

        ''' <summary>Frame count - only meaningful for RGB clips.</summary>
        Public ReadOnly Property FrameCountText As String
            Get
                ' Always shown for RGB entries; for other types, only when a positive count is
                ' stored.
                If MediaType <> ModernCardIndex.MediaTypeRgb AndAlso FrameCount <= 0 Then
                    Return String.Empty
                End If
                Return FrameCount.ToString()
            End Get
        End Property

        ''' <summary>CRC32 as eight hex digits.</summary>
        Public ReadOnly Property CrcText As String
            Get
                Return Crc.ToString("X8")
            End Get
        End Property

        ''' <summary>Display size: the exact data length when known, otherwise the padded run.</summary>
        Public ReadOnly Property SizeText As String
            Get
                ' Falls back to the sector run when no length is stored; 1,048,576 bytes and up
                ' show in MB, so 3,145,728 bytes gives "3.00 MB".
                Dim bytes = If(DataLength > 0, DataLength, SizeBytes)
                If bytes >= 1048576 Then
                    Return (bytes / 1048576.0).ToString("0.00") & " MB"
                End If
                Return (bytes / 1024.0).ToString("0.0") & " KB"
            End Get
        End Property

        ''' <summary>Byte length to request when saving a card file to disk.</summary>
        Public ReadOnly Property DownloadLength As Long
            Get
                ' A stored length of zero or longer than the stop-sector run downloads the whole
                ' run instead.
                If DataLength <= 0 OrElse DataLength > SizeBytes Then
                    Return SizeBytes
                End If
                Return DataLength
            End Get
        End Property

        Public ReadOnly Property IsFree As Boolean
            Get
                Return MediaType = ModernCardIndex.FreeMediaType
            End Get
        End Property

        Public ReadOnly Property CanDelete As Boolean
            Get
                Return Not IsFree
            End Get
        End Property

        Public ReadOnly Property MediaTypeText As String
            Get
                If IsFree Then
                    Return "Free"
                End If
                ' Any non-free type other than RGB is shown as BMP.
                Return If(MediaType = ModernCardIndex.MediaTypeRgb, "RGB", "BMP")
            End Get
        End Property

        ''' <summary>The name the card index lists: the alias, or the original name where the alias is blank.</summary>
        Public ReadOnly Property ListedName As String
            Get
                Return If(String.IsNullOrWhiteSpace([Alias]), OriginalName, [Alias])
            End Get
        End Property

        Public ReadOnly Property WrittenText As String
            Get
                Return If(WrittenAt Is Nothing, String.Empty, WrittenAt.Value.ToString("yyyy-MM-dd HH:mm:ss"))
            End Get
        End Property
        Public ReadOnly Property SizeBytes As Long
            Get
                ' Uses the stop sector, not the allocated one: start 4096 and stop 4099 give 4
                ' sectors, 2048 bytes.
                Return (CLng(StopSectorInclusive) - CLng(StartSector) + 1) * 512
            End Get
        End Property

        Public ReadOnly Property CapacitySectors As Long
            Get
                ' Uses the allocated stop, which DecodeEntry has already raised to at least the
                ' stop sector.
                Return CLng(AllocatedStopSector) - CLng(StartSector) + 1
            End Get
        End Property
    End Structure
End Class
