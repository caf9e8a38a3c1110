' Main window that finds mods in the configured mod folder, lets the user activate them and set
' their load order, and packs the active mods into one BIG archive before launching the game. On
' load it clears the detail labels and runs the startup checks. CheckValidity then enables the
' controls and calls ReloadMods, which fills ModCol and passes to CheckModOrder. CheckModOrder
' turns each mod's Order into a gap-free 1-based sequence in ModOrderBuffer, which RebuildModList
' copies into lstMods. CreateModBIG walks that buffer in order, copying activated mods into a temp
' folder that is then packed.
Imports System.IO
Imports System.Environment
Imports System.ComponentModel

Namespace ModManager
Public Class frmMain

    Public Sub New()
        MyBase.New()

        'Wird vom Windows Form Designer benötigt.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Used as the window title and written into the version file that goes into the generated
    ''' archive.
    ''' </summary>
    Public ReadOnly Property ProgramName() As String
        Get
            Return ProgName & " " & ProgVersion
        End Get
    End Property

    Friend Const ProgName As String = "B4ME ModManager"
    Friend Const ProgVersion As String = "v1.1"
    Friend B4ME As New clsB4ME(True)

    ''' <summary>
    ''' All loaded mods, keyed by IDName, so two mod folders with the same IDName cannot both be
    ''' added.
    ''' </summary>
    Private ModCol As New Collection
    ''' <summary>
    ''' Stays False until CheckValidity has loaded the mods, so ItemCheck events raised while the
    ''' list is filled do not install or uninstall anything.
    ''' </summary>
    Private Initialized As Boolean = False

    ''' <summary>
    ''' File name of the generated archive in the game folder; butStart passes the same name with
    ''' "-mod" and butStartNoMods deletes it.
    ''' </summary>
    Private ModBigName As String = "1ModManager.big"

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = ProgramName

        lblModName.Text = ""
        lblModAuthor.Text = ""
        lblModDesc.Text = ""
        lblModVersion.Text = ""
        lblReqs.Text = ""

        ' The result is not used; the checks only warn the user and never stop loading.
        CheckStartupConditions()

        CheckValidity()
    End Sub

    Friend Function CheckStartupConditions() As Boolean
        ' The warning appears only while the folder exists and the registry flag is not set;
        ' answering No sets the flag, so later starts skip it.
        If Directory.Exists(Path.Combine(B4ME.Path, "data\ini")) And Not modRegistry.RegKeyBool("HKEY_CURRENT_USER\\Software\\KaiSample\\B4ME_ModManager", "IgnoreINIFolder") Then
            If MsgBox("ModManager has detected that there is a 'data\ini' subfolder in your B4ME directory. This may cause problems with some mods. If some ModManager-Mods don't work correctly deleting or renaming the 'ini' folder might help." & vbNewLine & "Do you want this warning to be shown again next time?", MsgBoxStyle.YesNo + MsgBoxStyle.Exclamation, "Warning") = MsgBoxResult.No Then modRegistry.RegKeyBool("HKEY_CURRENT_USER\\Software\\KaiSample\\B4ME_ModManager", "IgnoreINIFolder") = True
        End If

        ' Its result is ignored here, so a missing ini.big only produces a message at startup.
        CheckInstallConditions()

        Return True
    End Function

    Friend Function CheckInstallConditions() As Boolean
        If Not File.Exists(Path.Combine(B4ME.Path, "ini.big")) Then
            MsgBox("File INI.big not found in your B4ME directory. The ModManager won't be able to install mods without it. Please restore it!", MsgBoxStyle.Critical, "Warning")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fails early if ini.big is missing, leaving the existing archive untouched. Otherwise each
    ''' activated mod copies its files into a fresh temp folder in ModOrderBuffer order. The folder
    ''' is stamped with a version file, packed into ModBigName in the game folder, and deleted. The
    ''' first failed copy closes the wait window and returns False before anything is packed.
    ''' </summary>
    Friend Function CreateModBIG() As Boolean
        If CheckInstallConditions() Then
            Dim frmW As New frmWait(Me)
            frmW.Show()

            lstMods.BeginUpdate()
            Dim tempFolder As String = GetTempFolder(Environ("temp") & "\ModManager")
            Directory.CreateDirectory(tempFolder)

            ' Normalises the order numbers first so the loop below sees a contiguous 1..n buffer;
            ' index 0 is never filled.
            CheckModOrder()

            Dim i As Int32
            For i = 1 To UBound(ModOrderBuffer)
                If ModOrderBuffer(i).Activated Then
                    frmW.SetDynamic("Installing mod: " & ModOrderBuffer(i).IDName)
                    If ModOrderBuffer(i).CopyModFilesTo(tempFolder) = False Then
                        lstMods.EndUpdate()
                        frmW.Close()
                        MsgBox("Mod-Installation aborted due to one or more error(s) during installation process!", MsgBoxStyle.Critical, "Aborted")
                        Return False
                    End If
                End If
            Next i

            ' Written into the temp folder before packing, so the generated archive carries the
            ' program name and version.
            Dim versionFile As String = tempFolder & "\modmanager_version.txt"
            Text2File(ProgramName & " made by Kai Sample (kai.sample@mail.example)", versionFile, False)

            frmW.SetDynamic("Generating BIG file...")
            B4ME.BIG.PackBIG(tempFolder, True, Path.Combine(B4ME.Path, ModBigName))
            KillFolderSecure(tempFolder)

            lstMods.EndUpdate()
            frmW.Close()
            Return True
        End If
    End Function

    ''' <summary>
    ''' Any runtime error between here and the label, including one raised inside ReloadMods such as
    ''' a duplicate key in ModCol, jumps to DisableGUI. That leaves the buttons disabled and the
    ''' list empty. Initialized is reset first so no ItemCheck is handled during the reload.
    ''' </summary>
    Private Function CheckValidity() As Boolean
        On Error GoTo DisableGUI

        Initialized = False
        If B4ME.isPathValid Then
            EnableButtons(True)
            ReloadMods()
            Initialized = True
            Return True
        End If

DisableGUI:
        EnableButtons(False)
        lstMods.Items.Clear()

        Return False
    End Function

    Private Sub EnableButtons(ByVal areEnabled As Boolean)
        butStart.Enabled = areEnabled
        butStartNoMods.Enabled = areEnabled
        mnuStart.Enabled = areEnabled
        mnuStartNoMods.Enabled = areEnabled
        mnuInstall.Enabled = areEnabled
    End Sub

    Friend Function ActiveMods() As clsB4meMod()
        Dim m As clsB4meMod, ActiveList() As clsB4meMod
        Dim Index As Int32 = -1
        ' An array with upper bound -1 has no elements, so a caller gets an empty array, not
        ' Nothing, when no mod is active.
        ReDim ActiveList(-1)

        For Each m In ModCol
            If m.Activated Then
                Index += 1
                ReDim Preserve ActiveList(Index)
                ActiveList(Index) = m
            End If
        Next

        Return ActiveList
    End Function

    Private Sub ReloadMods()
        Dim I As Int32, Dir As String, theMod As clsB4meMod
        ' Collection is 1-based and shifts down after each removal, so removing item 1 Count times
        ' empties it.
        For I = 1 To ModCol.Count
            ModCol.Remove(1)
        Next

        If Me.B4ME.ModPath = "" Then Exit Sub
        For Each Dir In Directory.GetDirectories(B4ME.ModPath)
            theMod = New clsB4meMod(Me, Dir)
            If theMod.Loaded Then
                ModCol.Add(theMod, theMod.IDName)
            End If
        Next
        CheckModOrder()
    End Sub

    ''' <summary>
    ''' 1-based list of mods in load order; slot 0 stays Nothing and loops start at 1. When it is
    ''' empty UBound is -1 and those loops do not run.
    ''' </summary>
    Private ModOrderBuffer() As clsB4meMod = New clsB4meMod() {}
    ''' <summary>
    ''' Mods with a positive Order that no earlier mod has claimed keep their relative position;
    ''' mods with Order 0 or less, or a duplicate Order, are appended afterwards in collection
    ''' order. Example: A=3, B=3, C=0, D=7 gives A at 3 and D at 7, with B and C in AppendList.
    ''' Renumbering gives A=1, D=2, B=3, C=4.
    ''' </summary>
    Private Sub CheckModOrder()
        Dim OrderCheckArray() As clsB4meMod = New clsB4meMod() {}
        Dim AppendList As New Collection
        Dim Appended As Boolean

        Dim m As clsB4meMod
        For Each m In ModCol
            Appended = False

            If m.Order > 0 Then
                If m.Order > UBound(OrderCheckArray) Then
                    ' Growing to exactly m.Order leaves any skipped slots as Nothing; the
                    ' compaction loop below skips them.
                    ReDim Preserve OrderCheckArray(m.Order)
                    OrderCheckArray(m.Order) = m
                    Appended = True
                ElseIf OrderCheckArray(m.Order) Is Nothing Then
                    OrderCheckArray(m.Order) = m
                    Appended = True
                End If
            End If
            If Not Appended Then AppendList.Add(m)
        Next

        ReDim ModOrderBuffer(-1)
        Dim I As Int32, lngI As Int32
        For I = 1 To UBound(OrderCheckArray)
            If Not OrderCheckArray(I) Is Nothing Then
                lngI += 1
                OrderCheckArray(I).Order = lngI
                ReDim Preserve ModOrderBuffer(lngI)
                ModOrderBuffer(lngI) = OrderCheckArray(I)
            End If
        Next

        Dim tmpMod As clsB4meMod

        For Each tmpMod In AppendList
            lngI += 1
            tmpMod.Order = lngI
            ReDim Preserve ModOrderBuffer(lngI)
            ModOrderBuffer(lngI) = tmpMod
        Next

        RebuildModList(False)
    End Sub

    ''' <summary>
    ''' Places each mod at the slot given by its Order without renumbering. It relies on the orders
    ''' already being the unique 1..n sequence that CheckModOrder and the swap routines keep.
    ''' </summary>
    Private Sub RebuildModOrderBuffer()
        ReDim ModOrderBuffer(-1)
        Dim tmpMod As clsB4meMod
        For Each tmpMod In ModCol
            If tmpMod.Order > 0 Then
                If tmpMod.Order > UBound(ModOrderBuffer) Then
                    ReDim Preserve ModOrderBuffer(tmpMod.Order)
                    ModOrderBuffer(tmpMod.Order) = tmpMod
                ElseIf ModOrderBuffer(tmpMod.Order) Is Nothing Then
                    ModOrderBuffer(tmpMod.Order) = tmpMod
                End If
            End If
        Next
    End Sub

    Dim isRebuilding As Boolean = False
    Private Sub RebuildModList(Optional ByVal RebuildBuffer As Boolean = True)
        If RebuildBuffer Then RebuildModOrderBuffer()
        lstMods.BeginUpdate()
        lstMods.Items.Clear()

        ' Raised while items are re-added with their check state; the ItemCheck handler exits on
        ' this flag.
        isRebuilding = True
        Dim I As Int32
        For I = 1 To UBound(ModOrderBuffer)
            ' ListID records the list index for each mod, which equals its order minus one.
            ModOrderBuffer(I).ListID = lstMods.Items.Add(ModOrderBuffer(I), ModOrderBuffer(I).Activated)
        Next
        isRebuilding = False


        lstMods.EndUpdate()
    End Sub

    ''' <summary>
    ''' Swaps Order with the mod directly above it; the first mod (Order 1) cannot move up. The full
    ''' rebuild then re-derives the buffer and list from the new Order values.
    ''' </summary>
    Friend Sub MoveModOrderUp(ByRef theMod As clsB4meMod)
        If theMod.Order < 2 Then Exit Sub
        Dim targetOrder As Int32 = theMod.Order - 1
        Dim m As clsB4meMod
        For Each m In ModCol
            If m.Order = targetOrder Then
                m.Order = theMod.Order
                Exit For
            End If
        Next

        theMod.Order = targetOrder

        RebuildModList()
    End Sub

    Friend Sub MoveModOrderDown(ByRef theMod As clsB4meMod)
        ' The last entry in the buffer is the bottom of the load order, so that mod cannot move
        ' down.
        If ModOrderBuffer(UBound(ModOrderBuffer)).IDName = theMod.IDName Then Exit Sub
        Dim targetOrder As Int32 = theMod.Order + 1

        Dim m As clsB4meMod
        For Each m In ModCol
            If m.Order = targetOrder Then
                m.Order = theMod.Order
                Exit For
            End If
        Next

        theMod.Order = targetOrder

        RebuildModList()
    End Sub

    Private Sub lstMods_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstMods.SelectedIndexChanged
        Dim theMod As clsB4meMod = lstMods.SelectedItem
        If theMod Is Nothing Then Exit Sub
        lblModName.Text = theMod.Name
        lblModAuthor.Text = theMod.Author
        lblModDesc.Text = theMod.Description
        lblModVersion.Text = theMod.Version
        lblReqs.Text = theMod.GetRequirementList
    End Sub

    ''' <summary>
    ''' Setting e.NewValue overrides the user's click, so a blocked change leaves the box as it was.
    ''' Activation needs all required mods active; deactivation is refused while another mod still
    ''' requires this one.
    ''' </summary>
    Private Sub lstMods_ItemCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckEventArgs) Handles lstMods.ItemCheck
        If Not Initialized Then Exit Sub
        If isRebuilding Then Exit Sub
        Dim theMod As clsB4meMod = lstMods.Items(e.Index)
        If e.NewValue = CheckState.Checked Then 'Activate mod
            If theMod.CheckRequirements Then
                theMod.Install()
            Else
                e.NewValue = CheckState.Unchecked
                MsgBox("One or more required mods aren't activated!", MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "Can't activate mod")
            End If
        Else
            If theMod.CheckIfRequired = False Then
                theMod.Uninstall()
            Else
                e.NewValue = CheckState.Checked
                MsgBox("One or more mods require this mod to be activated! Please deactivate these mods first!", MsgBoxStyle.OKOnly + MsgBoxStyle.Exclamation, "Can't deactivate mod")
            End If
        End If
    End Sub

    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
    End Sub

    Private Sub butStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStart.Click
        ' Nothing is launched if the archive could not be built. The window is restored once
        ' Launch returns.
        If CreateModBIG() Then
            Me.WindowState = FormWindowState.Minimized
            B4ME.Launch(True, False, "-mod " & ModBigName)
            Me.WindowState = FormWindowState.Normal
        End If
    End Sub

    Private Sub butStartNoMods_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStartNoMods.Click
        ' Removes the archive left by an earlier modded start, then launches without the "-mod"
        ' argument.
        If File.Exists(Path.Combine(B4ME.Path, ModBigName)) Then File.Delete(Path.Combine(B4ME.Path, ModBigName))
        B4ME.Launch(True, False, "")
    End Sub

    Private Sub butOrderUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butOrderUp.Click
        If lstMods.SelectedItem Is Nothing Then Exit Sub
        MoveModOrderUp(lstMods.SelectedItem)
    End Sub

    Private Sub butOrderDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butOrderDown.Click
        If lstMods.SelectedItem Is Nothing Then Exit Sub
        MoveModOrderDown(lstMods.SelectedItem)
    End Sub

    Private Sub mnuSetModPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuSetModPath.Click
        ' Reloads only when a new path was actually chosen.
        If B4ME.SelectModPath Then CheckValidity()
    End Sub

    Private Sub mnuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuInstall_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuInstall.Click
        If CreateModBIG() Then MsgBox("Mod installation done!", MsgBoxStyle.Information, "Done")
    End Sub

    Private Sub mnuStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStart.Click
        butStart_Click(sender, e)
    End Sub

    Private Sub mnuStartNoMods_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuStartNoMods.Click
        butStartNoMods_Click(sender, e)
    End Sub

    Private Sub mnuRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuRefresh.Click
        ' Re-reads the mod folder from scratch; activation and order come from the mod objects
        ' created again by ReloadMods.
        CheckValidity()
    End Sub
End Class
End Namespace
