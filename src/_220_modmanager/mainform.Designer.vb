Namespace _220_modmanager
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mainform
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(mainform))
        Me.panelInstalled = New System.Windows.Forms.Panel()
        Me.placeholderInstalled = New System.Windows.Forms.Label()
        Me.btnBrowseServer = New System.Windows.Forms.Button()
        Me.labelWatermark = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.panelInfo = New System.Windows.Forms.Panel()
        Me.lblModVersion = New System.Windows.Forms.Label()
        Me.lblModStatus = New System.Windows.Forms.Label()
        Me.btnClearAppSettings = New System.Windows.Forms.Button()
        Me.btnExportModList = New System.Windows.Forms.Button()
        Me.listDropbox = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.btnCreateLocalBackup = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnOpenSrcFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnDeleteMod = New System.Windows.Forms.ToolStripMenuItem()
        Me.panelInfo.SuspendLayout()
        Me.listDropbox.SuspendLayout()
        Me.SuspendLayout()
        '
        'panelInstalled
        '
        Me.panelInstalled.Location = New System.Drawing.Point(84, 82)
        Me.panelInstalled.Margin = New System.Windows.Forms.Padding(4)
        Me.panelInstalled.Name = "panelInstalled"
        Me.panelInstalled.Size = New System.Drawing.Size(311, 418)
        Me.panelInstalled.TabIndex = 1
        '
        'placeholderInstalled
        '
        Me.placeholderInstalled.Font = New System.Drawing.Font("Bahnschrift", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.placeholderInstalled.Location = New System.Drawing.Point(80, 34)
        Me.placeholderInstalled.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.placeholderInstalled.Name = "placeholderInstalled"
        Me.placeholderInstalled.Size = New System.Drawing.Size(315, 23)
        Me.placeholderInstalled.TabIndex = 2
        Me.placeholderInstalled.Text = "Server mods - click to toggle!"
        Me.placeholderInstalled.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'btnBrowseServer
        '
        Me.btnBrowseServer.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.btnBrowseServer.FlatAppearance.BorderSize = 0
        Me.btnBrowseServer.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBrowseServer.Font = New System.Drawing.Font("Bahnschrift", 8.0!)
        Me.btnBrowseServer.Image = CType(resources.GetObject("btnBrowseServer.Image"), System.Drawing.Image)
        Me.btnBrowseServer.Location = New System.Drawing.Point(431, 27)
        Me.btnBrowseServer.Name = "btnBrowseServer"
        Me.btnBrowseServer.Size = New System.Drawing.Size(265, 39)
        Me.btnBrowseServer.TabIndex = 4
        Me.btnBrowseServer.Text = "   BROWSE SERVER"
        Me.btnBrowseServer.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnBrowseServer.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnBrowseServer.UseVisualStyleBackColor = False
        '
        'labelWatermark
        '
        Me.labelWatermark.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.labelWatermark.AutoSize = True
        Me.labelWatermark.Cursor = System.Windows.Forms.Cursors.Hand
        Me.labelWatermark.Font = New System.Drawing.Font("Bahnschrift", 6.0!)
        Me.labelWatermark.ForeColor = System.Drawing.Color.DimGray
        Me.labelWatermark.Location = New System.Drawing.Point(7, 534)
        Me.labelWatermark.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.labelWatermark.Name = "labelWatermark"
        Me.labelWatermark.Size = New System.Drawing.Size(106, 10)
        Me.labelWatermark.TabIndex = 5
        Me.labelWatermark.Text = "Icons provided by icons8.com"
        Me.labelWatermark.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.Panel1.Location = New System.Drawing.Point(73, 82)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(3, 418)
        Me.Panel1.TabIndex = 2
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.Panel2.Location = New System.Drawing.Point(403, 82)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(4)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(3, 418)
        Me.Panel2.TabIndex = 3
        '
        'panelInfo
        '
        Me.panelInfo.Controls.Add(Me.lblModVersion)
        Me.panelInfo.Controls.Add(Me.lblModStatus)
        Me.panelInfo.Location = New System.Drawing.Point(431, 82)
        Me.panelInfo.Margin = New System.Windows.Forms.Padding(4)
        Me.panelInfo.Name = "panelInfo"
        Me.panelInfo.Size = New System.Drawing.Size(265, 322)
        Me.panelInfo.TabIndex = 6
        '
        'lblModVersion
        '
        Me.lblModVersion.Font = New System.Drawing.Font("Bahnschrift", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModVersion.Location = New System.Drawing.Point(4, 27)
        Me.lblModVersion.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblModVersion.Name = "lblModVersion"
        Me.lblModVersion.Size = New System.Drawing.Size(257, 23)
        Me.lblModVersion.TabIndex = 8
        Me.lblModVersion.Text = "Version:"
        Me.lblModVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblModStatus
        '
        Me.lblModStatus.Font = New System.Drawing.Font("Bahnschrift", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblModStatus.Location = New System.Drawing.Point(4, 1)
        Me.lblModStatus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lblModStatus.Name = "lblModStatus"
        Me.lblModStatus.Size = New System.Drawing.Size(257, 23)
        Me.lblModStatus.TabIndex = 7
        Me.lblModStatus.Text = "Status:"
        Me.lblModStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btnClearAppSettings
        '
        Me.btnClearAppSettings.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.btnClearAppSettings.FlatAppearance.BorderSize = 0
        Me.btnClearAppSettings.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnClearAppSettings.Font = New System.Drawing.Font("Bahnschrift", 8.0!)
        Me.btnClearAppSettings.Image = CType(resources.GetObject("btnClearAppSettings.Image"), System.Drawing.Image)
        Me.btnClearAppSettings.Location = New System.Drawing.Point(431, 461)
        Me.btnClearAppSettings.Name = "btnClearAppSettings"
        Me.btnClearAppSettings.Size = New System.Drawing.Size(265, 39)
        Me.btnClearAppSettings.TabIndex = 7
        Me.btnClearAppSettings.Text = "   CLEAR APP SETTINGS"
        Me.btnClearAppSettings.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnClearAppSettings.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnClearAppSettings.UseVisualStyleBackColor = False
        '
        'btnExportModList
        '
        Me.btnExportModList.BackColor = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(52, Byte), Integer), CType(CType(57, Byte), Integer))
        Me.btnExportModList.FlatAppearance.BorderSize = 0
        Me.btnExportModList.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnExportModList.Font = New System.Drawing.Font("Bahnschrift", 8.0!)
        Me.btnExportModList.Image = CType(resources.GetObject("btnExportModList.Image"), System.Drawing.Image)
        Me.btnExportModList.Location = New System.Drawing.Point(431, 411)
        Me.btnExportModList.Name = "btnExportModList"
        Me.btnExportModList.Size = New System.Drawing.Size(265, 39)
        Me.btnExportModList.TabIndex = 8
        Me.btnExportModList.Text = "     EXPORT MOD LIST"
        Me.btnExportModList.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btnExportModList.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.btnExportModList.UseVisualStyleBackColor = False
        '
        'listDropbox
        '
        Me.listDropbox.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnCreateLocalBackup, Me.btnOpenSrcFolder, Me.btnDeleteMod})
        Me.listDropbox.Name = "listDropbox"
        Me.listDropbox.Size = New System.Drawing.Size(181, 92)
        '
        'btnCreateLocalBackup
        '
        Me.btnCreateLocalBackup.Name = "btnCreateLocalBackup"
        Me.btnCreateLocalBackup.Size = New System.Drawing.Size(180, 22)
        Me.btnCreateLocalBackup.Text = "Create local backup"
        '
        'btnOpenSrcFolder
        '
        Me.btnOpenSrcFolder.Name = "btnOpenSrcFolder"
        Me.btnOpenSrcFolder.Size = New System.Drawing.Size(180, 22)
        Me.btnOpenSrcFolder.Text = "Open source folder"
        '
        'btnDeleteMod
        '
        Me.btnDeleteMod.ForeColor = System.Drawing.Color.Red
        Me.btnDeleteMod.Name = "btnDeleteMod"
        Me.btnDeleteMod.Size = New System.Drawing.Size(180, 22)
        Me.btnDeleteMod.Text = "Delete mod"
        '
        'mainform
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(9.0!, 19.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(38, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(45, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(769, 551)
        Me.Controls.Add(Me.btnExportModList)
        Me.Controls.Add(Me.btnClearAppSettings)
        Me.Controls.Add(Me.panelInfo)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.labelWatermark)
        Me.Controls.Add(Me.btnBrowseServer)
        Me.Controls.Add(Me.placeholderInstalled)
        Me.Controls.Add(Me.panelInstalled)
        Me.Font = New System.Drawing.Font("Bahnschrift", 12.0!)
        Me.ForeColor = System.Drawing.Color.Silver
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.MaximizeBox = False
        Me.Name = "mainform"
        Me.ShowIcon = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.panelInfo.ResumeLayout(False)
        Me.listDropbox.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents panelInstalled As Panel
    Friend WithEvents placeholderInstalled As Label
    Friend WithEvents btnBrowseServer As Button
    Friend WithEvents labelWatermark As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents panelInfo As Panel
    Friend WithEvents lblModStatus As Label
    Friend WithEvents lblModVersion As Label
    Friend WithEvents btnClearAppSettings As Button
    Friend WithEvents btnExportModList As Button
    Friend WithEvents listDropbox As ContextMenuStrip
    Friend WithEvents btnCreateLocalBackup As ToolStripMenuItem
    Friend WithEvents btnOpenSrcFolder As ToolStripMenuItem
    Friend WithEvents btnDeleteMod As ToolStripMenuItem
End Class
End Namespace
