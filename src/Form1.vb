' Lets a user open a PPF or PPI container, count and list the files packed inside it, and copy the
' payloads of one chosen extension group into a folder. Opening a file runs bgWorkerFileProcess,
' which fills fastScanGroupCounts and fastScanRecords on a worker thread; its completion handler
' then fills the ListView and the group combo box, so those two fields must be set first. Extract
' runs bgWorkerExtract, which rereads the file, rebuilds records through the PPF or PPI scanner
' filtered by selectedGroup, and writes each record's FBIN bytes to disk. Every scanner reads
' four-letter tags, each followed by a big-endian 32-bit length and that many bytes, through
' FindBytes and ReadInt32BE. A second set of methods builds AIFF and WAV files from voice XML and
' sample records held in voiceIndex, apCpIndex and ppfData, but the voice buttons' handlers have
' empty bodies and Form1_Load disables those controls.
Imports System.IO
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Text
Imports System.Xml
Imports System.Threading

''' <summary>
''' Form1 keeps the state of both pipelines in fields shared by UI handlers and worker threads;
''' records and logMessages are guarded by lockObject, while fastScanRecords and the group counts
''' are written by the file worker and read on the UI thread in its completion handler.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Tag names are matched byte by byte as ASCII; in every tag the name is followed by a 32-bit
    ''' big-endian length and then that many content bytes, which is why readers step by
    ''' TAG_HEADER_SIZE plus the length.
    ''' </summary>
    Private Const TAG_ETIT As String = "ETIT"
    Private Const TAG_EEXT As String = "EEXT"
    Private Const TAG_EICO As String = "EICO"
    Private Const TAG_FBIN As String = "FBIN"
    Private Const TAG_BLOB As String = "BLOB"
    Private Const TAG_PACK As String = "PACK"

    ''' <summary>
    ''' TAG_LENGTH is also the offset of the length field from the tag start, as in
    ''' ReadInt32BE(data, tagPos + TAG_LENGTH).
    ''' </summary>
    Private Const TAG_LENGTH As Integer = 4
    Private Const ETIT_HEADER_SIZE As Integer = 12 ' 4 for 'ETIT', 4 for tag size, 4 for flags
    ''' <summary>
    ''' Example: an EEXT tag at offset 100 with length 4 has its text at 108 to 111, and the next
    ''' tag starts at 112.
    ''' </summary>
    Private Const TAG_HEADER_SIZE As Integer = 8   ' 4 for tag name, 4 for tag content length

    ' Constants to avoid magic numbers
    Private Const MAX_TAG_SEARCH_DISTANCE As Integer = 32
    ''' <summary>
    ''' Throttles both the scan-phase ReportProgress calls and the per-file log lines in
    ''' ExtractRecords.
    ''' </summary>
    Private Const PROGRESS_REPORT_INTERVAL As Integer = 10
    ''' <summary>
    ''' The PPF scanner reports only when pos is an exact multiple of this value, such as 100000 or
    ''' 200000, not each time that many bytes have gone by.
    ''' </summary>
    Private Const SCAN_PROGRESS_INTERVAL As Integer = 100000
    Private Const MAX_FILE_SIZE_MB As Long = 500 ' Maximum file size: 500MB
    ''' <summary>
    ''' 500 * 1024 * 1024 gives 524,288,000 bytes; the constants are Long, so the product and the
    ''' comparison with FileInfo.Length stay in 64-bit range.
    ''' </summary>
    Private Const MAX_FILE_SIZE_BYTES As Long = MAX_FILE_SIZE_MB * 1024 * 1024

    ' YTWV/AIFF Constants
    Private Const ROOTKEY_OCTAVE_OFFSET As Integer = 12 ' C4 (60) → C5 (72)

#Region "2 - Variables globales"

    ' Collections for YTWV/AIFF Integration
    Private voiceIndex As New List(Of VoiceIndexItem)
    ''' <summary>
    ''' Maps the wave hash strings named in voice XML to their records; ParseVoiceXml,
    ''' ProcessMonoSample and ProcessStereoSamplePair look samples up by that key, and
    ''' ScanForVoicesAndAPCp clears it at the start of each scan.
    ''' </summary>
    Private apCpIndex As New Dictionary(Of String, DetectedRecord)
    ''' <summary>
    ''' Whole container bytes for the voice path; BinStart and BinLength of the records in apCpIndex
    ''' and of each voice's XmlRecord are offsets into this array, not into the arrays the workers
    ''' read.
    ''' </summary>
    Private ppfData() As Byte

    ' FastScan state: current format and groups with counts
    Private currentFormat As String = ""
    ''' <summary>
    ''' Replaced as a whole by the dictionary FastScanCounts returns, which also uses
    ''' OrdinalIgnoreCase, so lookups by combo text ignore case.
    ''' </summary>
    Private fastScanGroupCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Filled on the file worker thread by the detailed scans and read by PopulateFastScanResults
    ''' on the UI thread after that worker completes.
    ''' </summary>
    Private fastScanRecords As New List(Of DetectedRecord)

    ' BackgroundWorkers para procesamiento
    Private WithEvents bgWorkerVoice As New BackgroundWorker()
    Private isVoiceProcessing As Boolean = False

    ' BackgroundWorker para procesamiento de archivos PPF/PPI
    Private WithEvents bgWorkerFileProcess As New BackgroundWorker()

    ' Thread-safe logging with lock
    Private logMessages As New List(Of String)
    ''' <summary>
    ''' Guards logMessages and records; LogMessage is called from both workers and from the UI
    ''' thread, and the scanners add records on the extract worker.
    ''' </summary>
    Private ReadOnly lockObject As New Object()

    ' File groups by extension
    Private EXT_GROUPS As New Dictionary(Of String, List(Of String)) From {
        {"Styles", New List(Of String) From {"sty", "pst", "pcs", "sst", "prs", "bcs", "fps", "scp"}},
        {"AudioStyles", New List(Of String) From {"sas", "aus"}},
        {"Voices", New List(Of String) From {"org", "vce", "liv", "swv", "clv", "mgv", "sar", "sa2", "ldr", "drm", "nlv", "sfx", "lsf", "env", "cvn", "uvf"}},
        {"Registrations", New List(Of String) From {"rgt", "reg"}},
        {"Midi", New List(Of String) From {"mid"}},
        {"Multi Pads", New List(Of String) From {"pad", "pd2"}},
        {"Audio", New List(Of String) From {"wav", "mp3", "aiff", "aif", "wave"}},
        {"Text", New List(Of String) From {"txt"}},
        {"Playlist", New List(Of String) From {"tsv"}},
        {"Music Finder", New List(Of String) From {"mfd"}},
        {"Chord Looper", New List(Of String) From {"clb", "cld"}},
        {"Waves", New List(Of String) From {"APCp"}},
        {"Others", New List(Of String)()}
    }

    ''' <summary>
    ''' Set only after ValidateInputFile passes; bgWorkerExtract_DoWork reads the file from this
    ''' path again, so extraction works on the bytes on disk at that moment, not on those scanned at
    ''' load.
    ''' </summary>
    Private inputPath As String = ""
    Private outputFolder As String = ""
    ''' <summary>
    ''' Assigned only in btnExtract_Click before the extract worker starts; the scanners read it on
    ''' the worker thread to pick allowedExts and to apply the Others rule.
    ''' </summary>
    Private selectedGroup As String = ""
    ''' <summary>
    ''' Rebuilt on each extraction run: cleared under lock in bgWorkerExtract_DoWork, filled by the
    ''' scanners, then read by index in ExtractRecords.
    ''' </summary>
    Private records As New List(Of DetectedRecord)
    ''' <summary>
    ''' Files ExtractRecords has written in the current run; skipped or failed records are not counted.
    ''' </summary>
    Private extractedCount As Integer

    ''' <summary>
    ''' Puts every control into its nothing-loaded state; the combo and Extract stay disabled until
    ''' bgWorkerFileProcess_RunWorkerCompleted fills the combo from the scan counts.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Initialize UI state using shared variables
        lblInput.Text = "No PPF/PPI file selected"
        lblOutput.Text = "No output folder selected"

        ' Initialize combo box with proper state - NO groups until PPF/PPI is loaded
        cmbGroupSelector.Items.Clear()
        cmbGroupSelector.SelectedIndex = -1
        cmbGroupSelector.Enabled = False ' Disabled until PPF/PPI loaded
        btnExtract.Enabled = False ' Disabled until proper setup

        ' Enable key preview to capture keyboard shortcuts at form level
        Me.KeyPreview = True

        ' Initialize progress bar with proper defaults
        progressBarExtract.Minimum = 0
        progressBarExtract.Maximum = 100
        progressBarExtract.Value = 0
        progressBarExtract.Style = ProgressBarStyle.Continuous

        ' Configure BackgroundWorkers
        bgWorkerExtract.WorkerReportsProgress = True
        ' Extract reports progress and accepts cancellation; the scanners and ExtractRecords poll
        ' CancellationPending, and OnFormClosing calls CancelAsync.
        bgWorkerExtract.WorkerSupportsCancellation = True
        bgWorkerVoice.WorkerReportsProgress = False
        bgWorkerVoice.WorkerSupportsCancellation = True
        bgWorkerFileProcess.WorkerReportsProgress = True
        ' This worker refuses cancellation, so OnFormClosing can only wait for it to finish.
        bgWorkerFileProcess.WorkerSupportsCancellation = False

        ' Initialize Wave controls state (disabled until PPF/PPI is loaded)
        SetWaveControlsState(False)

        ' LIGHT VERSION: Disable voice and wave processing controls
        If btnScanVoices IsNot Nothing Then btnScanVoices.Enabled = False
        If btnProcessVoice IsNot Nothing Then btnProcessVoice.Enabled = False
        If btnCancelProcessVoice IsNot Nothing Then btnCancelProcessVoice.Enabled = False
        If cmbVoiceSelector IsNot Nothing Then cmbVoiceSelector.Enabled = False
        If cmbOutputFormat IsNot Nothing Then cmbOutputFormat.Enabled = False
        If lblVoiceInfo IsNot Nothing Then
            lblVoiceInfo.Enabled = False
            lblVoiceInfo.Text = "Lite version cannot process Waves"
        End If

        LogMessage("Form initialized - Extract and Wave controls disabled until content is available")

        ' Configure Fast Scan ListView
        ConfigureFastScanListView()
    End Sub

    Private Sub btnCancelProcessVoice_Click(sender As Object, e As EventArgs) Handles btnCancelProcessVoice.Click

    End Sub

#End Region

