Imports System.IO
Imports System.Text
Imports Xunit

''' <summary>
''' Format RAW, Convert &amp; Write in both layouts and Verify Card, on card images that the
''' kernel32 stand-in opens as volumes. Each test has a drive letter of its own.
''' </summary>
Public Class CardTests
    ''' <summary>
    ''' Four MiB of 512-byte sectors, enough for the two-file table, whose data ends at sector 4397,
    ''' about 2.25 MiB in.
    ''' </summary>
    Private Const ImageBytes As Integer = 4 * 1024 * 1024

    ''' <summary>
    ''' Passes the letter as a root path such as F:\ and fails the test at once, with the writer's
    ''' error text, if the image can't be opened; the caller owns the writer and disposes it with
    ''' Using.
    ''' </summary>
    Private Shared Function OpenCard(letter As String) As RawDiskWriter
        Dim writer As New RawDiskWriter()
        Dim opened = writer.Open(letter & ":\")
        Assert.True(opened.Ok, opened.ErrorText)
        Return writer
    End Function

    ''' <summary>Two files after the table: a 300-sector clip, then a picture of two sectors.</summary>
    Private Shared Function TwoFileTable() As ModernCardIndex
        ' SetEntry takes slot, media type, start sector, inclusive stop, allocated stop, width,
        ' height, data length, frame count, frame rate, CRC, write time, alias and original name,
        ' the order in which the round trip reads them back.
        Dim index = ModernCardIndex.CreateEmpty()
        Dim written = New Date(2026, 12, 15, 9, 30, 5)
        ' 150 frames of 16 x 32 at 2 bytes a pixel make 153,600 bytes, exactly the 300 sectors
        ' 4096 to 4395 inclusive; the CRC is the standard CRC-32 check value.
        index.SetEntry(0, ModernCardIndex.MediaTypeRgb, 4096, 4395, 4395, 16, 32, 153600, 150, 29.97, &HCBF43926UI, written, "clip", "intro")
        ' The picture starts on the sector after the clip's allocated stop.
        index.SetEntry(1, ModernCardIndex.MediaTypeBmp, 4396, 4397, 4397, 8, 8, 0, 0, 0, 0, written, "", "logo")
        Return index
    End Function

    <Fact>
    Public Sub FormatRaw_ErasesEverySector()
        ' Filling with 0xFF means a zero read back can only have come from the erase.
        TestFiles.MakeCardImage("F", 1024 * 1024, &HFF)
        Using writer = OpenCard("F")
            Dim size = writer.GetSizeBytes()
            Assert.Equal(1024L * 1024, size)
            ' A zeroed buffer as long as the whole card, written in one call; the first argument
            ' is a byte offset, not a sector number.
            Assert.True(writer.WriteSectors(0, New Byte(CInt(size) - 1) {}, CInt(size)).Ok)
            Assert.All(writer.ReadSectors(0, CInt(size)), Sub(b) Assert.Equal(0, b))
        End Using
    End Sub

    <Fact>
    Public Sub RawDiskWriter_RefusesMisalignedWritesAndMissingVolumes()
        TestFiles.MakeCardImage("A", 4096, 7)
        Using writer = OpenCard("A")
            ' Offset 100 is not on a 512-byte sector boundary.
            Assert.False(writer.WriteSectors(100, New Byte(511) {}, 512).Ok)
            ' A count of 100 bytes is not a whole number of sectors.
            Assert.False(writer.WriteSectors(0, New Byte(511) {}, 100).Ok)
            ' A refused write leaves the card as it was.
            Assert.All(writer.ReadSectors(0, 4096), Sub(b) Assert.Equal(7, b))
        End Using
        Using missing As New RawDiskWriter()
            ' No image was made for Q, and the bare letter, with no colon or backslash, still
            ' names the volume \\.\Q: in the error.
            Dim opened = missing.Open("Q")
            Assert.False(opened.Ok)
            Assert.Contains("\\.\Q:", opened.ErrorText)
            Assert.False(missing.IsOpen)
        End Using
    End Sub

    <Fact>
    Public Sub LegacyWrite_IndexReadsBackForAppendAndVerify()
        TestFiles.MakeCardImage("L", 1024 * 1024)
        Using writer = OpenCard("L")
            ' Convert & Write: the files follow the 4096-byte index, from sector 8.
            Dim index = SdCardFileIndex.CreateEmpty()
            ' An empty index offers slot 0 and sector 8, the first sector past the 4,096-byte
            ' index at 512 bytes a sector.
            Assert.Equal((0, 8L), index.ScanForAppend())
            ' Only end sectors are set; each file starts where the one before it ends, so file 0
            ' covers 8 to 308 and file 1 308 to 320, end excluded.
            index.SetEndSector(0, 308)
            index.SetEndSector(1, 320)
            Assert.True(writer.WriteSectors(0, index.ToBytes(), SdCardFileIndex.IndexByteSize).Ok)

            ' Convert & Append and Verify Card read it back off the card.
            Dim onCard = SdCardFileIndex.FromExistingBytes(writer.ReadSectors(0, SdCardFileIndex.IndexByteSize))
            ' Two entries read back, so the next slot is 2 and the next file starts at the last
            ' end, 320.
            Assert.Equal((2, 320L), onCard.ScanForAppend())
            ' Lengths come from the spans: 300 sectors x 512 = 153,600 bytes and 12 x 512 = 6,144.
            Assert.Equal({(0, 8L, 308L, 153600L), (1, 308L, 320L, 6144L)}, onCard.ListEntries())
        End Using
        ' A short header reads as a shorter list; the first empty field ends it.
        Dim shortHeader = SdCardFileIndex.FromExistingBytes({20, 0, 0, 0, 0, 0, 0, 0, 40, 0, 0, 0})
        ' One end of 20 is found before the zero bytes, so appending goes to slot 1 from sector 20
        ' and the 40 after them is ignored.
        Assert.Equal((1, 20L), shortHeader.ScanForAppend())
    End Sub

    <Fact>
    Public Sub DefineReport_LinesAndCalls()
        ' Three columns: $define and the alias padded to 32, the value padded to 32, then a quote
        ' comment with the last argument first, the two size arguments, start, end and file name.
        ' A picture's value is its start sector alone.
        Assert.Equal("$define bmp001".PadRight(32) & " 48530".PadRight(32) & "'1,11,222,48530,48911,file.bmp",
                     PositronDefineFormatter.FormatPictureLine("bmp001", 48530, 48911, 11, 222, 1, "file.bmp"))
        ' A video's value is width, height, start and end.
        Assert.Equal("$define clip".PadRight(32) & " 320,240,4096,4395".PadRight(32) & "'0,320,240,4096,4395,intro",
                     PositronDefineFormatter.FormatVideoLine("clip", 4096, 4395, 320, 240, 0, "intro"))
        ' A long alias pushes the value and comment right instead of being cut.
        Dim longAlias = New String("a"c, 60)
        ' Once the alias overflows the first column, the value gets one space before it and no
        ' padding after, so the comment follows it directly.
        Assert.Equal($"$define {longAlias} 8'0,1,1,8,9,x", PositronDefineFormatter.FormatPictureLine(longAlias, 8, 9, 1, 1, 0, "x"))
        Assert.Equal("TftBmpFromSdRaw(wX_Pos,wY_Pos,bmp001)", PositronDefineFormatter.FormatPictureCall("bmp001"))
        Assert.Equal("TftRgbFromSdRaw(wX_Pos,wY_Pos,clip,wFrameDelayUs)", PositronDefineFormatter.FormatVideoCall("clip"))
    End Sub

    <Fact>
    Public Sub ModernWrite_TableRoundTripsThroughTheCard()
        ' Filled with 0xEE so every field read back must have come from WriteTo.
        TestFiles.MakeCardImage("M", ImageBytes, &HEE)
        Using writer = OpenCard("M")
            Assert.True(TwoFileTable().WriteTo(writer).Success)
            ' ReadFrom parses the table fresh off the card, so the asserts below check the written
            ' bytes, not the object that wrote them.
            Dim onCard = ModernCardIndex.ReadFrom(writer)
            Dim entries = onCard.ListEntries()
            Assert.Equal(2, entries.Count)
            Dim clip = entries(0)
            Assert.Equal(("RGB", "clip", "intro", 4096UI, 4395UI, 16, 32), (clip.MediaTypeText, clip.ListedName, clip.OriginalName, clip.StartSector, clip.StopSectorInclusive, clip.Width, clip.Height))
            ' CrcText is the CRC as eight upper-case hex digits.
            Assert.Equal((153600L, 150L, 29.97, &HCBF43926UI, "CBF43926"), (clip.DataLength, clip.FrameCount, clip.FrameRate, clip.Crc, clip.CrcText))
            Assert.Equal(New Date(2026, 12, 15, 9, 30, 5), clip.WrittenAt.Value)
            ' A damaged year field, here 65535 on 1 January, lists the slot with no time.
            Dim damaged = onCard.ToBytes()
            ' ToBytes gives the table as it sits on the card, and FromExistingBytes parses this
            ' patched copy without touching the card; bytes 31 to 34 lie in slot 0's write time.
            damaged(31) = 1 : damaged(32) = 1 : damaged(33) = &HFF : damaged(34) = &HFF
            Assert.Null(ModernCardIndex.FromExistingBytes(damaged).ListEntries()(0).WrittenAt)
            ' The picture has no alias, so the card index lists its original name.
            Assert.Equal(("BMP", "logo"), (entries(1).MediaTypeText, entries(1).ListedName))
            ' Convert & Append goes on after the highest allocated sector.
            Assert.Equal((2, 4398L), onCard.ScanForAppend())
        End Using
    End Sub

    <Fact>
    Public Sub ModernAppend_ReusesTheFirstFreeSlotThatFits()
        Dim index = ModernCardIndex.CreateEmpty()
        ' With nothing listed, data starts at sector 4096, after the table's own sectors.
        Assert.Equal((0, 4096L), index.ScanForAppend())
        Dim written = Date.Now
        ' A free slot from 4096 to its allocated stop 5000 inclusive: 905 sectors.
        index.SetEntry(0, ModernCardIndex.FreeMediaType, 4096, 4105, 5000, 1, 1, 0, 0, 0, 0, written, "a", "a")
        index.SetEntry(1, ModernCardIndex.MediaTypeBmp, 5001, 5100, 0, 1, 1, 0, 0, 0, 0, written, "b", "b")
        index.SetEntry(2, ModernCardIndex.FreeMediaType, 5101, 5200, 5200, 1, 1, 0, 0, 0, 0, written, "c", "c")
        ' A slot listed after the first empty one is never reached.
        index.SetEntry(4, ModernCardIndex.MediaTypeBmp, 9000, 9999, 9999, 1, 1, 0, 0, 0, 0, written, "d", "d")
        Assert.Equal(0, index.FindReusableSlot(905))
        ' Slot 0 holds exactly 905 sectors, slot 2 only 100 and slot 4 is out of reach, so 906
        ' finds nothing.
        Assert.Equal(-1, index.FindReusableSlot(906))
        ' Both free slots fit 50 sectors and the first wins, not the tighter slot 2.
        Assert.Equal(0, index.FindReusableSlot(50))
        ' An allocated stop below the stop is raised to it, so slot 1 holds its own 100 sectors.
        Assert.Equal(100L, index.GetEntry(1).CapacitySectors)
        ' The next sector comes after the highest allocated stop, not after the last slot.
        index.SetEntry(2, ModernCardIndex.MediaTypeBmp, 4500, 4600, 4600, 1, 1, 0, 0, 0, 0, written, "c", "c")
        ' Slot 1's stop of 5100 is now the highest reached, so the next sector is 5101 and the
        ' next slot 3; slot 4's 9999 would have given 10000.
        Assert.Equal((3, 5101L), index.ScanForAppend())
    End Sub

    <Fact>
    Public Sub ModernWrite_NamesAreMadeUniqueAndFieldsClamped()
        ' MakeUnique records each name it returns in this set, which ignores case.
        Dim used As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Assert.Equal("logo", ModernCardIndex.MakeUnique("logo", 39, used))
        ' LOGO clashes with logo ignoring case, so it keeps its own case and gets a four-digit
        ' counter.
        Assert.Equal("LOGO0001", ModernCardIndex.MakeUnique("LOGO", 39, used))
        ' LOGO0001 is already in the set, so this one gets 0002.
        Assert.Equal("logo0002", ModernCardIndex.MakeUnique("logo", 39, used))
        Dim longName = New String("n"c, 45)
        ' A name over the 39-character limit comes back as its first 35 characters and a counter,
        ' 39 in all, though nothing clashed.
        Assert.Equal(New String("n"c, 35) & "0001", ModernCardIndex.MakeUnique(longName, 39, used))

        Dim index = ModernCardIndex.CreateEmpty()
        index.SetEntry(0, ModernCardIndex.MediaTypeRgb, 4096, 4096, 4096, 1, 1, -5, 5_000_000_000L, 1000.0, 0, Date.Now, longName, Nothing)
        Dim entry = index.GetEntry(0)
        ' Each value is clamped to its field: the negative length to 0, the count to
        ' UInteger.MaxValue and the rate of 1000 to 655.35, the highest it holds.
        Assert.Equal((0L, CLng(UInteger.MaxValue), 655.35), (entry.DataLength, entry.FrameCount, entry.FrameRate))
        ' The alias is cut to 39 characters without a counter, and Nothing becomes an empty name.
        Assert.Equal((New String("n"c, 39), ""), (entry.Alias, entry.OriginalName))
        index.SetEntry(0, ModernCardIndex.MediaTypeRgb, 4096, 4096, 4096, 1, 1, 0, -1, -2.5, 0, Date.Now, "", "")
        ' A negative count and rate go to 0, and a zero rate shows as empty text.
        Assert.Equal((0L, 0.0, ""), (index.GetEntry(0).FrameCount, index.GetEntry(0).FrameRate, index.GetEntry(0).FrameRateText))
        ' A negative start sector is not clamped: the call throws OverflowException.
        Assert.Throws(Of OverflowException)(Sub() index.SetEntry(0, 0, -1, 0, 0, 1, 1, 0, 0, 0, 0, Date.Now, "", ""))
    End Sub

    <Fact>
    Public Sub VerifyCard_FreeSlotChangesOnlyAnUnchangedSlot()
        TestFiles.MakeCardImage("V", ImageBytes)
        Using writer = OpenCard("V")
            Assert.True(TwoFileTable().WriteTo(writer).Success)
            ' The third argument is checked against slot 1's start sector on the card, 4396; 4000
            ' doesn't match, so the call fails.
            Assert.False(ModernCardIndex.MarkSlotFree(writer, 1, 4000).Success)
            Assert.True(ModernCardIndex.MarkSlotFree(writer, 1, 4396).Success)
            ' A slot already free can't be freed again.
            Assert.False(ModernCardIndex.MarkSlotFree(writer, 1, 4396).Success)
            Dim entries = ModernCardIndex.ReadFrom(writer).ListEntries()
            Assert.Equal(("RGB", False), (entries(0).MediaTypeText, entries(0).IsFree))
            ' The freed slot keeps its name and shows its type as Free.
            Assert.Equal(("Free", True, "logo"), (entries(1).MediaTypeText, entries(1).IsFree, entries(1).ListedName))
        End Using
    End Sub

    <Fact>
    Public Sub VerifyCard_DownloadsNoMoreThanTheFileOrItsRun()
        Dim entry As New ModernCardIndex.Entry With {.StartSector = 4096, .StopSectorInclusive = 4099, .AllocatedStopSector = 4099}
        ' SizeBytes is the whole run: 4 sectors inclusive x 512 = 2,048.
        Assert.Equal(2048L, entry.SizeBytes)
        ' With DataLength still 0 the download takes the whole run.
        Assert.Equal(2048L, entry.DownloadLength)
        entry.DataLength = 1500
        ' A known length shorter than the run is all that is downloaded.
        Assert.Equal(1500L, entry.DownloadLength)
        Assert.Equal("1.5 KB", entry.SizeText)
        entry.DataLength = 4096
        ' A length longer than the run is held to the run's 2,048 bytes.
        Assert.Equal(2048L, entry.DownloadLength)
    End Sub

    <Fact>
    Public Sub Crc32_IsTheStandardCrcAndSurvivesTheCard()
        Dim digits = Encoding.ASCII.GetBytes("123456789")
        ' Start at all ones, fold in, invert: the nine ASCII digits give the standard check value.
        Assert.Equal(&HCBF43926UI, Crc32.Finish(Crc32.Update(UInteger.MaxValue, digits, 0, 9)))
        ' The register carries from the first 4 bytes into the last 5 and Finish runs once at the
        ' end, so the pieces give the same CRC.
        Dim inPieces = Crc32.Update(Crc32.Update(UInteger.MaxValue, digits, 0, 4), digits, 4, 5)
        Assert.Equal(&HCBF43926UI, Crc32.Finish(inPieces))

        ' A 1,500-byte file goes out padded to three sectors, and only its own bytes are read back.
        Dim file(1535) As Byte
        ' Only the first 1,500 bytes are random; the last 36 of the 1,536 stay zero as padding to
        ' three sectors.
        Random.Shared.NextBytes(file.AsSpan(0, 1500))
        TestFiles.MakeCardImage("C", 1024 * 1024, &HAA)
        Using writer = OpenCard("C")
            ' Written at byte offset 8192, which is sector 16.
            Assert.True(writer.WriteSectors(8192, file, 1536).Ok)
            Dim readBack = writer.ReadSectors(8192, 1536)
            ' Both CRCs cover only the first 1,500 bytes, so the padding never counts.
            Assert.Equal(Crc32.Finish(Crc32.Update(UInteger.MaxValue, file, 0, 1500)),
                         Crc32.Finish(Crc32.Update(UInteger.MaxValue, readBack, 0, 1500)))
        End Using
    End Sub
End Class
