Namespace ModManager
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Die Form überschreibt den Löschvorgang der Basisklasse, um Komponenten zu bereinigen.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lstMods As System.Windows.Forms.CheckedListBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents lblModName As System.Windows.Forms.Label
    Friend WithEvents lblModDesc As System.Windows.Forms.Label
    Friend WithEvents dlgFB1 As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents butStart As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents lblModAuthor As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents lblReqs As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Splitter1 As System.Windows.Forms.Splitter
    Friend WithEvents butOrderUp As System.Windows.Forms.Button
    Friend WithEvents butOrderDown As System.Windows.Forms.Button
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSetModPath As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents butStartNoMods As System.Windows.Forms.Button
    Friend WithEvents mnuInstall As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStart As System.Windows.Forms.MenuItem
    Friend WithEvents mnuStartNoMods As System.Windows.Forms.MenuItem
    Friend WithEvents mnuRefresh As System.Windows.Forms.MenuItem
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents lblModVersion As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.Label1 = New System.Windows.Forms.Label
        Me.lstMods = New System.Windows.Forms.CheckedListBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.lblModVersion = New System.Windows.Forms.Label
        Me.Label8 = New System.Windows.Forms.Label
        Me.lblReqs = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.lblModAuthor = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.lblModDesc = New System.Windows.Forms.Label
        Me.lblModName = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.dlgFB1 = New System.Windows.Forms.FolderBrowserDialog
        Me.Label5 = New System.Windows.Forms.Label
        Me.butStart = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.butStartNoMods = New System.Windows.Forms.Button
        Me.butOrderDown = New System.Windows.Forms.Button
        Me.butOrderUp = New System.Windows.Forms.Button
        Me.Splitter1 = New System.Windows.Forms.Splitter
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuInstall = New System.Windows.Forms.MenuItem
        Me.mnuStart = New System.Windows.Forms.MenuItem
        Me.mnuStartNoMods = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuRefresh = New System.Windows.Forms.MenuItem
        Me.mnuSetModPath = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.GroupBox1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(40, 16)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Name:"
        '
        'lstMods
        '
        Me.lstMods.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lstMods.Location = New System.Drawing.Point(0, 16)
        Me.lstMods.Name = "lstMods"
        Me.lstMods.Size = New System.Drawing.Size(184, 229)
        Me.lstMods.TabIndex = 2
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(152, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Mods (sorted by load order):"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.lblModVersion)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.lblReqs)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.lblModAuthor)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Controls.Add(Me.lblModDesc)
        Me.GroupBox1.Controls.Add(Me.lblModName)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(352, 280)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Mod Information"
        '
        'lblModVersion
        '
        Me.lblModVersion.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblModVersion.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModVersion.Location = New System.Drawing.Point(56, 240)
        Me.lblModVersion.Name = "lblModVersion"
        Me.lblModVersion.Size = New System.Drawing.Size(256, 16)
        Me.lblModVersion.TabIndex = 10
        Me.lblModVersion.Text = "1.0"
        '
        'Label8
        '
        Me.Label8.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label8.Location = New System.Drawing.Point(8, 240)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(48, 16)
        Me.Label8.TabIndex = 9
        Me.Label8.Text = "Version:"
        '
        'lblReqs
        '
        Me.lblReqs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblReqs.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblReqs.Location = New System.Drawing.Point(88, 256)
        Me.lblReqs.Name = "lblReqs"
        Me.lblReqs.Size = New System.Drawing.Size(256, 16)
        Me.lblReqs.TabIndex = 8
        Me.lblReqs.Text = "Required mod name"
        '
        'Label6
        '
        Me.Label6.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label6.Location = New System.Drawing.Point(8, 256)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(88, 16)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "Required Mods:"
        '
        'lblModAuthor
        '
        Me.lblModAuthor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblModAuthor.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModAuthor.Location = New System.Drawing.Point(48, 48)
        Me.lblModAuthor.Name = "lblModAuthor"
        Me.lblModAuthor.Size = New System.Drawing.Size(296, 16)
        Me.lblModAuthor.TabIndex = 6
        Me.lblModAuthor.Text = "Someone"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(8, 48)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(48, 16)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "Author:"
        '
        'lblModDesc
        '
        Me.lblModDesc.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.lblModDesc.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModDesc.Location = New System.Drawing.Point(8, 88)
        Me.lblModDesc.Name = "lblModDesc"
        Me.lblModDesc.Size = New System.Drawing.Size(336, 152)
        Me.lblModDesc.TabIndex = 4
        Me.lblModDesc.Text = "This is a stupid Test Description which shouldn't be visible."
        '
        'lblModName
        '
        Me.lblModName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblModName.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModName.Location = New System.Drawing.Point(48, 24)
        Me.lblModName.Name = "lblModName"
        Me.lblModName.Size = New System.Drawing.Size(296, 16)
        Me.lblModName.TabIndex = 3
        Me.lblModName.Text = "Test Mod Name"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 72)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(72, 16)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Description:"
        '
        'dlgFB1
        '
        Me.dlgFB1.RootFolder = System.Environment.SpecialFolder.MyComputer
        Me.dlgFB1.ShowNewFolderButton = False
        '
        'Label5
        '
        Me.Label5.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.Location = New System.Drawing.Point(152, 281)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(200, 16)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "made by Kai Sample (kai.sample@mail.example)"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'butStart
        '
        Me.butStart.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butStart.Location = New System.Drawing.Point(0, 264)
        Me.butStart.Name = "butStart"
        Me.butStart.Size = New System.Drawing.Size(184, 24)
        Me.butStart.TabIndex = 9
        Me.butStart.Text = "Start Game with Mods"
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.butStartNoMods)
        Me.Panel1.Controls.Add(Me.butStart)
        Me.Panel1.Controls.Add(Me.butOrderDown)
        Me.Panel1.Controls.Add(Me.butOrderUp)
        Me.Panel1.Controls.Add(Me.lstMods)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel1.Location = New System.Drawing.Point(8, 8)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(208, 297)
        Me.Panel1.TabIndex = 13
        '
        'butStartNoMods
        '
        Me.butStartNoMods.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butStartNoMods.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.butStartNoMods.Location = New System.Drawing.Point(0, 248)
        Me.butStartNoMods.Name = "butStartNoMods"
        Me.butStartNoMods.Size = New System.Drawing.Size(184, 16)
        Me.butStartNoMods.TabIndex = 12
        Me.butStartNoMods.Text = "Start Game without Mods"
        '
        'butOrderDown
        '
        Me.butOrderDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butOrderDown.Location = New System.Drawing.Point(184, 48)
        Me.butOrderDown.Name = "butOrderDown"
        Me.butOrderDown.Size = New System.Drawing.Size(24, 32)
        Me.butOrderDown.TabIndex = 11
        Me.butOrderDown.Text = "\/"
        '
        'butOrderUp
        '
        Me.butOrderUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butOrderUp.Location = New System.Drawing.Point(184, 16)
        Me.butOrderUp.Name = "butOrderUp"
        Me.butOrderUp.Size = New System.Drawing.Size(24, 32)
        Me.butOrderUp.TabIndex = 10
        Me.butOrderUp.Text = "/\"
        '
        'Splitter1
        '
        Me.Splitter1.Location = New System.Drawing.Point(216, 8)
        Me.Splitter1.Name = "Splitter1"
        Me.Splitter1.Size = New System.Drawing.Size(8, 297)
        Me.Splitter1.TabIndex = 14
        Me.Splitter1.TabStop = False
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuInstall, Me.mnuStart, Me.mnuStartNoMods, Me.MenuItem2, Me.mnuRefresh, Me.mnuSetModPath, Me.MenuItem3, Me.mnuExit})
        Me.MenuItem1.Text = "File"
        '
        'mnuInstall
        '
        Me.mnuInstall.Index = 0
        Me.mnuInstall.Text = "Install Mods"
        '
        'mnuStart
        '
        Me.mnuStart.Index = 1
        Me.mnuStart.Text = "Start Game with Mods"
        '
        'mnuStartNoMods
        '
        Me.mnuStartNoMods.Index = 2
        Me.mnuStartNoMods.Text = "Start Game without Mods"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 3
        Me.MenuItem2.Text = "-"
        '
        'mnuRefresh
        '
        Me.mnuRefresh.Index = 4
        Me.mnuRefresh.Text = "Refresh Mod List"
        '
        'mnuSetModPath
        '
        Me.mnuSetModPath.Index = 5
        Me.mnuSetModPath.Text = "Set Mod Path"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 6
        Me.MenuItem3.Text = "-"
        '
        'mnuExit
        '
        Me.mnuExit.Index = 7
        Me.mnuExit.Text = "Exit"
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.GroupBox1)
        Me.Panel2.Controls.Add(Me.Label5)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(224, 8)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(352, 297)
        Me.Panel2.TabIndex = 12
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(584, 305)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Splitter1)
        Me.Controls.Add(Me.Panel1)
        Me.DockPadding.Left = 8
        Me.DockPadding.Right = 8
        Me.DockPadding.Top = 8
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Menu = Me.MainMenu1
        Me.MinimumSize = New System.Drawing.Size(400, 264)
        Me.Name = "frmMain"
        Me.Text = ProgName
        Me.GroupBox1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
