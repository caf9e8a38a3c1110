' Drives mainform through its own handlers, as its events would, on a hand-made server folder,
' answering its dialogs as a user would. Runs under Mono with MONO_IOMAP=all (the form builds "\" paths).
Public Class MainFormTests
    Implements IDisposable

    Private ReadOnly root As String = Path.Combine(Path.GetTempPath(), "mainform-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly server As String = Path.Combine(root, "srv")
    Private ReadOnly mods As String = Path.Combine(server, "user", "mods")
    Private ReadOnly explorerLog As String = Path.Combine(root, "explorer.log")
    Private ReadOnly form As New mainform()

    Shared Sub New()
        ' The explorer.exe stand-in goes on PATH; the user settings are kept in a scratch folder.
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "explorer"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "stubs", "explorer") & Path.PathSeparator & Environment.GetEnvironmentVariable("PATH"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Path.GetTempPath(), "mainform-tests-settings"))
    End Sub

    Public Sub New()
        For Each name In {"MapPack-1.2.3", "DISABLED-WeaponsPlus-2.0.1", "BACKUP-OldMap", "disabled-Maps", "QoL"}
            Directory.CreateDirectory(Path.Combine(mods, name))
        Next
        File.WriteAllText(Path.Combine(mods, "MapPack-1.2.3", "map.txt"), "map")
        Environment.SetEnvironmentVariable("EXPLORER_LOG", explorerLog)
        Environment.CurrentDirectory = root
        My.MySettings.Default.configServerPath = server & "\"
        My.MySettings.Default.configServerName = "srv"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Dispose()
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(root, True)
    End Sub

    Private Sub Handle(name As String, Optional sender As Object = Nothing, Optional e As EventArgs = Nothing, Optional target As mainform = Nothing)
        Try
            GetType(mainform).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(If(target, form), {sender, If(e, EventArgs.Empty)})
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    Private Function Start(Optional target As mainform = Nothing) As mainform
        Handle("mainform_Load", target:=If(target, form))
        Return If(target, form)
    End Function

    Private Function Listed(Optional target As mainform = Nothing) As String()
        Return If(target, form).panelInstalled.Controls.OfType(Of Label)().Select(Function(l) l.Text).ToArray()
    End Function

    Private Function Lbl(text As String) As Label
        Return form.panelInstalled.Controls.OfType(Of Label)().First(Function(l) l.Text = text)
    End Function

    ' Runs action and answers the modal dialogs it opens, in order: a DialogResult closes a message box,
    ' a path is chosen in the folder browser. Returns the messages shown.
    Private Function Answering(action As Action, ParamArray replies() As Object) As String()
        Dim shown As New List(Of String), answered As New HashSet(Of Form), queue As New Queue(Of Object)(replies)
        Using timer As New Timer With {.Interval = 50}
            AddHandler timer.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If Not f.Visible OrElse Not answered.Add(f) Then Continue For
                        Select Case f.GetType().Name
                            Case "MessageBoxForm"
                                shown.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                f.DialogResult = queue.Dequeue()
                            Case "DialogForm"
                                DirectCast(f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f), FolderBrowserDialog).SelectedPath = queue.Dequeue()
                                f.DialogResult = DialogResult.OK
                        End Select
                    Next
                End Sub
            timer.Start()
            action()
        End Using
        Assert.Empty(queue)
        Return shown.ToArray()
    End Function

    ' What the explorer.exe stand-in was asked to open (it runs as a separate process).
    Private Function Opened() As String
        For i = 1 To 100
            If File.Exists(explorerLog) Then Return File.ReadAllText(explorerLog).TrimEnd()
            Threading.Thread.Sleep(50)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub BrowseServer_ListsTheModsShowsThePathAndKeepsTheChoice()
        My.MySettings.Default.configServerPath = ""
        My.MySettings.Default.configServerName = ""
        Start()
        Assert.Empty(Listed())
        ' A folder without user\mods lists nothing.
        Answering(Sub() Handle("btnBrowseServer_Click"), root)
        Assert.Empty(Listed())
        Answering(Sub() Handle("btnBrowseServer_Click"), server)
        Assert.Equal(server & "\", form.Text)
        Assert.Equal("srv", My.MySettings.Default.configServerName)
        Assert.Equal(Directory.GetDirectories(mods).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(n) n), Listed().OrderBy(Function(n) n))
        Handle("mainform_Closing", e:=New CancelEventArgs())
        My.MySettings.Default.configServerPath = ""
        My.MySettings.Default.Reload()
        Using nextStart = Start(New mainform())
            Assert.Equal(server & "\", nextStart.Text)
            Assert.Equal(5, Listed(nextStart).Length)
        End Using
    End Sub

    <Theory>
    <InlineData("MapPack-1.2.3", MouseButtons.Left, "DISABLED-MapPack-1.2.3")>
    <InlineData("DISABLED-WeaponsPlus-2.0.1", MouseButtons.Left, "WeaponsPlus-2.0.1")>
    <InlineData("disabled-Maps", MouseButtons.Left, "Maps")>
    <InlineData("MapPack-1.2.3", MouseButtons.Right, "MapPack-1.2.3")>
    Public Sub ClickingAMod_TogglesItsDisabledPrefix(name As String, button As MouseButtons, expected As String)
        Start()
        Handle("Clickme", Lbl(name), New MouseEventArgs(button, 1, 0, 0, 0))
        Assert.True(Directory.Exists(Path.Combine(mods, expected)))
        Assert.Contains(expected, Listed())
        Assert.Equal(5, Listed().Length)
    End Sub

    <Fact>
    Public Sub ClickingAModWhoseFolderIsGone_SaysSo()
        Start()
        Directory.Delete(Path.Combine(mods, "QoL"))
        Assert.Equal({"That mod folder does not exist"}, Answering(Sub() Handle("Clickme", Lbl("QoL"), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)), DialogResult.OK))
    End Sub

    <Theory>
    <InlineData("MapPack-1.2.3", "Status: ENABLED", "Version: 1.2.3")>
    <InlineData("disabled-Maps", "Status: DISABLED", "Version: -Maps")>
    <InlineData("QoL", "Status: ENABLED", "Version: QoL")>
    Public Sub HoveringAMod_ShowsItsStatusAndVersion(name As String, status As String, version As String)
        Start()
        Handle("Hoverme", Lbl(name))
        Assert.Equal({status, version}, {form.lblModStatus.Text, form.lblModVersion.Text})
        Handle("Leaveme", Lbl(name))
        Assert.Equal({"Status: Nothing selected", "Version: Nothing selected"}, {form.lblModStatus.Text, form.lblModVersion.Text})
    End Sub

    <Fact>
    Public Sub CreateLocalBackup_CopiesTheModBesideItAndOpensTheCopy()
        Start()
        Handle("Hoverme", Lbl("MapPack-1.2.3"))
        Assert.Equal({"Create local backup of MapPack-1.2.3?", "Made a backup of MapPack-1.2.3!"},
                     Answering(Sub() Handle("btnCreateLocalBackup_Click"), DialogResult.Yes, DialogResult.OK))
        Assert.Equal("map", File.ReadAllText(Path.Combine(mods, "BACKUP-MapPack-1.2.3", "map.txt")))
        Assert.Contains("BACKUP-MapPack-1.2.3", Listed())
        Assert.Equal(Path.Combine(mods, "BACKUP-MapPack-1.2.3"), Opened())
        ' A second backup of the same mod replaces the first.
        File.WriteAllText(Path.Combine(mods, "MapPack-1.2.3", "map.txt"), "map 2")
        Handle("Hoverme", Lbl("MapPack-1.2.3"))
        Answering(Sub() Handle("btnCreateLocalBackup_Click"), DialogResult.Yes, DialogResult.OK)
        Assert.Equal("map 2", File.ReadAllText(Path.Combine(mods, "BACKUP-MapPack-1.2.3", "map.txt")))
    End Sub

    <Fact>
    Public Sub OpenSourceFolder_OpensTheHoveredModsFolder()
        Start()
        Handle("Hoverme", Lbl("QoL"))
        Handle("btnOpenSrcFolder_Click")
        Assert.Equal(Path.Combine(mods, "QoL") & Path.DirectorySeparatorChar, Opened())
    End Sub

    <Theory>
    <InlineData("BACKUP-OldMap", DialogResult.Yes, "Delete backup BACKUP-OldMap? This can not be undone!", "Deleted backup BACKUP-OldMap!")>
    <InlineData("QoL", DialogResult.Yes, "Delete mod QoL? This can not be undone!", "Deleted mod QoL!")>
    <InlineData("QoL", DialogResult.No, "Delete mod QoL? This can not be undone!", Nothing)>
    Public Sub DeleteMod_AsksFirstThenDeletesTheFolder(name As String, answer As DialogResult, question As String, done As String)
        Start()
        Handle("Hoverme", Lbl(name))
        Dim replies = If(done Is Nothing, {CObj(answer)}, {CObj(answer), DialogResult.OK})
        Assert.Equal({question, done}.Where(Function(m) m IsNot Nothing), Answering(Sub() Handle("btnDeleteMod_Click"), replies))
        Assert.Equal(done Is Nothing, Directory.Exists(Path.Combine(mods, name)))
        Assert.Equal(done Is Nothing, Listed().Contains(name))
    End Sub

    <Fact>
    Public Sub ExportModList_WritesTheListedModsAndTheClosingLines()
        Start()
        Assert.Equal({"Export 5 mods?"}, Answering(Sub() Handle("btnExportModList_Click"), DialogResult.Yes))
        Dim exported As String = Path.Combine(root, "Exported Modlist.txt")
        Assert.Equal(Listed().Concat({"", "5 mods exported from ""srv""", "located here: """ & root & """"}), File.ReadAllLines(exported))
        Assert.Equal(exported, Opened())
    End Sub

    <Fact>
    Public Sub ExportModList_WithNoServerSet_SaysThereIsNoList()
        My.MySettings.Default.configServerPath = ""
        Start()
        Assert.Equal({"There is no list to export."}, Answering(Sub() Handle("btnExportModList_Click"), DialogResult.OK))
        Assert.False(File.Exists(Path.Combine(root, "Exported Modlist.txt")))
    End Sub

    <Fact>
    Public Sub ClearAppSettings_ResetsTheSettingsAndRestarts()
        Assert.Null(Assembly.GetEntryAssembly()) ' so the restart below cannot start the test runner again
        Start()
        Dim ex = Record.Exception(Sub() Answering(Sub() Handle("btnClearAppSettings_Click"), DialogResult.Yes))
        Assert.IsType(Of NotSupportedException)(ex) ' Application.Restart was reached; a test domain is not restarted
        Assert.Equal({"", ""}, {My.MySettings.Default.configServerPath, My.MySettings.Default.configServerName})
    End Sub
End Class
