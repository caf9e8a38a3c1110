' Shows each subfolder of the configured server's user\mods directory as a clickable label and
' lets the user toggle, back up, open, delete and export those folders. The server path lives in
' user settings with a trailing backslash, and every handler appends "user\mods\" and a folder
' name to it directly. CreateList rebuilds the label panel and wires the click, hover and leave
' handlers onto each label. Hoverme records the last hovered folder name in hoveredItem, which the
' backup, open-folder and delete handlers act on and then reset to empty. Settings are persisted
' when the form closes.
Imports System.IO

Namespace _220_modmanager
Public Class mainform
    ''' <summary>
    ''' Holds the folder name of the last hovered label; Leaveme does not clear it, so a right-click
    ''' menu opened over a label still targets that folder after the pointer moves away.
    ''' </summary>
    Private hoveredItem As String = ""

    Public Function setFocus()
        placeholderInstalled.Select()
    End Function

    ''' <summary>
    ''' Clears the panel first, so if the mods folder is missing the panel stays empty; labels are
    ''' stacked 25 pixels apart, e.g. the fourth folder (index 3) is placed at y = 75.
    ''' </summary>
    Public Function CreateList()
        Me.Text = My.Settings.configServerPath
        Me.panelInstalled.Controls.Clear()

        Dim mdInfo As New DirectoryInfo(My.Settings.configServerPath & "user\mods\")
        If Not mdInfo.Exists Then
            Exit Function
        End If
        Dim mdInstalled() As DirectoryInfo = mdInfo.GetDirectories
        For intCount As Integer = 0 To mdInstalled.Length - 1
            Dim installedModName As New Label
            AddHandler installedModName.Click, AddressOf Clickme
            AddHandler installedModName.MouseEnter, AddressOf Hoverme
            AddHandler installedModName.MouseLeave, AddressOf Leaveme
            ' The "divLbl" prefix is how Clickme and the export handler tell mod labels apart from
            ' other controls in the panel.
            installedModName.Name = "divLbl" & intCount.ToString
            installedModName.Location = New Point(0, 0 + (25 * intCount))
            installedModName.Size = New Size(310, 25)
            installedModName.TextAlign = ContentAlignment.MiddleLeft
            installedModName.Font = New Font("Bahnschrift SemiLight", 12, FontStyle.Regular)
            installedModName.Cursor = Cursors.Hand
            installedModName.Visible = True
            installedModName.Text = mdInstalled(intCount).Name
            installedModName.Tag = installedModName.Text
            installedModName.BackColor = Color.Transparent
            installedModName.ForeColor = Color.Silver
            installedModName.ContextMenuStrip = listDropbox
            panelInstalled.Controls.Add(installedModName)
        Next
    End Function

    Private Sub mainform_Load(sender As Object, e As EventArgs) Handles Me.Load
        '!!! ON LOAD
        If My.Settings.configServerPath.Length > 0 Then
            CreateList()
        End If
        setFocus()
    End Sub

    Private Sub btnBrowseServer_Click(sender As Object, e As EventArgs) Handles btnBrowseServer.Click
        ' Browse to the server folder, fetch the path and folder name.
        ' Save the path and folder name to the user settings
        setFocus()
        Using ofd As New OpenFolderDialog()
            If ofd.ShowDialog(Me) = DialogResult.OK Then
                ' Appending "\" makes the FileInfo's Directory the chosen folder itself, e.g.
                ' "D:\Games\Server" gives Directory.Name "Server".
                Dim folderInfo As New FileInfo(ofd.Folder & "\")
                Dim serverName As String = folderInfo.Directory.Name
                Me.Text = ofd.Folder & "\"
                ' Text is the form caption just set, so the stored path always carries the
                ' trailing backslash the rest of the form depends on.
                My.Settings.configServerPath = Text
                My.Settings.configServerName = serverName

                ' Call CreateList after browsing is complete so it uses the new configServerPath
                CreateList()
            End If
        End Using
    End Sub

    Private Sub Clickme(ByVal sender As Object, ByVal e As EventArgs)
        ' CLICK SUB
        ' A mod label has been clicked.
        ' defColor = the text that is assigned to the label's Tag when created
        ' Toggle the clicked mod by renaming its folder with or without the DISABLED- prefix
        If DirectCast(e, MouseEventArgs).Button = MouseButtons.Right Then Exit Sub ' a right click opens the context menu only
        Dim lbl As Label = DirectCast(sender, Label)
        Dim defColor As String = CStr(lbl.Tag)
        lbl.ForeColor = Color.FromArgb(202, 109, 42)
        If (Directory.Exists(String.Format("{0}user\mods\{1}", My.Settings.configServerPath, lbl.Text))) Then
            Dim modPath As String = String.Format("{0}user\mods\{1}", My.Settings.configServerPath, lbl.Text)
            Dim dirInfo As New IO.DirectoryInfo(modPath)
            ' The prefix test ignores case, and Remove(0, 9) strips exactly the nine characters of
            ' "DISABLED-", e.g. "DISABLED-Foo" is renamed back to "Foo".
            If dirInfo.Name.ToUpper.StartsWith("DISABLED-") Then
                Dim modName As String = lbl.Text.Remove(0, 9)
                Directory.Move(String.Format("{0}user\mods\{1}", My.Settings.configServerPath, lbl.Text), String.Format("{0}user\mods\{1}", My.Settings.configServerPath, modName))
            Else
                ' An enabled folder "Foo" is renamed to "DISABLED-Foo", which the server side then
                ' no longer sees under its original name.
                Directory.Move(String.Format("{0}user\mods\{1}", My.Settings.configServerPath, lbl.Text), String.Format("{0}user\mods\DISABLED-{1}", My.Settings.configServerPath, lbl.Text))
            End If

            ' Re-Create the list to show the pseudo-disable
            Me.panelInstalled.Controls.Clear()
            ' Rebuilding makes the label texts match the renamed folders so later clicks use the
            ' new names.
            CreateList()
        Else
            MsgBox("That mod folder does not exist")
        End If
        ' Un-highlight all the items in the mod list
        For Each ctrl As Control In Me.panelInstalled.Controls
            If TypeOf (ctrl) Is Label Then
                If ctrl.Name.StartsWith("divLbl") Then
                    ctrl.ForeColor = Color.Silver
                End If
            End If
        Next
    End Sub
    Private Sub Hoverme(ByVal sender As Object, ByVal e As EventArgs)
        Dim lbl As Label = DirectCast(sender, Label)
        lbl.ForeColor = Color.FromArgb(202, 109, 42)
        ' Stored so the context-menu handlers know which folder to act on.
        hoveredItem = lbl.Text
        If (Directory.Exists(String.Format("{0}user\mods\{1}", My.Settings.configServerPath, lbl.Text))) Then
            Dim modPath As String = String.Format("{0}user\mods\{1}", My.Settings.configServerPath, lbl.Text)
            Dim dirInfo As New IO.DirectoryInfo(modPath)
            If dirInfo.Name.ToUpper.StartsWith("DISABLED-") Then
                Me.lblModStatus.Text = "Status: DISABLED"
            Else
                Me.lblModStatus.Text = "Status: ENABLED"
            End If
            ' Takes the last five characters of the folder name as the version, e.g. "MyMod-1.2.3"
            ' shows "1.2.3"; Math.Max keeps shorter names such as "abc" whole instead of failing.
            Me.lblModVersion.Text = String.Format("Version: {0}", dirInfo.Name.Substring(Math.Max(0, dirInfo.Name.Length - 5)))
        End If
    End Sub
    ''' <summary>
    ''' Restores the label colour and status texts, but leaves hoveredItem set for the context menu.
    ''' </summary>
    Private Sub Leaveme(ByVal sender As Object, ByVal e As EventArgs)
        ' Set mouseleave label state
        Dim lbl As Label = DirectCast(sender, Label)
        lbl.ForeColor = Color.Silver
        ' Reset the mod status labels
        Me.lblModStatus.Text = "Status: Nothing selected"
        Me.lblModVersion.Text = "Version: Nothing selected"
    End Sub

    Private Sub btnClearAppSettings_Click(sender As Object, e As EventArgs) Handles btnClearAppSettings.Click
        ' handles clearing the app user settings in case needed
        Dim result As DialogResult = MsgBox("This will only clear the internal settings - not your mods. Do you wish to proceed? The app will restart.", MsgBoxStyle.YesNo)
        If result = MsgBoxResult.Yes Then
            ' Reset restores the default settings, and the restart reloads the form with an empty
            ' server path.
            My.Settings.Reset()
            Application.Restart()
        End If
    End Sub

    Private Sub labelWatermark_Click(sender As Object, e As EventArgs) Handles labelWatermark.Click
        Process.Start("https://icons8.com")
    End Sub

    Private Sub labelWatermark_MouseEnter(sender As Object, e As EventArgs) Handles labelWatermark.MouseEnter
        labelWatermark.ForeColor = Color.DodgerBlue
    End Sub

    Private Sub labelWatermark_MouseLeave(sender As Object, e As EventArgs) Handles labelWatermark.MouseLeave
        labelWatermark.ForeColor = Color.DimGray
    End Sub

    Private Sub btnExportModList_Click(sender As Object, e As EventArgs) Handles btnExportModList.Click
        ' Loop through the items in the panel rather than the mod folder
        ' in case the list includes a disabled mod.
        If panelInstalled.Controls.Count > 0 Then
        Dim serverName As String = ""
        Dim folderInfo As New FileInfo(My.Settings.configServerPath)
        Dim serverFolder As String = folderInfo.Directory.Name
        ' Removes the server folder name plus two characters (the trailing and separating
        ' backslashes), e.g. "D:\Games\Server\" (16 chars) minus "Server" (6) minus 2 leaves
        ' "D:\Games".
        Dim serverParentPath As String = My.Settings.configServerPath.Substring(0, My.Settings.configServerPath.Length - serverFolder.Length - 2)
            Dim numOfMods As Integer
            numOfMods = panelInstalled.Controls.Count
            ' The export file is written into the process's current working directory.
            Dim exportFile As String = String.Format("{0}\Exported Modlist.txt", Environment.CurrentDirectory)
            Dim boxResult As DialogResult = MsgBox(String.Format("Export {0} mods?", numOfMods), MsgBoxStyle.YesNo)
            If boxResult = DialogResult.Yes Then
                ' Deleting first means the append-mode writer below starts from an empty file;
                ' File.Delete does nothing if the file is absent.
                File.Delete(exportFile)
                Dim fileWriter = My.Computer.FileSystem.OpenTextFileWriter(exportFile, True)
                For Each ctrl As Control In Me.panelInstalled.Controls
                    If TypeOf (ctrl) Is Label Then
                        If ctrl.Name.StartsWith("divLbl") Then
                            fileWriter.WriteLine(ctrl.Text)
                        End If
                    End If
                Next
                ' Appends a footer after a blank line giving the count, the server folder name and
                ' its parent path.
                fileWriter.WriteLine(String.Format("{0}{1} mods exported from ""{2}""{3}located here: ""{4}""", vbCrLf, numOfMods, My.Settings.configServerName, vbCrLf, serverParentPath))
                fileWriter.Close()
                Process.Start("explorer.exe", Path.GetFullPath(exportFile))
            Else
            End If
        Else
            MsgBox("There is no list to export.", vbCritical)
        End If
    End Sub

    Private Sub mainform_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Persists the path and name chosen in the browse handler for the next launch.
        My.Settings.Save()
    End Sub

    Private Sub btnCreateLocalBackup_Click(sender As Object, e As EventArgs) Handles btnCreateLocalBackup.Click
        Dim result As DialogResult = MsgBox(String.Format("Create local backup of {0}?", hoveredItem), MsgBoxStyle.YesNo)
        If result = MsgBoxResult.Yes Then
            Dim currentLoc As String = String.Format("{0}user\mods\{1}", My.Settings.configServerPath, hoveredItem)
            Dim backupLoc As String = String.Format("{0}user\mods\BACKUP-{1}", My.Settings.configServerPath, hoveredItem)
            ' With overwrite set to True an existing BACKUP- folder is merged into, replacing
            ' files of the same name.
            My.Computer.FileSystem.CopyDirectory(currentLoc, backupLoc, True)
            MsgBox(String.Format("Made a backup of {0}!", hoveredItem))
            CreateList()
            Process.Start("explorer.exe", Path.GetFullPath(backupLoc))
        End If
        ' Cleared whether or not the backup was confirmed, so a later action needs a fresh hover.
        hoveredItem = ""
    End Sub

    Private Sub btnOpenSrcFolder_Click(sender As Object, e As EventArgs) Handles btnOpenSrcFolder.Click
        Process.Start("explorer.exe", Path.GetFullPath(String.Format("{0}user\mods\{1}\", My.Settings.configServerPath, hoveredItem)))
        hoveredItem = ""
    End Sub

    Private Sub btnDeleteMod_Click(sender As Object, e As EventArgs) Handles btnDeleteMod.Click
        ' Simple mod deletion
        If hoveredItem.ToUpper.StartsWith("BACKUP-") Then
            Dim result As DialogResult = MsgBox(String.Format("Delete backup {0}? This can not be undone!", hoveredItem), MsgBoxStyle.YesNo)
            If result = DialogResult.Yes Then
                Dim modLoc As String = String.Format("{0}user\mods\{1}", My.Settings.configServerPath, hoveredItem)
                Dim selectedMod As New DirectoryInfo(modLoc)
                selectedMod.Delete(True)
                MsgBox(String.Format("Deleted backup {0}!", hoveredItem))
            End If
        Else
            Dim result As DialogResult = MsgBox(String.Format("Delete mod {0}? This can not be undone!", hoveredItem), MsgBoxStyle.YesNo)
            If result = DialogResult.Yes Then
                Dim modLoc As String = String.Format("{0}user\mods\{1}", My.Settings.configServerPath, hoveredItem)
                Dim selectedMod As New DirectoryInfo(modLoc)
                selectedMod.Delete(True)
                MsgBox(String.Format("Deleted mod {0}!", hoveredItem))
            End If
        End If

        ' Rebuilds the list after any answer so the panel matches the folder contents.
        CreateList()
        hoveredItem = ""
    End Sub
End Class
End Namespace
