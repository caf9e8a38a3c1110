namespace ModManager
{
	partial class WorkshopUploader
	{
		private System.ComponentModel.IContainer components = null;

		protected override void Dispose(bool disposing)
		{
			if (disposing && (components != null))
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.openFileDialog1 = new System.Windows.Forms.OpenFileDialog();
			this.kryptonLabel1 = new ComponentFactory.Krypton.Toolkit.KryptonLabel();
			this.folderBrowserDialog1 = new System.Windows.Forms.FolderBrowserDialog();
			this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
			this.tableLayoutPanel1 = new System.Windows.Forms.TableLayoutPanel();
			this.selectFolderButton = new System.Windows.Forms.Button();
			this.clearFolderButton = new System.Windows.Forms.Button();
			this.textBox1 = new System.Windows.Forms.TextBox();
			this.treeView1 = new System.Windows.Forms.TreeView();
			this.rightSidePanel = new System.Windows.Forms.Panel();
			this.itemEditor1 = new ModManager.ItemEditor();
			this.luaEditor1 = new ModManager.LuaEditor();
			this.createOrEditNewMod1 = new ModManager.CreateOrEditNewMod();
			this.kryptonSplitContainer1 = new ComponentFactory.Krypton.Toolkit.KryptonSplitContainer();
			this.tableLayoutPanel1.SuspendLayout();
			this.rightSidePanel.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel1)).BeginInit();
			this.kryptonSplitContainer1.Panel1.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel2)).BeginInit();
			this.kryptonSplitContainer1.Panel2.SuspendLayout();
			this.kryptonSplitContainer1.SuspendLayout();
			this.SuspendLayout();
			// 
			// openFileDialog1
			// 
			this.openFileDialog1.FileName = "openFileDialog1";
			// 
			// kryptonLabel1
			// 
			this.kryptonLabel1.Anchor = System.Windows.Forms.AnchorStyles.Left;
			this.kryptonLabel1.Location = new System.Drawing.Point(4, 14);
			this.kryptonLabel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.kryptonLabel1.Name = "kryptonLabel1";
			this.kryptonLabel1.Size = new System.Drawing.Size(76, 20);
			this.kryptonLabel1.TabIndex = 2;
			this.kryptonLabel1.Values.Text = "Mod Folder:";
			this.kryptonLabel1.Paint += new System.Windows.Forms.PaintEventHandler(this.kryptonLabel1_Paint);
			// 
			// folderBrowserDialog1
			// 
			this.folderBrowserDialog1.RootFolder = System.Environment.SpecialFolder.UserProfile;
			// 
			// tableLayoutPanel1
			// 
			this.tableLayoutPanel1.AutoSize = true;
			this.tableLayoutPanel1.BackColor = System.Drawing.SystemColors.GradientActiveCaption;
			this.tableLayoutPanel1.ColumnCount = 4;
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 99F));
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 47F));
			this.tableLayoutPanel1.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 47F));
			this.tableLayoutPanel1.Controls.Add(this.kryptonLabel1, 0, 0);
			this.tableLayoutPanel1.Controls.Add(this.selectFolderButton, 2, 0);
			this.tableLayoutPanel1.Controls.Add(this.clearFolderButton, 3, 0);
			this.tableLayoutPanel1.Controls.Add(this.textBox1, 1, 0);
			this.tableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top;
			this.tableLayoutPanel1.Location = new System.Drawing.Point(0, 0);
			this.tableLayoutPanel1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.tableLayoutPanel1.Name = "tableLayoutPanel1";
			this.tableLayoutPanel1.Padding = new System.Windows.Forms.Padding(0, 5, 0, 6);
			this.tableLayoutPanel1.RowCount = 1;
			this.tableLayoutPanel1.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
			this.tableLayoutPanel1.Size = new System.Drawing.Size(743, 49);
			this.tableLayoutPanel1.TabIndex = 10;
			// 
			// selectFolderButton
			// 
			this.selectFolderButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this.selectFolderButton.Location = new System.Drawing.Point(653, 8);
			this.selectFolderButton.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.selectFolderButton.Name = "selectFolderButton";
			this.selectFolderButton.Size = new System.Drawing.Size(39, 32);
			this.selectFolderButton.TabIndex = 0;
			this.selectFolderButton.Text = "...";
			this.selectFolderButton.UseVisualStyleBackColor = true;
			this.selectFolderButton.Click += new System.EventHandler(this.selectFolderButton_Click);
			// 
			// clearFolderButton
			// 
			this.clearFolderButton.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this.clearFolderButton.Location = new System.Drawing.Point(700, 8);
			this.clearFolderButton.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.clearFolderButton.Name = "clearFolderButton";
			this.clearFolderButton.Size = new System.Drawing.Size(39, 32);
			this.clearFolderButton.TabIndex = 3;
			this.clearFolderButton.Text = "X";
			this.clearFolderButton.UseVisualStyleBackColor = true;
			this.clearFolderButton.Click += new System.EventHandler(this.clearFolderButton_Click);
			// 
			// textBox1
			// 
			this.textBox1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right)));
			this.textBox1.Location = new System.Drawing.Point(103, 12);
			this.textBox1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.textBox1.Name = "textBox1";
			this.textBox1.Size = new System.Drawing.Size(542, 23);
			this.textBox1.TabIndex = 1;
			// 
			// treeView1
			// 
			this.treeView1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.treeView1.Location = new System.Drawing.Point(0, 0);
			this.treeView1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.treeView1.Name = "treeView1";
			this.treeView1.Size = new System.Drawing.Size(162, 545);
			this.treeView1.TabIndex = 6;
			this.treeView1.AfterSelect += new System.Windows.Forms.TreeViewEventHandler(this.treeView1_AfterSelect);
			this.treeView1.NodeMouseClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.Treeview1_MouseClick);
			this.treeView1.NodeMouseDoubleClick += new System.Windows.Forms.TreeNodeMouseClickEventHandler(this.treeView1_NodeDoubleClick);
			// 
			// rightSidePanel
			// 
			this.rightSidePanel.BackColor = System.Drawing.SystemColors.ControlLight;
			this.rightSidePanel.Controls.Add(this.itemEditor1);
			this.rightSidePanel.Controls.Add(this.luaEditor1);
			this.rightSidePanel.Controls.Add(this.createOrEditNewMod1);
			this.rightSidePanel.Dock = System.Windows.Forms.DockStyle.Fill;
			this.rightSidePanel.Location = new System.Drawing.Point(0, 0);
			this.rightSidePanel.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.rightSidePanel.Name = "rightSidePanel";
			this.rightSidePanel.Size = new System.Drawing.Size(576, 545);
			this.rightSidePanel.TabIndex = 7;
			// 
			// itemEditor1
			// 
			this.itemEditor1.BackColor = System.Drawing.SystemColors.ActiveCaption;
			this.itemEditor1.Location = new System.Drawing.Point(69, 42);
			this.itemEditor1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.itemEditor1.Name = "itemEditor1";
			this.itemEditor1.Size = new System.Drawing.Size(540, 678);
			this.itemEditor1.TabIndex = 10;
			this.itemEditor1.Load += new System.EventHandler(this.itemEditor1_Load);
			// 
			// luaEditor1
			// 
			this.luaEditor1.BackColor = System.Drawing.SystemColors.ControlLightLight;
			this.luaEditor1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.luaEditor1.Location = new System.Drawing.Point(0, 0);
			this.luaEditor1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.luaEditor1.Name = "luaEditor1";
			this.luaEditor1.Size = new System.Drawing.Size(576, 545);
			this.luaEditor1.TabIndex = 9;
			this.luaEditor1.Visible = false;
			this.luaEditor1.Load += new System.EventHandler(this.luaEditor1_Load);
			// 
			// createOrEditNewMod1
			// 
			this.createOrEditNewMod1.BackColor = System.Drawing.SystemColors.ControlLight;
			this.createOrEditNewMod1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.createOrEditNewMod1.Location = new System.Drawing.Point(0, 0);
			this.createOrEditNewMod1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.createOrEditNewMod1.Name = "createOrEditNewMod1";
			this.createOrEditNewMod1.Size = new System.Drawing.Size(576, 545);
			this.createOrEditNewMod1.TabIndex = 7;
			this.createOrEditNewMod1.Load += new System.EventHandler(this.createOrEditNewMod1_Load);
			// 
			// kryptonSplitContainer1
			// 
			this.kryptonSplitContainer1.Cursor = System.Windows.Forms.Cursors.Default;
			this.kryptonSplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
			this.kryptonSplitContainer1.Location = new System.Drawing.Point(0, 49);
			this.kryptonSplitContainer1.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.kryptonSplitContainer1.Name = "kryptonSplitContainer1";
			// 
			// kryptonSplitContainer1.Panel1
			// 
			this.kryptonSplitContainer1.Panel1.Controls.Add(this.treeView1);
			// 
			// kryptonSplitContainer1.Panel2
			// 
			this.kryptonSplitContainer1.Panel2.Controls.Add(this.rightSidePanel);
			this.kryptonSplitContainer1.Size = new System.Drawing.Size(743, 545);
			this.kryptonSplitContainer1.SplitterDistance = 162;
			this.kryptonSplitContainer1.TabIndex = 13;
			// 
			// WorkshopUploader
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.kryptonSplitContainer1);
			this.Controls.Add(this.tableLayoutPanel1);
			this.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.Name = "WorkshopUploader";
			this.Size = new System.Drawing.Size(743, 594);
			this.Load += new System.EventHandler(this.WorkshopUploader_Load);
			this.tableLayoutPanel1.ResumeLayout(false);
			this.tableLayoutPanel1.PerformLayout();
			this.rightSidePanel.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel1)).EndInit();
			this.kryptonSplitContainer1.Panel1.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel2)).EndInit();
			this.kryptonSplitContainer1.Panel2.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1)).EndInit();
			this.kryptonSplitContainer1.ResumeLayout(false);
			this.ResumeLayout(false);
			this.PerformLayout();
		}

		private System.Windows.Forms.OpenFileDialog openFileDialog1;
		private ComponentFactory.Krypton.Toolkit.KryptonLabel kryptonLabel1;
		private System.Windows.Forms.FolderBrowserDialog folderBrowserDialog1;
		private System.Windows.Forms.ToolTip toolTip1;
		private System.Windows.Forms.TableLayoutPanel tableLayoutPanel1;
		private System.Windows.Forms.TextBox textBox1;
		private System.Windows.Forms.Button selectFolderButton;
		private ComponentFactory.Krypton.Toolkit.KryptonSplitContainer kryptonSplitContainer1;
		private ItemEditor itemEditor1;
		private System.Windows.Forms.Button clearFolderButton;
		private CreateOrEditNewMod createOrEditNewMod1;
		private LuaEditor luaEditor1;
		private System.Windows.Forms.Panel rightSidePanel;
		private System.Windows.Forms.TreeView treeView1;
	}
}
