Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class VerifyCardWindow

    Private _driveLetter As String
    Private _entries As List(Of ModernCardIndex.Entry)

    ' True while a card read or write runs on a worker thread; guards against starting
    ' a second one at the same time.
    Private _isCardBusy As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub Initialize(driveLetter As String, entries As List(Of ModernCardIndex.Entry))
        _driveLetter = driveLetter
        _entries = entries

        ' The grid is bound to this same list, and a List raises no change events, so every
        ' replacement in _entries needs EntriesGrid.Items.Refresh() to show.
        EntriesGrid.ItemsSource = entries
        UpdateSummary()
    End Sub

    Private Sub UpdateSummary()
        If _entries.Count = 0 Then
            lblSummary.Text = $"Drive {_driveLetter}: - no files recorded yet. Use Convert & Write first."
            Return
        End If

        Dim freeSlots = _entries.Where(Function(x) x.IsFree).Count()
        Dim files = _entries.Count - freeSlots
        ' Freed slots stay in the index, so they still count toward the used total here.
        lblSummary.Text = $"Drive {_driveLetter}: - {files} file(s), {freeSlots} free slot(s) for reuse, " &
                          $"{_entries.Count} of {ModernCardIndex.MaxEntries} slots used."
    End Sub

    ' Walks up the visual tree from an element, falling back to the logical tree for
    ' elements that are not visuals.
    Private Shared Function FindAncestor(Of T As DependencyObject)(child As DependencyObject) As T
        ' VisualTreeHelper.GetParent throws for anything that is not a Visual or Visual3D, such as
        ' a Run inside a TextBlock, which is why the logical tree is used for those.
        Dim current As DependencyObject = child
        While current IsNot Nothing
            If TypeOf current Is T Then Return CType(current, T)

            If TypeOf current Is Media.Visual OrElse TypeOf current Is Media.Media3D.Visual3D Then
                current = VisualTreeHelper.GetParent(current)
            Else
                current = LogicalTreeHelper.GetParent(current)
            End If
        End While
        Return Nothing
    End Function

    ' Frees one slot in the card's index. Opens its own RawDiskWriter handle onto the
    ' volume so it can run on a background thread via Task.Run.
    Private Function FreeSlotOnCard(driveLetter As String, entry As ModernCardIndex.Entry) As (Ok As Boolean, Message As String)
        Using writer As New RawDiskWriter()
            Dim openResult = writer.Open(driveLetter)
            If Not openResult.Ok Then Return (False, openResult.ErrorText)

            Return ModernCardIndex.MarkSlotFree(writer, entry.Slot, entry.StartSector)
        End Using
    End Function

    ' Marks a slot as free in the card's index, then refreshes the grid and the summary.
    ' The write runs on the thread pool via Task.Run so it doesn't block the UI thread.
    Private Async Sub FreeSlot_Click(sender As Object, e As RoutedEventArgs)
        ' The grid is also disabled while busy; this catches a click already queued before that
        ' took effect.
        If _isCardBusy Then Return

        Dim button = TryCast(sender, Button)
        If button?.DataContext Is Nothing OrElse Not TypeOf button.DataContext Is ModernCardIndex.Entry Then Return

        Dim entry As ModernCardIndex.Entry = CType(button.DataContext, ModernCardIndex.Entry)
        ' The button is disabled for free rows by its binding; this also covers a stale row.
        If entry.IsFree Then Return

        Dim displayName = entry.ListedName
        Dim answer = GlassMessageDialog.Show(Me,
                         $"Free slot {entry.Slot} (""{displayName}"")?" & vbCrLf & vbCrLf &
                         "Its space becomes available to Convert & Append for a file of the same size or " &
                         "smaller. Any firmware using this file's $define will no longer find it once the " &
                         "slot is reused. This can't be undone from here.",
                         "Free slot", MessageBoxButton.YesNo, MessageBoxImage.Warning)
        If answer <> MessageBoxResult.Yes Then Return

        ' One flag covers both freeing and previewing, so neither can start while the other is
        ' running.
        _isCardBusy = True
        EntriesGrid.IsEnabled = False
        lblStatus.Text = $"Freeing slot {entry.Slot}..."

        Try
            Dim result = Await Task.Run(Function() FreeSlotOnCard(_driveLetter, entry))
            If Not result.Ok Then
                lblStatus.Text = result.Message
                Return
            End If

            ' Reflect the new media type on the live Entry so the grid row re-reads
            ' IsFree and repaints as a free slot; the other fields are untouched.
            Dim index = _entries.FindIndex(Function(x) x.Slot = entry.Slot)
            If index >= 0 Then
                ' The changed entry is written back into its list position, so the grid sees it.
                Dim freed = entry
                freed.MediaType = ModernCardIndex.FreeMediaType
                _entries(index) = freed
            End If

            EntriesGrid.Items.Refresh()
            UpdateSummary()
            ' The size is capacity, not data length. For example, 2048 sectors × 512 / 1024 =
            ' 1024.0 KB.
            lblStatus.Text = $"Slot {entry.Slot} is now free ({entry.CapacitySectors * 512L / 1024.0:F1} KB) and will be reused by the next Convert & Append that fits."
        Finally
            ' Runs on every exit, including the early return after a failed write.
            _isCardBusy = False
            EntriesGrid.IsEnabled = True
        End Try
    End Sub

    ' A double-click on a row (not on its button) previews that entry.
    Private Async Sub EntriesGrid_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Single clicks pass through untouched, so row selection and the Free button work
        ' normally.
        If e.ClickCount < 2 Then Return

        Dim source = TryCast(e.OriginalSource, DependencyObject)
        ' A double-click on the Free button must not also start a preview.
        If FindAncestor(Of Button)(source) IsNot Nothing Then Return

        Dim row = FindAncestor(Of DataGridRow)(source)
        If row Is Nothing Then Return

        ' Marks the tunnelling event handled, so the grid does not also process this second click.
        e.Handled = True
        EntriesGrid.SelectedItem = row.Item

        Dim entry As ModernCardIndex.Entry = CType(row.Item, ModernCardIndex.Entry)
        If entry.IsFree Then
            lblStatus.Text = $"Slot {entry.Slot} is free - there's no file there to preview."
            Return
        End If

        Await PreviewEntryAsync(entry)
    End Sub

    ' Preview - reads the file back from the card and CRC32-checks it against the stored
    ' Crc, so a read error from the reader or media shows up as a mismatch. The result is
    ' written to Entry.CrcCheck (the grid's CRC column) and the file is then played in a
    ' new ffplay preview window.
    '
    ' ffplay is checked up front so a missing ffplay.exe fails before the card read
    ' starts. The download runs on the thread pool via Task.Run.
    Private Async Function PreviewEntryAsync(entry As ModernCardIndex.Entry) As Task
        If _isCardBusy Then Return

        If Not AppPaths.FfplayExists Then
            lblStatus.Text = "ffplay.exe was not found next to the application - it needs to sit alongside ffmpeg.exe/ffprobe.exe."
            Return
        End If

        _isCardBusy = True
        EntriesGrid.IsEnabled = False
        lblStatus.Text = $"Downloading ""{entry.OriginalName}""..."

        Try
            Dim result = Await Task.Run(Function() DownloadEntry(_driveLetter, entry))
            If Not result.Ok Then
                lblStatus.Text = result.Message
                Return
            End If

            Dim checkText As String
            Dim crcMismatch As Boolean = False
            ' Entries with no data length show "n/a" instead of a pass or fail.
            If entry.DataLength <= 0 Then
                checkText = "n/a"
            ElseIf result.Crc = entry.Crc Then
                checkText = "OK"
            Else
                checkText = "FAIL"
                crcMismatch = True
            End If
            SetCrcCheck(entry.Slot, checkText)

            Dim summary = If(crcMismatch,
                             $" CRC MISMATCH - read {result.Crc:X8}, table says {entry.Crc:X8}: the data on the card differs from what was written.",
                             If(checkText = "OK", " CRC OK.", String.Empty))
            lblStatus.Text = $"Downloaded to {result.Path}.{summary}"

            ' A mismatched file is still previewed after the warning.
            If crcMismatch Then
                GlassMessageDialog.Show(Me,
                                        $"Slot {entry.Slot} (""{entry.OriginalName}"") failed its CRC check." & vbCrLf & vbCrLf &
                                        $"Read back: {result.Crc:X8}" & vbCrLf &
                                        $"Recorded:  {entry.Crc:X8}" & vbCrLf & vbCrLf &
                                        "The data on the card no longer matches what was written - the card or reader " &
                                        "may be failing, or the area was overwritten. It will still be shown so you can " &
                                        "see the damage.",
                                        "CRC check failed", MessageBoxButton.OK, MessageBoxImage.Warning)
            End If

            ' Raw video needs its frame size to be played back; each preview opens in a new
            ' window owned by this one.
            If entry.MediaType = ModernCardIndex.MediaTypeRgb Then
                ' Only video needs a frame size. Pictures go to the player without this check.
                If entry.Width <= 0 OrElse entry.Height <= 0 Then
                    lblStatus.Text &= " This entry has no valid frame size recorded, so it can't be played back."
                    Return
                End If

                ' Owned windows close with this one and stay above it.
                Dim previewWindow As New FfplayPreviewWindow() With {.Owner = Me}
                previewWindow.Show()
                previewWindow.LoadAndPlay(result.Path, True, entry.Width, entry.Height)
            Else
                Dim previewWindow As New FfplayPreviewWindow() With {.Owner = Me}
                previewWindow.Show()
                previewWindow.LoadAndPlay(result.Path, False, entry.Width, entry.Height)
            End If
        Finally
            _isCardBusy = False
            EntriesGrid.IsEnabled = True
        End Try
    End Function

    Private Sub SetCrcCheck(slot As Integer, checkText As String)
        ' Update the live Entry (the DataGrid's row object) and refresh the grid so its
        ' CRC column repaints.
        Dim index = _entries.FindIndex(Function(x) x.Slot = slot)
        If index >= 0 Then
            Dim updated = _entries(index)
            updated.CrcCheck = checkText
            _entries(index) = updated
            EntriesGrid.Items.Refresh()
        End If
    End Sub

    ' Downloads one entry's bytes into the app's Downloaded folder, computing their CRC32
    ' as they stream down, and keeps the file on disk so it can be previewed. Returns the
    ' CRC32 so the caller can compare it with the card's index entry. Runs on the thread
    ' pool via Task.Run, so it opens its own RawDiskWriter handle.
    Private Function DownloadEntry(driveLetter As String, entry As ModernCardIndex.Entry) As (Ok As Boolean, Path As String, Message As String, Crc As UInteger)
        ' Any type other than RGB is saved as .bmp.
        Dim extension = If(entry.MediaType = ModernCardIndex.MediaTypeRgb, ".rgb", ".bmp")
        Dim baseName = If(String.IsNullOrWhiteSpace(entry.OriginalName), $"slot{entry.Slot}", entry.OriginalName)
        ' FileMode.Create replaces an existing file, so two entries with the same name overwrite
        ' each other's download.
        Dim savedPath = Path.Combine(AppPaths.DownloadFolder, SanitizeFileName(baseName) & extension)

        ' The CRC register starts as all ones. Crc32.Finish produces the value compared with
        ' entry.Crc.
        Dim crc As UInteger = UInteger.MaxValue

        Using writer As New RawDiskWriter()
            Dim openResult = writer.Open(driveLetter)
            If Not openResult.Ok Then Return (False, Nothing, openResult.ErrorText, 0)

            Dim remainingData = entry.DownloadLength
            Dim remainingCapacity = entry.SizeBytes
            ' This is a byte offset. Converting to Long before the multiply keeps it in 64 bits;
            ' as Integer, sector 4,194,304 × 512 would exceed Integer.MaxValue.
            Dim sector = CLng(entry.StartSector) * 512L

            Try
                Using output As New FileStream(savedPath, FileMode.Create, FileAccess.Write)
                    While remainingData > 0 AndAlso remainingCapacity > 0
                        ' Reads whole chunks of capacity, at most 1 MiB, so the CInt always fits.
                        Dim chunkSize As Integer = CInt(Math.Min(1024 * 1024, remainingCapacity))
                        Dim buffer As Byte() = writer.ReadSectors(sector, chunkSize)
                        If buffer Is Nothing Then Return (False, Nothing, "Could not read the file from the card.", 0)

                        ' Only the first DownloadLength bytes are saved and hashed. Example:
                        ' 1,500,000 bytes over 2 MiB of capacity means chunk 1 writes 1,048,576
                        ' bytes and chunk 2 writes 451,424 of its 1,048,576.
                        Dim chunkData As Integer = CInt(Math.Min(chunkSize, remainingData))
                        output.Write(buffer, 0, chunkData)
                        crc = Crc32.Update(crc, buffer, 0, chunkData)

                        sector += chunkSize
                        remainingCapacity -= chunkSize
                        remainingData -= chunkData
                    End While
                End Using
            Catch ex As Exception
                Return (False, Nothing, $"Could not save the download: {ex.Message}", 0)
            End Try
        End Using

        Return (True, savedPath, String.Empty, Crc32.Finish(crc))
    End Function

    Private Shared Function SanitizeFileName(name As String) As String
        Dim result = name
        ' Every invalid file-name character becomes "_", so "a:b" becomes "a_b".
        For Each c In Path.GetInvalidFileNameChars()
            result = result.Replace(c, "_"c)
        Next
        Return result
    End Function

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

End Class
