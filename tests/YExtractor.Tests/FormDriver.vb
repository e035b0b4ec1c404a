<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds small packs and drives the real Form1 through its private members, as its own
''' buttons do once their dialogs have answered.
''' </summary>
Public Module FormDriver
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    Public Function Tag(name As String, content As Byte()) As Byte()
        Dim length = BitConverter.GetBytes(content.Length)
        Array.Reverse(length)
        Return Encoding.ASCII.GetBytes(name).Concat(length).Concat(content).ToArray()
    End Function

    Public Function NulTerminated(text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text & vbNullChar)
    End Function

    ''' <summary>ETIT, EEXT, EICO (when given) and FBIN: the body of a PPF entry or a PPI BLOB.</summary>
    Public Function Item(name As String, ext As String, icon As String, data As Byte()) As Byte()
        Dim icoTag = If(icon = "", {}, Tag("EICO", NulTerminated(icon)))
        Return Tag("ETIT", NulTerminated(name)).Concat(Tag("EEXT", NulTerminated(ext))).Concat(icoTag).Concat(Tag("FBIN", data)).ToArray()
    End Function

    Public Function Ppf(ParamArray items As Byte()()) As Byte()
        Return Encoding.ASCII.GetBytes("XPFH").Concat(items.SelectMany(Function(i) Tag("EUID", NulTerminated("hash")).Concat(i))).ToArray()
    End Function

    Public Function Ppi(ParamArray items As Byte()()) As Byte()
        Dim blobs = items.SelectMany(Function(i) Tag("BLOB", i))
        Return Encoding.ASCII.GetBytes("XPIH").Concat(Tag("PACK", Tag("ETIT", NulTerminated("Pack")).Concat(blobs).ToArray())).ToArray()
    End Function

    Public Function NewForm() As Form1
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim form As New Form1()
        form.Show()
        Return form
    End Function

    Public Function GetMember(form As Form1, name As String) As Object
        Dim prop = GetType(Form1).GetProperty(name, Flags)
        If prop IsNot Nothing Then Return prop.GetValue(form)
        Return GetType(Form1).GetField(name, Flags).GetValue(form)
    End Function

    Public Sub SetField(form As Form1, name As String, value As Object)
        GetType(Form1).GetField(name, Flags).SetValue(form, value)
    End Sub

    Public Function Run(form As Form1, name As String, ParamArray args As Object()) As Object
        Return GetType(Form1).GetMethod(name, Flags).Invoke(form, args)
    End Function

    ''' <summary>Starts the load as btnOpenFile_Click does and pumps messages until it has completed.</summary>
    Public Sub LoadPack(form As Form1, path As String)
        Dim worker As BackgroundWorker = GetMember(form, "bgWorkerFileProcess")
        SetField(form, "inputPath", path)
        worker.RunWorkerAsync(path)
        Dim deadline = DateTime.Now.AddSeconds(20)
        While worker.IsBusy
            Assert.True(DateTime.Now < deadline, "the load did not complete")
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Runs the extraction as bgWorkerExtract does, on this thread, without its completion message.</summary>
    Public Sub Extract(form As Form1, path As String, folder As String, group As String)
        SetField(form, "inputPath", path)
        SetField(form, "outputFolder", folder)
        SetField(form, "selectedGroup", group)
        Run(form, "bgWorkerExtract_DoWork", Nothing, New DoWorkEventArgs(Nothing))
    End Sub
End Module

''' <summary>A synchronization context that drops what is posted to it, such as a worker's completion.</summary>
Public Class HeldPosts
    Inherits SynchronizationContext

    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
    End Sub
End Class
