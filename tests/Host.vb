'Runs Form1 for one test as My.Application runs it: on the test's thread with Windows Forms' synchronization context,
'in an ApplicationData folder (XDG_CONFIG_HOME) and a working directory of the test's own, the latter with the C: drive's
'stand-in. It answers message boxes, and changes what the stand-in site serves for the length of the test.
Public Class Host
    Implements IDisposable

    Shared ReadOnly Stubs As String = FindStubs(AppDomain.CurrentDomain.BaseDirectory)
    Shared ReadOnly Www As String = Path.Combine(Stubs, ".site", "www")

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "fieldviewer-test-" + Guid.NewGuid().ToString("N"))
    Public ReadOnly AppData As String = Path.Combine(Root, "config")
    Public ReadOnly WorkDir As String = Path.Combine(Root, "work")
    Public ReadOnly Minecraft As String = Path.Combine(AppData, ".minecraft")
    Public ReadOnly Jar As String = Path.Combine(Minecraft, "bin", "minecraft.jar")
    Public ReadOnly ModTemp As String = Path.Combine(AppData, "brivanor", "mod_temp", "FieldViewer1.2.5.zip")
    Public ReadOnly Backups As String = Path.Combine(WorkDir, "C:", "Minecraft_Backup")
    Public ReadOnly Messages As New List(Of String)
    'The start of a message and the button that answers it; any other message box is answered OK.
    Public ReadOnly Replies As New Dictionary(Of String, String)
    Public Form As Form1

    Private ReadOnly answerer As New Timer With {.Interval = 50}
    Private ReadOnly seen As New HashSet(Of Form)
    Private ReadOnly clicked As New HashSet(Of Form)
    Private ReadOnly served As New Dictionary(Of String, Byte())

    Public Sub New(Optional ByVal withJar As Boolean = True)
        Directory.CreateDirectory(Backups)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", AppData)
        Environment.CurrentDirectory = WorkDir
        If withJar Then
            Directory.CreateDirectory(Path.GetDirectoryName(Jar))
            Call New ICSharpCode.SharpZipLib.Zip.FastZip().CreateZip(Jar, Path.Combine(Stubs, "minecraft"), True, "")
        End If
        AddHandler answerer.Tick, AddressOf Answer
    End Sub

    Private Shared Function FindStubs(ByVal folder As String) As String
        Do Until Directory.Exists(Path.Combine(folder, "stubs"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return Path.Combine(folder, "stubs")
    End Function

    'Shows the form; with waitForInfo, waits until the version check has enabled Install Mod.
    Public Sub Show(Optional ByVal waitForInfo As Boolean = True)
        Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        answerer.Start()
        Form = New Form1()
        Form.Show()
        If waitForInfo Then WaitFor(Function() Form.Button1.Enabled)
    End Sub

    Public Sub Click(ByVal button As Button)
        Form.Restore.SelectedTab = CType(button.Parent, TabPage)
        button.PerformClick()
    End Sub

    Public Sub WaitFor(ByVal done As Func(Of Boolean))
        Dim deadline As DateTime = DateTime.Now.AddSeconds(30)
        Do Until done()
            If DateTime.Now > deadline Then Throw New TimeoutException("Messages so far: " + String.Join(" | ", Messages))
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    'Waits for the message and until the boxes answered so far are closed.
    Public Sub WaitForMessage(ByVal start As String)
        WaitFor(Function() Messages.Any(Function(m) m.StartsWith(start)))
        WaitFor(Function() clicked.All(Function(box) box.IsDisposed OrElse Not box.Visible))
    End Sub

    'Leaves a downloaded mod package and its version file, as an earlier run would.
    Public Sub CacheMod(ByVal version As String)
        Directory.CreateDirectory(Path.GetDirectoryName(ModTemp))
        File.WriteAllBytes(ModTemp, New Byte(199) {})
        File.WriteAllText(ModTemp + ".txt", version)
    End Sub

    'Installs with the given answer to "Backup Minecraft before installing?" and waits until the install is done.
    Public Sub Install(ByVal backup As String)
        Replies("Backup Minecraft") = backup
        Click(Form.Button1)
        WaitForMessage("FieldViewer Mod Installed")
        WaitFor(Function() Not Form.ProgressBar1.Visible)
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If box.GetType().Name <> "MessageBoxForm" Then Continue For
            Dim text As String = CStr(box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box))
            If seen.Add(box) Then Messages.Add(text)
            Dim reply As String = "OK"
            For Each r In Replies
                If text.StartsWith(r.Key) Then reply = r.Value
            Next
            Dim button As Button = box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = reply)
            If button IsNot Nothing AndAlso clicked.Add(box) Then
                box.BeginInvoke(New MethodInvoker(AddressOf button.PerformClick))
            End If
        Next
    End Sub

    'Serves text under the file name for the length of the test; Nothing serves no such file.
    Public Sub Serve(ByVal name As String, ByVal text As String)
        Dim file As String = Path.Combine(Www, name)
        If Not served.ContainsKey(name) Then served(name) = IO.File.ReadAllBytes(file)
        If text Is Nothing Then IO.File.Delete(file) Else IO.File.WriteAllText(file, text)
    End Sub

    Public Function JarEntries() As String()
        Using zip As New ICSharpCode.SharpZipLib.Zip.ZipFile(Jar)
            Return zip.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry)().Where(Function(entry) entry.IsFile).Select(Function(entry) entry.Name).OrderBy(Function(name) name, StringComparer.Ordinal).ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Stop()
        If Form IsNot Nothing Then Form.Dispose()
        For Each file In served
            IO.File.WriteAllBytes(Path.Combine(Www, file.Key), file.Value)
        Next
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub

End Class
