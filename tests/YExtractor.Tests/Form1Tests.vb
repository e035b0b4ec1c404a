''' <summary>
''' Checks the extractor's main form by driving its private members through reflection, as the
''' helpers in FormDriver do. xUnit builds a new instance for each test, so each test gets its own
''' shown form and its own temporary folder, and Dispose removes both afterwards. Each test builds a
''' small PPF or PPI pack in memory and writes it to that folder. Loading runs the form's real
''' background worker while messages are pumped. Extraction mostly calls the DoWork handler directly
''' on the test thread, so output files can be checked as soon as it returns. The first group of
''' tests covers user-visible jobs, and the second covers the detection, counting, grouping,
''' validation, ordering and path rules behind them.
''' </summary>
Public Class Form1Tests
    Implements IDisposable

    Private ReadOnly form As Form1 = NewForm()
    ''' <summary>
    ''' The folder is named with a new GUID, so no two test instances share files. Several tests
    ''' rely on it starting empty.
    ''' </summary>
    Private ReadOnly work As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        ' The delete is recursive, so it also removes the "out" folder and every written pack.
        Directory.Delete(work, True)
    End Sub

    Private Function WritePack(name As String, bytes As Byte()) As String
        Dim file = Path.Combine(work, name)
        IO.File.WriteAllBytes(file, bytes)
        Return file
    End Function

    Private Function Items(ParamArray pairs As Object()()) As Byte()()
        ' Each row is {name, extension, icon, size in bytes}, and its data is that many zero
        ' bytes. For example, 2048 gives a 2048-byte FBIN, which the list shows as 2.0 KB.
        Return pairs.Select(Function(p) Item(p(0), p(1), p(2), New Byte(CInt(p(3)) - 1) {})).ToArray()
    End Function

    Private Function OutputFolder() As String
        ' CreateDirectory returns the existing folder if it is already there, so repeated calls
        ' yield the same work\out path.
        Return Directory.CreateDirectory(Path.Combine(work, "out")).FullName
    End Function

    ' --- one test a job ---

    <Fact>
    Public Sub WindowStartsWithColumnsAndDisabledControls()
        Dim list As ListView = GetMember(form, "lvFastScanResults")
        Assert.Equal({"Name", "Extension", "Group", "Size (KB)"}, list.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text).ToArray())
        Assert.False(CType(GetMember(form, "btnExtract"), Button).Enabled)
        For Each name In {"btnScanVoices", "btnProcessVoice", "btnCancelProcessVoice", "cmbVoiceSelector", "cmbOutputFormat"}
            Assert.False(CType(GetMember(form, name), Control).Enabled, name)
        Next
        Assert.Equal("Lite version cannot process Waves", CType(GetMember(form, "lblVoiceInfo"), Label).Text)
    End Sub

    <Theory>
    <InlineData("PPF")>
    <InlineData("PPI")>
    Public Sub OpeningAPackListsItsItemsCountsAndGroups(format As String)
        ' The sizes 2048, 1536 and 512 bytes become 2.0, 1.5 and 0.5 in the KB column. Rows are
        ' expected Midi before Styles, and by name within a group, whatever order the entries were
        ' written in.
        Dim entries = Items({"Other Style", "sty", "", 2048}, {"My Style", "sty", "S910", 1536}, {"Song", "mid", "", 512})
        ' The same three entries go into either container, so both formats must produce identical
        ' rows.
        LoadPack(form, WritePack("pack." & format, If(format = "PPF", Ppf(entries), Ppi(entries))))

        Dim list As ListView = GetMember(form, "lvFastScanResults")
        Dim rows = list.Items.Cast(Of ListViewItem).Select(Function(r) String.Join("|", r.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))).ToArray()
        Assert.Equal({"Song|MID|Midi|0.5", "My Style|STY|Styles|1.5", "Other Style|STY|Styles|2.0"}, rows)
        Assert.Equal("Midi:1  |  Styles:2", CType(GetMember(form, "lblData"), Label).Text)
        Dim combo As ComboBox = GetMember(form, "cmbGroupSelector")
        Assert.Equal({"Styles", "Midi"}, combo.Items.Cast(Of String).ToArray())
        Assert.Equal("Styles", combo.SelectedItem)
        Assert.True(CType(GetMember(form, "btnExtract"), Button).Enabled)
    End Sub

    <Fact>
    Public Sub OutputFolderCheckAcceptsWritableAndRejectsMissing()
        Assert.Equal("", Run(form, "ValidateOutputFolder", work))
        Assert.Equal("Selected output folder does not exist", Run(form, "ValidateOutputFolder", Path.Combine(work, "missing")))
        ' The writable check must leave no probe file behind in the folder it tested.
        Assert.Empty(Directory.GetFileSystemEntries(work))
    End Sub

    <Fact>
    Public Sub ExtractWritesOnlyTheChosenGroupsFiles()
        Dim pack = WritePack("pack.ppf", Ppf(Item("My Style", "sty", "S910", {1, 2, 3}), Item("Song", "mid", "", {4}), Item("Other", "prs", "", {5, 6})))
        Dim out = OutputFolder()
        Extract(form, pack, out, "Styles")
        ' The .prs file counts as a Styles file, while .mid is left out. Spaces become
        ' underscores, and the EICO value sits between the name and the extension.
        Assert.Equal({"My_Style.S910.sty", "Other.prs"}, Directory.GetFiles(out).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.Equal(New Byte() {1, 2, 3}, IO.File.ReadAllBytes(Path.Combine(out, "My_Style.S910.sty")))
        Assert.Equal(New Byte() {5, 6}, IO.File.ReadAllBytes(Path.Combine(out, "Other.prs")))
    End Sub

    <Fact>
    Public Sub ExtractClickedAgainDuringARunIsIgnored()
        LoadPack(form, WritePack("pack.ppi", Ppi(Item("Kept", "sty", "", {1}), Item("Song", "mid", "", {2}))))
        SetField(form, "outputFolder", OutputFolder())
        ' Completion is never delivered, so the worker stays busy and shows no message.
        SynchronizationContext.SetSynchronizationContext(New HeldPosts())
        ' The first click starts a Styles run. HeldPosts then keeps the worker busy, because its
        ' completion is never delivered.
        Run(form, "btnExtract_Click", Nothing, EventArgs.Empty)
        CType(GetMember(form, "cmbGroupSelector"), ComboBox).SelectedItem = "Midi"
        ' The button itself stays enabled, so the second click is turned away inside the handler,
        ' not by the control state.
        Assert.True(CType(GetMember(form, "btnExtract"), Button).Enabled)
        Run(form, "btnExtract_Click", Nothing, EventArgs.Empty)
        ' The second click did not overwrite the group, which shows it did not start a Midi run.
        Assert.Equal("Styles", GetMember(form, "selectedGroup"))
        Dim ended = Function()
                        ' The log is read under the form's lock object, since the worker thread
                        ' may be appending to it at the same time.
                        SyncLock GetMember(form, "lockObject")
                            Return CType(GetMember(form, "logMessages"), List(Of String)).Any(Function(m) m.Contains("Extraction completed"))
                        End SyncLock
                    End Function
        Dim deadline = DateTime.Now.AddSeconds(20)
        While Not ended()
            Assert.True(DateTime.Now < deadline, "the extraction did not end")
            Thread.Sleep(10)
        End While
        ' Only the Styles item was written, so no Midi extraction ran after the second click.
        Assert.Equal({"Kept.sty"}, Directory.GetFiles(Path.Combine(work, "out")).Select(Function(f) Path.GetFileName(f)).ToArray())
    End Sub

    <Fact>
    Public Sub BlobWithNegativeLengthIsPassedOver()
        Dim bytes = Ppi(Item("Kept", "sty", "", {1}), Item("Lost", "sty", "", {2}), Item("Later", "sty", "", {3}))
        ' ASCII decoding maps each byte to one character, so positions found in the text are also
        ' byte offsets.
        Dim text = Encoding.ASCII.GetString(bytes)
        ' This overwrites the 4-byte big-endian length that follows the second BLOB tag. FF FF FF
        ' F8 read as a signed 32-bit value is -8, so the "Lost" blob should be skipped and
        ' scanning should resume at "Later".
        Array.Copy(New Byte() {&HFF, &HFF, &HFF, &HF8}, 0, bytes, text.IndexOf("BLOB", text.IndexOf("BLOB") + 1) + 4, 4)
        Dim out = OutputFolder()
        Dim worker As BackgroundWorker = GetMember(form, "bgWorkerExtract")
        ' Stops a scan that never ends on its own, so the test fails instead of hanging.
        Using watchdog As New Threading.Timer(Sub(state) worker.CancelAsync(), Nothing, 10000, Timeout.Infinite)
            Extract(form, WritePack("pack.ppi", bytes), out, "Styles")
        End Using
        ' The timer is disposed before this check. A pending cancel means the watchdog fired, so
        ' the scan did not end on its own.
        Assert.False(worker.CancellationPending, "the scan did not end")
        Assert.Equal({"Kept.sty", "Later.sty"}, Directory.GetFiles(out).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

    <Fact>
    Public Sub AuthorLabelTogglesTheAboutPicture()
        Dim picture As PictureBox = GetMember(form, "pict_About")
        ' OnClick is protected, so it is invoked through reflection to raise Click just as a real
        ' click would.
        Dim onClick = GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        onClick.Invoke(GetMember(form, "autor"), {EventArgs.Empty})
        Assert.True(picture.Visible)
        Assert.NotNull(picture.Image)
        onClick.Invoke(GetMember(form, "autor"), {EventArgs.Empty})
        Assert.False(picture.Visible)
    End Sub

    ' --- the rules the jobs rest on ---

    <Theory>
    <InlineData("XPFH....", "PPF")>
    <InlineData("XPIH....", "PPI")>
    <InlineData("XP", "PPF")>
    <InlineData("ABCD....", "PPF")>
    Public Sub FormatIsDetectedFromTheSignature(start As String, expected As String)
        ' Only an XPIH start yields PPI. A short input or an unknown signature falls back to PPF.
        Assert.Equal(expected, Run(form, "DetectFileFormat", Encoding.ASCII.GetBytes(start)))
    End Sub

    <Fact>
    Public Sub CountsSkipApcpAndSummaryHidesOthers()
        ' APCp entries are left out of the counts entirely, while an unknown extension such as xyz
        ' counts under Others.
        Dim counts As Dictionary(Of String, Integer) = Run(form, "FastScanCounts", Ppf(Items({"A", "sty", "", 1}, {"B", "APCp", "", 1}, {"C", "xyz", "", 1}, {"D", "mid", "", 1})))
        Assert.Equal({"Midi=1", "Others=1", "Styles=1"}, counts.Select(Function(kv) kv.Key & "=" & kv.Value).OrderBy(Function(s) s).ToArray())
        Assert.Equal("Midi:1  |  Styles:1", Run(form, "BuildCountsSummary", counts))
        Dim onlyOthers As New Dictionary(Of String, Integer) From {{"Others", 4}}
        ' The summary never shows Others, so counts made up only of Others report that no
        ' supported items were found.
        Assert.Equal("No supported items detected in file", Run(form, "BuildCountsSummary", onlyOthers))
        Assert.Equal("No items detected in file", Run(form, "BuildCountsSummary", New Dictionary(Of String, Integer)))
    End Sub

    <Theory>
    <InlineData("PPF", "Styles,Midi")>
    <InlineData("PPI", "Styles,Voices,Midi")>
    Public Sub ComboOffersDetectedGroupsForTheFormat(format As String, expected As String)
        ' The counts are set directly, bypassing a load, and Midi is deliberately inserted first.
        SetField(form, "fastScanGroupCounts", New Dictionary(Of String, Integer) From {{"Midi", 1}, {"Voices", 2}, {"Others", 3}, {"Styles", 1}})
        Run(form, "PopulateGroupsForFormat", format)
        Dim combo As ComboBox = GetMember(form, "cmbGroupSelector")
        ' The combo order is fixed (Styles, Voices, Midi) regardless of the dictionary's order.
        ' Voices appears only for PPI, and Others is never offered.
        Assert.Equal(expected, String.Join(",", combo.Items.Cast(Of String)))
    End Sub

    <Fact>
    Public Sub OthersExtractsOnlyUnknownExtensions()
        ' This record has no EEXT tag, so its expected file name falls back to a .bin extension.
        Dim noExtension = Tag("ETIT", NulTerminated("Raw")).Concat(Tag("FBIN", {9})).ToArray()
        Dim pack = WritePack("pack.ppi", Ppi(Item("Reg", "rgt", "", {1}), Item("Notes", "xyz", "", {2}), noExtension))
        Dim out = OutputFolder()
        Extract(form, pack, out, "Others")
        ' rgt counts as a known extension, so the Others group leaves it out.
        Assert.Equal({"Notes.xyz", "Raw.bin"}, Directory.GetFiles(out).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
    End Sub

    <Fact>
    Public Sub InputCheckRejectsMissingAndEmptyFiles()
        Assert.Equal("Selected file does not exist", Run(form, "ValidateInputFile", Path.Combine(work, "missing.ppf")))
        Assert.Equal("Selected file is empty", Run(form, "ValidateInputFile", WritePack("empty.ppf", {})))
    End Sub

    <Fact>
    Public Sub ComparerOrdersByGroupThenExtensionThenName()
        Dim rows = {({"b", "STY", "Styles"}), ({"a", "STY", "Styles"}), ({"z", "MID", "Midi"}), ({"c", "PST", "Styles"})}.
            Select(Function(r) New ListViewItem(r)).ToArray()
        Array.Sort(rows, New FastScanComparer())
        ' The sort orders by group first (Midi before Styles), then by extension (PST before STY),
        ' then by name (a before b).
        Assert.Equal({"z", "c", "a", "b"}, rows.Select(Function(r) r.Text).ToArray())
    End Sub

    <Fact>
    Public Sub RecordNameLeavingTheOutputFolderIsSkipped()
        ' A name of "." with no extension points at the output folder itself rather than at a file
        ' inside it.
        Dim pack = WritePack("pack.ppf", Ppf(Item(".", "", "", {7}), Item("Kept", "", "", {8})))
        Dim out = OutputFolder()
        Extract(form, pack, out, "Others")
        ' Only the second record is written. Its empty extension still leaves a trailing dot after
        ' the name.
        Assert.Equal({"Kept."}, Directory.GetFiles(out).Select(Function(f) Path.GetFileName(f)).ToArray())
        Dim log As List(Of String) = GetMember(form, "logMessages")
        ' The skipped record is logged by name, and extraction carries on with the remaining
        ' records.
        Assert.Contains(log, Function(m) m.EndsWith("Skipping record .: output path outside output folder"))
    End Sub
End Class
