' Lets the user queue pictures and videos as grid rows, convert them with ffmpeg at a chosen size,
' rotation and background color, and then preview the results, export pictures as HEX text, or
' write the results raw onto a removable card. Every long action is guarded by _isBatchRunning and
' SetUiBusy, and the window awaits ffmpeg and hands blocking disk work to Task.Run so the UI stays
' responsive. Card writes come in two layouts. Legacy keeps a sector index at the start of the
' card, which is written once after all data. Modern keeps a slot table that can reuse freed slots
' and is saved even when a batch stops partway. Each write batch converts a row, copies it to the
' card through RawDiskWriter, records its sectors, and finally saves a text report of definition
' and call lines.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Microsoft.Win32

Partial Public Class MainWindow
    ''' <summary>
    ''' The grid rows, bound directly as JobsGrid.ItemsSource so adds and removes show at once;
    ''' Window_Loaded and RemoveRow_Click make sure at least one row, possibly an empty placeholder,
    ''' is always present.
    ''' </summary>
    Private ReadOnly Jobs As New ObservableCollection(Of ConversionJob)
    ''' <summary>
    ''' One ffmpeg/ffprobe wrapper shared by probing, converting, estimating and frame-rate lookups.
    ''' </summary>
    Private ReadOnly _ffmpeg As New FfmpegService()
    ''' <summary>
    ''' Always "#RRGGBB" upper-case hex as built in BtnPickBackgroundColor_Click, and handed to
    ''' BuildArguments for every conversion.
    ''' </summary>
    Private _backgroundColorHex As String = "#000000"
    ''' <summary>
    ''' One of 0, 90, 180 or 270, set from CmbRotation and passed to every conversion.
    ''' </summary>
    Private _rotationDegrees As Integer = 0
    ''' <summary>
    ''' Remembers whether the current rotation is 90 or 270, so the Panel Width/Height swap happens
    ''' only when that state flips.
    ''' </summary>
    Private _rotationIsQuarterTurn As Boolean = False
    ''' <summary>
    ''' HEX declarations from the latest Image to HEX run, in row order; cleared at the start of
    ''' each run and read by Copy HEX.
    ''' </summary>
    Private ReadOnly _lastHexDeclarations As New List(Of String)
    ''' <summary>
    ''' Re-entry guard: async handlers return to the message loop while awaiting, so every batch
    ''' entry point checks this first and sets it before its first Await.
    ''' </summary>
    Private _isBatchRunning As Boolean = False
    ' Named mutex held for this instance's lifetime - _instanceMutex stays
    ' referenced for as long as the window is alive.
    Private _instanceMutex As Mutex

    ''' <summary>
    ''' Runs the single-instance check first, then fills the grid, mode list and drive list, and
    ''' warns if the ffmpeg tools are missing.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim createdNew As Boolean
        ' initiallyOwned is True, and createdNew comes back False when another process already
        ' holds a mutex of this name.
        _instanceMutex = New Mutex(True, "PositronMediaFoundry_SingleInstance", createdNew)
        If Not createdNew Then
            GlassMessageDialog.Show(Me, "Another instance is already open.", "Positron Media Foundry", MessageBoxButton.OK, MessageBoxImage.Warning)
            ' Shut the app down instead of closing this window; no MainWindow was ever really open.
            Application.Current.Shutdown()
            Return
        End If

        ' Fixes number formatting on the UI thread so the "F4"/"F1" sizes and parsed numbers use a
        ' dot as the decimal separator.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        JobsGrid.ItemsSource = Jobs
        ' Placeholder row; Add Folder and the test-pattern buttons replace it when it is still the
        ' only, empty row.
        Jobs.Add(New ConversionJob())
        CmbMode.Items.Add("Legacy")
        CmbMode.Items.Add("Modern")
        ' Index 1 is "Modern", the text IsModernMode compares against.
        CmbMode.SelectedIndex = 1
        RefreshDriveList()
        ' Only a warning; conversions still try to run and ffprobe-dependent sizing is skipped by
        ' ApplyNativeSizeIfPossible.
        If Not _ffmpeg.FfmpegExists OrElse Not _ffmpeg.FfprobeExists Then
            GlassMessageDialog.Show(Me, "ffmpeg.exe / ffprobe.exe were not found next to this application. Conversion will fail until they are placed alongside the EXE.", "Missing tools", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the removable-drive list and reselects reselectLetter if it is still present, eg:
    ''' after formatting E the list is rebuilt and E is selected again; otherwise the first drive,
    ''' or nothing when no removable drive exists.
    ''' </summary>
    Private Sub RefreshDriveList(Optional reselectLetter As String = Nothing)
        Dim drives = DriveInfo.GetDrives() _
            .Where(Function(d) d.DriveType = DriveType.Removable) _
            .ToList() _
            .Select(Function(d) New DriveOption(d)) _
            .ToList()
        CmbTargetDrive.DisplayMemberPath = "Display"
        CmbTargetDrive.ItemsSource = drives
        Dim idx As Integer = If(reselectLetter Is Nothing,
            -1,
            drives.FindIndex(Function(o) String.Equals(o.Letter, reselectLetter, StringComparison.OrdinalIgnoreCase)))
        ' idx is -1 both when no letter was asked for and when the asked letter vanished, and
        ' either way the first drive is picked if there is one.
        CmbTargetDrive.SelectedIndex = If(idx >= 0, idx, If(drives.Count > 0, 0, -1))
    End Sub

    ''' <summary>
    ''' Nothing when no drive is selected; every card action checks for that and asks the user to
    ''' pick a drive.
    ''' </summary>
    Private Function GetSelectedDriveLetter() As String
        Dim o = TryCast(CmbTargetDrive.SelectedItem, DriveOption)
        Return If(o IsNot Nothing, o.Letter, Nothing)
    End Function

    ''' <summary>
    ''' Ok is True only when Windows has a mounted file system and reports its name, eg: "FAT32". A
    ''' drive that is not ready, or any exception while querying, gives Ok False with an empty name.
    ''' </summary>
    Private Function TryGetDriveFormat(driveLetter As String) As (Ok As Boolean, FormatName As String)
        Try
            Dim d As New DriveInfo(driveLetter & ":")
            If Not d.IsReady Then Return (False, String.Empty)
            Return (True, d.DriveFormat)
        Catch
            Return (False, String.Empty)
        End Try
    End Function

    ' True when Convert & Write / Convert & Append in Modern mode should run.
    Private Function IsModernMode() As Boolean
        Return String.Equals(TryCast(CmbMode.SelectedItem, String), "Modern", StringComparison.OrdinalIgnoreCase)
    End Function

    ' True when Windows sees no file system on the selected card; otherwise
    ' explains that writing needs an erased card and returns False.
    Private Function ConfirmCardErased(driveLetter As String) As Boolean
        ' A drive that cannot be queried at all also counts as having no file system here; the raw
        ' header check in ConfirmRawModeMatches still runs afterwards.
        Dim fmt = TryGetDriveFormat(driveLetter)
        If fmt.Ok Then
            GlassMessageDialog.Show(Me, $"This card currently has a {fmt.FormatName} file system on it. Convert & Write / Convert & Append " &
                                    "need an already-erased card - use Format RAW first (Format RAW itself needs the card to be FAT32; use Format System first if it isn't).",
                                    "Card not erased", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End If
        Return True
    End Function

    ' Reads the card's 4096-byte header through the raw handle and makes sure
    ' whatever is already on the card matches the mode that is about to write.
    Private Function ConfirmRawModeMatches(writer As RawDiskWriter, isModern As Boolean) As (Ok As Boolean, ErrorText As String)
        ' Only the first 4096 bytes are needed: byte 0 to 4 for Modern, byte 0 to 3 for Legacy,
        ' plus the all-zero test.
        Dim header = writer.ReadSectors(0, 4096)
        If header Is Nothing Then
            Return (False, "Could not read the card to check its current format.")
        End If
        ' An all-zero header means an erased card, which suits either mode.
        If header.All(Function(b) b = 0) Then Return (True, String.Empty)
        ' Sector count in 512-byte sectors, used as the upper bound for the start or end sector
        ' read from the header.
        Dim totalSectors = writer.GetSizeBytes() \ 512L
        If isModern Then
            ' Byte 0 holds the first slot's media type code; an empty type passes at once, and a
            ' used or freed type also needs a plausible start sector.
            Select Case header(0)
                Case ModernCardIndex.EmptyMediaType : Return (True, String.Empty)
                Case ModernCardIndex.MediaTypeBmp, ModernCardIndex.MediaTypeRgb, ModernCardIndex.FreeMediaType
                    ' Bytes 1 to 4 are the first slot's start sector, with byte 1 as the most
                    ' significant, eg: 00 00 10 00 gives 4096. The result must be at least 4096 and
                    ' below the card's sector count.
                    Dim firstStartSector = CUInt(header(1)) << 24 Or CUInt(header(2)) << 16 Or CUInt(header(3)) << 8 Or header(4)
                    If firstStartSector >= ModernCardIndex.FirstDataSector AndAlso firstStartSector < totalSectors Then Return (True, String.Empty)
            End Select
            Return (False, "This card already has data that doesn't look like the current Modern mode format - it may have been written in Legacy mode, by an earlier build using the older 96-byte table, or by something else entirely. Use Format RAW to erase it, then Convert & Write again in Modern mode.")
        Else
            ' Legacy headers start with the first file's end sector as a little-endian int32.
            Dim firstEndSector = BitConverter.ToInt32(header, 0)
            If firstEndSector >= SdCardFileIndex.FirstDataSector AndAlso firstEndSector < totalSectors Then Return (True, String.Empty)
            Return (False, "This card already has data that doesn't look like Legacy mode's format - it may have been written in Modern mode (or something else entirely). Use Format RAW to erase it, then Convert & Write again in Legacy mode.")
        End If
    End Function

    Private Sub BtnAddRow_Click(sender As Object, e As RoutedEventArgs)
        Jobs.Add(New ConversionJob())
    End Sub

    ''' <summary>
    ''' The Remove button's DataContext is its grid row, and a placeholder row is added back if the
    ''' last one is removed.
    ''' </summary>
    Private Sub RemoveRow_Click(sender As Object, e As RoutedEventArgs)
        Dim job = TryCast(DirectCast(sender, Button).DataContext, ConversionJob)
        If job IsNot Nothing Then Jobs.Remove(job)
        If Jobs.Count = 0 Then Jobs.Add(New ConversionJob())
    End Sub

    ''' <summary>
    ''' Fills empty Width/Height from another row or the panel fields, eg: with rows sized 320 x 240
    ''' a new row also gets 320 x 240, and with no sized rows and Panel fields 480 x 272 it gets 480
    ''' x 272.
    ''' </summary>
    Private Sub ApplyDefaultSizeIfEmpty(job As ConversionJob)
        ' If the user already filled Width/Height on earlier rows, any newly
        ' chosen/dropped file inherits it; otherwise the first file gets the
        ' Panel Width/Panel Height fields as its initial Width/Height.
        If String.IsNullOrWhiteSpace(job.WidthText) Then
            Dim existing = Jobs.FirstOrDefault(Function(j) j IsNot job AndAlso Not String.IsNullOrWhiteSpace(j.WidthText))
            job.WidthText = If(existing IsNot Nothing, existing.WidthText, TxtPanelWidth.Text)
        End If
        If String.IsNullOrWhiteSpace(job.HeightText) Then
            Dim existing = Jobs.FirstOrDefault(Function(j) j IsNot job AndAlso Not String.IsNullOrWhiteSpace(j.HeightText))
            job.HeightText = If(existing IsNot Nothing, existing.HeightText, TxtPanelHeight.Text)
        End If
        Dim w As Integer, h As Integer
        ' When ffprobe gave no native size, the chosen Width/Height become the native size so
        ' NativeWidth/NativeHeight are never left at zero after a valid size is entered.
        If job.NativeWidth <= 0 OrElse job.NativeHeight <= 0 Then
            If job.TryGetWidth(w) AndAlso job.TryGetHeight(h) Then
                job.NativeWidth = w
                job.NativeHeight = h
            End If
        End If
    End Sub

    Private Sub LockCheckBox_Changed(sender As Object, e As RoutedEventArgs)
        Dim cb = TryCast(sender, CheckBox)
        Dim job = TryCast(cb?.DataContext, ConversionJob)
        ' A three-state check box's null counts as checked here, so the aspect ratio stays locked.
        If job IsNot Nothing Then job.LockAspectRatio = cb.IsChecked.GetValueOrDefault(True)
    End Sub

    Private Sub CropCheckBox_Changed(sender As Object, e As RoutedEventArgs)
        Dim cb = TryCast(sender, CheckBox)
        Dim job = TryCast(cb?.DataContext, ConversionJob)
        ' Unlike the lock box, null counts as unchecked, so cropping stays off.
        If job IsNot Nothing Then job.CropToAspect = cb.IsChecked.GetValueOrDefault(False)
    End Sub

    Private Sub BtnPickBackgroundColor_Click(sender As Object, e As RoutedEventArgs)
        Using dlg As New System.Windows.Forms.ColorDialog()
            dlg.FullOpen = True
            If dlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim c = dlg.Color
                ' Eg: R=255, G=128, B=0 gives "#FF8000".
                _backgroundColorHex = $"#{c.R:X2}{c.G:X2}{c.B:X2}"
                BackgroundColorSwatch.Background = New Media.SolidColorBrush(
                    Media.Color.FromRgb(c.R, c.G, c.B))
            End If
        End Using
    End Sub

    ' 90 and 270 degrees swap the picture's width and height - handled by a
    ' straight swap of the Panel Width/Panel Height boxes, tracked through
    ' _rotationIsQuarterTurn so it happens once per change of quarter-turn state.
    Private Sub CmbRotation_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The combo's item order maps index 1 to 90, 2 to 180 and 3 to 270 degrees; any other
        ' index, including -1, means 0.
        Dim rotationDegree As Integer
        Select Case Me.CmbRotation.SelectedIndex
            Case 1 : rotationDegree = 90
            Case 2 : rotationDegree = 180
            Case 3 : rotationDegree = 270
            Case Else : rotationDegree = 0
        End Select
        Dim isQuarterTurn = rotationDegree = 90 OrElse rotationDegree = 270
        ' The is-Nothing checks keep this from running during component
        ' initialization, when SelectionChanged fires for the initial selection.
        ' Only swap when the selection changes the need for a swap,
        ' eg: 0 -> 90 -> 270 -> 0 swaps twice, entering and leaving the quarter turns.
        If Me.TxtPanelWidth IsNot Nothing AndAlso Me.TxtPanelHeight IsNot Nothing AndAlso isQuarterTurn <> _rotationIsQuarterTurn Then
            ' Eg: Panel 320 x 240 at 0 degrees becomes 240 x 320 on choosing 90, and stays so on
            ' moving to 270.
            Dim temp = Me.TxtPanelWidth.Text
            Me.TxtPanelWidth.Text = Me.TxtPanelHeight.Text
            Me.TxtPanelHeight.Text = temp
        End If
        ' The state is updated even when the boxes don't exist yet, so it always matches the
        ' current selection.
        _rotationIsQuarterTurn = isQuarterTurn
        _rotationDegrees = rotationDegree
    End Sub

    ' Keeps only the letters and digits of the file name; a name that ends up
    ' empty or not starting with a letter gets an "Img" prefix so the result
    ' is always a valid PositronDefine alias.
    Private Function SanitizeAlias(filePath As String) As String
        ' Eg: "01 My-Clip.mp4" keeps "01MyClip", which starts with a digit and so becomes
        ' "Img01MyClip"; Char.IsLetterOrDigit also keeps non-ASCII letters.
        Dim raw = Path.GetFileNameWithoutExtension(filePath)
        Dim sb As New StringBuilder()
        For Each ch As Char In raw
            If Char.IsLetterOrDigit(ch) Then sb.Append(ch)
        Next
        Dim result = sb.ToString()
        If result.Length = 0 OrElse Not Char.IsLetter(result(0)) Then
            result = "Img" & result
        End If
        Return result
    End Function

    ' Given a base alias, returns it unchanged if no OTHER row (ownerJob itself
    ' aside) currently uses it; otherwise appends four digits, "0001" up to
    ' "9999", until one hasn't been used yet - or, once all 9999 are taken,
    ' four hex characters from a new Guid.
    Private Function MakeAliasUniqueInBatch(baseAlias As String, ownerJob As ConversionJob) As String
        ' Aliases are compared case-insensitively and blank aliases are ignored, eg: base "Logo"
        ' with "logo" and "Logo0001" already used gives "Logo0002".
        Dim existing As New HashSet(Of String)(
            Jobs.Where(Function(j) j IsNot ownerJob AndAlso Not String.IsNullOrWhiteSpace(j.AliasText)).
            Select(Function(j) j.AliasText),
            StringComparer.OrdinalIgnoreCase)
        If Not existing.Contains(baseAlias) Then Return baseAlias
        For n = 1 To 9999
            Dim candidate = baseAlias & n.ToString("0000")
            If Not existing.Contains(candidate) Then Return candidate
        Next
        ' The Guid-based suffix is not checked against the set.
        Return baseAlias & Guid.NewGuid().ToString("N").Substring(0, 4)
    End Function

    ' Returns Nothing if every row has an input file of a recognized media type,
    ' a valid Width and Height and - when requireAlias is set - an alias;
    ' otherwise returns the message text naming the first row that doesn't.
    Private Function ValidateRows(rows As IEnumerable(Of ConversionJob), requireAlias As Boolean) As String
        ' Rows are checked in order and the first problem found is returned, so the user fixes one
        ' row at a time.
        Dim w As Integer, h As Integer
        For Each job In rows
            If String.IsNullOrWhiteSpace(job.InputPath) Then Return "Select an input file, or delete the row."
            If job.Kind = MediaKind.Unknown Then Return $"""{job.FileNameOnly}"" is not a recognized picture or video type."
            If Not job.TryGetWidth(w) Then Return $"Enter a valid width for ""{job.FileNameOnly}""."
            If Not job.TryGetHeight(h) Then Return $"Enter a valid height for ""{job.FileNameOnly}""."
            If requireAlias AndAlso String.IsNullOrWhiteSpace(job.AliasText) Then Return $"Enter an alias for ""{job.FileNameOnly}""."
        Next
        Return Nothing
    End Function

    ' Disables every control that could start or change a batch while one is running.
    Private Sub SetUiBusy(busy As Boolean)
        BtnAddRow.IsEnabled = Not busy
        BtnAddFolder.IsEnabled = Not busy
        BtnConvertOnly.IsEnabled = Not busy
        BtnConvertAndWrite.IsEnabled = Not busy
        BtnConvertAndAppend.IsEnabled = Not busy
        BtnImageToHex.IsEnabled = Not busy
        BtnCopyHex.IsEnabled = Not busy
        BtnTftPreview.IsEnabled = Not busy
        BtnVerifyCard.IsEnabled = Not busy
        BtnFormatSystem.IsEnabled = Not busy
        BtnFormatRaw.IsEnabled = Not busy
        BtnTestPattern1.IsEnabled = Not busy
        BtnTestPattern2.IsEnabled = Not busy
        CmbTargetDrive.IsEnabled = Not busy
        CmbMode.IsEnabled = Not busy
        CmbRotation.IsEnabled = Not busy
        TxtPanelWidth.IsEnabled = Not busy
        TxtPanelHeight.IsEnabled = Not busy
        ' Disabling the grid also disables each row's Browse, Remove and check boxes, since they
        ' live inside it.
        JobsGrid.IsEnabled = Not busy
    End Sub

    Private Sub BtnCopyHex_Click(sender As Object, e As RoutedEventArgs)
        If _lastHexDeclarations.Count = 0 Then
            GlassMessageDialog.Show(Me, "Run Image to HEX first - there's nothing generated yet to copy.", "Copy HEX", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        ' Declarations are separated by a blank line, the same joining Image to HEX uses for its
        ' preview window.
        Clipboard.SetText(String.Join(vbCrLf & vbCrLf, _lastHexDeclarations))
        GlassMessageDialog.Show(Me, $"Copied {_lastHexDeclarations.Count} HEX declaration(s) to the clipboard.", "Copy HEX", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ' Previews the row currently selected in JobsGrid (or the first usable
    ' row, if nothing's selected).
    Private Sub BtnTftPreview_Click(sender As Object, e As RoutedEventArgs)
        If _isBatchRunning Then Return
        ' Only rows with a file of a known type are previewed; startIndex is a position in this
        ' filtered list, not in Jobs.
        Dim previewJobs As List(Of ConversionJob) = Me.Jobs _
            .Where(Function(j) Not j.IsEmptyRow AndAlso j.Kind <> MediaKind.Unknown) _
            .ToList()
        If previewJobs.Count = 0 Then
            GlassMessageDialog.Show(Me, "Add a row first.", "TFT Preview", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim selectedJob = TryCast(Me.JobsGrid.SelectedItem, ConversionJob)
        ' If the selected row was filtered out, IndexOf gives -1 and the preview starts at the
        ' first usable row.
        Dim startIndex = If(selectedJob IsNot Nothing, previewJobs.IndexOf(selectedJob), -1)
        If startIndex < 0 Then startIndex = 0
        ' Only the starting row's converted output is checked here.
        If Not File.Exists(previewJobs(startIndex).OutputPath) Then
            GlassMessageDialog.Show(Me, "This row hasn't been converted yet - run Convert Only first, then Preview.", "TFT Preview", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim panelW As Integer
        ' 320 x 240 is used when a panel box is empty, not a number, or not positive;
        ' AddTestPatternRow uses the same fallback.
        If Not Integer.TryParse(Me.TxtPanelWidth.Text, panelW) OrElse panelW <= 0 Then panelW = 320
        Dim panelH As Integer
        If Not Integer.TryParse(Me.TxtPanelHeight.Text, panelH) OrElse panelH <= 0 Then panelH = 240

        Dim preview = New TftPreviewWindow()
        preview.Owner = Me
        preview.Initialize(previewJobs, startIndex, panelW, panelH)
        preview.ShowDialog()
    End Sub

    ' Opens the card and reads the entries of its Modern header table.
    Private Function ReadModernEntries(driveLetter As String) As (Ok As Boolean, ErrorText As String, Entries As List(Of ModernCardIndex.Entry))
        ' Called through Task.Run, so it touches no controls; the raw handle is closed before the
        ' entry list is handed back.
        Using writer As New RawDiskWriter()
            Dim openResult = writer.Open(driveLetter)
            If Not openResult.Ok Then Return (False, openResult.ErrorText, Nothing)
            Dim index = ModernCardIndex.ReadFrom(writer)
            If index Is Nothing Then Return (False, "Could not read the header table from the card.", Nothing)
            Return (True, String.Empty, index.ListEntries())
        End Using
    End Function

    ' Reads the Legacy sector index from the card and builds a plain-text
    ' report: the card's full size, each recorded file's sector range, and
    ' the total amount of space in use. File names and aliases aren't stored
    ' in the index, so the report points to the matching REPORTS\*.txt file.
    Private Function BuildCardReport(driveLetter As String) As (Ok As Boolean, ReportText As String)
        ' Runs inside Task.Run and touches no controls, only the raw handle opened here and closed
        ' by Using.
        Using writer As New RawDiskWriter()
            Dim openResult = writer.Open(driveLetter)
            If Not openResult.Ok Then Return (False, openResult.ErrorText)

            Dim totalBytes = writer.GetSizeBytes()
            Dim header = writer.ReadSectors(0, SdCardFileIndex.IndexByteSize)
            If header Is Nothing Then Return (False, "Could not read the sector index from the card.")
            Dim entries = SdCardFileIndex.FromExistingBytes(header).ListEntries()

            Dim sb As New StringBuilder()
            ' Sizes are divided by 1073741824 (2^30 bytes) to show GB.
            sb.AppendLine($"Card size: {totalBytes / 1073741824.0:F4} GB")
            sb.AppendLine()
            If entries.Count = 0 Then
                sb.Append("No files recorded on this card yet - use Convert & Write first.")
                Return (True, sb.ToString())
            End If
            sb.AppendLine($"{entries.Count} file(s) recorded:")
            For Each e In entries
                ' EndSectorExclusive is the exclusive end, hence the - 1 for display. SizeBytes is
                ' shown in KB.
                sb.AppendLine($"  #{e.Index}: sectors {e.StartSector}-{e.EndSectorExclusive - 1L}  ({e.SizeBytes / 1024.0:F1} KB)")
            Next
            ' EndSectorExclusive is an exclusive end sector, so the last file's end times 512 is the
            ' byte count from sector 0, index included.
            Dim usedBytes = entries.Last().EndSectorExclusive * 512L
            sb.AppendLine()
            sb.AppendLine($"Used: {usedBytes / 1073741824.0:F4} GB of {totalBytes / 1073741824.0:F4} GB")
            sb.AppendLine()
            sb.Append("File names and aliases aren't stored on the card itself - match sector ranges against the matching REPORTS\*.txt file for those.")
            Return (True, sb.ToString())
        End Using
    End Function

    ''' <summary>
    ''' Opens the Windows format dialog for the drive, then rebuilds the drive list so the new label
    ''' and size show.
    ''' </summary>
    Private Sub BtnFormatSystem_Click(sender As Object, e As RoutedEventArgs)
        If _isBatchRunning Then Return
        Dim driveLetter = GetSelectedDriveLetter()
        If driveLetter Is Nothing Then
            GlassMessageDialog.Show(Me, "Select a target drive first.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ShellFormat.ShowFormatDialog(New Interop.WindowInteropHelper(Me).Handle, driveLetter)
        RefreshDriveList(driveLetter)
    End Sub

    ' Writes zeros over the whole card in 4 MB chunks (reporting progress
    ' through `progress`), rather than one giant allocation or one call per sector.
    Private Function EraseAllSectors(writer As RawDiskWriter, totalBytes As Long, progress As IProgress(Of Double)) As (Ok As Boolean, ErrorText As String)
        ' Eg: a card of 9 MB plus 700 bytes gets two full 4 MB chunks, then 1,049,088 bytes (2049
        ' sectors), and the last 188 bytes, less than one sector, end the loop with toWrite = 0.
        Dim chunkBytes = 4L * 1024 * 1024
        ' One zero buffer is allocated once and reused for every full chunk.
        Dim zeroChunk(chunkBytes - 1) As Byte
        Dim offset As Long = 0
        Do While offset < totalBytes
            Dim remaining = totalBytes - offset
            Dim toWrite = CInt(Math.Min(chunkBytes, (remaining \ 512L) * 512L))
            If toWrite = 0 Then Exit Do
            ' Only a shorter final chunk gets its own buffer of the exact size.
            Dim chunk = If(toWrite = chunkBytes, zeroChunk, New Byte(toWrite - 1) {})
            Dim result = writer.WriteSectors(offset, chunk, toWrite)
            If Not result.Ok Then Return (False, result.ErrorText)
            offset += toWrite
            ' Called on the worker thread; the Progress passed in by BtnFormatRaw_Click posts each
            ' report back to the UI thread.
            If progress IsNot Nothing Then progress.Report(offset / totalBytes)
        Loop
        Return (True, String.Empty)
    End Function

    Private Sub BtnTestPattern1_Click(sender As Object, e As RoutedEventArgs)
        AddTestPatternRow("TestPattern1", AddressOf TestPatternGenerator.GenerateColorBars)
    End Sub

    Private Sub BtnTestPattern2_Click(sender As Object, e As RoutedEventArgs)
        AddTestPatternRow("TestPattern2", AddressOf TestPatternGenerator.GenerateClassicTv)
    End Sub

    ''' <summary>
    ''' Writes a pattern picture at the panel size into the test-patterns folder and adds it as a
    ''' row that is already sized and has an alias.
    ''' </summary>
    Private Sub AddTestPatternRow(baseName As String, generate As Func(Of String, Integer, Integer, Boolean))
        Dim w As Integer
        If Not Integer.TryParse(TxtPanelWidth.Text, w) OrElse w <= 0 Then w = 320
        Dim h As Integer
        If Not Integer.TryParse(TxtPanelHeight.Text, h) OrElse h <= 0 Then h = 240

        Dim patternPath = Path.Combine(AppPaths.TestPatternsFolder, $"{baseName}.bmp")
        generate(patternPath, w, h)

        ' Like Add Folder, a fresh batch replaces the initial empty placeholder row.
        If Jobs.Count = 1 AndAlso Jobs(0).IsEmptyRow Then Jobs.Clear()
        Dim job As New ConversionJob() With {.InputPath = patternPath}
        ' The new job is not yet in Jobs, so it is passed as owner only to match
        ' MakeAliasUniqueInBatch's signature.
        job.AliasText = MakeAliasUniqueInBatch(baseName, job)
        job.WidthText = w.ToString()
        job.HeightText = h.ToString()
        ' The pattern is generated at exactly w x h, so the native size equals the requested size.
        job.NativeWidth = w
        job.NativeHeight = h
        Jobs.Add(job)
    End Sub

    ' Adds one row for every supported picture or video directly in the chosen
    ' folder, sorted by name, each with a batch-unique alias and its size filled in.
    Private Async Sub BtnAddFolder_Click(sender As Object, e As RoutedEventArgs)
        Dim dlg As New System.Windows.Forms.FolderBrowserDialog()
        dlg.Description = "Select a folder of pictures/videos to add as rows"
        Using dlg
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return
            ' GetFiles lists only the folder itself, not subfolders, and the case-insensitive sort
            ' fixes the row order and so the order written to the card.
            Dim files = Directory.GetFiles(dlg.SelectedPath) _
                .Where(Function(f) MediaTypeDetector.Detect(f) <> MediaKind.Unknown) _
                .OrderBy(Function(f) f, StringComparer.OrdinalIgnoreCase) _
                .ToList()
            If files.Count = 0 Then
                GlassMessageDialog.Show(Me, "No supported pictures or videos were found directly in that folder.", "Add Folder", MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
            If Jobs.Count = 1 AndAlso Jobs(0).IsEmptyRow Then Jobs.Clear()
            For Each f In files
                Dim job As New ConversionJob() With {.InputPath = f}
                ' Each job is added before the next file is handled, so later aliases in the same
                ' folder see earlier ones, eg: "a.png" and "a.jpg" become "a" and "a0001".
                job.AliasText = MakeAliasUniqueInBatch(SanitizeAlias(f), job)
                ' Files are probed one after another; the UI stays responsive while each ffprobe
                ' call is awaited.
                Await ApplyNativeSizeIfPossible(job)
                ApplyDefaultSizeIfEmpty(job)
                Jobs.Add(job)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Sets the row's file; an alias the user already typed is kept, and Width/Height are filled
    ''' only if they are still empty.
    ''' </summary>
    Private Async Sub BrowseInput_Click(sender As Object, e As RoutedEventArgs)
        Dim job = TryCast(DirectCast(sender, Button).DataContext, ConversionJob)
        If job IsNot Nothing Then
            Dim dlg As New OpenFileDialog()
            dlg.Title = "Select source picture or video"
            dlg.Filter = "Pictures and videos|*.jpg;*.jpeg;*.png;*.bmp;*.gif;*.webp;*.tif;*.tiff;*.mp4;*.mov;*.avi;*.mkv;*.webm;*.wmv;*.flv;*.mpg;*.mpeg|All files|*.*"
            If dlg.ShowDialog().GetValueOrDefault() Then
                job.InputPath = dlg.FileName
                If String.IsNullOrWhiteSpace(job.AliasText) Then
                    job.AliasText = MakeAliasUniqueInBatch(SanitizeAlias(job.InputPath), job)
                End If
                Await ApplyNativeSizeIfPossible(job)
                ApplyDefaultSizeIfEmpty(job)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Needs a known media type, both size boxes empty and ffprobe present; if ffprobe reports no
    ''' positive size the boxes stay empty for ApplyDefaultSizeIfEmpty.
    ''' </summary>
    Private Async Function ApplyNativeSizeIfPossible(job As ConversionJob) As Task
        ' Width & Height boxes are filled with the native size as soon as the
        ' input file is chosen, if they are still empty.
        If job.Kind <> MediaKind.Unknown AndAlso
           String.IsNullOrWhiteSpace(job.WidthText) AndAlso
           String.IsNullOrWhiteSpace(job.HeightText) AndAlso
           _ffmpeg.FfprobeExists Then
            Dim dims = Await _ffmpeg.GetDimensionsAsync(job.InputPath)
            If dims.Width > 0 AndAlso dims.Height > 0 Then
                job.NativeWidth = dims.Width
                job.NativeHeight = dims.Height
                job.WidthText = dims.Width.ToString()
                job.HeightText = dims.Height.ToString()
            End If
        End If
    End Function

    ''' <summary>
    ''' Converts every non-empty row without touching the card; aliases aren't required and a failed
    ''' row doesn't stop the rest.
    ''' </summary>
    Private Async Sub BtnConvertOnly_Click(sender As Object, e As RoutedEventArgs)
        If _isBatchRunning Then Return
        Dim rows = Me.Jobs.Where(Function(j) Not j.IsEmptyRow).ToList()
        Dim reason = ValidateRows(rows, False)
        If reason IsNot Nothing Then
            GlassMessageDialog.Show(Me, reason, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If Not Me._ffmpeg.FfmpegExists Then
            GlassMessageDialog.Show(Me, "ffmpeg.exe was not found next to the application.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Set before the first Await so a second click during the batch is ignored.
        _isBatchRunning = True
        SetUiBusy(True)
        Try
            For Each job In rows
                Await ConvertJobToFinalOutputAsync(job)
            Next
        Finally
            SetUiBusy(False)
            _isBatchRunning = False
        End Try
    End Sub

    ' Runs one row through ffmpeg into its OutputPath, reporting progress on
    ' PbConversion and status on the grid row itself. Background color and
    ' rotation are always applied.
    Private Async Function ConvertJobToFinalOutputAsync(job As ConversionJob) As Task(Of Boolean)
        ' Converts one row and returns True only if ffmpeg succeeded and the output file exists.
        job.IsBusy = True
        job.StatusText = "Converting..."

        Me.PbConversion.Value = 0
        ' Removing the old output first means the File.Exists check below can only see a file
        ' written by this run.
        If File.Exists(job.OutputPath) Then File.Delete(job.OutputPath)

        Dim duration As Double = 0
        ' Only videos are probed for duration; pictures pass 0 to RunAsync.
        If job.Kind = MediaKind.Video Then duration = Await Me._ffmpeg.GetDurationSecondsAsync(job.InputPath)
        Dim args = Me._ffmpeg.BuildArguments(job, _backgroundColorHex, _rotationDegrees)
        ' Progress(Of T) captures the UI thread's context when it is created here, so the bar is
        ' updated on the UI thread.
        Dim progress = New Progress(Of Double)(Sub(p) Me.PbConversion.Value = p * 100)

        Dim result = Await Me._ffmpeg.RunAsync(args, duration, progress)
        job.IsBusy = False

        If result.Success AndAlso File.Exists(job.OutputPath) Then
            job.IsDone = True
            job.StatusText = "Converted"
            Return True
        Else
            job.IsDone = False
            job.StatusText = If(result.Success,
                                "Failed - ffmpeg reported success but wrote no output file.",
                                "Failed: " & result.ErrorOutput)
            Return False
        End If
    End Function

    ''' <summary>
    ''' Converts each picture row (videos are skipped) and exports it as a HEX declaration named
    ''' after its alias, then shows them all together.
    ''' </summary>
    Private Async Sub BtnImageToHex_Click(sender As Object, e As RoutedEventArgs)
        If _isBatchRunning Then Return
        Dim rows As List(Of ConversionJob) = Me.Jobs _
            .Where(Function(j) Not j.IsEmptyRow AndAlso j.Kind = MediaKind.Picture) _
            .ToList()
        If rows.Count = 0 Then
            GlassMessageDialog.Show(Me, "Add at least one picture row - video rows are skipped by Image to HEX.", "Image to HEX", MessageBoxButton.OK, MessageBoxImage.Information)
            Return
        End If
        Dim reason = ValidateRows(rows, True)
        If reason IsNot Nothing Then
            GlassMessageDialog.Show(Me, reason, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        _isBatchRunning = True
        SetUiBusy(True)
        Dim failedNames As New List(Of String)
        ' Cleared before converting, so Copy HEX only ever offers this run's declarations, and
        ' nothing if every row fails.
        _lastHexDeclarations.Clear()
        Try
            For Each job In rows
                Dim converted = Await ConvertJobToFinalOutputAsync(job)
                If Not converted Then
                    failedNames.Add(job.FileNameOnly)
                Else
                    ' The HEX text is saved beside the converted picture, eg: "out\Logo.bmp" gives
                    ' "out\Logo.txt".
                    Dim txtPath = Path.ChangeExtension(job.OutputPath, ".txt")
                    Dim hex = Rgb565HexExporter.ExportBmpToFlash16(job.OutputPath, job.AliasText, txtPath)
                    _lastHexDeclarations.Add(hex)
                    job.StatusText = "HEX written"
                End If
            Next
        Finally
            SetUiBusy(False)
            _isBatchRunning = False
        End Try

        If failedNames.Count > 0 Then
            GlassMessageDialog.Show(Me, $"HEX generation failed for: {String.Join(", ", failedNames)}. Hover that row's Status for the reason.", "Image to HEX", MessageBoxButton.OK, MessageBoxImage.Warning)
        End If

        If _lastHexDeclarations.Count > 0 Then
            Dim hexText = String.Join(vbCrLf & vbCrLf, _lastHexDeclarations)
            Dim hexWindow = New HexPreviewWindow()
            hexWindow.Owner = Me
            hexWindow.LoadContent($"Generated HEX - {_lastHexDeclarations.Count} declaration(s)", hexText)
            hexWindow.ShowDialog()
        End If
    End Sub

    ''' <summary>
    ''' Modern mode opens a window listing the slot table; Legacy mode shows a text report built
    ''' from the sector index.
    ''' </summary>
    Private Async Sub BtnVerifyCard_Click(sender As Object, e As RoutedEventArgs)
        If _isBatchRunning Then Return
        Dim driveLetter = GetSelectedDriveLetter()
        If driveLetter Is Nothing Then
            GlassMessageDialog.Show(Me, "Select a target drive first.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If IsModernMode() Then
            Await OpenVerifyCardModernAsync(driveLetter)
            Return
        End If
        _isBatchRunning = True
        SetUiBusy(True)
        Try
            ' Raw reads block, so the report is built off the UI thread and shown once it returns.
            Dim report = Await Task.Run(Function() BuildCardReport(driveLetter))
            GlassMessageDialog.Show(Me, report.ReportText, "Verify Card",
                                    MessageBoxButton.OK,
                                    If(report.Ok, MessageBoxImage.Information, MessageBoxImage.Error))
        Finally
            SetUiBusy(False)
            _isBatchRunning = False
        End Try
    End Sub

    ''' <summary>
    ''' Sets the busy flags itself, since it is called directly; Show doesn't block, so the main
    ''' window becomes usable again while the verify window is still open.
    ''' </summary>
    Private Async Function OpenVerifyCardModernAsync(driveLetter As String) As Task
        _isBatchRunning = True
        SetUiBusy(True)
        Try
            Dim check = Await Task.Run(Function() Me.ReadModernEntries(driveLetter))
            If Not check.Ok Then
                GlassMessageDialog.Show(Me, check.ErrorText, "Verify Card", MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If
            Dim verifyWindow = New VerifyCardWindow()
            verifyWindow.Owner = Me
            verifyWindow.Initialize(driveLetter, check.Entries)
            verifyWindow.Show()
        Finally
            SetUiBusy(False)
            _isBatchRunning = False
        End Try
    End Function

    ''' <summary>
    ''' Zeroes every sector of the card, which after a refresh shows as "(not formatted)", the state
    ''' Convert &amp; Write expects.
    ''' </summary>
    Private Async Sub BtnFormatRaw_Click(sender As Object, e As RoutedEventArgs)
        If _isBatchRunning Then Return
        Dim driveLetter = GetSelectedDriveLetter()
        If driveLetter Is Nothing Then
            GlassMessageDialog.Show(Me, "Select a target drive first.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim fmt = TryGetDriveFormat(driveLetter)
        ' The card must be mounted as FAT32 before erasing; a card that is already raw is refused
        ' here.
        If Not fmt.Ok OrElse Not String.Equals(fmt.FormatName, "FAT32", StringComparison.OrdinalIgnoreCase) Then
            GlassMessageDialog.Show(Me, "Format RAW needs the card to currently be FAT32 - use Format System first if it isn't.", "Format RAW", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        If GlassMessageDialog.Show(Me, "This erases every sector on the card, starting from sector 0. There's no undo. Continue?", "Format RAW", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then Return

        _isBatchRunning = True
        SetUiBusy(True)
        Me.LblWrittenGb.Text = "0.0000 GB"
        Me.PbConversion.Value = 0
        Try
            Using writer As New RawDiskWriter()
                Dim openResult = writer.Open(driveLetter)
                If Not openResult.Ok Then
                    GlassMessageDialog.Show(Me, openResult.ErrorText, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                Dim totalBytes = writer.GetSizeBytes()
                Dim progress As IProgress(Of Double) = New Progress(Of Double)(Sub(p)
                                                                                   Me.PbConversion.Value = p * 100
                                                                                   ' Eg: p = 0.5 on a 32 GB card shows "16.0000 GB".
                                                                                   Me.LblWrittenGb.Text = (p * totalBytes / 1073741824.0).ToString("F4") & " GB"
                                                                               End Sub)
                ' The writer is used on the worker thread; the Await keeps Using from closing it
                ' before the erase ends.
                Dim result = Await Task.Run(Function() EraseAllSectors(writer, totalBytes, progress))
                If Not result.Ok Then
                    GlassMessageDialog.Show(Me, $"Format RAW failed: {result.ErrorText}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                Me.LblWrittenGb.Text = (totalBytes / 1073741824.0).ToString("F4") & " GB"
                GlassMessageDialog.Show(Me, "Format RAW complete - the card is fully erased.", "Format RAW", MessageBoxButton.OK, MessageBoxImage.Information)
            End Using
            ' Runs after Using has closed the raw handle, so the drive is re-read in its erased
            ' state.
            Me.RefreshDriveList(driveLetter)
        Finally
            SetUiBusy(False)
            _isBatchRunning = False
        End Try
    End Sub

    Private Async Sub BtnConvertAndWrite_Click(sender As Object, e As RoutedEventArgs)
        ' The mode chosen at click time picks the card layout for the whole batch.
        If IsModernMode() Then
            Await RunModernWriteBatchAsync(False)
        Else
            Await RunWriteBatchAsync(False)
        End If
    End Sub

    Private Async Sub BtnConvertAndAppend_Click(sender As Object, e As RoutedEventArgs)
        If IsModernMode() Then
            Await RunModernWriteBatchAsync(True)
        Else
            Await RunWriteBatchAsync(True)
        End If
    End Sub

    ''' <summary>
    ''' Legacy write: after the erase, validation, confirm and mode checks, it converts and writes
    ''' each row in turn and writes the sector index at sector 0 only after all rows succeed.
    ''' </summary>
    Private Async Function RunWriteBatchAsync(append As Boolean) As Task
        If _isBatchRunning Then Return
        Dim driveLetter = GetSelectedDriveLetter()
        If driveLetter Is Nothing Then
            GlassMessageDialog.Show(Me, "Select a target drive first.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Windows must see no file system; the raw header is checked after the handle is opened.
        If Not ConfirmCardErased(driveLetter) Then Return
        Dim rows As List(Of ConversionJob) = Me.Jobs.Where(Function(j) Not j.IsEmptyRow).ToList()
        If rows.Count = 0 Then
            GlassMessageDialog.Show(Me, "Add at least one row.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim reason = ValidateRows(rows, True)
        If reason IsNot Nothing Then
            GlassMessageDialog.Show(Me, reason, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        If append Then
            If GlassMessageDialog.Show(Me, "This appends to whatever is already on the card. Continue?", "Convert & Append", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        Else
            If GlassMessageDialog.Show(Me, "This writes over the card from the beginning. Continue?", "Convert & Write", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then Return
        End If

        _isBatchRunning = True
        SetUiBusy(True)
        Me.LblWrittenGb.Text = "0.0000 GB"
        Try
            Using writer As New RawDiskWriter()
                Dim openResult = writer.Open(driveLetter)
                If Not openResult.Ok Then
                    GlassMessageDialog.Show(Me, openResult.ErrorText, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                Dim modeMatch = ConfirmRawModeMatches(writer, False)
                If Not modeMatch.Ok Then
                    GlassMessageDialog.Show(Me, modeMatch.ErrorText, "Card format mismatch", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                Dim cardBytes = writer.GetSizeBytes()

                Dim index As SdCardFileIndex
                Dim fileCount As Integer
                Dim appendAt As Long
                If append Then
                    ' Append continues the index on the card: ScanForAppend gives how many files
                    ' are recorded and the sector where the next file starts.
                    Dim header = writer.ReadSectors(0, SdCardFileIndex.IndexByteSize)
                    If header Is Nothing Then
                        GlassMessageDialog.Show(Me, "Could not read the existing sector index from the card.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    index = SdCardFileIndex.FromExistingBytes(header)
                    Dim scan = index.ScanForAppend()
                    fileCount = scan.FileCount
                    appendAt = scan.NextStartSector * 512L
                Else
                    index = SdCardFileIndex.CreateEmpty()
                    fileCount = 0
                    ' A fresh write places the first file directly after the index bytes.
                    appendAt = SdCardFileIndex.IndexByteSize
                End If

                ' Totals the estimated size of every row so the batch can be
                ' compared against the size of the card.
                Dim batchBytes As Long = 0
                For Each job In rows
                    ' Estimates run one after another, and videos each need two ffprobe calls.
                    batchBytes += Await EstimateJobByteSizeAsync(job)
                Next
                Me.LblBatchSizeGb.Text = (batchBytes / 1073741824.0).ToString("F4") & " GB"
                ' 2097152 bytes (2 MB) of the card are held back, eg: a card of 8,589,934,592
                ' bytes allows at most 8,587,837,440 bytes of index, existing data and batch.
                If batchBytes + appendAt > cardBytes - 2097152 Then
                    GlassMessageDialog.Show(Me, $"Batch size {(batchBytes + appendAt) / 1048576.0:F1} MB will not fit on a " &
                        $"{cardBytes / 1048576.0:F1} MB card.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                Dim report As New StringBuilder()     ' definition line for every row
                Dim calls As New StringBuilder()      ' call line for every row
                Dim byteOffset As Long = appendAt     ' destination byte on the card
                Dim currIdx = fileCount               ' index on the card
                Dim writtenBytes As Long = 0
                Dim w As Integer, h As Integer

                ' Any early Return in this loop leaves the index at sector 0 as it was, since it
                ' is written only after the loop.
                For Each job In rows
                    Dim converted = Await ConvertJobToFinalOutputAsync(job)
                    If Not converted Then
                        GlassMessageDialog.Show(Me, $"Conversion failed for ""{job.FileNameOnly}"". Nothing further was written.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    job.IsBusy = True
                    job.StatusText = "Writing to card..."
                    Dim progress As IProgress(Of Double) = New Progress(Of Double)(Sub(p) Me.PbConversion.Value = p * 100)
                    ' The lambda captures startByte, a value fixed for this row, rather than
                    ' byteOffset, which the loop advances.
                    Dim startByte = byteOffset
                    Dim result = Await Task.Run(Function() WriteFileToCard(writer, job.OutputPath, startByte, progress))
                    If Not result.Ok Then
                        job.IsBusy = False
                        GlassMessageDialog.Show(Me, $"Failed writing ""{job.FileNameOnly}"" to the card: {result.ErrorText}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                    job.TryGetWidth(w)
                    job.TryGetHeight(h)
                    Dim startSector = byteOffset \ 512L
                    ' Eg: byteOffset 2,097,152 (sector 4096) and 153,600 padded bytes (300
                    ' sectors) give start 4096 and exclusive end 4396, reported as last sector
                    ' 4395.
                    Dim endSector = (byteOffset + result.PaddedBytes) \ 512L
                    If job.Kind = MediaKind.Picture Then
                        report.AppendLine(PositronDefineFormatter.FormatPictureLine(job.AliasText, startSector, endSector - 1L, w, h, currIdx, job.FileNameOnly))
                        calls.AppendLine(PositronDefineFormatter.FormatPictureCall(job.AliasText))
                    Else
                        report.AppendLine(PositronDefineFormatter.FormatVideoLine(job.AliasText, startSector, endSector - 1L, w, h, currIdx, job.FileNameOnly))
                        calls.AppendLine(PositronDefineFormatter.FormatVideoCall(job.AliasText))
                    End If

                    ' Legacy entries hold only the exclusive end sector, each file starting where
                    ' the previous one ended; currIdx carries on from the files already on the
                    ' card.
                    index.SetEndSector(currIdx, endSector)
                    currIdx += 1
                    byteOffset += result.PaddedBytes
                    writtenBytes += result.PaddedBytes
                    Me.LblWrittenGb.Text = (writtenBytes / 1073741824.0).ToString("F4") & " GB"
                    job.IsBusy = False
                    job.IsDone = True
                    job.StatusText = "Written"
                Next

                ' The whole index is rewritten in one call, counting both existing and new
                ' entries.
                Dim indexWrite = writer.WriteSectors(0, index.ToBytes(), SdCardFileIndex.IndexByteSize)
                If Not indexWrite.Ok Then
                    GlassMessageDialog.Show(Me, $"Failed writing the sector index: {indexWrite.ErrorText}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                SaveAndOpenReport(report, calls)
                GlassMessageDialog.Show(Me, "All done!", "Positron Media Foundry", MessageBoxButton.OK, MessageBoxImage.Information)
            End Using
        Finally
            SetUiBusy(False)
            _isBatchRunning = False
        End Try
    End Function

    ''' <summary>
    ''' Modern write: fills freed slots that are large enough first, otherwise appends new slots
    ''' after the last one, and saves the slot table at the end or when the batch stops partway.
    ''' </summary>
    Private Async Function RunModernWriteBatchAsync(append As Boolean) As Task
        If _isBatchRunning Then Return
        Dim driveLetter = GetSelectedDriveLetter()
        If driveLetter Is Nothing Then
            GlassMessageDialog.Show(Me, "Select a target drive first.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If Not ConfirmCardErased(driveLetter) Then Return
        Dim rows As List(Of ConversionJob) = Me.Jobs.Where(Function(j) Not j.IsEmptyRow).ToList()
        If rows.Count = 0 Then
            GlassMessageDialog.Show(Me, "Add at least one row.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim reason = ValidateRows(rows, True)
        If reason IsNot Nothing Then
            GlassMessageDialog.Show(Me, reason, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        If append Then
            If GlassMessageDialog.Show(Me, "This appends to whatever is already on the card. Continue?", "Convert & Append", MessageBoxButton.YesNo, MessageBoxImage.Question) <> MessageBoxResult.Yes Then Return
        Else
            If GlassMessageDialog.Show(Me, "This writes over the card from the beginning. Continue?", "Convert & Write", MessageBoxButton.YesNo, MessageBoxImage.Warning) <> MessageBoxResult.Yes Then Return
        End If

        _isBatchRunning = True
        SetUiBusy(True)
        Me.LblWrittenGb.Text = "0.0000 GB"
        Try
            Using writer As New RawDiskWriter()
                Dim openResult = writer.Open(driveLetter)
                If Not openResult.Ok Then
                    GlassMessageDialog.Show(Me, openResult.ErrorText, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                Dim modeMatch = ConfirmRawModeMatches(writer, True)
                If Not modeMatch.Ok Then
                    GlassMessageDialog.Show(Me, modeMatch.ErrorText, "Card format mismatch", MessageBoxButton.OK, MessageBoxImage.Warning)
                    Return
                End If
                Dim cardBytes = writer.GetSizeBytes()
                Dim totalSectors As Long = cardBytes \ 512L

                ' Appending continues the header table already on the card;
                ' writing from the beginning starts an empty one.
                Dim index As ModernCardIndex
                If append Then
                    index = ModernCardIndex.ReadFrom(writer)
                    If index Is Nothing Then
                        GlassMessageDialog.Show(Me, "Could not read the existing header table from the card.", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                        Return
                    End If
                Else
                    index = ModernCardIndex.CreateEmpty()
                End If

                Dim existingEntries = index.ListEntries()
                ' Aliases and original names of occupied slots are collected so MakeUnique can
                ' keep new entries from clashing with files already on the card.
                Dim usedAliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                Dim usedOriginalNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each ent In existingEntries.Where(Function(x) Not x.IsFree)
                    usedAliases.Add(ent.Alias)
                    usedOriginalNames.Add(ent.OriginalName)
                Next

                ' SlotCount is the next header index to use and NextFreeSector the first sector
                ' after the last slot.
                Dim scan = index.ScanForAppend()
                Dim nextHdr As Integer = scan.SlotCount
                Dim nextSector As Long = scan.NextFreeSector

                Dim freeSlots = existingEntries.Where(Function(x) x.IsFree).ToList()
                ' Freed slots count toward free space, as they can be reused.
                Dim freeSlotSectors As Long = freeSlots.Sum(Function(x) x.CapacitySectors)

                ' Totals the estimated size of every row so the batch can be
                ' compared against the space left on the card, free slots included.
                Dim batchBytes As Long = 0
                For Each job In rows
                    batchBytes += Await EstimateJobByteSizeAsync(job)
                Next
                Me.LblBatchSizeGb.Text = (batchBytes / 1073741824.0).ToString("F4") & " GB"
                ' Eg: 1,000,000 sectors, next free sector 10,000 and 2,000 sectors in freed slots
                ' give (1,000,000 - 4096 - 10,000 + 2,000) x 512 = 505,806,848 bytes.
                Dim availableBytes = (totalSectors - 4096L - nextSector + freeSlotSectors) * 512L
                If batchBytes > availableBytes Then
                    GlassMessageDialog.Show(Me,
                        $"Batch size {batchBytes / 1048576.0:F1} MB will not fit - at most " &
                        $"{Math.Max(availableBytes, 0L) / 1048576.0:F1} MB is available on this card, counting free slots.",
                        "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                ' Assumes each freed slot takes one row, eg: 10 headers used, 3 of them free, and
                ' 5 rows need 2 new headers, so 12 must not exceed MaxEntries; the loop still
                ' checks each file's fit.
                If nextHdr + Math.Max(rows.Count - freeSlots.Count, 0) > ModernCardIndex.MaxEntries Then
                    GlassMessageDialog.Show(Me,
                        $"This card's file table holds {ModernCardIndex.MaxEntries} slots; {nextHdr} are already used " &
                        $"({freeSlots.Count} of them free for reuse) and this batch has {rows.Count} files.",
                        "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                Dim report As New StringBuilder()     ' definition line for every row
                Dim calls As New StringBuilder()      ' call line for every row
                Dim writtenBytes As Long = 0          ' bytes written to the card in this batch
                Dim filesWritten As Integer = 0       ' files recorded in the table in this batch
                Dim reusedSlots As Integer = 0        ' how many of them went into freed slots

                ' Saves the header table if anything was written; reports a failure.
                Dim saveTable As Func(Of Boolean) =
                    Function() As Boolean
                        ' With nothing written the table is left untouched, so a failure on the
                        ' first row changes nothing on the card.
                        If filesWritten = 0 Then Return True
                        Dim tableWrite = index.WriteTo(writer)
                        If Not tableWrite.Success Then
                            GlassMessageDialog.Show(Me, $"Failed writing the file table: {tableWrite.ErrorText}", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                            Return False
                        End If
                        Return True
                    End Function

                ' Stops the batch: keeps what was already written, then shows the error.
                Dim failBatch As Action(Of String) =
                    Sub(message As String)
                        ' The table is saved before the error is shown, so files written earlier
                        ' in this batch stay listed on the card.
                        saveTable.Invoke()
                        Dim savedNote = If(filesWritten > 0, $" The {filesWritten} file(s) written before this were saved to the card's table.", String.Empty)
                        GlassMessageDialog.Show(Me, message & savedNote, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
                    End Sub

                Dim width As Integer, height As Integer
                For Each job In rows
                    Dim converted = Await ConvertJobToFinalOutputAsync(job)
                    If Not converted Then
                        failBatch($"Conversion failed for ""{job.FileNameOnly}"". Nothing further was written.")
                        Return
                    End If

                    ' A freed slot large enough is reused first; otherwise the
                    ' file goes after the last slot.
                    Dim fileBytes = New FileInfo(job.OutputPath).Length
                    ' Eg: a 153,601-byte output needs 301 sectors; an empty file still reserves 1
                    ' sector.
                    Dim neededSectors = Math.Max(CLng(Math.Ceiling(fileBytes / 512.0)), 1L)
                    ' FindReusableSlot gives -1 when no freed slot is big enough; a reused slot
                    ' keeps its old allocated stop sector, so its full capacity stays reserved.
                    Dim reusableIndex = index.FindReusableSlot(neededSectors)
                    Dim slotIndex As Integer
                    Dim startSector As Long
                    Dim allocatedStopSector As Long
                    Dim reused As Boolean
                    If reusableIndex >= 0 Then
                        Dim slot = index.GetEntry(reusableIndex)
                        slotIndex = reusableIndex
                        startSector = slot.StartSector
                        allocatedStopSector = slot.AllocatedStopSector
                        reused = True
                    Else
                        If nextHdr >= ModernCardIndex.MaxEntries Then
                            failBatch($"No free slot is large enough for ""{job.FileNameOnly}"" and the file table is full.")
                            Return
                        End If
                        ' The last 4096 sectors of the card are never given to a new slot, the
                        ' same margin used for availableBytes.
                        If nextSector + neededSectors > totalSectors - 4096L Then
                            failBatch($"No free slot is large enough for ""{job.FileNameOnly}"" and there's no room left after the last slot.")
                            Return
                        End If
                        slotIndex = nextHdr
                        startSector = nextSector
                        ' A new slot is sized exactly to the file, so its allocated and actual
                        ' stop sectors match.
                        allocatedStopSector = startSector + neededSectors - 1L
                        reused = False
                    End If

                    job.IsBusy = True
                    job.StatusText = "Writing to card..."
                    Dim progress As IProgress(Of Double) = New Progress(Of Double)(Sub(p) Me.PbConversion.Value = p * 100)
                    Dim startByte = startSector * 512L
                    Dim result = Await Task.Run(Function() WriteFileToCard(writer, job.OutputPath, startByte, progress))
                    If Not result.Ok Then
                        job.IsBusy = False
                        failBatch($"Failed writing ""{job.FileNameOnly}"" to the card: {result.ErrorText}")
                        Return
                    End If

                    job.TryGetWidth(width)
                    job.TryGetHeight(height)
                    ' stopSector is inclusive and follows the file itself, while
                    ' allocatedStopSector may lie further out for a reused slot.
                    Dim stopSector = startSector + neededSectors - 1L
                    ' Videos are stored as raw frames with the RGB type code, and pictures with
                    ' the BMP type code.
                    Dim kindCode = If(job.Kind = MediaKind.Video, ModernCardIndex.MediaTypeRgb, ModernCardIndex.MediaTypeBmp)
                    Dim entryAlias = ModernCardIndex.MakeUnique(job.AliasText, ModernCardIndex.AliasMaxChars, usedAliases)
                    Dim baseName = Path.GetFileNameWithoutExtension(job.InputPath)
                    ' The original name comes from the input file, not the converted output, and
                    ' like the alias it is made unique against the names already in use.
                    Dim originalName = ModernCardIndex.MakeUnique(baseName, ModernCardIndex.NameMaxChars, usedOriginalNames)
                    Dim frameCount As Long = 0
                    Dim frameRate As Double = 0
                    If job.Kind = MediaKind.Video AndAlso width > 0 AndAlso height > 0 Then
                        ' Each frame takes width x height x 2 bytes, eg: at 320 x 240 a frame is
                        ' 153,600 bytes, so 15,360,000 bytes give 100 frames.
                        frameCount = result.FileBytesWritten \ (CLng(width) * height * 2L)
                        frameRate = Await _ffmpeg.GetFrameRateAsync(job.InputPath)
                    End If

                    ' The entry records the actual file length and its CRC-32 from
                    ' WriteFileToCard, not the sector-padded size.
                    index.SetEntry(slotIndex, kindCode, startSector, stopSector, allocatedStopSector, width, height,
                                   result.FileBytesWritten, frameCount, frameRate, result.Crc, DateTime.Now, entryAlias, originalName)
                    filesWritten += 1
                    ' A reused slot leaves the end of the table and the next free sector where
                    ' they were; a new slot moves both past itself.
                    If reused Then
                        reusedSlots += 1
                    Else
                        nextHdr += 1
                        nextSector = allocatedStopSector + 1L
                    End If

                    If job.Kind = MediaKind.Picture Then
                        report.AppendLine(PositronDefineFormatter.FormatPictureLine(entryAlias, startSector, stopSector, width, height, slotIndex, originalName))
                        calls.AppendLine(PositronDefineFormatter.FormatPictureCall(entryAlias))
                    Else
                        report.AppendLine(PositronDefineFormatter.FormatVideoLine(entryAlias, startSector, stopSector, width, height, slotIndex, originalName))
                        calls.AppendLine(PositronDefineFormatter.FormatVideoCall(entryAlias))
                    End If

                    ' The written total counts whole sectors, matching the space taken on the
                    ' card.
                    writtenBytes += neededSectors * 512L
                    Me.LblWrittenGb.Text = (writtenBytes / 1073741824.0).ToString("F4") & " GB"
                    job.IsBusy = False
                    job.IsDone = True
                    job.StatusText = If(reused, $"Written (reused slot {slotIndex})", "Written")
                Next

                ' The table is saved once after the loop, and on failure the batch stops before
                ' the report.
                If Not saveTable.Invoke() Then Return

                SaveAndOpenReport(report, calls)
                Dim doneText = If(reusedSlots > 0,
                    $"All done! {filesWritten} file(s) written, {reusedSlots} of them into freed slots.",
                    "All done!")
                GlassMessageDialog.Show(Me, doneText, "Positron Media Foundry", MessageBoxButton.OK, MessageBoxImage.Information)
            End Using
        Finally
            SetUiBusy(False)
            _isBatchRunning = False
        End Try
    End Function

    ' Estimates the bytes one row will take on the card: width * height * 2
    ' bytes plus 64 for a picture; for a video, width * height * 2 bytes for
    ' every frame of its duration at its frame rate.
    Private Async Function EstimateJobByteSizeAsync(job As ConversionJob) As Task(Of Long)
        ' Rows have already passed ValidateRows, so Width and Height parse here, eg: a 320 x 240
        ' picture is 153,664 bytes, and a 320 x 240 video of 10 s at 25 fps is 38,400,000 bytes.
        Dim w As Integer, h As Integer
        job.TryGetWidth(w)
        job.TryGetHeight(h)
        If job.Kind = MediaKind.Picture Then
            Return CLng(w) * h * 2L + 64L
        End If
        Dim durationSeconds = Await Me._ffmpeg.GetDurationSecondsAsync(job.InputPath)
        Dim fps = Await Me._ffmpeg.GetFrameRateAsync(job.InputPath)
        Return CLng(w * h * 2 * durationSeconds * fps)
    End Function

    ' Copies one converted output file onto the card in 1 MB chunks starting at
    ' startByte, padding the last chunk to a whole sector. Returns the padded
    ' length, the file length and the file's CRC-32.
    Private Function WriteFileToCard(writer As RawDiskWriter, sourcePath As String, startByte As Long, progress As IProgress(Of Double)) As (Ok As Boolean, PaddedBytes As Long, ErrorText As String, FileBytesWritten As Long, Crc As UInteger)
        ' Runs inside Task.Run, so it touches no controls; progress reports go through the
        ' Progress passed in by the caller.
        Using source As New FileStream(sourcePath, FileMode.Open, FileAccess.Read)
            Dim fileLen = source.Length
            ' Eg: a 1,048,676-byte file spans 2049 sectors, or 1,049,088 bytes: one full 1 MB
            ' chunk, then 100 bytes padded to 512.
            Dim sectorSpanSize = CLng(Math.Ceiling(fileLen / 512.0)) * 512L
            ' The CRC runs from UInteger.MaxValue through Crc32.Update and Crc32.Finish, and
            ' covers only the file's bytes, not the zero padding.
            Dim runningCrc As UInteger = UInteger.MaxValue
            ' An empty file writes nothing and reports 0 padded bytes.
            If fileLen = 0 Then Return (True, 0L, String.Empty, 0L, Crc32.Finish(runningCrc))
            Dim currentByte As Long = startByte
            Dim processedBytes As Long = 0
            Do While processedBytes < fileLen
                Dim remaining = fileLen - processedBytes
                Dim chunk = CInt(Math.Min(1048576L, remaining))
                Dim isLastChunk = processedBytes + chunk >= fileLen
                Dim writeLength = chunk
                ' Only the final chunk can be shorter than a sector multiple; every earlier chunk
                ' is exactly 1 MB, which is already whole sectors.
                If isLastChunk AndAlso chunk Mod 512 <> 0 Then
                    writeLength = CInt(Math.Ceiling(chunk / 512.0)) * 512
                End If
                ' A new buffer starts zeroed, so the bytes after chunk in the last buffer are the
                ' zero padding written to the card.
                Dim buffer(writeLength - 1) As Byte
                ' ReadExactly throws if the file yields fewer bytes than asked, instead of
                ' returning a short read.
                source.ReadExactly(buffer, 0, chunk)
                runningCrc = Crc32.Update(runningCrc, buffer, 0, chunk)
                Dim writeResult = writer.WriteSectors(currentByte, buffer, writeLength)
                If Not writeResult.Ok Then
                    ' A failed write returns a CRC of 0 along with the device's error text.
                    Return (False, sectorSpanSize, writeResult.ErrorText, fileLen, 0UI)
                End If
                currentByte += writeLength
                processedBytes += chunk
                If progress IsNot Nothing Then progress.Report(processedBytes / fileLen)
            Loop
            Return (True, sectorSpanSize, String.Empty, fileLen, Crc32.Finish(runningCrc))
        End Using
    End Function

    ' Writes the definition lines and the call lines to a time-stamped file in
    ' the reports folder and opens it.
    Private Sub SaveAndOpenReport(reportBuilder As StringBuilder, callsBuilder As StringBuilder)
        ' The file holds all definition lines, a blank line, then all call lines.
        Dim combined As New StringBuilder()
        combined.Append(reportBuilder)
        combined.AppendLine()
        combined.AppendLine()
        combined.Append(callsBuilder)

        ' Named by the local time to the second, so a second batch within the same second writes
        ' to the same file.
        Dim reportPath = Path.Combine(AppPaths.ReportsFolder, DateTime.Now.ToString("yyyy-MM-dd___HH-mm-ss") & ".txt")
        File.WriteAllText(reportPath, combined.ToString())
        If File.Exists(reportPath) Then
            ' UseShellExecute opens the .txt with whatever program Windows associates with it.
            Process.Start(New ProcessStartInfo(reportPath) With {.UseShellExecute = True})
        End If
    End Sub

    ''' <summary>
    ''' One entry in the target drive list: the bare letter, used for raw access and format queries,
    ''' plus the text shown in the combo box.
    ''' </summary>
    Private Class DriveOption
        Public ReadOnly Property Letter As String
        Public ReadOnly Property Display As String

        Public Sub New(drive As DriveInfo)
            ' Eg: Name "E:\" gives Letter "E".
            Letter = drive.Name.TrimEnd("\"c, ":"c)
            If Not drive.IsReady Then
                ' A card with no file system Windows can read is not ready, which is how an erased
                ' card appears.
                Display = $"{Letter}: (not formatted)"
                Return
            End If
            Dim label As String
            Try
                label = drive.VolumeLabel
            Catch
                label = String.Empty
            End Try
            Dim name = If(String.IsNullOrWhiteSpace(label), "Removable Disk", label)
            Dim sizeGb = drive.TotalSize / 1073741824.0
            ' Eg: an unlabeled 31,914,983,424-byte card shows "Removable Disk (E:) - 29.7 GB".
            Display = $"{name} ({Letter}:) - {sizeGb:F1} GB"
        End Sub
    End Class

End Class