#Region "3 - Selección de Grupo Archivos"

    ''' <summary>
    ''' Fast heuristic scan: counts supported items by extension group without XML parsing.
    ''' Returns a dictionary of GroupName -> Count; unknown extensions are counted as Others.
    ''' </summary>
    Private Function FastScanCounts(data As Byte()) As Dictionary(Of String, Integer)
        ' Counts items per group by walking EEXT tags and mapping each extension through
        ' EXT_GROUPS, without reading titles or payloads; for PPF the walk covers the whole file,
        ' for PPI only the first PACK container's content. Its result feeds the combo, the summary
        ' label and the zero-count check in btnExtract_Click.
        Dim counts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim format As String = DetectFileFormat(data)

            ' The PPF and PPI branches follow the same steps and differ in their bounds: the array
            ' length versus containerEnd.
            If format = "PPF" Then
                ' Linear scan for EEXT entries
                Dim pos As Integer = 0
                ' Each pass finds the next EEXT at or after pos and then moves past its text, so
                ' the walk only goes forward.
                While pos < data.Length - TAG_HEADER_SIZE
                    Dim eextPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_EEXT), pos)
                    If eextPos = -1 Then Exit While
                    ' The 8-byte header has to lie inside the array before ReadInt32BE reads the
                    ' length.
                    If eextPos + TAG_HEADER_SIZE > data.Length - 1 Then Exit While
                    Dim eextLen As Integer = ReadInt32BE(data, eextPos + TAG_LENGTH)
                    Dim dataPos As Integer = eextPos + TAG_HEADER_SIZE
                    ' A length that runs past the end skips the name but still advances pos.
                    ' Example: eextLen 4 at eextPos 200 reads text at 208 to 211 and continues at
                    ' 212.
                    If dataPos + eextLen <= data.Length Then
                        ' NUL padding is trimmed before lowercasing, so a padded "STY" still
                        ' becomes "sty".
                        Dim ext As String = Encoding.ASCII.GetString(data, dataPos, eextLen).Trim(vbNullChar).ToLower()
                        ' Skip apcp samples from counts to avoid HashName entries
                        If ext = "apcp" Then
                            pos = dataPos + Math.Max(0, eextLen)
                            Continue While
                        End If
                        ' FirstOrDefault yields a default pair whose Key is Nothing when no list
                        ' holds ext, which sends the item to Others; List.Contains compares
                        ' case-sensitively, hence the ToLower above.
                        Dim groupName = EXT_GROUPS.FirstOrDefault(Function(kv) kv.Value.Contains(ext)).Key
                        If Not String.IsNullOrEmpty(groupName) Then
                            ' Increment or insert; example: three "sty" items and one "pcs" item
                            ' give Styles = 4.
                            counts(groupName) = If(counts.ContainsKey(groupName), counts(groupName) + 1, 1)
                        Else
                            ' Unknown extension → group 'Others'
                            counts("Others") = If(counts.ContainsKey("Others"), counts("Others") + 1, 1)
                        End If
                    End If
                    pos = dataPos + Math.Max(0, eextLen)
                End While
            ElseIf format = "PPI" Then
                Dim headerPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_PACK), 0)
                ' No PACK tag gives empty counts, so the label says nothing was detected and the
                ' combo stays empty.
                If headerPos = -1 Then Return counts
                Dim headerLen As Integer = ReadInt32BE(data, headerPos + TAG_LENGTH)
                Dim headerContentPos As Integer = headerPos + TAG_HEADER_SIZE
                ' Clamped so a PACK length larger than the file can't push the searches past the
                ' array.
                Dim containerEnd As Integer = Math.Min(headerContentPos + headerLen, data.Length)
                Dim pos As Integer = headerContentPos
                While pos < containerEnd - TAG_HEADER_SIZE
                    ' maxAhead of containerEnd - pos keeps every match starting before
                    ' containerEnd.
                    Dim eextPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_EEXT), pos, containerEnd - pos)
                    If eextPos = -1 Then Exit While
                    If eextPos + TAG_HEADER_SIZE > containerEnd Then Exit While
                    Dim eextLen As Integer = ReadInt32BE(data, eextPos + TAG_LENGTH)
                    Dim dataPos As Integer = eextPos + TAG_HEADER_SIZE
                    If dataPos + eextLen <= containerEnd Then
                        Dim ext As String = Encoding.ASCII.GetString(data, dataPos, eextLen).Trim(vbNullChar).ToLower()
                        ' Skip apcp samples from counts to avoid HashName entries
                        If ext = "apcp" Then
                            pos = dataPos + Math.Max(0, eextLen)
                            Continue While
                        End If
                        Dim groupName = EXT_GROUPS.FirstOrDefault(Function(kv) kv.Value.Contains(ext)).Key
                        If Not String.IsNullOrEmpty(groupName) Then
                            counts(groupName) = If(counts.ContainsKey(groupName), counts(groupName) + 1, 1)
                        Else
                            counts("Others") = If(counts.ContainsKey("Others"), counts("Others") + 1, 1)
                        End If
                    End If
                    pos = dataPos + Math.Max(0, eextLen)
                End While
            End If
        Catch ex As Exception
            ' Any exception, for example GetString receiving a negative length, ends the scan; the
            ' counts gathered up to that point are still returned.
            LogMessage($"FastScanCounts error: {ex.Message}")
        End Try
        Return counts
    End Function

    ''' <summary>
    ''' Builds a compact summary string for the data label from group counts.
    ''' Shows ROOTNAME:n separated by bars. Returns message if no items found.
    ''' </summary>
    Private Function BuildCountsSummary(counts As Dictionary(Of String, Integer)) As String
        ' Others is left out of the label. Example: {Midi:2, Others:5, Styles:3} gives "Midi:2  |
        ' Styles:3", while {Others:5} alone gives the no-supported-items text.
        If counts Is Nothing OrElse counts.Count = 0 Then
            Return "No items detected in file"
        End If
        Dim parts As New List(Of String)
        ' Sorted by group name, so the label order doesn't depend on the order of items in the
        ' file.
        For Each kv In counts.OrderBy(Function(k) k.Key)
            If kv.Key.Equals("Others", StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            parts.Add(String.Format("{0}:{1}", kv.Key, kv.Value))
        Next
        If parts.Count = 0 Then
            Return "No supported items detected in file"
        End If
        Return String.Join("  |  ", parts)
    End Function

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' Rebuilds the combo from EXT_GROUPS in its enumeration order, keeping only groups with a
    ''' positive count in fastScanGroupCounts, so it must run after that field is assigned. Waves
    ''' and Others are never listed; PPF also drops Voices, PPI keeps it, and any other format
    ''' string adds nothing.
    ''' </summary>
    Private Sub PopulateGroupsForFormat(format As String)
        Try
            cmbGroupSelector.Items.Clear()

            For Each groupName As String In EXT_GROUPS.Keys
                ' Skip Waves in main group selector; managed by Voice controls
                If groupName = "Waves" Then Continue For

                If format = "PPF" Then
                    ' FastScan filtering for PPF: show only detected groups
                    If groupName = "Voices" OrElse groupName = "Others" Then
                        Continue For
                    End If
                    If fastScanGroupCounts IsNot Nothing AndAlso fastScanGroupCounts.ContainsKey(groupName) Then
                        If fastScanGroupCounts(groupName) > 0 Then
                            cmbGroupSelector.Items.Add(groupName)
                        End If
                    End If
                ElseIf format = "PPI" Then
                    ' FastScan filtering for PPI: show only detected groups
                    If groupName = "Others" Then Continue For
                    If fastScanGroupCounts IsNot Nothing AndAlso fastScanGroupCounts.ContainsKey(groupName) Then
                        If fastScanGroupCounts(groupName) > 0 Then
                            cmbGroupSelector.Items.Add(groupName)
                        End If
                    End If
                End If

            Next

            ' Enabled only when at least one group was added; with an empty combo btnExtract_Click
            ' stops at its null-selection check.
            cmbGroupSelector.Enabled = cmbGroupSelector.Items.Count > 0

            ' Styles is preferred as the default, otherwise the first item; changing SelectedIndex
            ' raises SelectedIndexChanged, whose handler sets the Extract button.
            Dim stylesIndex As Integer = -1
            For i = 0 To cmbGroupSelector.Items.Count - 1
                If String.Equals(cmbGroupSelector.Items(i).ToString(), "Styles", StringComparison.OrdinalIgnoreCase) Then
                    stylesIndex = i
                    Exit For
                End If
            Next
            If stylesIndex >= 0 Then
                cmbGroupSelector.SelectedIndex = stylesIndex
            ElseIf cmbGroupSelector.Items.Count > 0 Then
                cmbGroupSelector.SelectedIndex = 0
            Else
                cmbGroupSelector.SelectedIndex = -1
            End If
            LogMessage($"Groups populated for format {format}. Lite version - developer mode disabled.")
        Catch ex As Exception
            LogMessage($"Error populating groups: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "4 - Validaciones"

    ' Validate input file selection
    Private Function ValidateInputFile(filePath As String) As String
        ' Returns an empty string for a usable file and a user-facing message otherwise; callers
        ' test with IsNullOrEmpty. Checks run in order: path given, file exists, then size from
        ' FileInfo, rejecting 0 bytes and anything over MAX_FILE_SIZE_BYTES.
        If String.IsNullOrEmpty(filePath) Then
            Return "No file selected"
        End If

        If Not File.Exists(filePath) Then
            Return "Selected file does not exist"
        End If

        Dim fileInfo As New FileInfo(filePath)
        If fileInfo.Length = 0 Then
            Return "Selected file is empty"
        End If

        If fileInfo.Length > MAX_FILE_SIZE_BYTES Then
            Return $"File is too large. Maximum size allowed: {MAX_FILE_SIZE_MB} MB"
        End If

        Return String.Empty ' Valid
    End Function

    ' Validate output folder selection
    Private Function ValidateOutputFolder(folderPath As String) As String
        ' Same contract: empty string means valid. Write access is proved by creating and deleting
        ' a GUID-named temporary file, since Directory.Exists says nothing about permissions;
        ' btnExtract_Click checks again because the folder can change after selection.
        If String.IsNullOrEmpty(folderPath) Then
            Return "No output folder selected"
        End If

        If Not Directory.Exists(folderPath) Then
            Return "Selected output folder does not exist"
        End If

        ' Test write permissions
        Try
            Dim testFile As String = Path.Combine(folderPath, $"test_{Guid.NewGuid()}.tmp")
            File.WriteAllText(testFile, "test")
            File.Delete(testFile)
        Catch ex As UnauthorizedAccessException
            Return "No write permission to output folder"
        Catch ex As Exception
            Return $"Cannot write to output folder: {ex.Message}"
        End Try

        Return String.Empty ' Valid
    End Function

    ' Thread-safe logging
    Private Sub LogMessage(message As String)
        ' Appends a timestamped line under lockObject because both workers and the UI thread call
        ' it; once the list passes 100 entries the oldest is dropped, so it holds the latest 100.
        SyncLock lockObject
            logMessages.Add($"[{DateTime.Now:yyyy-MM-dd HH:mm:ss}] {message}")
            ' Keep only last 100 messages
            If logMessages.Count > 100 Then
                logMessages.RemoveAt(0)
            End If
        End SyncLock
    End Sub

    ' Enhanced filename sanitization
    Private Function SanitizeFileName(fileName As String) As String
        ' Turns a voice name into part of a file name: invalid file-name characters, spaces and
        ' dots all become underscores, and the result is cut to 200 characters. Example: "Grand
        ' Piano.v2" gives "Grand_Piano_v2", and "..." gives "___", which is empty once underscores
        ' are trimmed and so becomes "unnamed".
        If String.IsNullOrEmpty(fileName) Then
            Return "unnamed"
        End If

        ' Replace problematic characters
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars()

        Dim result As String = fileName
        For Each c In invalidChars
            result = result.Replace(c, "_"c)
        Next

        ' Also replace other problematic characters
        result = result.Replace(" "c, "_"c)
        ' With dots removed, the only extension in the saved name is the one SaveAudioFile
        ' appends.
        result = result.Replace("."c, "_"c)

        ' Limit length to avoid path issues
        If result.Length > 200 Then
            result = result.Substring(0, 200)
        End If

        ' Ensure we don't end up with empty string
        If String.IsNullOrEmpty(result.Trim("_"c)) Then
            result = "unnamed"
        End If

        Return result
    End Function

#End Region

#Region "5 - Manejo de archivos"

    ' File selection events
    Private Sub btnOpenFile_Click(sender As Object, e As EventArgs) Handles btnOpenFile.Click
        ' Validates the chosen file before changing any state, ignores the choice while a previous
        ' load is running, then stores inputPath and starts bgWorkerFileProcess with the path as
        ' its argument; Open and Extract stay disabled until the worker's completion handler runs.
        Using ofd As New OpenFileDialog()
            ofd.Filter = "PPF/PPI files (*.ppf;*.ppi)|*.ppf;*.ppi"
            If ofd.ShowDialog() = DialogResult.OK Then
                ' Validate before setting
                Dim validation = ValidateInputFile(ofd.FileName)
                If String.IsNullOrEmpty(validation) Then
                    ' RunWorkerAsync throws while the worker is busy; returning here also keeps
                    ' the previous inputPath.
                    If bgWorkerFileProcess.IsBusy Then
                        Exit Sub
                    End If
                    inputPath = ofd.FileName
                    lblInput.Text = "File: " & Path.GetFileName(inputPath)
                    LogMessage($"Input file selected: {inputPath}")
                    ' Reset voice processing state for new file load
                    ResetVoiceProcessingState()

                    ' Show progress feedback on main progress bar for loading
                    progressBarExtract.Style = ProgressBarStyle.Marquee
                    progressBarExtract.MarqueeAnimationSpeed = 5
                    TaskbarProgress.StartMarquee(Me.Handle)

                    ' Disable controls during file processing
                    btnOpenFile.Enabled = False
                    btnExtract.Enabled = False

                    ' Start file processing in background worker
                    bgWorkerFileProcess.RunWorkerAsync(inputPath)
                Else
                    MessageBox.Show($"Invalid file selection: {validation}", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    LogMessage($"File validation failed: {validation}")
                End If
            End If
        End Using
    End Sub

    ' BackgroundWorker for file processing
    Private Sub bgWorkerFileProcess_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgWorkerFileProcess.DoWork
        ' Runs on a worker thread: reads the file once, computes group counts with FastScanCounts
        ' and fills fastScanRecords with the detailed scan. Format and counts return as a
        ' two-element array in e.Result; a failure is returned as the exception object in e.Result
        ' instead of being thrown, so the completion handler tests the type of Result rather than
        ' e.Error.
        Try
            Dim filePath As String = CType(e.Argument, String)

            ' Read file into memory
            Dim data() As Byte = File.ReadAllBytes(filePath)

            ' Detect format
            Dim inferredFormat As String = DetectFileFormat(data)
            ' DetectFileFormat returns only PPF or PPI, so one of the detailed-scan branches below
            ' always runs.
            LogMessage($"Detected input format: {inferredFormat}")

            ' Step 1: quick scan (just to inform user early)
            Dim counts As Dictionary(Of String, Integer) = FastScanCounts(data)

            ' Step 2: Detailed fast scan for ListView (detects UVF, XML, etc.)
            fastScanRecords.Clear()
            Dim dataLen As Integer = data.Length

            LogMessage($"Starting detailed FastScan for {inferredFormat} file: {dataLen} bytes")

            ' Perform detailed scan for complete archive view
            If inferredFormat = "PPF" Then
                PerformPPFDetailedScan(data, dataLen)
            ElseIf inferredFormat = "PPI" Then
                PerformPPIDetailedScan(data, dataLen)
            End If

            LogMessage($"FastScan completed: {fastScanRecords.Count} records found")

            ' Return results
            e.Result = New Object() {inferredFormat, counts}

        Catch ex As Exception
            e.Result = ex
        End Try
    End Sub

    ' BackgroundWorker completion
    Private Sub bgWorkerFileProcess_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgWorkerFileProcess.RunWorkerCompleted
        ' Clean up progress feedback
        progressBarExtract.Style = ProgressBarStyle.Continuous
        ' Runs on the UI thread and resets the progress bar, taskbar and Open button whatever the
        ' outcome, then either reports the exception carried in e.Result or applies the
        ' two-element result.
        progressBarExtract.Value = 0
        TaskbarProgress.StopProgress(Me.Handle)

        ' Re-enabled controls
        btnOpenFile.Enabled = True

        ' An exception object in Result marks a failed load; the previous format, counts and combo
        ' contents are left as they were.
        If e.Result IsNot Nothing AndAlso TypeOf e.Result Is Exception Then
            Dim ex As Exception = CType(e.Result, Exception)
            MessageBox.Show($"Error processing file: {ex.Message}", "Processing Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            LogMessage($"File processing error: {ex.Message}")
        ElseIf e.Result IsNot Nothing AndAlso TypeOf e.Result Is Object() Then
            Dim results() As Object = CType(e.Result, Object())
            ' currentFormat and fastScanGroupCounts are assigned before PopulateFastScanResults
            ' and PopulateGroupsForFormat read them; Extract is then enabled even when the combo
            ' ended up empty.
            currentFormat = CType(results(0), String)
            fastScanGroupCounts = CType(results(1), Dictionary(Of String, Integer))

            ' Populate FastScan ListView
            PopulateFastScanResults()

            ' Compute and display counts summary
            If lblData IsNot Nothing Then
                lblData.Text = BuildCountsSummary(fastScanGroupCounts)
            End If

            ' Populate the Extract controls (combo box) based on detected format
            PopulateGroupsForFormat(currentFormat)
            btnExtract.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Same validate-then-store pattern as file selection; btnExtract_Click checks outputFolder
    ''' again before extracting.
    ''' </summary>
    Private Sub btnOutputFolder_Click(sender As Object, e As EventArgs) Handles btnOutputFolder.Click
        Using fbd As New FolderBrowserDialog()
            If fbd.ShowDialog() = DialogResult.OK Then
                ' Validate before setting
                Dim validation = ValidateOutputFolder(fbd.SelectedPath)
                If String.IsNullOrEmpty(validation) Then
                    outputFolder = fbd.SelectedPath
                    lblOutput.Text = "Output: " & outputFolder
                    LogMessage($"Output folder selected: {outputFolder}")
                Else
                    MessageBox.Show($"Invalid folder selection: {validation}", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    LogMessage($"Folder validation failed: {validation}")
                End If
            End If
        End Using
    End Sub

#End Region

#Region "6 - Eventos de ejecución"

    Private Sub btnExtract_Click(sender As Object, e As EventArgs) Handles btnExtract.Click
        ' A group change re-enables Extract during a run, and RunWorkerAsync throws while the
        ' worker is busy, so a second click is ignored before it can touch selectedGroup.
        If bgWorkerExtract.IsBusy Then Return

        ' Final validation before processing
        Dim inputValidation = ValidateInputFile(inputPath)
        ' Both validators run again because the file or folder can change on disk after it was
        ' chosen.
        If Not String.IsNullOrEmpty(inputValidation) Then
            MessageBox.Show($"Input file error: {inputValidation}", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim outputValidation = ValidateOutputFolder(outputFolder)
        If Not String.IsNullOrEmpty(outputValidation) Then
            MessageBox.Show($"Output folder error: {outputValidation}", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If cmbGroupSelector.SelectedItem Is Nothing Then
            MessageBox.Show("No file group selected.", "Validation Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        selectedGroup = cmbGroupSelector.SelectedItem.ToString()

        ' Skip if FastScan shows zero items for the selected group
        Dim groupCount As Integer = 0
        ' Only a group present in the counts with zero items is stopped here; a group missing from
        ' the dictionary goes on to the scan.
        If fastScanGroupCounts IsNot Nothing AndAlso fastScanGroupCounts.TryGetValue(selectedGroup, groupCount) Then
            If groupCount <= 0 Then
                MessageBox.Show($"No items found for group '{selectedGroup}'. Nothing to extract.", "Nothing to Extract", MessageBoxButtons.OK, MessageBoxIcon.Information)
                LogMessage($"Extraction skipped: group '{selectedGroup}' has 0 items (fast-scan)")
                Return
            End If
        End If

        ' Disable controls during processing
        btnExtract.Enabled = False
        ' The bar stays in marquee style until the first extract-phase report switches it to
        ' Continuous in bgWorkerExtract_ProgressChanged.
        progressBarExtract.Value = 0
        progressBarExtract.Style = ProgressBarStyle.Marquee

        LogMessage($"Starting extraction for group: {selectedGroup}")

        ' Start background operation
        bgWorkerExtract.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Worker thread: rereads inputPath, rebuilds records through ScanForRecords, then writes them
    ''' with ExtractRecords. Each catch logs and shows its own message box and leaves e.Result as
    ''' Nothing, which the completion handler reads as an error already reported.
    ''' </summary>
    Private Sub bgWorkerExtract_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgWorkerExtract.DoWork
        Try
            LogMessage("Starting file reading")

            ' Read file into memory
            Dim data() As Byte = File.ReadAllBytes(inputPath)
            LogMessage($"File loaded successfully. Size: {data.Length} bytes")

            ' Thread-safe record clearing
            SyncLock lockObject
                ' Cleared under the same lock the scanners use when adding, so a run starts from
                ' an empty list.
                records.Clear()
            End SyncLock

            ' Start detailed scan for the file's format
            ScanForRecords(data)

            ' Checked between the phases, so a cancel during scanning skips writing entirely;
            ' setting e.Cancel makes RunWorkerCompleted report the cancellation.
            If bgWorkerExtract.CancellationPending Then
                LogMessage("Operation cancelled during scanning")
                e.Cancel = True
                Return
            End If

            ' Start extraction
            ExtractRecords(data)
            ' A cancel during writing still reaches the count log and the result, but e.Cancelled
            ' is tested first in the completion handler.
            e.Cancel = bgWorkerExtract.CancellationPending

            LogMessage($"Extraction completed. Total files extracted: {extractedCount}")
            ' Only a run that got here has a result; after a caught error it stays Nothing.
            e.Result = extractedCount

        Catch ex As OutOfMemoryException
            LogMessage($"Out of memory error: {ex.Message}")
            MessageBox.Show("File is too large to process. Please try with a smaller file.", "Memory Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As FileNotFoundException
            LogMessage($"File not found: {ex.Message}")
            MessageBox.Show("The selected file could not be found.", "File Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As UnauthorizedAccessException
            LogMessage($"Access denied: {ex.Message}")
            MessageBox.Show("Access denied. Please check file permissions.", "Access Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As IOException
            LogMessage($"IO error: {ex.Message}")
            MessageBox.Show($"File I/O error: {ex.Message}", "I/O Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            LogMessage($"Unexpected error: {ex.Message}")
            MessageBox.Show($"Unexpected error: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Detects the format from the bytes read in this run rather than using currentFormat, then
    ''' hands off to the matching scanner.
    ''' </summary>
    Private Sub ScanForRecords(data() As Byte)
        LogMessage("Starting record scanning phase")

        ' Detect file format first
        Dim fileFormat As String = DetectFileFormat(data)
        LogMessage($"Detected file format: {fileFormat}")

        ' Use the correct parsing logic based on format
        Select Case fileFormat
            Case "PPF"
                ScanForRecordsPPF(data)
            Case "PPI"
                ScanForRecordsPPI(data)
            Case Else
                LogMessage("Unknown file format, defaulting to PPF")
                ScanForRecordsPPF(data)
        End Select
    End Sub

    ''' <summary>
    ''' Detects whether the file is PPF or PPI based on first 4 bytes
    ''' </summary>
    Private Function DetectFileFormat(data() As Byte) As String
        ' Only the first four bytes are compared; files shorter than four bytes and any other
        ' signature are treated as PPF, so callers receive PPF or PPI and nothing else.
        If data.Length < 4 Then Return "PPF" ' Default fallback

        Dim identifier As String = Encoding.ASCII.GetString(data, 0, 4)

        Select Case identifier
            Case "XPFH" ' PPF format
                Return "PPF"
            Case "XPIH" ' PPI format
                Return "PPI"
            Case Else
                Return "PPF" ' Default fallback
        End Select
    End Function

    ''' <summary>
    ''' PPF scanning logic (linear EUID/ETIT scanning)
    ''' </summary>
    Private Sub ScanForRecordsPPF(data() As Byte)
        ' Walks the file for EUID tags; each needs an ETIT starting within 100 bytes after the
        ' EUID text, after which ProcessEUIDTag reads the following EEXT, EICO and FBIN tags and
        ' applies the group filter. The loop ends at the last EUID, on cancellation, or when 12
        ' bytes or fewer remain past pos.
        LogMessage("Using PPF parsing logic")

        ' The indexer throws if the key is absent; selectedGroup comes from the combo, which holds
        ' only EXT_GROUPS keys. allExtsSet, built next, is the union of every group's list and
        ' serves only the Others rule: a record is Others when its extension is in no list; its
        ' lookups are case-sensitive and receive lowercased extensions.
        Dim allowedExts As List(Of String) = EXT_GROUPS(selectedGroup)

        ' Pre-build all extensions set for groups means
        Dim allExtsSet As HashSet(Of String) = EXT_GROUPS.SelectMany(Function(kv) kv.Value).ToHashSet

        Dim pos As Integer = 0
        Dim dataLen As Integer = data.Length
        Dim recordCount As Integer = 0

        While pos < dataLen - 12 AndAlso Not bgWorkerExtract.CancellationPending
            ' 1. Search for 'EUID'
            Dim euidPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes("EUID"), pos)
            If euidPos = -1 Then Exit While

            Dim euidLen As Integer = ReadInt32BE(data, euidPos + TAG_LENGTH)
            ' The EUID text becomes hashName, which ProcessEUIDTag uses as the output name only
            ' for apcp records.
            Dim hashName As String = Encoding.ASCII.GetString(data, euidPos + TAG_HEADER_SIZE, euidLen).Trim(vbNullChar)

            Dim nameEnd As Integer = euidPos + TAG_HEADER_SIZE + euidLen

            ' 2. Search for 'ETIT' after 'EUID'
            Dim etitPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_ETIT), nameEnd, 100)
            If etitPos = -1 Then
                pos = nameEnd
                Continue While
            End If

            Dim etitLen As Integer = ReadInt32BE(data, etitPos + TAG_LENGTH)
            Dim friendlyName As String = Encoding.ASCII.GetString(data, etitPos + TAG_HEADER_SIZE, etitLen).Trim(vbNullChar)

            ' currentPos is just past the title, where ProcessEUIDTag starts reading tags.
            Dim currentPos As Integer = etitPos + TAG_HEADER_SIZE + etitLen

            ' 3. Process EEXT, EICO, FBIN tags
            Dim detectedRecord As DetectedRecord = ProcessEUIDTag(data, hashName, friendlyName, currentPos, allowedExts, allExtsSet)

            If detectedRecord IsNot Nothing Then
                ' Thread-safe add to records
                SyncLock lockObject
                    records.Add(detectedRecord)
                End SyncLock
                recordCount += 1
                ' After a match the next EUID search starts right after the title, not after the
                ' FBIN payload, so the payload bytes are searched as well; after a miss it resumes
                ' right after the EUID text.
                pos = currentPos
            Else
                pos = nameEnd
            End If

            ' Progress reporting
            If recordCount Mod PROGRESS_REPORT_INTERVAL = 0 OrElse pos Mod SCAN_PROGRESS_INTERVAL = 0 Then
                ' The record test is also true while no record has been found yet, so every EUID
                ' reports progress until the first match.
                bgWorkerExtract.ReportProgress(0, "scan")
            End If

        End While

        LogMessage($"PPF scanning completed. Records found: {recordCount}")
    End Sub

    ''' <summary>
    ''' PPI scanning logic (hierarchical PACK→BLOB→Internal sections)
    ''' </summary>
    Private Sub ScanForRecordsPPI(data() As Byte)
        ' Finds the first PACK, logs its optional title, then visits each BLOB inside PACK in
        ' order; ProcessBLOBContent turns one BLOB into at most one record. containerEnd is PACK's
        ' content start plus its declared length, and FindBytes never reads past the array.
        LogMessage("Using PPI parsing logic")

        Dim allowedExts As List(Of String) = EXT_GROUPS(selectedGroup)
        ' Pre-build all extensions set for groups means
        Dim allExtsSet As HashSet(Of String) = EXT_GROUPS.SelectMany(Function(kv) kv.Value).ToHashSet
        Dim recordCount As Integer = 0

        ' Find PACK container
        Dim headerPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_PACK), 0)
        If headerPos = -1 Then
            LogMessage("PACK header not found in PPI file")
            Return
        End If

        Dim headerLen As Integer = ReadInt32BE(data, headerPos + TAG_LENGTH)
        Dim headerContentPos As Integer = headerPos + TAG_HEADER_SIZE
        Dim containerEnd As Integer = headerContentPos + headerLen

        LogMessage($"Found PACK container: size {headerLen} bytes")

        ' Extract PACK title (optional, for logging)
        Dim etitPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_ETIT), headerContentPos, 100)
        If etitPos <> -1 Then
            Dim etitLen As Integer = ReadInt32BE(data, etitPos + TAG_LENGTH)
            Dim packTitle As String = Encoding.ASCII.GetString(data, etitPos + TAG_HEADER_SIZE, etitLen).Trim(vbNullChar)
            LogMessage($"Pack title: '{packTitle}'")
        End If

        Dim pos As Integer = headerContentPos

        ' Search for BLOB sections within PACK
        While pos < containerEnd - TAG_HEADER_SIZE AndAlso Not bgWorkerExtract.CancellationPending
            ' maxAhead keeps each BLOB match starting before containerEnd.
            Dim blobPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_BLOB), pos, containerEnd - pos)
            If blobPos = -1 Then Exit While

            Dim blobLen As Integer = ReadInt32BE(data, blobPos + TAG_LENGTH)
            Dim blobDataStart As Integer = blobPos + TAG_HEADER_SIZE
            ' A negative length (top bit set) counts as an empty BLOB, so the search never moves back.
            Dim blobDataEnd As Integer = blobDataStart + Math.Max(0, blobLen)

            LogMessage($"Processing BLOB at position {blobPos}: size {blobLen} bytes")

            ' Process BLOB content
            Dim detectedRecord As DetectedRecord = ProcessBLOBContent(data, blobDataStart, blobDataEnd, allowedExts, allExtsSet, recordCount)

            If detectedRecord IsNot Nothing Then
                ' Thread-safe add to records
                SyncLock lockObject
                    records.Add(detectedRecord)
                End SyncLock
                recordCount += 1
                LogMessage($"Successfully processed file: {detectedRecord.Name}.{detectedRecord.Extension}")
            End If

            ' Jumps over the BLOB's declared content whether or not it gave a record. Example: a
            ' BLOB at 500 with length 2,000 resumes the search at 2,508.
            pos = blobDataEnd

            ' Progress reporting
            If recordCount Mod PROGRESS_REPORT_INTERVAL = 0 Then
                ' Reports after each BLOB that leaves recordCount at a multiple of 10, which
                ' includes every BLOB before the first match.
                bgWorkerExtract.ReportProgress(0, "scan")
            End If
        End While

        LogMessage($"PPI scanning completed. Records found: {recordCount}")
    End Sub

    ''' <summary>
    ''' Process BLOB content to extract EEXT, EICO, and FBIN sections
    ''' </summary>
    Private Function ProcessBLOBContent(data() As Byte, blobStart As Integer, blobEnd As Integer, allowedExts As List(Of String), allExtsSet As HashSet(Of String), recordIndex As Integer) As DetectedRecord
        ' Reads one BLOB: its ETIT title, then a tag walk from just after the title through EEXT
        ' and EICO until FBIN, whose header ends the record. The extension defaults to "bin" and
        ' the icon to empty when their tags don't come before FBIN; "bin" is in no group list, so
        ' such a record passes only when Others is selected. Returns Nothing for a missing ETIT or
        ' FBIN, a filtered extension, a payload past the array, or any exception.
        Try
            Dim pos As Integer = blobStart
            Dim friendlyName As String = ""
            Dim extension As String = "bin"
            Dim icon As String = ""

            ' ETIT
            Dim etitPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_ETIT), pos, blobEnd - pos)
            If etitPos = -1 Then
                LogMessage("ETIT not found in BLOB")
                Return Nothing
            End If

            Dim etitLen As Integer = ReadInt32BE(data, etitPos + TAG_LENGTH)
            friendlyName = Encoding.ASCII.GetString(data, etitPos + TAG_HEADER_SIZE, etitLen).Trim(vbNullChar)
            pos = etitPos + TAG_HEADER_SIZE + etitLen

            ' A full 8-byte header must fit before blobEnd; tags may come in any order, and a
            ' later EEXT or EICO replaces an earlier one.
            While pos < blobEnd - TAG_HEADER_SIZE
                If pos + 4 > blobEnd Then Exit While
                Dim tagName As String = Encoding.ASCII.GetString(data, pos, 4)

                Select Case tagName
                    ' EEXT
                    Case TAG_EEXT
                        If pos + TAG_HEADER_SIZE > blobEnd Then Exit While
                        Dim eextLen As Integer = ReadInt32BE(data, pos + TAG_LENGTH)
                        ' A tag whose content would cross blobEnd ends the walk, which then
                        ' returns Nothing as an incomplete BLOB.
                        If pos + TAG_HEADER_SIZE + eextLen > blobEnd Then Exit While
                        extension = Encoding.ASCII.GetString(data, pos + TAG_HEADER_SIZE, eextLen).Trim(vbNullChar).ToLower()
                        pos += TAG_HEADER_SIZE + eextLen

                    ' EICO
                    Case TAG_EICO
                        If pos + TAG_HEADER_SIZE > blobEnd Then Exit While
                        Dim eicoLen As Integer = ReadInt32BE(data, pos + TAG_LENGTH)
                        If pos + TAG_HEADER_SIZE + eicoLen > blobEnd Then Exit While
                        icon = Encoding.ASCII.GetString(data, pos + TAG_HEADER_SIZE, eicoLen).Trim(vbNullChar)
                        pos += TAG_HEADER_SIZE + eicoLen

                    ' FBIN (final section)
                    Case TAG_FBIN
                        If pos + TAG_HEADER_SIZE > blobEnd Then Exit While
                        Dim fbinLen As Integer = ReadInt32BE(data, pos + TAG_LENGTH)
                        Dim fbinDataStart As Integer = pos + TAG_HEADER_SIZE

                        ' Filter by selected group
                        ' If "Others" is selected, include only those whose extension is NOT in any known group
                        If selectedGroup = "Others" Then
                            If allExtsSet.Contains(extension) Then Return Nothing
                        Else
                            If Not allowedExts.Contains(extension) Then Return Nothing
                        End If

                        ' Validate bounds
                        If fbinDataStart + fbinLen > data.Length Then
                            LogMessage($"Invalid binary data bounds for record '{friendlyName}' (extension: {extension})")
                            Return Nothing
                        End If

                        Return New DetectedRecord With {
                            .Name = friendlyName,
                            .Extension = extension,
                            .Icon = icon,
                            .BinStart = fbinDataStart,
                            .BinLength = fbinLen
                        }

                    Case Else
                        ' Skip unknown tags in internal sections
                        Dim nextTagPos As Integer = FindNextTag(data, pos, Math.Min(pos + MAX_TAG_SEARCH_DISTANCE, blobEnd))
                        If nextTagPos = -1 Then
                            pos += 1
                        Else
                            pos = nextTagPos
                        End If
                End Select
            End While

            LogMessage($"BLOB processing incomplete for '{friendlyName}': missing FBIN")
            Return Nothing

        Catch ex As Exception
            LogMessage($"Error processing BLOB: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' PPF counterpart of ProcessBLOBContent, bounded by the file end instead of a BLOB: walks tags
    ''' from nameEnd (just past the ETIT content), keeps the last EEXT and EICO, and at FBIN applies
    ''' the same group filter. A record with extension "apcp" is named by the EUID hash text, any
    ''' other by the ETIT title; reaching the end without FBIN returns Nothing.
    ''' </summary>
    Private Function ProcessEUIDTag(data() As Byte, hashName As String, friendlyName As String, nameEnd As Integer, allowedExts As List(Of String), allExtsSet As HashSet(Of String)) As DetectedRecord
        Dim pos As Integer = nameEnd
        Dim eext As String = "bin"
        Dim eico As String = ""
        Dim dataLen As Integer = data.Length

        ' Loops while a full tag header can still fit before the end of the array.
        While pos < dataLen - TAG_HEADER_SIZE
            If pos + 4 > dataLen Then Exit While
            Dim tagName As String = Encoding.ASCII.GetString(data, pos, 4)

            Select Case tagName
                ' EEXT
                Case TAG_EEXT
                    If pos + TAG_HEADER_SIZE > dataLen Then Exit While
                    Dim eextLen As Integer = ReadInt32BE(data, pos + TAG_LENGTH)
                    If pos + TAG_HEADER_SIZE + eextLen > dataLen Then Exit While
                    eext = Encoding.ASCII.GetString(data, pos + TAG_HEADER_SIZE, eextLen).Trim(vbNullChar).ToLower()
                    pos += TAG_HEADER_SIZE + eextLen

                ' EICO
                Case TAG_EICO
                    If pos + TAG_HEADER_SIZE > dataLen Then Exit While
                    Dim eicoLen As Integer = ReadInt32BE(data, pos + TAG_LENGTH)
                    If pos + TAG_HEADER_SIZE + eicoLen > dataLen Then Exit While
                    eico = Encoding.ASCII.GetString(data, pos + TAG_HEADER_SIZE, eicoLen).Trim(vbNullChar)
                    pos += TAG_HEADER_SIZE + eicoLen

                Case TAG_FBIN
                    ' FBIN: Final section
                    If pos + TAG_HEADER_SIZE > dataLen Then Exit While
                    Dim fbinLen As Integer = ReadInt32BE(data, pos + TAG_LENGTH)
                    Dim fbinDataStart As Integer = pos + TAG_HEADER_SIZE

                    ' Filter by selected group
                    ' If "Others" is selected, include only those whose extension is NOT in any known group
                    If selectedGroup = "Others" Then
                        If allExtsSet.Contains(eext) Then Return Nothing
                    Else
                        If Not allowedExts.Contains(eext) Then Return Nothing
                    End If

                    ' CRITICAL: Validate bounds before creating DetectedRecord
                    If fbinDataStart + fbinLen > data.Length Then
                        LogMessage($"Invalid binary data bounds for record '{hashName}' (extension: {eext})")
                        Return Nothing ' Skip this record
                    End If

                    Return New DetectedRecord With {
                .Name = If(eext = "apcp", hashName, friendlyName), ' HashName for APCp, FriendlyName for others
                .Extension = eext,
                .Icon = eico,
                .BinStart = fbinDataStart,
                .BinLength = fbinLen
            }

                Case Else
                    ' Unknown tag -> Search for next known tag
                    Dim nextTagPos As Integer = FindNextTag(data, pos, Math.Min(pos + MAX_TAG_SEARCH_DISTANCE, dataLen))
                    If nextTagPos = -1 Then
                        pos += 1
                    Else
                        pos = nextTagPos
                    End If
            End Select
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches the window separately for EEXT, EICO and FBIN and returns the smallest hit, which
    ''' is the nearest known tag; ETIT is not among them, so it is stepped over like unknown bytes.
    ''' endPos - startPos becomes maxAhead, so a match may start anywhere from startPos to endPos.
    ''' Returns -1 when none starts in the window.
    ''' </summary>
    Private Function FindNextTag(data() As Byte, startPos As Integer, endPos As Integer) As Integer
        Dim tagNames() As String = {TAG_EEXT, TAG_EICO, TAG_FBIN}
        Dim positions As New List(Of Integer)

        For Each tagName In tagNames
            Dim pos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(tagName), startPos, endPos - startPos)
            If pos <> -1 Then positions.Add(pos)
        Next

        Return If(positions.Count > 0, positions.Min(), -1)
    End Function

    ''' <summary>
    ''' Writes each record's FBIN slice to outputFolder as Name, optional Icon and Extension joined
    ''' by dots, counting only successful writes in extractedCount. A failure on one record is
    ''' logged and the loop continues; only cancellation stops it early, and progress is reported
    ''' after every record, skipped ones included.
    ''' </summary>
    Private Sub ExtractRecords(data() As Byte)
        LogMessage($"Starting extraction phase for {records.Count} records")
        extractedCount = 0
        ' An "extract" report switches the bar from marquee to continuous before the first file;
        ' per-record reports send CInt((i + 1) * 100 / count), so record 3 of 7 gives CInt(42.857)
        ' = 43.
        bgWorkerExtract.ReportProgress(0, "extract")

        For i = 0 To records.Count - 1
            If bgWorkerExtract.CancellationPending Then
                LogMessage("Extraction cancelled by user")
                Exit For
            End If

            Try
                Dim rec = records(i)

                ' Build friendly filename
                Dim outFN As String = rec.Name
                ' Example: Name "My Style", Icon "ICON1", Extension "sty" give "My
                ' Style.ICON1.sty", which becomes "My_Style.ICON1.sty" after the replacements
                ' below.
                If Not String.IsNullOrEmpty(rec.Icon) Then
                    outFN &= "." & rec.Icon
                End If
                outFN &= "." & rec.Extension

                ' The invalid file-name characters include both directory separators, so a record
                ' name can't add subfolders.
                Dim safeOutFN As String = outFN.Replace(" ", "_")
                For Each c As Char In Path.GetInvalidFileNameChars()
                    safeOutFN = safeOutFN.Replace(c, "_"c)
                Next
                Dim outPath As String = Path.Combine(outputFolder, safeOutFN)

                ' The containment test compares full paths with a trailing separator, so a path
                ' that resolves outside outputFolder, or into a sibling folder whose name starts
                ' the same way, is skipped.
                Dim baseFullPath As String = Path.GetFullPath(outputFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                If Not Path.GetFullPath(outPath).StartsWith(baseFullPath, StringComparison.OrdinalIgnoreCase) Then
                    LogMessage($"Skipping record {rec.Name}: output path outside output folder")
                    Continue For
                End If

                ' CRITICAL: Validate bounds before extraction
                If rec.BinStart + rec.BinLength > data.Length Then
                    LogMessage($"Skipping record {rec.Name}: invalid data bounds")
                    Continue For
                End If

                ' Skip and Take copy the slice into a new array; WriteAllBytes replaces an
                ' existing file, so when two records produce the same name only the later one
                ' remains.
                File.WriteAllBytes(outPath, data.Skip(rec.BinStart).Take(rec.BinLength).ToArray())
                extractedCount += 1

                ' Progress logging every N files
                If i Mod PROGRESS_REPORT_INTERVAL = 0 Then
                    LogMessage($"Extracted {i + 1}/{records.Count} files")
                End If

            Catch ex As System.IO.PathTooLongException
                LogMessage($"Path too long for record {records(i).Name}: {ex.Message}")
            Catch ex As UnauthorizedAccessException
                LogMessage($"Access denied writing file {records(i).Name}: {ex.Message}")
            Catch ex As IOException
                LogMessage($"IO error writing file {records(i).Name}: {ex.Message}")
            Catch ex As Exception
                LogMessage($"Error extracting file {records(i).Name}: {ex.Message}")
                ' Continue with next file instead of failing completely
            End Try

            ' Report progress
            bgWorkerExtract.ReportProgress(CInt(((i + 1) * 100) / Math.Max(1, records.Count)), "extract")
        Next

        LogMessage("Extraction phase completed")
    End Sub

#End Region

#Region "7 - Eventos de progreso/estado"

    ' PROGRESS
    Private Sub bgWorkerExtract_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bgWorkerExtract.ProgressChanged
        ' Runs on the UI thread; the phase string in UserState chooses the style, and any other
        ' value, Nothing included, is treated as extraction with the value capped at 100.
        Dim phase As String = TryCast(e.UserState, String)

        If phase = "scan" Then
            ' Use marquee for scan (can't determine real percent)
            progressBarExtract.Style = ProgressBarStyle.Marquee
        Else
            ' Use continuous style for extraction progress
            progressBarExtract.Style = ProgressBarStyle.Continuous
            progressBarExtract.Maximum = 100
            progressBarExtract.Value = Math.Min(e.ProgressPercentage, 100)
        End If
    End Sub

    ' WORKER FINISHED
    Private Sub bgWorkerExtract_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgWorkerExtract.RunWorkerCompleted
        ' Re-enable controls
        btnExtract.Enabled = True
        ' Extract is re-enabled and the bar filled whatever the outcome; the branches then test
        ' cancellation, an escaped exception, a Nothing result meaning DoWork caught and reported
        ' the error, and finally success.
        progressBarExtract.Style = ProgressBarStyle.Continuous
        progressBarExtract.Value = 100

        If e.Cancelled Then
            LogMessage("Operation was cancelled by user")
            MessageBox.Show("Operation was cancelled.", "Cancelled", MessageBoxButtons.OK, MessageBoxIcon.Information)
        ElseIf e.Error IsNot Nothing Then
            LogMessage($"Operation failed with error: {e.Error.Message}")
            MessageBox.Show($"Operation failed: {e.Error.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        ElseIf e.Result Is Nothing Then
            ' DoWork caught the error and has already shown it.
            LogMessage("Operation ended with an error")
        Else
            ' The result counts only the files written, not records skipped while writing.
            LogMessage($"Operation completed successfully. {e.Result} files extracted.")
            MessageBox.Show($"Successfully extracted {e.Result} files from group '{selectedGroup}'.", "Extraction Complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

#End Region

#Region "Funciones auxiliares"

    ' HELPER: Find byte pattern in data
    Private Function FindBytes(data() As Byte, pattern() As Byte, Optional start As Integer = 0, Optional maxAhead As Integer = -1) As Integer
        ' Forward search returning the first index where pattern matches, or -1. maxAhead limits
        ' the last start position to start + maxAhead but never past the point where the pattern
        ' still fits; example: start 100, maxAhead 32 and a 4-byte pattern in a 120-byte array
        ' give a last start of min(116, 132) = 116. A start beyond that limit returns -1 without
        ' reading.
        Dim searchLimit As Integer = If(maxAhead = -1, data.Length - pattern.Length, Math.Min(data.Length - pattern.Length, start + maxAhead))
        For i = start To searchLimit
            Dim match As Boolean = True
            For j = 0 To pattern.Length - 1
                If data(i + j) <> pattern(j) Then
                    match = False
                    Exit For
                End If
            Next
            If match Then Return i
        Next
        Return -1
    End Function

    ' HELPER: Read Int32 Big Endian
    Private Function ReadInt32BE(data() As Byte, idx As Integer) As Integer
        ' Reverses the four bytes so BitConverter on a little-endian machine yields the big-endian
        ' value; example: bytes 00 00 01 02 give 258, and a set top bit gives a negative number.
        ' Throws ArgumentOutOfRangeException when fewer than four bytes remain from idx.
        If idx + 3 >= data.Length Then
            Throw New ArgumentOutOfRangeException("Index out of bounds for Int32 reading")
        End If
        Return BitConverter.ToInt32({data(idx + 3), data(idx + 2), data(idx + 1), data(idx)}, 0)
    End Function

    ' Proper disposal of BackgroundWorker and other resources
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        ' Cancel any running background operations
        If bgWorkerExtract.IsBusy Then
            ' Requests cancellation and waits up to 3 seconds while pumping messages, because the
            ' worker's completion is delivered through the UI message loop and IsBusy clears only
            ' then; after the timeout the form closes anyway.
            LogMessage("Cancelling background extract operation due to form closing")
            bgWorkerExtract.CancelAsync()

            ' Give it a moment to cancel
            Dim timeout As DateTime = DateTime.Now.AddSeconds(3)
            While bgWorkerExtract.IsBusy AndAlso DateTime.Now < timeout
                Application.DoEvents()
                Thread.Sleep(100)
            End While
        End If

        ' Cancel file processing operation
        If bgWorkerFileProcess.IsBusy Then
            LogMessage("Cancelling file processing operation due to form closing")
            ' WorkerSupportsCancellation is False for this worker, set in Form1_Load, so this
            ' block only waits, for up to 2 seconds.
            If bgWorkerFileProcess.WorkerSupportsCancellation Then
                bgWorkerFileProcess.CancelAsync()
            End If

            ' Give it a moment to finish
            Dim timeout As DateTime = DateTime.Now.AddSeconds(2)
            While bgWorkerFileProcess.IsBusy AndAlso DateTime.Now < timeout
                Application.DoEvents()
                Thread.Sleep(50)
            End While
        End If

        MyBase.OnFormClosing(e)
    End Sub

    Private Sub autor_Click(sender As Object, e As EventArgs) Handles autor.Click
        pict_About.Visible = Not pict_About.Visible
    End Sub

    ' PROGRESS FEEDBACK HELPER FUNCTIONS
    Private Sub ShowProgress(message As String)
        ' DoEvents lets the marquee repaint before the caller continues on the UI thread.
        progressBarExtract.Style = ProgressBarStyle.Marquee
        progressBarExtract.Visible = True
        LogMessage(message)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Leaves the bar visible, resetting only its style and value.
    ''' </summary>
    Private Sub HideProgress()
        progressBarExtract.Style = ProgressBarStyle.Continuous
        progressBarExtract.Value = 0
        progressBarExtract.Visible = True
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The fixed value sends SaveAudioFile into its AIFF branch.
    ''' </summary>
    Private Function GetSelectedOutputFormat() As String
        ' Light version: Always use AIFF
        Return "AIFF"
    End Function

    ''' <summary>
    ''' Swaps bytes in 16-bit samples to convert from big-endian (YTWV) to little-endian (WAV).
    ''' </summary>
    Private Function ByteSwap16(bigEndianData() As Byte) As Byte()
        ' Swaps each byte pair into a new array and leaves the input untouched; example: 12 34 56
        ' 78 becomes 34 12 78 56. Null or odd-length input throws ArgumentException, which is
        ' logged and rethrown; ConvertAIFFToWAV calls this only for 16-bit data.
        Try
            ' Ensure we have even number of bytes for 16-bit samples
            If bigEndianData Is Nothing OrElse bigEndianData.Length Mod 2 <> 0 Then
                Throw New ArgumentException("Data must be non-null and have even length for 16-bit samples")
            End If

            Dim littleEndianData(bigEndianData.Length - 1) As Byte

            ' Swap bytes in pairs (16-bit samples)
            For i As Integer = 0 To bigEndianData.Length - 1 Step 2
                littleEndianData(i) = bigEndianData(i + 1)     ' MSB becomes LSB
                littleEndianData(i + 1) = bigEndianData(i)     ' LSB becomes MSB
            Next

            Return littleEndianData

        Catch ex As Exception
            LogMessage($"Error in ByteSwap16: {ex.Message}")
            Throw
        End Try
    End Function

#End Region

#Region "Wave Controls"

    ''' <summary>
    ''' Only logs the requested state; no control is changed here.
    ''' </summary>
    Private Sub SetWaveControlsState(enableWaveControls As Boolean)
        Try
            ' LIGHT VERSION: Voice/Wave controls are DISABLED by default
            LogMessage($"Wave controls state updated: {If(enableWaveControls, "ENABLED", "DISABLED")} (LITE VERSION - Voice controls disabled)")

        Catch ex As Exception
            LogMessage($"Error updating wave controls state: {ex.Message}")
        End Try
    End Sub

    Private Sub btnScanVoices_Click(sender As Object, e As EventArgs) Handles btnScanVoices.Click
        ' LIGHT VERSION: Voice scanning disabled
    End Sub

    Private Sub ResetVoiceProcessingState()
    End Sub

    ''' <summary>
    ''' The local selectedGroup shadows the field, so changing the combo doesn't change which group
    ''' the extract worker filters by; btnExtract_Click assigns the field when a run starts.
    ''' Selecting Waves disables Extract, and any other group enables it.
    ''' </summary>
    Private Sub cmbGroupSelector_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbGroupSelector.SelectedIndexChanged
        Try
            If cmbGroupSelector.SelectedItem Is Nothing Then
                SetWaveControlsState(False)
                btnExtract.Enabled = False
                btnProcessVoice.Enabled = False ' Also disable Process button
                LogMessage("Group changed: None - Wave controls: DISABLED - Extract: DISABLED")
                Return
            End If

            Dim selectedGroup As String = cmbGroupSelector.SelectedItem.ToString()
            Dim isWavesGroup As Boolean = String.Equals(selectedGroup, "Waves", StringComparison.OrdinalIgnoreCase)

            ' Enable/disable Wave controls based on selection
            SetWaveControlsState(isWavesGroup)

            ' Handle Extract button state
            If isWavesGroup Then
                ' Waves selected - disable Extract button
                btnExtract.Enabled = False
            Else
                ' Not Waves - enable Extract button
                btnExtract.Enabled = True
            End If

            ' Always disable Process Voice until SCAN is clicked again for the new group
            btnProcessVoice.Enabled = False
            LogMessage($"Group changed to: {selectedGroup} - Wave controls: {If(isWavesGroup, "ENABLED", "DISABLED")} - Extract: {If(btnExtract.Enabled, "ENABLED", "DISABLED")}")

        Catch ex As Exception
            LogMessage($"Error in group selector change: {ex.Message}")
        End Try
    End Sub

    Private Sub btnProcessVoice_Click(sender As Object, e As EventArgs) Handles btnProcessVoice.Click
    End Sub

    Private Sub PopulateVoiceSelector()
        ' LIGHT VERSION: Voice selector disabled
    End Sub

#Region "BackgroundWorker Events"

    Private Sub cmbVoiceSelector_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbVoiceSelector.SelectedIndexChanged
    End Sub

    Private Sub bgWorkerVoice_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgWorkerVoice.DoWork
        ' Not used in Light version - no voice processing
    End Sub

    Private Sub bgWorkerVoice_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgWorkerVoice.RunWorkerCompleted
        ' Not used in Light version - no voice processing
    End Sub

    ''' <summary>
    ''' Returns False, so the cancellation checks in the sample-processing methods don't return
    ''' early.
    ''' </summary>
    Private Function VoiceCancellationPending() As Boolean
        ' Light version: No cancellation pending for voice processing
        Return False
    End Function

#End Region

    Private Sub UpdateVoiceInfo(voice As VoiceIndexItem)
        ' LIGHT VERSION: Voice info disabled
    End Sub

#End Region

#Region "Scanner de voces y APCp - ParseVoices"

    Private Sub ProcessSelectedVoice(voice As VoiceIndexItem, Optional isBackground As Boolean = False)
        ' LIGHT VERSION: Not implemented
    End Sub

    ''' <summary>
    ''' Scans voices and indexes all APCp files for sample extraction
    ''' </summary>
    Private Sub ScanForVoicesAndAPCp()
        ' Clears both indexes and loads ppfData from inputPath only while it is still Nothing, so
        ' later calls keep the bytes from the first load; then runs IndexAllFiles and
        ' ProcessVoiceFiles in that order. Errors are logged and shown, leaving the indexes as far
        ' as they got.
        Try
            LogMessage("Starting voice and APCp scanning")

            ' Clear existing indexes but preserve other data
            voiceIndex.Clear()
            apCpIndex.Clear()

            ' Load PPF/PPI into memory if not already loaded
            If ppfData Is Nothing Then
                ppfData = File.ReadAllBytes(inputPath)
                LogMessage($"PPF/PPI loaded into memory: {ppfData.Length} bytes")
            End If

            ' Index all files for APCp extraction
            IndexAllFiles()

            ' LIGHT VERSION: Process voice files - minimal processing for XML only
            ProcessVoiceFiles()

            LogMessage($"Scanning complete. Found {voiceIndex.Count} voices with {apCpIndex.Count} APCp files")

        Catch ex As Exception
            LogMessage($"Error during scanning: {ex.Message}")
            MessageBox.Show($"Error scanning files: {ex.Message}", "Scan Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Indexa todos los archivos APCp para extracción de samples
    ''' Solo necesita encontrar archivos con extensión APCp para poder extraerlos después
    ''' </summary>
    Private Sub IndexAllFiles()
        ' LIGHT VERSION: Not implemented
    End Sub

    ''' <summary>
    ''' Process individual file for APCp indexing
    ''' </summary>
    Private Function ProcessFileForIndex(data() As Byte, hashName As String, friendlyName As String, nameEnd As Integer) As DetectedRecord
        ' LIGHT VERSION: Not implemented
        Return Nothing
    End Function

    ''' <summary>
    ''' Process voice files to find UVF references
    ''' </summary>
    Private Sub ProcessVoiceFiles()
        ' LIGHT VERSION: No UVF voice processing in Light version
    End Sub

    ''' <summary>
    ''' Finds the correct ETIT for XML embedded in LOD files
    ''' Searches backwards from the XML position to find the ETIT that corresponds to this XML file
    ''' </summary>
    Private Function FindCorrectETITForXML(data As Byte(), xmlBinStart As Integer) As String
        ' Search backwards from XML position to find the most recent ETIT
        Dim searchStart As Integer = Math.Max(0, xmlBinStart - 1000) ' Search within reasonable distance
        ' Searches at most 1,000 bytes before xmlBinStart for ETIT tags whose whole title ends at
        ' or before xmlBinStart; hits are visited in rising position, so the last accepted one is
        ' the closest. Example: ETITs at 5,000 and 5,400 before XML at 5,600 give the one at 5,400
        ' if its title fits. Returns an empty string when none qualifies.
        Dim bestETIT As String = ""
        Dim bestETITPos As Integer = -1

        Dim etitPos As Integer = searchStart
        While etitPos < xmlBinStart - TAG_HEADER_SIZE
            Dim foundPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_ETIT), etitPos, xmlBinStart - etitPos)
            If foundPos = -1 Then Exit While

            Try
                Dim etitLen As Integer = ReadInt32BE(data, foundPos + TAG_LENGTH)
                If foundPos + TAG_HEADER_SIZE + etitLen <= xmlBinStart Then
                    Dim etitName As String = Encoding.ASCII.GetString(data, foundPos + TAG_HEADER_SIZE, etitLen).Trim(vbNullChar)

                    ' Keep the closest ETIT before the XML
                    If foundPos > bestETITPos Then
                        bestETITPos = foundPos
                        bestETIT = etitName
                    End If
                End If

                etitPos = foundPos + TAG_HEADER_SIZE + etitLen
            Catch
                ' A length read that throws moves on by one byte so the search keeps going.
                etitPos = foundPos + 1
            End Try
        End While

        LogMessage($"Found correct ETIT for XML at position {xmlBinStart}: '{bestETIT}' (at position {bestETITPos})")
        Return bestETIT
    End Function

    ''' <summary>
    ''' Parse XML content to extract voice information (simplified for indexing)
    ''' </summary>
    Private Function ParseVoiceXml(xmlContent As String, record As DetectedRecord) As VoiceIndexItem
        ' Builds a VoiceIndexItem from voice XML: voiceType, the voiceMsb, voiceLsb, voicePcNum
        ' and icon values from the information node, every waveFilePath and waveFile text as a
        ' sample reference, and a flag set when any waveType is LINEAR16. It returns the voice
        ' only with that flag and at least one reference already in apCpIndex, so apCpIndex must
        ' be filled first; malformed XML or a non-numeric number field gives Nothing.
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(xmlContent)

            Dim voice As New VoiceIndexItem()
            voice.XmlRecord = record

            Dim voiceTypeNode As XmlNode = doc.SelectSingleNode("//voiceType")
            If voiceTypeNode IsNot Nothing Then
                voice.VoiceType = voiceTypeNode.InnerText
            Else
                voice.VoiceType = "UNKNOWN"
            End If

            Dim infoNode As XmlNode = doc.SelectSingleNode("//information")
            If infoNode IsNot Nothing Then
                ' VoiceName comes from the record's name, not from the XML, and is left unset when
                ' there is no information node.
                voice.VoiceName = record.Name
                voice.MSB = Convert.ToInt32(GetNodeValue(infoNode, "voiceMsb", "0"))
                voice.LSB = Convert.ToInt32(GetNodeValue(infoNode, "voiceLsb", "0"))
                voice.PC = Convert.ToInt32(GetNodeValue(infoNode, "voicePcNum", "0"))
                voice.Icon = GetNodeValue(infoNode, "icon", "")
            End If

            ' Collect referenced samples (both formats)
            Dim waveFilePathNodes As XmlNodeList = doc.SelectNodes("//waveFilePath")
            For Each node As XmlNode In waveFilePathNodes
                If Not String.IsNullOrEmpty(node.InnerText) Then
                    voice.ReferencedAPCp.Add(node.InnerText.Trim())
                End If
            Next

            Dim waveFileNodes As XmlNodeList = doc.SelectNodes("//waveFile")
            For Each node As XmlNode In waveFileNodes
                If Not String.IsNullOrEmpty(node.InnerText) Then
                    voice.ReferencedAPCp.Add(node.InnerText.Trim())
                End If
            Next

            ' Only LINEAR16 samples are supported
            Dim waveTypeNodes As XmlNodeList = doc.SelectNodes("//waveType")
            voice.HasValidSamples = False
            For Each node As XmlNode In waveTypeNodes
                If node.InnerText.Trim().ToUpper() = "LINEAR16" Then
                    voice.HasValidSamples = True
                    Exit For
                End If
            Next

            ' Example: references A, B and C with only B indexed give foundCount 1, enough to keep
            ' the voice if LINEAR16 was seen.
            Dim foundCount As Integer = 0
            For Each apcpHash As String In voice.ReferencedAPCp
                If apCpIndex.ContainsKey(apcpHash) Then
                    foundCount += 1
                End If
            Next

            If foundCount > 0 AndAlso voice.HasValidSamples Then
                Return voice
            End If

            LogMessage($"Skipping {voice.VoiceName}: No valid APCp references ({foundCount}/{voice.ReferencedAPCp.Count})")
            Return Nothing

        Catch ex As Exception
            LogMessage($"Error parsing XML: {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts YTWV data to AIFF by changing signature only.
    ''' YTWV is already AIFF format with different signature - just change it!
    ''' </summary>
    Private Function ConvertYTWVToAIFF(ytwvData() As Byte) As Byte()
        ' Copies the input and writes "AIFF" over bytes 8 to 11, leaving every other byte and the
        ' input array unchanged; data shorter than 12 bytes comes back as an unchanged copy.
        Dim aiffData(ytwvData.Length - 1) As Byte
        Array.Copy(ytwvData, aiffData, ytwvData.Length)

        If aiffData.Length >= 12 Then
            Dim aiffSignature() As Byte = Encoding.ASCII.GetBytes("AIFF")
            Array.Copy(aiffSignature, 0, aiffData, 8, 4)
        End If

        Return aiffData
    End Function

#End Region

#Region "Voice Extraction and AIFF Export"

    ''' <summary>
    ''' Writes a plain-text VoiceInfo.txt into voiceFolder, replacing any existing one; each
    ''' reference is marked found or missing by checking apCpIndex at the time of writing. Failures
    ''' are only logged.
    ''' </summary>
    Private Sub CreateVoiceInfoFile(voiceFolder As String, voice As VoiceIndexItem, extracted As Integer, converted As Integer, errors As Integer)
        Try
            Dim infoPath As String = Path.Combine(voiceFolder, "VoiceInfo.txt")
            Dim infoText As New StringBuilder()
            infoText.AppendLine("=== VOICE INFORMATION ===")
            infoText.AppendLine($"Voice Name: {voice.VoiceName}")
            infoText.AppendLine($"Voice Type: {voice.VoiceType}")
            infoText.AppendLine($"MSB: {voice.MSB}")
            infoText.AppendLine($"LSB: {voice.LSB}")
            infoText.AppendLine($"Program Change: {voice.PC}")
            infoText.AppendLine($"Icon: {voice.Icon}")
            infoText.AppendLine($"Has Valid Samples: {voice.HasValidSamples}")
            infoText.AppendLine()

            infoText.AppendLine("=== PROCESSING SUMMARY ===")
            infoText.AppendLine($"Total References: {voice.ReferencedAPCp.Count}")
            infoText.AppendLine($"Successfully Extracted: {extracted}")
            infoText.AppendLine($"Converted to AIFF: {converted}")
            infoText.AppendLine($"Errors: {errors}")
            infoText.AppendLine($"Processing Date: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            infoText.AppendLine()

            infoText.AppendLine("=== REFERENCED SAMPLES ===")
            For Each apcpHash As String In voice.ReferencedAPCp
                Dim status As String = If(apCpIndex.ContainsKey(apcpHash), "✓ Found", "✗ Missing")
                infoText.AppendLine($"{apcpHash} - {status}")
            Next
            infoText.AppendLine()

            infoText.AppendLine("=== SOURCE FILE ===")
            infoText.AppendLine($"XML/UVF: {voice.XmlRecord.Name}.{voice.XmlRecord.Extension}")
            infoText.AppendLine($"Original PPF/PPI: {Path.GetFileName(inputPath)}")

            File.WriteAllText(infoPath, infoText.ToString())

        Catch ex As Exception
            LogMessage($"Error creating info file: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Parse XML content to extract detailed sample group information
    ''' </summary>
    Private Function ParseSampleGroups(voice As VoiceIndexItem) As List(Of SampleGroup)
        ' Reads the voice's XML bytes from ppfData as UTF-8 and builds one SampleGroup per keybank
        ' of each waveform. Note limits go through ParseNoteToMIDI and are clamped to 0..127, and
        ' root notes get ROOTKEY_OCTAVE_OFFSET added before clamping. Each sample goes to the
        ' MONO, LEFT or RIGHT slot by its position attribute; any exception returns an empty list.
        Try
            Dim sampleGroups As New List(Of SampleGroup)

            Dim xmlBytes() As Byte = ppfData.Skip(voice.XmlRecord.BinStart).Take(voice.XmlRecord.BinLength).ToArray()
            Dim xmlContent As String = Encoding.UTF8.GetString(xmlBytes)

            Dim doc As New XmlDocument()
            doc.LoadXml(xmlContent)

            Dim waveformNodes As XmlNodeList = doc.SelectNodes("//waveform")
            For Each waveformNode As XmlNode In waveformNodes
                ' The layer comes from the waveform's number attribute, "0" when absent; a
                ' non-numeric value throws and the method returns an empty list.
                Dim layerNumber As Integer = Convert.ToInt32(GetNodeValue(waveformNode, "@number", "0"))

                Dim keybankNodes As XmlNodeList = waveformNode.SelectNodes("keybank")
                For Each keybankNode As XmlNode In keybankNodes
                    Dim group As New SampleGroup()
                    group.LayerNumber = layerNumber
                    group.NoteLimitLo = GetNodeValue(keybankNode, "noteLimitLo", "C4")
                    group.NoteLimitHi = GetNodeValue(keybankNode, "noteLimitHi", "C4")
                    group.VelocityLimitLo = Convert.ToInt32(GetNodeValue(keybankNode, "velocityLimitLo", "1"))
                    group.VelocityLimitHi = Convert.ToInt32(GetNodeValue(keybankNode, "velocityLimitHi", "127"))

                    ' Key and velocity ranges (MIDI)
                    Dim lowNote As Integer = Math.Max(0, Math.Min(127, ParseNoteToMIDI(group.NoteLimitLo)))
                    Dim highNote As Integer = Math.Max(0, Math.Min(127, ParseNoteToMIDI(group.NoteLimitHi)))
                    Dim lowVel As Integer = Math.Max(0, Math.Min(127, group.VelocityLimitLo))
                    Dim highVel As Integer = Math.Max(0, Math.Min(127, group.VelocityLimitHi))

                    ' Keybank root note with manufacturer octave offset
                    Dim keybankCenterNote As String = GetNodeValue(keybankNode, "centerNote", "C4")
                    ' Example: centerNote "C4" parses to 60 and becomes 72; "G9" parses to 12 × 10
                    ' + 7 = 127, and 139 after the offset is clamped back to 127.
                    Dim keybankRootNote As Integer = ParseNoteToMIDI(keybankCenterNote)
                    keybankRootNote = Math.Max(0, Math.Min(127, keybankRootNote + ROOTKEY_OCTAVE_OFFSET))

                    Dim oneShotValue As String = GetNodeValue(keybankNode, "oneShot", "OFF")
                    Dim isOneShot As Boolean = oneShotValue.ToUpper() = "ON"

                    Dim sampleNodes As XmlNodeList = keybankNode.SelectNodes("sample")
                    For Each sampleNode As XmlNode In sampleNodes
                        Dim sample As New SampleInfo()
                        sample.Position = GetNodeValue(sampleNode, "@position", "MONO")
                        sample.WaveFilePath = GetWaveFileHash(sampleNode)
                        sample.WaveType = GetNodeValue(sampleNode, "waveType", "")
                        sample.IsValid = sample.WaveType.ToUpper() = "LINEAR16"
                        sample.LoopStartPoint = Convert.ToInt32(GetNodeValue(sampleNode, "loopStartPoint", "0"))
                        sample.LoopEndPoint = Convert.ToInt32(GetNodeValue(sampleNode, "loopEndPoint", "0"))

                        ' Sample-level root note overrides the keybank one
                        Dim sampleCenterNote As String = GetNodeValue(sampleNode, "centerNote", Nothing)
                        ' A sample's own centerNote replaces the keybank root and gets the same
                        ' offset; without one the keybank root is used.
                        If Not String.IsNullOrEmpty(sampleCenterNote) Then
                            Dim sampleRootNote As Integer = ParseNoteToMIDI(sampleCenterNote)
                            sample.CenterNote = Math.Max(0, Math.Min(127, sampleRootNote + ROOTKEY_OCTAVE_OFFSET))
                        Else
                            sample.CenterNote = keybankRootNote
                        End If

                        ' Note and velocity ranges come from the keybank and are shared by all of
                        ' its samples.
                        sample.LowNote = lowNote
                        sample.HighNote = highNote
                        sample.LowVelocity = lowVel
                        sample.HighVelocity = highVel
                        sample.OneShot = isOneShot

                        LogMessage($"Sample info: {sample.WaveFilePath} - Loop {sample.LoopStartPoint}→{sample.LoopEndPoint}, Root={sample.CenterNote} (after manufacturer offset), OneShot={sample.OneShot}")

                        ' Upper-casing accepts positions in any case; an unknown position leaves
                        ' the sample out, and a repeated position replaces the earlier sample in
                        ' that slot.
                        Select Case sample.Position.ToUpper()
                            Case "MONO"
                                group.MonoSample = sample
                            Case "LEFT"
                                group.LeftSample = sample
                            Case "RIGHT"
                                group.RightSample = sample
                        End Select
                    Next

                    ' Groups that fail HasValidSamples are dropped without a log line.
                    If group.HasValidSamples Then
                        sampleGroups.Add(group)
                        LogMessage($"Found sample group: Layer {group.LayerNumber}, {group.NoteLimitLo}-{group.NoteLimitHi}, " &
                                   $"Vel {group.VelocityLimitLo}-{group.VelocityLimitHi}, " &
                                   $"Type: {If(group.IsMonoOnly, "MONO", If(group.IsStereo, "STEREO", "INCOMPLETE"))}")
                    End If
                Next
            Next

            LogMessage($"Parsed {sampleGroups.Count} sample groups from {voice.VoiceName}")
            Return sampleGroups

        Catch ex As Exception
            LogMessage($"Error parsing sample groups: {ex.Message}")
            Return New List(Of SampleGroup)()
        End Try
    End Function

    ''' <summary>
    ''' Convert note name to MIDI note number
    ''' </summary>
    Private Function ParseNoteToMIDI(ByVal note As String) As Integer
        ' Parses names such as "C#4", "Eb3" or "A" into MIDI numbers as 12 × (octave + 1) +
        ' semitone, so "C4" gives 60, "C#4" 61 and "A3" 57. A missing octave means 4, so "A" gives
        ' 69; empty input, an unknown letter or an unreadable octave give 60, and the result is
        ' clamped to 0..127, with "C-1" giving 0.
        Try
            If String.IsNullOrWhiteSpace(note) Then Return 60

            Dim input As String = note.Trim().ToUpperInvariant()
            Dim semitoneMap As New Dictionary(Of String, Integer)() From {
            {"C", 0}, {"C#", 1}, {"Db", 1}, {"D", 2}, {"D#", 3},
            {"Eb", 3}, {"E", 4}, {"F", 5}, {"F#", 6}, {"Gb", 6},
            {"G", 7}, {"G#", 8}, {"Ab", 8}, {"A", 9}, {"A#", 10},
            {"Bb", 10}, {"B", 11}
        }

            Dim baseName As String = ""
            Dim octaveStr As String = ""

            ' After upper-casing, a flat's "b" reads as "B", so a second character of "#" or "B"
            ' marks a two-letter name; the next step turns "EB" back into the map key "Eb", giving
            ' "BB3" the value 58.
            If input.Length >= 2 AndAlso (input(1) = "#"c OrElse input(1) = "B"c) Then
                baseName = input.Substring(0, 2)
                octaveStr = input.Substring(2)
            Else
                baseName = input.Substring(0, 1)
                octaveStr = input.Substring(1)
            End If

            If baseName.Length = 2 AndAlso baseName(1) = "B"c Then
                baseName = baseName(0) & "b"
            End If

            If Not semitoneMap.ContainsKey(baseName) Then Return 60

            Dim octave As Integer = 0

            If String.IsNullOrWhiteSpace(octaveStr) Then
                octave = 4 ' AIFF: Default to octave 4 (manufacturer convention)
            Else
                Dim parsed As Integer
                If Integer.TryParse(octaveStr, parsed) Then
                    octave = parsed
                ElseIf Integer.TryParse(octaveStr.Replace(" ", ""), parsed) Then
                    octave = parsed
                Else
                    Return 60
                End If
            End If

            ' AIFF uses octave directly (no offset)
            Dim midiBase = 12 * (octave + 1) + semitoneMap(baseName)
            If midiBase < 0 Then midiBase = 0
            If midiBase > 127 Then midiBase = 127

            Return midiBase
        Catch
            Return 60
        End Try
    End Function

    ''' <summary>
    ''' Get value from XML node with default fallback
    ''' </summary>
    Private Function GetNodeValue(node As XmlNode, nodeName As String, defaultValue As String) As String
        ' A name starting with "@" reads that attribute of node, anything else the first child
        ' matched by that relative XPath; the trimmed text is returned, or defaultValue when
        ' nothing matches or on any exception. defaultValue may be Nothing, as the sample-level
        ' centerNote lookup passes.
        Try
            If nodeName.StartsWith("@") Then
                ' Attribute
                Dim attrName As String = nodeName.Substring(1)
                Dim attr As XmlAttribute = node.Attributes(attrName)
                Return If(attr IsNot Nothing, attr.Value.Trim(), defaultValue)
            Else
                ' Element
                Dim element As XmlNode = node.SelectSingleNode(nodeName)
                Return If(element IsNot Nothing, element.InnerText.Trim(), defaultValue)
            End If
        Catch
            Return defaultValue
        End Try
    End Function

    ''' <summary>
    ''' Get waveFilePath or waveFile hash from sample node, supporting both formats
    ''' </summary>
    Private Function GetWaveFileHash(sampleNode As XmlNode) As String
        ' Try waveFilePath first
        Dim waveFilePathNode As XmlNode = sampleNode.SelectSingleNode("waveFilePath")
        ' waveFilePath wins when both are present and non-empty; with neither the result is an
        ' empty string, which then fails the apCpIndex lookup.
        If waveFilePathNode IsNot Nothing AndAlso Not String.IsNullOrEmpty(waveFilePathNode.InnerText) Then
            Return waveFilePathNode.InnerText.Trim()
        End If

        ' Fallback to waveFile
        Dim waveFileNode As XmlNode = sampleNode.SelectSingleNode("waveFile")
        If waveFileNode IsNot Nothing AndAlso Not String.IsNullOrEmpty(waveFileNode.InnerText) Then
            Return waveFileNode.InnerText.Trim()
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Generate friendly filename based on voice name and sample characteristics
    ''' </summary>
    Private Function GenerateFriendlyName(group As SampleGroup, voiceName As String) As String
        ' Example: voice "Grand Piano", layer 1, notes C3 to B3, velocity 1 to 127 and a mono
        ' group give "Grand_Piano_Layer01_C3-B3_Vel001-127_MONO". Only the voice name is
        ' sanitized; note names are inserted as written.
        Dim layerType As String = If(group.IsMonoOnly, "MONO",
                                If(group.IsStereo, "STEREO", "UNKNOWN"))

        Dim cleanVoiceName As String = SanitizeFileName(voiceName)

        Return $"{cleanVoiceName}_Layer{group.LayerNumber:D2}_{group.NoteLimitLo}-{group.NoteLimitHi}_Vel{group.VelocityLimitLo:D3}-{group.VelocityLimitHi:D3}_{layerType}"
    End Function

    ''' <summary>
    ''' Filled by ParseAIFF; PcmDataOffset and PcmDataSize are positions within the AIFF array given
    ''' to it, and IsValid stays False unless COMM and SSND were both read with nonzero channels and
    ''' sample rate.
    ''' </summary>
    Public Structure AudioMetadata
        Public Channels As Integer
        Public SampleRate As Integer
        Public BitsPerSample As Integer
        Public SampleFrames As Integer
        Public PcmDataOffset As Integer
        Public PcmDataSize As Integer
        Public IsValid As Boolean
    End Structure

#End Region

#Region "Helper Functions for Stereo Merge"

    ''' <summary>
    ''' Merge LEFT and RIGHT sample PCM data into a single STEREO AIFF file
    ''' </summary>
    Private Function MergeStereoAIFF(leftData() As Byte, rightData() As Byte) As Byte()
        ' Extracts both sides' sound bytes after the signature change, takes frames as the left
        ' side's byte count divided by 2, rejects sides of different byte length, and interleaves
        ' them through CreateStereoAIFF. Example: two 1,000-byte sides give 500 frames. Errors are
        ' logged and rethrown.
        Try
            ' YTWV is already AIFF format, just need to change signature
            Dim leftAIFF() As Byte = ConvertYTWVToAIFF(leftData)
            Dim rightAIFF() As Byte = ConvertYTWVToAIFF(rightData)

            ' Extract PCM data from both AIFF files
            Dim leftPcmData() As Byte = ExtractAIFFPCMData(leftAIFF)
            Dim rightPcmData() As Byte = ExtractAIFFPCMData(rightAIFF)

            ' Get audio format from LEFT file (assume both are same format)
            Dim sampleRate As Integer = ExtractAIFFSampleRate(leftAIFF)
            Dim frames As Integer = leftPcmData.Length \ 2 ' For PCM16

            ' Ensure both files have same length
            If leftPcmData.Length <> rightPcmData.Length Then
                Throw New InvalidOperationException("Los archivos LEFT y RIGHT tienen diferentes tamaños")
            End If

            Return CreateStereoAIFF(leftPcmData, rightPcmData, sampleRate, frames)

        Catch ex As Exception
            LogMessage($"Error merging stereo AIFF: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Extract PCM data from AIFF file
    ''' </summary>
    Private Function ExtractAIFFPCMData(aiffData() As Byte) As Byte()
        ' Steps through chunks from offset 12, past FORM, its size and the form type, and copies
        ' SSND's sound bytes into a new array: they start 16 bytes into the chunk plus the offset
        ' field and run for chunkSize − 8 − offset. Example: SSND at 54 with size 1,008 and offset
        ' 0 copies 1,000 bytes from 70. No SSND throws InvalidOperationException.
        Try
            ' Find SSND chunk
            Dim pos As Integer = 12 ' Skip FORM header
            While pos < aiffData.Length - 8
                Dim chunkTag As String = Encoding.ASCII.GetString(aiffData, pos, 4)
                Dim chunkSize As Integer = ReadInt32BE(aiffData, pos + 4)

                Select Case chunkTag
                    Case "SSND"
                        Dim ssndOffset As Integer = ReadInt32BE(aiffData, pos + 8)
                        Dim ssndBlockSize As Integer = ReadInt32BE(aiffData, pos + 12)

                        ' PCM data starts after SSND header (16 bytes)
                        Dim pcmStart As Integer = pos + 16 + ssndOffset
                        Dim pcmSize As Integer = chunkSize - 8 - ssndOffset

                        Dim pcmData(pcmSize - 1) As Byte
                        Array.Copy(aiffData, pcmStart, pcmData, 0, pcmSize)
                        Return pcmData
                End Select

                ' Skips the 8-byte header, the content and, for an odd size, one pad byte;
                ' example: size 17 advances 26 bytes.
                pos += 8 + chunkSize + (chunkSize Mod 2) ' Chunk padding
            End While

            Throw New InvalidOperationException("No se encontró chunk SSND en archivo AIFF")

        Catch ex As Exception
            LogMessage($"Error extracting PCM data: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Extract sample rate from AIFF file
    ''' </summary>
    Private Function ExtractAIFFSampleRate(aiffData() As Byte) As Integer
        ' The result is 44100 whether COMM is found, missing, or the walk throws; the chunk walk
        ' only decides when it stops.
        Try
            ' Find COMM chunk
            Dim pos As Integer = 12 ' Skip FORM header
            While pos < aiffData.Length - 8
                Dim chunkTag As String = Encoding.ASCII.GetString(aiffData, pos, 4)
                Dim chunkSize As Integer = ReadInt32BE(aiffData, pos + 4)

                If chunkTag = "COMM" Then
                    ' For simplicity, return a default rate (could parse IEEE 754 extended)
                    Return 44100
                End If

                pos += 8 + chunkSize + (chunkSize Mod 2)
            End While

            ' Fallback
            Return 44100

        Catch ex As Exception
            LogMessage($"Error extracting sample rate: {ex.Message}")
            Return 44100
        End Try
    End Function

    ''' <summary>
    ''' Create stereo AIFF file from separate left and right PCM data
    ''' </summary>
    Private Function CreateStereoAIFF(leftPcm() As Byte, rightPcm() As Byte, sampleRate As Integer, frames As Integer) As Byte()
        ' Interleaves the sides frame by frame as left byte pair then right byte pair, keeping
        ' byte order, so big-endian samples stay big-endian; then writes FORM, an 18-byte COMM and
        ' an SSND with zero offset and block size. Example: two 1,000-byte sides (500 frames) give
        ' 2,000 sound bytes, a 2,054-byte file and a FORM size of 2,046, patched in last.
        Try
            ' Interleave left and right channels
            Dim interleavedPcm((frames * 4) - 1) As Byte ' 2 channels * 2 bytes per sample

            For i As Integer = 0 To frames - 1
                Dim leftIdx As Integer = i * 2
                Dim rightIdx As Integer = i * 2
                Dim interleaveIdx As Integer = i * 4

                ' Left channel
                interleavedPcm(interleaveIdx) = leftPcm(leftIdx)         ' L byte 1
                interleavedPcm(interleaveIdx + 1) = leftPcm(leftIdx + 1) ' L byte 2
                ' Right channel
                interleavedPcm(interleaveIdx + 2) = rightPcm(rightIdx)     ' R byte 1
                interleavedPcm(interleaveIdx + 3) = rightPcm(rightIdx + 1) ' R byte 2
            Next

            ' Create AIFF structure manually (big-endian)
            Dim aiffStream As New List(Of Byte)

            ' FORM header placeholder
            aiffStream.AddRange(Encoding.ASCII.GetBytes("FORM"))
            Dim formSizePos As Integer = aiffStream.Count
            aiffStream.AddRange(BitConverter.GetBytes(0).Reverse()) ' Placeholder for form size
            aiffStream.AddRange(Encoding.ASCII.GetBytes("AIFF"))

            ' COMM chunk
            aiffStream.AddRange(Encoding.ASCII.GetBytes("COMM"))
            aiffStream.AddRange(BitConverter.GetBytes(18).Reverse()) ' COMM chunk size
            aiffStream.AddRange(BitConverter.GetBytes(CShort(2)).Reverse()) ' Channels = 2
            aiffStream.AddRange(BitConverter.GetBytes(frames).Reverse()) ' Sample frames
            aiffStream.AddRange(BitConverter.GetBytes(CShort(16)).Reverse()) ' Sample size = 16 bits
            ' Sample rate as 80-bit extended (simplified)
            aiffStream.AddRange(New Byte() {&H40, &HE, &HAC, &H44, 0, 0, 0, 0, 0, 0})

            ' SSND chunk
            aiffStream.AddRange(Encoding.ASCII.GetBytes("SSND"))
            aiffStream.AddRange(BitConverter.GetBytes(interleavedPcm.Length + 8).Reverse()) ' SSND chunk size
            aiffStream.AddRange(BitConverter.GetBytes(0).Reverse()) ' Offset
            aiffStream.AddRange(BitConverter.GetBytes(0).Reverse()) ' Block size
            aiffStream.AddRange(interleavedPcm)

            ' Update form size
            Dim totalSize As Integer = aiffStream.Count - 8
            ' The FORM size excludes its own 8-byte header and is stored big-endian by reversing
            ' BitConverter's bytes.
            Dim formSizeBytes As Byte() = BitConverter.GetBytes(totalSize).Reverse().ToArray()
            aiffStream(formSizePos) = formSizeBytes(0)
            aiffStream(formSizePos + 1) = formSizeBytes(1)
            aiffStream(formSizePos + 2) = formSizeBytes(2)
            aiffStream(formSizePos + 3) = formSizeBytes(3)

            Return aiffStream.ToArray()

        Catch ex As Exception
            LogMessage($"Error creating stereo AIFF: {ex.Message}")
            Throw
        End Try
    End Function

#End Region

#Region "AIFF Utilities for WAV Conversion"

    ''' <summary>
    ''' Parse AIFF metadata for WAV conversion
    ''' </summary>
    Private Function ParseAIFF(aiffData() As Byte) As AudioMetadata
        ' Checks the FORM and AIFF signatures, then walks chunks from offset 12 until both COMM
        ' and SSND are seen, reading channels, frame count, bit depth and the 80-bit rate from
        ' COMM. PcmDataOffset points just past SSND's offset and block-size fields, and
        ' PcmDataSize excludes those 8 bytes. A read past the end is caught and returns an invalid
        ' result.
        Try
            Dim metadata As New AudioMetadata With {.IsValid = False}

            If aiffData.Length < 12 OrElse Encoding.ASCII.GetString(aiffData, 0, 4) <> "FORM" Then
                Return metadata
            End If

            If Encoding.ASCII.GetString(aiffData, 8, 4) <> "AIFF" Then
                Return metadata
            End If

            Dim pos As Integer = 12
            Dim foundComm As Boolean = False
            Dim foundSsnd As Boolean = False

            While pos < aiffData.Length - 8 AndAlso Not (foundComm AndAlso foundSsnd)
                Dim chunkTag As String = Encoding.ASCII.GetString(aiffData, pos, 4)
                Dim chunkSize As Integer = ReadInt32BE(aiffData, pos + 4)

                Select Case chunkTag
                    Case "COMM"
                        ' AIFF COMM chunk - contains audio format information
                        If chunkSize >= 18 Then
                            ' Fields inside COMM: channels at +8 (2 bytes), frames at +10 (4), bit
                            ' depth at +14 (2), rate at +16 (10).
                            metadata.Channels = ReadInt16BE(aiffData, pos + 8)
                            metadata.SampleFrames = ReadInt32BE(aiffData, pos + 10)
                            metadata.BitsPerSample = ReadInt16BE(aiffData, pos + 14)
                            ' Sample rate is IEEE 754 extended float at pos + 16 (10 bytes)
                            metadata.SampleRate = ParseIEEE754Extended(aiffData, pos + 16)
                            foundComm = True
                        End If

                    Case "SSND"
                        ' AIFF SSND chunk - PCM data starts after the 16-byte SSND header
                        metadata.PcmDataOffset = pos + 16
                        metadata.PcmDataSize = chunkSize - 8
                        foundSsnd = True

                End Select

                pos += 8 + chunkSize
                If chunkSize Mod 2 = 1 Then pos += 1 ' AIFF chunks are padded to even boundaries
            End While

            metadata.IsValid = foundComm AndAlso foundSsnd AndAlso
                          metadata.Channels > 0 AndAlso metadata.SampleRate > 0

            Return metadata

        Catch ex As Exception
            LogMessage($"Error parsing AIFF: {ex.Message}")
            Return New AudioMetadata With {.IsValid = False}
        End Try
    End Function

    ''' <summary>
    ''' Parse IEEE 754 80-bit extended precision float (used in AIFF for sample rate)
    ''' </summary>
    Private Function ParseIEEE754Extended(data() As Byte, offset As Integer) As Integer
        ' Reads the 15-bit exponent and the top 32 mantissa bits; a few exponents map directly to
        ' fixed rates, others use mantissa / 2^31 × 2^(exponent − 16383). Example of the general
        ' path: exponent 16386 with mantissa top bits C0000000 gives 1.5 × 8 = 12. A read failure
        ' returns 44100.
        Try
            ' IEEE 754 80-bit extended: 1 sign bit + 15 exponent bits + 64 mantissa bits

            ' Simplified parsing for common sample rates
            Dim exponent As Integer = ReadInt16BE(data, offset) And &H7FFF
            Dim mantissa As Integer = ReadInt32BE(data, offset + 2)

            ' Most common audio sample rates and their exponents
            Select Case exponent
                Case &H400E ' 44100 Hz, or 48000 Hz, which has the same exponent and mantissa BB80...
                    Return If(mantissa = &HBB800000, 48000, 44100)
                Case &H400D ' 22050 Hz
                    Return 22050
                Case &H400F ' 96000 Hz
                    Return 96000
                Case Else
                    ' Approximate conversion; the mantissa's top 32 bits are read unsigned
                    Return CInt((mantissa And &HFFFFFFFFL) / 2147483648.0 * (2 ^ (exponent - 16383)))
            End Select

        Catch
            Return 44100 ' Safe fallback
        End Try
    End Function

    ''' <summary>
    ''' Create standard WAV header
    ''' </summary>
    Private Function CreateWAVHeader(metadata As AudioMetadata) As Byte()
        ' Builds a 44-byte little-endian header: RIFF with a zero size, WAVE, a 16-byte PCM fmt
        ' chunk and the data chunk header sized to PcmDataSize; ConvertAIFFToWAV patches the RIFF
        ' size once the full file length is known. Example: 2 channels, 16 bits and 44,100 Hz give
        ' 176,400 bytes per second and a block align of 4.
        Try
            Dim wavStream As New List(Of Byte)

            ' RIFF header placeholder
            wavStream.AddRange(Encoding.ASCII.GetBytes("RIFF"))
            Dim riffSizePos As Integer = wavStream.Count
            wavStream.AddRange(BitConverter.GetBytes(0)) ' Placeholder for RIFF chunk size
            wavStream.AddRange(Encoding.ASCII.GetBytes("WAVE"))

            ' fmt chunk
            wavStream.AddRange(Encoding.ASCII.GetBytes("fmt "))
            wavStream.AddRange(BitConverter.GetBytes(16)) ' fmt chunk size
            wavStream.AddRange(BitConverter.GetBytes(CShort(1))) ' PCM format
            wavStream.AddRange(BitConverter.GetBytes(CShort(metadata.Channels)))
            wavStream.AddRange(BitConverter.GetBytes(metadata.SampleRate))

            Dim bytesPerSecond As Integer = metadata.SampleRate * metadata.Channels * (metadata.BitsPerSample \ 8)
            wavStream.AddRange(BitConverter.GetBytes(bytesPerSecond))

            Dim blockAlign As Integer = metadata.Channels * (metadata.BitsPerSample \ 8)
            wavStream.AddRange(BitConverter.GetBytes(CShort(blockAlign)))
            wavStream.AddRange(BitConverter.GetBytes(CShort(metadata.BitsPerSample)))

            ' data chunk header
            wavStream.AddRange(Encoding.ASCII.GetBytes("data"))
            wavStream.AddRange(BitConverter.GetBytes(metadata.PcmDataSize))

            ' RIFF chunk size is calculated by the caller when combining with PCM data

            Return wavStream.ToArray()

        Catch ex As Exception
            LogMessage($"Error creating WAV header: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Create WAV smpl chunk for loop information
    ''' </summary>
    Private Function CreateWAVSmplChunk(loopStartPoint As Integer, loopEndPoint As Integer, sampleRate As Integer, midiUnityNote As Integer) As Byte()
        ' Little-endian smpl chunk of 68 bytes: 36 header bytes, then one 24-byte forward loop
        ' whose start and end are the given frame numbers. The sample period is nanoseconds per
        ' sample: 1,000,000,000 / 44,100 = 22,675.7, stored as 22,676; a rate of 0 is treated as
        ' 1.
        Try
            Dim stream As New List(Of Byte)

            stream.AddRange(Encoding.ASCII.GetBytes("smpl"))
            Dim smplChunkSize As Integer = 60 ' Standard smpl chunk with one loop
            stream.AddRange(BitConverter.GetBytes(smplChunkSize))

            stream.AddRange(BitConverter.GetBytes(0))  ' manufacturer
            stream.AddRange(BitConverter.GetBytes(0))  ' product
            Dim samplePeriod = CInt(1000000000 / Math.Max(1, sampleRate))
            stream.AddRange(BitConverter.GetBytes(samplePeriod))

            Dim midiNote = Math.Max(0, Math.Min(127, midiUnityNote))
            stream.AddRange(BitConverter.GetBytes(midiNote))
            stream.AddRange(BitConverter.GetBytes(0))
            stream.AddRange(BitConverter.GetBytes(0))
            stream.AddRange(BitConverter.GetBytes(0))
            stream.AddRange(BitConverter.GetBytes(1))  ' sample loops
            stream.AddRange(BitConverter.GetBytes(0))  ' sampler data

            stream.AddRange(BitConverter.GetBytes(0))  ' Loop ID
            stream.AddRange(BitConverter.GetBytes(0))  ' Loop Type (0 = forward)
            stream.AddRange(BitConverter.GetBytes(loopStartPoint))  ' Start SAMPLE
            stream.AddRange(BitConverter.GetBytes(loopEndPoint))    ' End SAMPLE
            stream.AddRange(BitConverter.GetBytes(0))  ' Fraction
            stream.AddRange(BitConverter.GetBytes(0))  ' Play count

            LogMessage($"Created WAV smpl chunk: Loop {loopStartPoint} → {loopEndPoint}, MIDIUnityNote={midiNote}")

            Return stream.ToArray()

        Catch ex As Exception
            LogMessage($"Error creating WAV smpl chunk: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Create WAV smpl chunk without loop (for root note only)
    ''' </summary>
    Private Function CreateWAVSmplChunkNoLoop(sampleRate As Integer, midiUnityNote As Integer) As Byte()
        ' Same 36-byte header with the loop count set to 0 and no loop records, 44 bytes in all,
        ' so a file without a loop still carries its unity note.
        Try
            Dim stream As New List(Of Byte)

            stream.AddRange(Encoding.ASCII.GetBytes("smpl"))
            Dim smplChunkSize As Integer = 36 ' Minimal smpl chunk (no loops)
            stream.AddRange(BitConverter.GetBytes(smplChunkSize))

            ' sampler header
            stream.AddRange(BitConverter.GetBytes(0))  ' manufacturer
            stream.AddRange(BitConverter.GetBytes(0))  ' product
            Dim samplePeriod = CInt(1000000000 / Math.Max(1, sampleRate))
            stream.AddRange(BitConverter.GetBytes(samplePeriod))

            Dim midiNote = Math.Max(0, Math.Min(127, midiUnityNote))
            stream.AddRange(BitConverter.GetBytes(midiNote))
            stream.AddRange(BitConverter.GetBytes(0))
            stream.AddRange(BitConverter.GetBytes(0))
            stream.AddRange(BitConverter.GetBytes(0))
            stream.AddRange(BitConverter.GetBytes(0))  ' sample loops = 0 (NO LOOPS)
            stream.AddRange(BitConverter.GetBytes(0))  ' sampler data

            LogMessage($"Created WAV smpl chunk (no loop): MIDIUnityNote={midiNote}")

            Return stream.ToArray()

        Catch ex As Exception
            LogMessage($"Error creating WAV smpl (no loop): {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Create WAV inst chunk for key/velocity mapping
    ''' </summary>
    Private Function CreateWAVInstChunk(lowNote As Integer, highNote As Integer, lowVel As Integer, highVel As Integer, Optional centerNote As Integer = 60, Optional oneShot As Boolean = False) As Byte()
        ' Eight one-byte fields after a little-endian length, 16 bytes in all; notes and
        ' velocities are clamped to 0..127, and the one-shot byte is 1 or 0.
        Try
            Dim stream As New List(Of Byte)

            ' Chunk ID
            stream.AddRange(Encoding.ASCII.GetBytes("inst"))

            ' Chunk data (simplified: no pitch/volume correction)
            Dim instData As New List(Of Byte)
            instData.Add(CByte(Math.Max(0, Math.Min(127, lowNote))))       ' Slot 1: Key range LO
            instData.Add(CByte(Math.Max(0, Math.Min(127, highNote))))      ' Slot 2: Key range HI
            instData.Add(CByte(Math.Max(0, Math.Min(127, lowVel))))        ' Slot 3: Velocity LO
            instData.Add(CByte(Math.Max(0, Math.Min(127, highVel))))       ' Slot 4: Velocity HI
            instData.Add(CByte(Math.Max(0, Math.Min(127, centerNote))))    ' Slot 5: baseNote (root note)
            instData.Add(If(oneShot, CByte(1), CByte(0)))                  ' Slot 6: oneShot flag (1=oneshot, 0=loop)
            instData.Add(CByte(0))                                          ' Slot 7: detune
            instData.Add(CByte(0))                                          ' Slot 8: gain

            stream.AddRange(BitConverter.GetBytes(instData.Count))
            stream.AddRange(instData)

            ' Padding byte if necessary
            If instData.Count Mod 2 <> 0 Then stream.Add(CByte(0))

            LogMessage($"Created WAV 'inst' chunk: keyRange={Math.Max(0, Math.Min(127, lowNote))}-{Math.Max(0, Math.Min(127, highNote))}, velRange={Math.Max(0, Math.Min(127, lowVel))}-{Math.Max(0, Math.Min(127, highVel))}, centerNote={Math.Max(0, Math.Min(127, centerNote))}, oneShot={oneShot}")

            Return stream.ToArray()

        Catch ex As Exception
            LogMessage($"Error creating WAV 'inst' chunk: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Create AIFF MARK chunk for loop information
    ''' </summary>
    Private Function CreateAIFFMARKChunk(loopStartPoint As Integer, loopEndPoint As Integer) As Byte()
        ' Two big-endian markers, IDs 1 and 2 at the loop start and end, each with a counted name
        ' padded to even length. A 2-byte count, 18 bytes for "Loop Start" and 16 for "Loop End"
        ' give 36 data bytes and a 44-byte chunk, whose size is patched after the content is
        ' built; CreateAIFFINSTChunk's sustain loop refers to these IDs.
        Try
            Dim stream As New List(Of Byte)

            stream.AddRange(Encoding.ASCII.GetBytes("MARK"))

            ' Add placeholder for chunk size that we'll update later
            Dim sizePos As Integer = stream.Count
            stream.AddRange(New Byte(3) {})

            ' MARK chunk content
            stream.AddRange(BitConverter.GetBytes(CShort(2)).Reverse())  ' Number of markers
            stream.AddRange(BitConverter.GetBytes(CShort(1)).Reverse())  ' Marker ID 1
            stream.AddRange(BitConverter.GetBytes(loopStartPoint).Reverse())  ' Marker position
            Dim marker1Name As String = "Loop Start"
            stream.Add(CByte(marker1Name.Length))  ' Length of marker name
            stream.AddRange(Encoding.ASCII.GetBytes(marker1Name))
            ' Pad to even boundary
            If (marker1Name.Length + 1) Mod 2 <> 0 Then
                stream.Add(CByte(0))
            End If

            stream.AddRange(BitConverter.GetBytes(CShort(2)).Reverse())  ' Marker ID 2
            stream.AddRange(BitConverter.GetBytes(loopEndPoint).Reverse())    ' Marker position
            Dim marker2Name As String = "Loop End"
            stream.Add(CByte(marker2Name.Length))  ' Length of marker name
            stream.AddRange(Encoding.ASCII.GetBytes(marker2Name))
            ' Pad to even boundary
            If (marker2Name.Length + 1) Mod 2 <> 0 Then
                stream.Add(CByte(0))
            End If

            ' Calculate and insert the actual chunk size (excluding 8-byte header)
            Dim chunkSize As Integer = stream.Count - 8
            Dim sizeBytes() As Byte = BitConverter.GetBytes(chunkSize).Reverse().ToArray()
            Dim result() As Byte = stream.ToArray()
            Array.Copy(sizeBytes, 0, result, sizePos, 4)

            LogMessage($"Created AIFF MARK chunk: Size={chunkSize} bytes, Markers: ID1={loopStartPoint}, ID2={loopEndPoint}")

            LogMessage($"  - Marker 1: '{marker1Name}' (length={marker1Name.Length}, total with padding={marker1Name.Length + 1 + If((marker1Name.Length + 1) Mod 2 <> 0, 1, 0)})")
            LogMessage($"  - Marker 2: '{marker2Name}' (length={marker2Name.Length}, total with padding={marker2Name.Length + 1 + If((marker2Name.Length + 1) Mod 2 <> 0, 1, 0)})")

            Return result

        Catch ex As Exception
            LogMessage($"Error creating AIFF MARK chunk: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a 28-byte big-endian INST chunk: root, detune, note and velocity ranges, gain, then
    ''' sustain and release loops. The sustain loop names markers 1 and 2 by ID, so it relies on the
    ''' MARK chunk from CreateAIFFMARKChunk placed beside it; with oneShot its play mode is 0, and
    ''' the release loop is all zeros.
    ''' </summary>
    Private Function CreateAIFFINSTChunk(loopStartPoint As Integer, loopEndPoint As Integer, baseNote As Integer, Optional lowNote As Integer = 0, Optional highNote As Integer = 127, Optional lowVel As Integer = 1, Optional highVel As Integer = 127, Optional oneShot As Boolean = False) As Byte()
        Try
            Dim stream As New List(Of Byte)

            ' INST chunk header
            stream.AddRange(Encoding.ASCII.GetBytes("INST"))
            ' INST chunk size: ALWAYS 20 bytes per AudioTools spec
            stream.AddRange(BitConverter.GetBytes(20).Reverse())

            ' INST chunk data - 20 bytes total per AudioTools InstrumentChunk spec
            stream.Add(CByte(Math.Max(0, Math.Min(127, baseNote))))       ' baseNote: 1 byte (MIDI root note)
            stream.Add(CByte(0))                                           ' detune: 1 byte (semitones, signed, typically 0)
            stream.Add(CByte(Math.Max(0, Math.Min(127, lowNote))))        ' lowNote: 1 byte
            stream.Add(CByte(Math.Max(0, Math.Min(127, highNote))))       ' highNote: 1 byte
            stream.Add(CByte(Math.Max(0, Math.Min(127, lowVel))))         ' lowVelocity: 1 byte
            stream.Add(CByte(Math.Max(0, Math.Min(127, highVel))))        ' highVelocity: 1 byte
            stream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())   ' gain: 2 bytes (signed short)

            ' sustainLoop: playMode (2 bytes, big-endian) + beginLoop (2 bytes) + endLoop (2 bytes) = 6 bytes
            ' playMode: AudioTools convention - 0 = oneshot (no loop), 1 = loop normal
            Dim loopPlayMode As Short = If(oneShot, CShort(0), CShort(1))  ' AudioTools: 0=oneshot, 1=loop
            stream.AddRange(BitConverter.GetBytes(loopPlayMode).Reverse())        ' playMode: 2 bytes (0=oneshot, 1=loop)
            stream.AddRange(BitConverter.GetBytes(CShort(1)).Reverse())           ' beginLoop marker ID: 2 bytes
            stream.AddRange(BitConverter.GetBytes(CShort(2)).Reverse())           ' endLoop marker ID: 2 bytes

            ' releaseLoop: playMode + beginLoop + endLoop = 6 bytes (ZERO = no loop)
            stream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())           ' playMode: 2 bytes (0 = none)
            stream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())           ' beginLoop: 2 bytes (0 = none)
            stream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())           ' endLoop: 2 bytes (0 = none)

            ' VALIDATION: Ensure data section is exactly 20 bytes per AudioTools spec
            Dim dataSectionSize As Integer = stream.Count - 8  ' Subtract 8-byte header
            If dataSectionSize <> 20 Then
                LogMessage($"WARNING: INST chunk data size is {dataSectionSize}, expected 20 bytes")
            End If

            LogMessage($"Created AIFF INST chunk: baseNote={Math.Max(0, Math.Min(127, baseNote))}, keyRange={Math.Max(0, Math.Min(127, lowNote))}-{Math.Max(0, Math.Min(127, highNote))}, velRange={Math.Max(0, Math.Min(127, lowVel))}-{Math.Max(0, Math.Min(127, highVel))}, sustainLoop={If(oneShot, "none", "1→2")}, releaseLoop=none, oneShot={oneShot}, dataSize={dataSectionSize}")

            Return stream.ToArray()

        Catch ex As Exception
            LogMessage($"Error creating AIFF INST chunk: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Inserts a 28-byte INST chunk with every loop field zero directly before SSND and rewrites
    ''' the FORM size at offset 4; example: 1,000 bytes in give 1,028 out and a FORM size of 1,020.
    ''' Without SSND, or on any error, the input is returned unchanged.
    ''' </summary>
    Private Function AddINSTToAIFF(aiffData() As Byte, baseNote As Integer, Optional lowNote As Integer = 0, Optional highNote As Integer = 127, Optional lowVel As Integer = 1, Optional highVel As Integer = 127) As Byte()
        Try
            ' Create INST chunk with root note and key ranges (NO loop flags)
            Dim instStream As New List(Of Byte)

            instStream.AddRange(Encoding.ASCII.GetBytes("INST"))
            instStream.AddRange(BitConverter.GetBytes(20).Reverse())

            instStream.Add(CByte(Math.Max(0, Math.Min(127, baseNote))))
            instStream.Add(CByte(0))
            instStream.Add(CByte(Math.Max(0, Math.Min(127, lowNote))))
            instStream.Add(CByte(Math.Max(0, Math.Min(127, highNote))))
            instStream.Add(CByte(Math.Max(0, Math.Min(127, lowVel))))
            instStream.Add(CByte(Math.Max(0, Math.Min(127, highVel))))
            ' Gain, then six zero shorts: play mode, begin and end for the sustain loop and again
            ' for the release loop.
            instStream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())
            instStream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())
            instStream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())
            instStream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())
            instStream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())
            instStream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())
            instStream.AddRange(BitConverter.GetBytes(CShort(0)).Reverse())

            ' Find SSND position
            Dim ssndPos As Integer = -1
            Dim pos As Integer = 12
            While pos < aiffData.Length - 8
                Dim chunkTag As String = Encoding.ASCII.GetString(aiffData, pos, 4)
                Dim chunkSize As Integer = ReadInt32BE(aiffData, pos + 4)

                If chunkTag = "SSND" Then
                    ssndPos = pos
                    Exit While
                End If

                pos += 8 + chunkSize + (chunkSize Mod 2)
            End While

            If ssndPos = -1 Then Return aiffData

            ' Reconstruct AIFF with INST before SSND
            Dim newAiffStream As New List(Of Byte)
            newAiffStream.AddRange(aiffData.Take(ssndPos))
            newAiffStream.AddRange(instStream)
            newAiffStream.AddRange(aiffData.Skip(ssndPos))

            ' Update FORM size
            Dim resultData() As Byte = newAiffStream.ToArray()
            Dim newFormSize As Integer = resultData.Length - 8
            Dim sizeBytes() As Byte = BitConverter.GetBytes(newFormSize).Reverse().ToArray()
            Array.Copy(sizeBytes, 0, resultData, 4, 4)

            LogMessage($"Added INST (baseNote={Math.Max(0, Math.Min(127, baseNote))}, keyRange={Math.Max(0, Math.Min(127, lowNote))}-{Math.Max(0, Math.Min(127, highNote))}, velRange={Math.Max(0, Math.Min(127, lowVel))}-{Math.Max(0, Math.Min(127, highVel))}) to AIFF without loop")

            Return resultData

        Catch ex As Exception
            LogMessage($"Error adding INST to AIFF: {ex.Message}")
            Return aiffData
        End Try
    End Function

    ''' <summary>
    ''' Add loop information to AIFF data by inserting MARK and INST chunks before SSND chunk
    ''' </summary>
    Private Function AddLoopToAIFF(aiffData() As Byte, loopStartPoint As Integer, loopEndPoint As Integer, Optional baseNote As Integer = 60, Optional lowNote As Integer = 0, Optional highNote As Integer = 127, Optional lowVel As Integer = 1, Optional highVel As Integer = 127, Optional oneShot As Boolean = False) As Byte()
        ' Adds MARK then INST before SSND when 0 ≤ start < end; otherwise, or when any step fails,
        ' the input comes back unchanged. A missing SSND throws inside the Try and so also returns
        ' the input.
        Try
            ' CRITICAL: Validate loop points before processing
            If loopStartPoint < 0 OrElse loopEndPoint <= loopStartPoint OrElse loopStartPoint = loopEndPoint Then
                If loopStartPoint = loopEndPoint AndAlso loopStartPoint >= 0 Then
                    LogMessage($"AddLoopToAIFF: Skipping loop (identical start/end points: {loopStartPoint}), returning original")
                Else
                    LogMessage("No valid loop information for AIFF, returning original")
                End If
                Return aiffData
            End If

            ' Create both MARK and INST chunks, passing loop mode and key/velocity ranges
            Dim markChunk() As Byte = CreateAIFFMARKChunk(loopStartPoint, loopEndPoint)
            Dim instChunk() As Byte = CreateAIFFINSTChunk(loopStartPoint, loopEndPoint, baseNote, lowNote, highNote, lowVel, highVel, oneShot)

            Dim resultStream As New List(Of Byte)

            ' Find SSND chunk position
            Dim ssndPos As Integer = -1
            Dim pos As Integer = 12
            While pos < aiffData.Length - 8
                Dim chunkTag As String = Encoding.ASCII.GetString(aiffData, pos, 4)
                Dim chunkSize As Integer = ReadInt32BE(aiffData, pos + 4)

                If chunkTag = "SSND" Then
                    ssndPos = pos
                    Exit While
                End If

                pos += 8 + chunkSize + (chunkSize Mod 2)
            End While

            If ssndPos = -1 Then
                Throw New InvalidOperationException("No se encontró chunk SSND en archivo AIFF")
            End If

            ' Insert MARK and INST chunks before SSND
            ' MARK and then INST are inserted directly before SSND. Example: a 1,000-byte input
            ' plus the 44-byte MARK and 28-byte INST gives 1,072 bytes and a FORM size of 1,064.
            resultStream.AddRange(aiffData.Take(ssndPos))
            resultStream.AddRange(markChunk)
            resultStream.AddRange(instChunk)
            resultStream.AddRange(aiffData.Skip(ssndPos))

            ' Update FORM size
            Dim resultData() As Byte = resultStream.ToArray()
            Dim newFormSize As Integer = resultData.Length - 8
            Dim sizeBytes() As Byte = BitConverter.GetBytes(newFormSize).Reverse().ToArray()
            Array.Copy(sizeBytes, 0, resultData, 4, 4)

            LogMessage($"Added loop metadata to AIFF: {loopStartPoint} → {loopEndPoint}, baseNote={Math.Max(0, Math.Min(127, baseNote))}, keyRange={Math.Max(0, Math.Min(127, lowNote))}-{Math.Max(0, Math.Min(127, highNote))}, velRange={Math.Max(0, Math.Min(127, lowVel))}-{Math.Max(0, Math.Min(127, highVel))} (added {markChunk.Length + instChunk.Length} bytes)")
            Return resultData

        Catch ex As Exception
            LogMessage($"Error adding loop to AIFF: {ex.Message}")
            Return aiffData ' Return original data if loop addition fails
        End Try
    End Function

#End Region

#Region "Audio Conversion Functions"

    ''' <summary>
    ''' Parses the AIFF, copies its sound bytes, byte-swaps 16-bit data to little-endian, and
    ''' concatenates header, sound bytes, a smpl chunk with or without a loop, and an inst chunk,
    ''' patching the RIFF size last. Example: 1,000 sound bytes with a loop give 44 + 1,000 + 68 +
    ''' 16 = 1,128 bytes and a RIFF size of 1,120. Invalid AIFF throws InvalidDataException, which
    ''' is logged and rethrown.
    ''' </summary>
    Private Function ConvertAIFFToWAV(aiffData() As Byte, Optional loopStartPoint As Integer = -1, Optional loopEndPoint As Integer = -1, Optional midiUnityNote As Integer = 60, Optional lowNote As Integer = 0, Optional highNote As Integer = 127, Optional lowVel As Integer = 1, Optional highVel As Integer = 127, Optional centerNote As Integer = 60, Optional oneShot As Boolean = False) As Byte()
        Try
            ' Parse AIFF metadata
            Dim metadata As AudioMetadata = ParseAIFF(aiffData)
            If Not metadata.IsValid Then
                Throw New InvalidDataException("Invalid AIFF file format")
            End If

            ' Create WAV header
            Dim wavHeader() As Byte = CreateWAVHeader(metadata)

            ' Extract PCM data
            Dim pcmData(metadata.PcmDataSize - 1) As Byte
            Array.Copy(aiffData, metadata.PcmDataOffset, pcmData, 0, metadata.PcmDataSize)

            ' Apply byte swapping only for 16-bit PCM (WAV standard)
            Dim processedPcmData() As Byte
            If metadata.BitsPerSample = 16 Then
                processedPcmData = ByteSwap16(pcmData)
                LogMessage($"Applied byte swapping for 16-bit PCM data ({metadata.PcmDataSize} bytes)")
            Else
                processedPcmData = pcmData ' No byte swapping for other bit depths
                LogMessage($"No byte swapping needed for {metadata.BitsPerSample}-bit PCM data")
            End If

            ' Create SMPL chunk (always include, with or without loop)
            Dim smplChunk() As Byte = Nothing
            Dim instChunk() As Byte = Nothing

            ' Check if we have loop information for SMPL chunk
            Dim hasLoopInfo As Boolean = (loopStartPoint >= 0 AndAlso loopEndPoint >= 0 AndAlso loopEndPoint > loopStartPoint AndAlso loopStartPoint <> loopEndPoint)

            If hasLoopInfo Then
                ' CONVERSION: Bytes to Frames check
                ' Assume that if value > total frames, then it's in bytes and must be converted
                Dim bytesPerFrame As Integer = Math.Max(1, (metadata.BitsPerSample \ 8) * metadata.Channels)

                Dim startFrames = loopStartPoint
                Dim endFrames = loopEndPoint

                ' If value is greater than total frames, it's likely in bytes
                If loopStartPoint > metadata.SampleFrames OrElse loopEndPoint > metadata.SampleFrames Then
                    startFrames = loopStartPoint \ bytesPerFrame
                    endFrames = loopEndPoint \ bytesPerFrame
                    LogMessage($"Converted loop points from bytes→frames: {loopStartPoint}→{startFrames}, {loopEndPoint}→{endFrames}")
                End If

                ' Sanity checks
                startFrames = Math.Max(0, startFrames)
                ' The end stays at least one frame after the start and at most SampleFrames.
                endFrames = Math.Max(startFrames + 1, Math.Min(metadata.SampleFrames, endFrames))
                smplChunk = CreateWAVSmplChunk(startFrames, endFrames, metadata.SampleRate, midiUnityNote)
                LogMessage($"Adding loop information: {loopStartPoint} → {loopEndPoint}, MIDIUnityNote={Math.Max(0, Math.Min(127, midiUnityNote))}")
            Else
                ' No valid loop information - create smpl chunk without loops, always with midiUnityNote
                ' VALIDATION: If loop points are identical, treat as no-loop
                If loopStartPoint >= 0 AndAlso loopStartPoint = loopEndPoint Then
                    LogMessage($"ConvertAIFFToWAV: Skipping loop (identical start/end points: {loopStartPoint}), treating as no-loop")
                End If
                smplChunk = CreateWAVSmplChunkNoLoop(metadata.SampleRate, midiUnityNote)
            End If

            ' INST chunk for key/velocity mapping
            instChunk = CreateWAVInstChunk(lowNote, highNote, lowVel, highVel, centerNote, oneShot)

            ' Combine WAV header + processed PCM data + loop data
            Dim totalSize As Integer = wavHeader.Length + processedPcmData.Length
            If smplChunk IsNot Nothing Then totalSize += smplChunk.Length
            If instChunk IsNot Nothing Then totalSize += instChunk.Length

            ' Sized exactly from the parts, so the copies below fill it end to end.
            Dim result(totalSize - 1) As Byte
            Dim offset As Integer = 0

            ' Copy WAV header
            Array.Copy(wavHeader, 0, result, offset, wavHeader.Length)
            offset += wavHeader.Length

            ' Copy processed PCM data
            Array.Copy(processedPcmData, 0, result, offset, processedPcmData.Length)
            offset += processedPcmData.Length

            ' Copy smpl chunk if it exists
            If smplChunk IsNot Nothing Then
                Array.Copy(smplChunk, 0, result, offset, smplChunk.Length)
                offset += smplChunk.Length
            End If

            ' Copy inst chunk for key/velocity mapping
            If instChunk IsNot Nothing Then
                Array.Copy(instChunk, 0, result, offset, instChunk.Length)
                offset += instChunk.Length
            End If

            ' Update RIFF chunk size (file size - 8)
            Dim riffSize As Integer = result.Length - 8
            ' The RIFF size is the file length minus 8, written little-endian at offset 4.
            Array.Copy(BitConverter.GetBytes(riffSize), 0, result, 4, 4)

            Dim loopInfo = If(hasLoopInfo, $", Loop: {loopStartPoint}→{loopEndPoint}", ", Loop: none")
            loopInfo &= $", Root: {Math.Max(0, Math.Min(127, midiUnityNote))}"
            loopInfo &= $", KeyRange: {Math.Max(0, Math.Min(127, lowNote))}-{Math.Max(0, Math.Min(127, highNote))}, VelRange: {Math.Max(0, Math.Min(127, lowVel))}-{Math.Max(0, Math.Min(127, highVel))}"
            LogMessage($"AIFF→WAV conversion completed: {metadata.Channels}ch, {metadata.SampleRate}Hz, {metadata.BitsPerSample}bit{loopInfo}")

            Return result

        Catch ex As Exception
            LogMessage($"Error converting AIFF to WAV: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Saves audio data in the selected format (WAV or AIFF)
    ''' </summary>
    Private Function SaveAudioFile(audioData() As Byte, outputPath As String, friendlyName As String, outputFormat As String, Optional sampleInfo As SampleInfo = Nothing) As String
        ' Picks the output by format name: WAV goes through ConvertAIFFToWAV, AIFF gets MARK and
        ' INST or INST alone, and any other name becomes AIFF with INST and no loop. Without
        ' sampleInfo the root is 60, notes 0..127 and velocities 1..127. The file is written to
        ' outputPath as friendlyName plus the extension, replacing any existing file, and its full
        ' path is returned.
        Try
            Dim finalData() As Byte
            Dim extension As String

            Select Case outputFormat.ToUpper()
                Case "WAV"
                    ' Extract parameters for WAV conversion
                    Dim rootNote = If(sampleInfo IsNot Nothing, sampleInfo.CenterNote, 60)
                    Dim lowNote = If(sampleInfo IsNot Nothing, sampleInfo.LowNote, 0)
                    Dim highNote = If(sampleInfo IsNot Nothing, sampleInfo.HighNote, 127)
                    Dim lowVel = If(sampleInfo IsNot Nothing, sampleInfo.LowVelocity, 1)
                    Dim highVel = If(sampleInfo IsNot Nothing, sampleInfo.HighVelocity, 127)

                    ' Center note for the inst chunk
                    Dim centerNote = If(sampleInfo IsNot Nothing, sampleInfo.CenterNote, 60)
                    Dim oneShot = If(sampleInfo IsNot Nothing, sampleInfo.OneShot, False)

                    ' VALIDATION: Only create loop if start != end
                    If sampleInfo IsNot Nothing AndAlso sampleInfo.LoopStartPoint >= 0 AndAlso
                       sampleInfo.LoopEndPoint > sampleInfo.LoopStartPoint AndAlso
                       sampleInfo.LoopStartPoint <> sampleInfo.LoopEndPoint Then
                        ' A loop needs 0 ≤ start < end; example: start 100 and end 2,000 take this
                        ' branch, 0 and 0 do not.
                        finalData = ConvertAIFFToWAV(audioData, sampleInfo.LoopStartPoint, sampleInfo.LoopEndPoint, rootNote, lowNote, highNote, lowVel, highVel, centerNote, oneShot)
                        LogMessage($"WAV with loop info: {sampleInfo.LoopStartPoint} → {sampleInfo.LoopEndPoint}, Root={rootNote}")
                    Else
                        ' No valid loop information - create smpl chunk without loops
                        If sampleInfo IsNot Nothing AndAlso sampleInfo.LoopStartPoint = sampleInfo.LoopEndPoint AndAlso sampleInfo.LoopStartPoint >= 0 Then
                            LogMessage($"WAV: Skipping loop (identical start/end points: {sampleInfo.LoopStartPoint}), treating as no-loop")
                        End If
                        finalData = ConvertAIFFToWAV(audioData, -1, -1, rootNote, lowNote, highNote, lowVel, highVel, centerNote, oneShot)
                        LogMessage($"WAV without loop info, Root={rootNote}")
                    End If
                    extension = ".wav"

                Case "AIFF"
                    ' Extract parameters for AIFF processing
                    Dim rootNote = If(sampleInfo IsNot Nothing, sampleInfo.CenterNote, 60)
                    Dim lowNote = If(sampleInfo IsNot Nothing, sampleInfo.LowNote, 0)
                    Dim highNote = If(sampleInfo IsNot Nothing, sampleInfo.HighNote, 127)
                    Dim lowVel = If(sampleInfo IsNot Nothing, sampleInfo.LowVelocity, 1)
                    Dim highVel = If(sampleInfo IsNot Nothing, sampleInfo.HighVelocity, 127)
                    Dim oneShot = If(sampleInfo IsNot Nothing, sampleInfo.OneShot, False)

                    ' VALIDATION: Add loop chunks only if real loop information exists AND start != end
                    If sampleInfo IsNot Nothing AndAlso sampleInfo.LoopStartPoint >= 0 AndAlso
                       sampleInfo.LoopEndPoint > sampleInfo.LoopStartPoint AndAlso
                       sampleInfo.LoopStartPoint <> sampleInfo.LoopEndPoint Then
                        finalData = AddLoopToAIFF(audioData, sampleInfo.LoopStartPoint, sampleInfo.LoopEndPoint, rootNote, lowNote, highNote, lowVel, highVel, oneShot)
                        LogMessage($"AIFF with loop info: {sampleInfo.LoopStartPoint} → {sampleInfo.LoopEndPoint}, Root={rootNote}")
                    Else
                        ' VALIDATION: If loop points are identical, treat as no-loop
                        If sampleInfo IsNot Nothing AndAlso sampleInfo.LoopStartPoint = sampleInfo.LoopEndPoint AndAlso sampleInfo.LoopStartPoint >= 0 Then
                            LogMessage($"AIFF: Skipping loop (identical start/end points: {sampleInfo.LoopStartPoint}), treating as no-loop")
                        End If
                        finalData = AddINSTToAIFF(audioData, rootNote, lowNote, highNote, lowVel, highVel)
                        LogMessage($"AIFF without loop info, Root={rootNote}")
                    End If
                    extension = ".aiff"

                Case Else ' Default to AIFF
                    Dim rootNote = If(sampleInfo IsNot Nothing, sampleInfo.CenterNote, 60)
                    Dim lowNote = If(sampleInfo IsNot Nothing, sampleInfo.LowNote, 0)
                    Dim highNote = If(sampleInfo IsNot Nothing, sampleInfo.HighNote, 127)
                    Dim lowVel = If(sampleInfo IsNot Nothing, sampleInfo.LowVelocity, 1)
                    Dim highVel = If(sampleInfo IsNot Nothing, sampleInfo.HighVelocity, 127)
                    finalData = AddINSTToAIFF(audioData, rootNote, lowNote, highNote, lowVel, highVel)
                    extension = ".aiff"

            End Select

            ' Save file
            Dim fullPath As String = Path.Combine(outputPath, $"{friendlyName}{extension}")
            File.WriteAllBytes(fullPath, finalData)

            Return fullPath

        Catch ex As Exception
            LogMessage($"Error saving audio file: {ex.Message}")
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Swaps two bytes for BitConverter as ReadInt32BE does, without a range check, so a short
    ''' array throws IndexOutOfRangeException, which ParseAIFF and ParseIEEE754Extended catch.
    ''' </summary>
    Private Function ReadInt16BE(data() As Byte, offset As Integer) As Short
        Return BitConverter.ToInt16({data(offset + 1), data(offset)}, 0)
    End Function

#End Region

#Region "Sample Group Processing"

    ''' <summary>
    ''' Dispatches on layer type: a mono group goes to ProcessMonoSample, a stereo group to
    ''' ProcessStereoSamplePair, and an incomplete group counts as one error. The counters are
    ''' ByRef, so totals add up across groups for the caller's summary.
    ''' </summary>
    Private Sub ProcessSampleGroup(group As SampleGroup, voice As VoiceIndexItem, aiffFolder As String, ByRef processedCount As Integer, ByRef errorCount As Integer)
        Try
            If VoiceCancellationPending() Then
                Return
            End If

            ' Generate friendly name for the sample
            Dim friendlyName As String = GenerateFriendlyName(group, voice.VoiceName)

            ' Process based on layer type
            If group.IsMonoOnly Then
                ProcessMonoSample(group.MonoSample, friendlyName, aiffFolder, processedCount, errorCount)
            ElseIf group.IsStereo Then
                ProcessStereoSamplePair(group.LeftSample, group.RightSample, friendlyName, aiffFolder, processedCount, errorCount)
            Else
                LogMessage($"Skipping incomplete sample group: {friendlyName}")
                errorCount += 1
            End If

        Catch ex As Exception
            LogMessage($"Error processing sample group: {ex.Message}")
            errorCount += 1
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the sample's hash in apCpIndex, slices those bytes from ppfData, and proceeds only
    ''' when bytes 8 to 11 read "YTWV"; after the signature change the data is saved with the
    ''' sample's loop, root and ranges. Each failure adds to errorCount instead of throwing.
    ''' </summary>
    Private Sub ProcessMonoSample(sample As SampleInfo, friendlyName As String, aiffFolder As String, ByRef processedCount As Integer, ByRef errorCount As Integer)
        Try
            If VoiceCancellationPending() Then
                Return
            End If

            ' Get APCp data
            If Not apCpIndex.ContainsKey(sample.WaveFilePath) Then
                LogMessage($"APCp not found: {sample.WaveFilePath}")
                errorCount += 1
                Return
            End If

            Dim apCpRecord As DetectedRecord = apCpIndex(sample.WaveFilePath)
            Dim apCpData() As Byte = ppfData.Skip(apCpRecord.BinStart).Take(apCpRecord.BinLength).ToArray()

            If VoiceCancellationPending() Then
                Return
            End If

            ' Convert YTWV to AIFF (change signature only - same format)
            If apCpData.Length >= 12 AndAlso Encoding.ASCII.GetString(apCpData, 8, 4) = "YTWV" Then
                Dim convertedData() As Byte = ConvertYTWVToAIFF(apCpData)

                ' Use selected output format
                Dim outputFormat = GetSelectedOutputFormat()
                If VoiceCancellationPending() Then
                    Return
                End If

                ' Pass sample-specific loop information to conversion (inside SaveAudioFile)
                Dim savedFile = SaveAudioFile(convertedData, aiffFolder, friendlyName, outputFormat, sample)
                LogMessage($"Converted MONO sample: {friendlyName} → {Path.GetExtension(savedFile)} (Loop: {sample.LoopStartPoint}→{sample.LoopEndPoint})")
                processedCount += 1
            Else
                LogMessage($"Skipping non-YTWV file: {sample.WaveFilePath}")
                errorCount += 1
            End If

        Catch ex As Exception
            LogMessage($"Error processing mono sample {sample.WaveFilePath}: {ex.Message}")
            errorCount += 1
        End Try
    End Sub

    ''' <summary>
    ''' Needs both hashes in apCpIndex and both slices marked YTWV; merges them into one stereo AIFF
    ''' and saves it with the left sample's loop, root and ranges. A missing or unmarked side counts
    ''' as a single error for the pair.
    ''' </summary>
    Private Sub ProcessStereoSamplePair(leftSample As SampleInfo, rightSample As SampleInfo, friendlyName As String, aiffFolder As String, ByRef processedCount As Integer, ByRef errorCount As Integer)
        Try
            If VoiceCancellationPending() Then
                Return
            End If

            ' Get both APCp data
            If Not apCpIndex.ContainsKey(leftSample.WaveFilePath) Then
                LogMessage($"Left APCp not found: {leftSample.WaveFilePath}")
                errorCount += 1
                Return
            End If

            If Not apCpIndex.ContainsKey(rightSample.WaveFilePath) Then
                LogMessage($"Right APCp not found: {rightSample.WaveFilePath}")
                errorCount += 1
                Return
            End If

            If VoiceCancellationPending() Then
                Return
            End If

            Dim leftApCpRecord As DetectedRecord = apCpIndex(leftSample.WaveFilePath)
            Dim rightApCpRecord As DetectedRecord = apCpIndex(rightSample.WaveFilePath)

            Dim leftApCpData() As Byte = ppfData.Skip(leftApCpRecord.BinStart).Take(leftApCpRecord.BinLength).ToArray()
            Dim rightApCpData() As Byte = ppfData.Skip(rightApCpRecord.BinStart).Take(rightApCpRecord.BinLength).ToArray()

            ' Validate YTWV signatures
            If leftApCpData.Length >= 12 AndAlso Encoding.ASCII.GetString(leftApCpData, 8, 4) = "YTWV" AndAlso
               rightApCpData.Length >= 12 AndAlso Encoding.ASCII.GetString(rightApCpData, 8, 4) = "YTWV" Then

                If VoiceCancellationPending() Then
                    Return
                End If

                ' Merge the two PCM data streams into stereo AIFF
                Dim stereoData() As Byte = MergeStereoAIFF(leftApCpData, rightApCpData)

                ' Use selected output format
                Dim outputFormat = GetSelectedOutputFormat()
                If VoiceCancellationPending() Then
                    Return
                End If

                ' Pass left sample loop info for stereo (assume both sides have same loop)
                Dim savedFile = SaveAudioFile(stereoData, aiffFolder, friendlyName, outputFormat, leftSample)
                LogMessage($"Created STEREO sample: {friendlyName} → {Path.GetExtension(savedFile)} (Loop: {leftSample.LoopStartPoint}→{leftSample.LoopEndPoint})")
                processedCount += 1
            Else
                LogMessage($"Skipping non-YTWV stereo pair: {leftSample.WaveFilePath} / {rightSample.WaveFilePath}")
                errorCount += 1
            End If

        Catch ex As Exception
            LogMessage($"Error processing stereo pair {leftSample.WaveFilePath}/{rightSample.WaveFilePath}: {ex.Message}")
            errorCount += 1
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the same VoiceInfo.txt name as CreateVoiceInfoFile, so whichever runs later
    ''' replaces the other in that folder; each group is listed with its mono or left and right
    ''' samples. Failures are only logged.
    ''' </summary>
    Private Sub CreateEnhancedVoiceInfoFile(voiceFolder As String, voice As VoiceIndexItem, sampleGroups As List(Of SampleGroup), processed As Integer, errors As Integer)
        Try
            Dim infoPath As String = Path.Combine(voiceFolder, "VoiceInfo.txt")
            Dim infoText As New StringBuilder()
            infoText.AppendLine("=== VOICE INFORMATION ===")
            infoText.AppendLine($"Voice Name: {voice.VoiceName}")
            infoText.AppendLine($"Voice Type: {voice.VoiceType}")
            infoText.AppendLine($"MSB: {voice.MSB}")
            infoText.AppendLine($"LSB: {voice.LSB}")
            infoText.AppendLine($"Program Change: {voice.PC}")
            infoText.AppendLine($"Icon: {voice.Icon}")
            infoText.AppendLine()

            infoText.AppendLine("=== SMART PROCESSING SUMMARY ===")
            infoText.AppendLine($"Sample Groups Found: {sampleGroups.Count}")
            infoText.AppendLine($"Successfully Processed: {processed}")
            infoText.AppendLine($"Errors: {errors}")
            infoText.AppendLine($"Processing Date: {DateTime.Now:yyyy-MM-dd HH:mm:ss}")
            infoText.AppendLine()

            infoText.AppendLine("=== SAMPLE GROUPS DETAIL ===")
            For Each group In sampleGroups
                infoText.AppendLine($"Layer {group.LayerNumber:D2}: {group.NoteLimitLo}-{group.NoteLimitHi}, Vel {group.VelocityLimitLo}-{group.VelocityLimitHi}")

                If group.IsMonoOnly Then
                    infoText.AppendLine($"  └─ MONO: {group.MonoSample.WaveFilePath} ({group.MonoSample.WaveType})")
                ElseIf group.IsStereo Then
                    infoText.AppendLine($"  ├─ LEFT:  {group.LeftSample.WaveFilePath} ({group.LeftSample.WaveType})")
                    infoText.AppendLine($"  └─ RIGHT: {group.RightSample.WaveFilePath} ({group.RightSample.WaveType})")
                Else
                    infoText.AppendLine("  └─ INCOMPLETE GROUP")
                End If
                infoText.AppendLine()
            Next

            infoText.AppendLine("=== SOURCE FILE ===")
            infoText.AppendLine($"XML/UVF: {voice.XmlRecord.Name}.{voice.XmlRecord.Extension}")
            infoText.AppendLine($"Original PPF/PPI: {Path.GetFileName(inputPath)}")

            File.WriteAllText(infoPath, infoText.ToString())

        Catch ex As Exception
            LogMessage($"Error creating enhanced info file: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "FastScan ListView Configuration and Methods"

    ''' <summary>
    ''' The four columns must match the order of the three sub-items PopulateFastScanResults adds
    ''' after each name.
    ''' </summary>
    Private Sub ConfigureFastScanListView()
        If lvFastScanResults IsNot Nothing Then
            lvFastScanResults.View = View.Details
            lvFastScanResults.FullRowSelect = True
            lvFastScanResults.GridLines = True
            lvFastScanResults.HeaderStyle = ColumnHeaderStyle.Nonclickable
            lvFastScanResults.Columns.Clear()
            lvFastScanResults.Columns.Add("Name", 200)
            lvFastScanResults.Columns.Add("Extension", 80)
            lvFastScanResults.Columns.Add("Group", 100)
            lvFastScanResults.Columns.Add("Size (KB)", 100)
        End If
    End Sub

    ''' <summary>
    ''' Runs the same detailed scan the file worker runs, but logs exceptions instead of passing
    ''' them on, keeping whatever records were added before the failure.
    ''' </summary>
    Private Sub PerformDetailedFastScanSync(data As Byte(), format As String)
        Try
            fastScanRecords.Clear()
            Dim dataLen As Integer = data.Length

            LogMessage($"Starting detailed FastScan for {format} file: {dataLen} bytes")

            ' Perform detailed scan based on format
            If format = "PPF" Then
                PerformPPFDetailedScan(data, dataLen)
            ElseIf format = "PPI" Then
                PerformPPIDetailedScan(data, dataLen)
            End If

            LogMessage($"FastScan completed: {fastScanRecords.Count} records found")

        Catch ex As Exception
            LogMessage($"FastScan error: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Finds each EEXT, looks back up to 200 bytes for the nearest ETIT as the name ("Unknown" when
    ''' none fits), then scans forward byte by byte from after the extension text for EICO and the
    ''' FBIN header that ends the record. Records are added without any group filter, so the list
    ''' shows every non-apcp item. pos moves past the EEXT text by at least one byte each pass, so a
    ''' zero length can't stall the loop.
    ''' </summary>
    Private Sub PerformPPFDetailedScan(data As Byte(), dataLen As Integer)
        Dim pos As Integer = 0

        While pos < dataLen - TAG_HEADER_SIZE
            ' Search for EEXT
            Dim eextPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_EEXT), pos)
            If eextPos = -1 Then Exit While

            If eextPos + TAG_HEADER_SIZE > dataLen Then Exit While

            Dim eextLen As Integer = ReadInt32BE(data, eextPos + TAG_LENGTH)
            Dim dataPos As Integer = eextPos + TAG_HEADER_SIZE

            If dataPos + eextLen <= dataLen Then
                Dim ext As String = Encoding.ASCII.GetString(data, dataPos, eextLen).Trim(vbNullChar).ToLower()

                ' Skip apcp samples
                If ext = "apcp" Then
                    pos = dataPos + Math.Max(1, eextLen)
                    Continue While
                End If

                ' Find preceding ETIT
                Dim name As String = "Unknown"
                Dim icon As String = ""
                Dim binLen As Integer = 0

                ' Search backwards for the nearest ETIT
                Dim searchStart As Integer = Math.Max(0, eextPos - 200)
                Dim etitPos As Integer = -1
                ' i + 8 ≤ eextPos keeps the whole ETIT header before the EEXT; example: EEXT at
                ' 300 makes i run from 296 down to 100, with 292 the first position tested.
                For i As Integer = eextPos - 4 To searchStart Step -1
                    If i + TAG_HEADER_SIZE <= eextPos AndAlso i >= searchStart Then
                        Dim tag As String = Encoding.ASCII.GetString(data, i, 4)
                        If tag = TAG_ETIT Then
                            etitPos = i
                            Exit For
                        End If
                    End If
                Next

                If etitPos <> -1 Then
                    Dim etitLen As Integer = ReadInt32BE(data, etitPos + TAG_LENGTH)
                    ' The title is used only when its content ends at or before the EEXT tag.
                    If etitPos + TAG_HEADER_SIZE + etitLen <= eextPos Then
                        name = Encoding.ASCII.GetString(data, etitPos + TAG_HEADER_SIZE, etitLen).Trim(vbNullChar)
                    End If
                End If

                ' Search for EICO and FBIN
                Dim nextPos As Integer = dataPos + eextLen
                While nextPos < dataLen - TAG_HEADER_SIZE
                    Dim tagName As String = Encoding.ASCII.GetString(data, nextPos, 4)

                    If tagName = TAG_EICO Then
                        Dim eicoLen As Integer = ReadInt32BE(data, nextPos + TAG_LENGTH)
                        If nextPos + TAG_HEADER_SIZE + eicoLen <= dataLen Then
                            icon = Encoding.ASCII.GetString(data, nextPos + TAG_HEADER_SIZE, eicoLen).Trim(vbNullChar)
                        End If
                        nextPos += TAG_HEADER_SIZE + eicoLen
                    ElseIf tagName = TAG_FBIN Then
                        ' BinLength is the declared FBIN length, which PopulateFastScanResults
                        ' shows in kilobytes.
                        binLen = ReadInt32BE(data, nextPos + TAG_LENGTH)

                        ' Create record
                        fastScanRecords.Add(New DetectedRecord With {
                            .Name = name,
                            .Extension = ext,
                            .Icon = icon,
                            .BinStart = nextPos + TAG_HEADER_SIZE,
                            .BinLength = binLen
                        })
                        Exit While
                    Else
                        nextPos += 1
                    End If
                End While
            End If

            pos = dataPos + Math.Max(1, eextLen)
        End While
    End Sub

    ''' <summary>
    ''' Same steps as the PPF scan but confined to the first PACK's content, clamped to the file
    ''' length; the backward ETIT search stops at packDataPos and the forward EICO and FBIN search
    ''' at packEnd.
    ''' </summary>
    Private Sub PerformPPIDetailedScan(data As Byte(), dataLen As Integer)
        ' Find PACK
        Dim packPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_PACK), 0)
        If packPos = -1 Then Exit Sub

        Dim packLen As Integer = ReadInt32BE(data, packPos + TAG_LENGTH)
        Dim packDataPos As Integer = packPos + TAG_HEADER_SIZE
        Dim packEnd As Integer = Math.Min(packDataPos + packLen, dataLen)

        Dim pos As Integer = packDataPos

        While pos < packEnd - TAG_HEADER_SIZE
            ' Search for EEXT within PACK
            Dim eextPos As Integer = FindBytes(data, Encoding.ASCII.GetBytes(TAG_EEXT), pos, packEnd - pos)
            If eextPos = -1 Then Exit While

            If eextPos + TAG_HEADER_SIZE > packEnd Then Exit While

            Dim eextLen As Integer = ReadInt32BE(data, eextPos + TAG_LENGTH)
            Dim dataPos As Integer = eextPos + TAG_HEADER_SIZE

            If dataPos + eextLen <= packEnd Then
                Dim ext As String = Encoding.ASCII.GetString(data, dataPos, eextLen).Trim(vbNullChar).ToLower()

                ' Skip apcp samples
                If ext = "apcp" Then
                    pos = dataPos + Math.Max(1, eextLen)
                    Continue While
                End If

                ' Find preceding ETIT within PACK
                Dim name As String = "Unknown"
                Dim icon As String = ""
                Dim binLen As Integer = 0

                ' Search backwards for the nearest ETIT within PACK
                Dim searchStart As Integer = Math.Max(packDataPos, eextPos - 200)
                Dim etitPos As Integer = -1
                For i As Integer = eextPos - 4 To searchStart Step -1
                    If i + TAG_HEADER_SIZE <= eextPos AndAlso i >= searchStart Then
                        Dim tag As String = Encoding.ASCII.GetString(data, i, 4)
                        If tag = TAG_ETIT Then
                            etitPos = i
                            Exit For
                        End If
                    End If
                Next

                If etitPos <> -1 Then
                    Dim etitLen As Integer = ReadInt32BE(data, etitPos + TAG_LENGTH)
                    If etitPos + TAG_HEADER_SIZE + etitLen <= eextPos Then
                        name = Encoding.ASCII.GetString(data, etitPos + TAG_HEADER_SIZE, etitLen).Trim(vbNullChar)
                    End If
                End If

                ' Search for EICO and FBIN
                Dim nextPos As Integer = dataPos + eextLen
                While nextPos < packEnd - TAG_HEADER_SIZE
                    Dim tagName As String = Encoding.ASCII.GetString(data, nextPos, 4)

                    If tagName = TAG_EICO Then
                        Dim eicoLen As Integer = ReadInt32BE(data, nextPos + TAG_LENGTH)
                        If nextPos + TAG_HEADER_SIZE + eicoLen <= packEnd Then
                            icon = Encoding.ASCII.GetString(data, nextPos + TAG_HEADER_SIZE, eicoLen).Trim(vbNullChar)
                        End If
                        nextPos += TAG_HEADER_SIZE + eicoLen
                    ElseIf tagName = TAG_FBIN Then
                        binLen = ReadInt32BE(data, nextPos + TAG_LENGTH)

                        ' Create record
                        fastScanRecords.Add(New DetectedRecord With {
                            .Name = name,
                            .Extension = ext,
                            .Icon = icon,
                            .BinStart = nextPos + TAG_HEADER_SIZE,
                            .BinLength = binLen
                        })
                        Exit While
                    Else
                        nextPos += 1
                    End If
                End While
            End If

            pos = dataPos + Math.Max(1, eextLen)
        End While
    End Sub

    ''' <summary>
    ''' One row per fastScanRecords entry, with the group taken from GetGroupForExtension, so
    ''' unknown extensions show as Others. UVF rows leave extension and size blank; other rows show
    ''' BinLength / 1024 with one decimal, so 2,560 bytes show as 2.5. Rows are sorted by
    ''' FastScanComparer after filling.
    ''' </summary>
    Private Sub PopulateFastScanResults()
        If lvFastScanResults Is Nothing Then Exit Sub

        lvFastScanResults.Items.Clear()

        For Each record In fastScanRecords
            Dim item As New ListViewItem(record.Name)

            ' Hide file size for UVF files since it's internal XML, not actual audio
            If record.Extension.ToLower() = "uvf" Then
                item.SubItems.Add("") ' Extension column - hide UVF
                item.SubItems.Add(GetGroupForExtension(record.Extension)) ' Group column
                item.SubItems.Add("") ' Size (KB) column - hide internal XML size
            Else
                ' Normal files - show everything
                item.SubItems.Add(record.Extension.ToUpper())
                item.SubItems.Add(GetGroupForExtension(record.Extension))
                Dim sizeKB As Double = record.BinLength / 1024.0
                item.SubItems.Add(sizeKB.ToString("N1"))
            End If

            lvFastScanResults.Items.Add(item)
        Next

        ' Sort by name
        lvFastScanResults.ListViewItemSorter = New FastScanComparer()
        lvFastScanResults.Sort()
    End Sub

    ''' <summary>
    ''' Returns the first group, in EXT_GROUPS enumeration order, whose list holds the lowercased
    ''' extension, otherwise Others; example: "STY" gives Styles and "xyz" gives Others.
    ''' </summary>
    Private Function GetGroupForExtension(extension As String) As String
        For Each group In EXT_GROUPS
            If group.Value.Contains(extension.ToLower()) Then
                Return group.Key
            End If
        Next
        Return "Others"
    End Function

#End Region

End Class
