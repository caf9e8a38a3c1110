namespace ModManager
{
	partial class ModList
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

		#region Component Designer generated code

		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.ModGridView = new ComponentFactory.Krypton.Toolkit.KryptonDataGridView();
			this.Status = new ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn();
			this.Column1 = new ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn();
			this.Author = new ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn();
			this.CreatedOn = new ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn();
			this.LastUpdated = new ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn();
			this.FileName = new ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn();
			this.FullPath = new ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn();
			this.contextMenuStrip1 = new System.Windows.Forms.ContextMenuStrip(this.components);
			this.kryptonContextMenu1 = new ComponentFactory.Krypton.Toolkit.KryptonContextMenu();
			((System.ComponentModel.ISupportInitialize)(this.ModGridView)).BeginInit();
			this.SuspendLayout();
			// 
			// ModGridView
			// 
			this.ModGridView.AllowUserToAddRows = false;
			this.ModGridView.AllowUserToDeleteRows = false;
			this.ModGridView.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill;
			this.ModGridView.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable;
			this.ModGridView.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.ModGridView.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
			this.Status,
			this.Column1,
			this.Author,
			this.CreatedOn,
			this.LastUpdated,
			this.FileName,
			this.FullPath});
			this.ModGridView.ContextMenuStrip = this.contextMenuStrip1;
			this.ModGridView.Dock = System.Windows.Forms.DockStyle.Fill;
			this.ModGridView.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically;
			this.ModGridView.HideOuterBorders = true;
			this.ModGridView.Location = new System.Drawing.Point(0, 0);
			this.ModGridView.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.ModGridView.MultiSelect = false;
			this.ModGridView.Name = "ModGridView";
			this.ModGridView.PaletteMode = ComponentFactory.Krypton.Toolkit.PaletteMode.Office2010Silver;
			this.ModGridView.RowHeadersVisible = false;
			this.ModGridView.RowTemplate.Height = 28;
			this.ModGridView.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect;
			this.ModGridView.Size = new System.Drawing.Size(883, 573);
			this.ModGridView.TabIndex = 0;
			this.ModGridView.CellContentClick += new System.Windows.Forms.DataGridViewCellEventHandler(this.ModGridView_CellContentClick);
			// 
			// Status
			// 
			this.Status.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			this.Status.FillWeight = 85F;
			this.Status.Frozen = true;
			this.Status.HeaderText = "Status";
			this.Status.Name = "Status";
			this.Status.Width = 85;
			// 
			// Column1
			// 
			this.Column1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			this.Column1.FillWeight = 51.09408F;
			this.Column1.Frozen = true;
			this.Column1.HeaderText = "Name";
			this.Column1.Name = "Column1";
			this.Column1.Width = 117;
			// 
			// Author
			// 
			this.Author.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			this.Author.FillWeight = 51.09408F;
			this.Author.Frozen = true;
			this.Author.HeaderText = "Author";
			this.Author.Name = "Author";
			this.Author.Width = 118;
			// 
			// CreatedOn
			// 
			this.CreatedOn.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			this.CreatedOn.FillWeight = 51.09408F;
			this.CreatedOn.Frozen = true;
			this.CreatedOn.HeaderText = "Created On";
			this.CreatedOn.Name = "CreatedOn";
			this.CreatedOn.Width = 95;
			// 
			// LastUpdated
			// 
			this.LastUpdated.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.None;
			this.LastUpdated.FillWeight = 51.09408F;
			this.LastUpdated.Frozen = true;
			this.LastUpdated.HeaderText = "Last Updated";
			this.LastUpdated.Name = "LastUpdated";
			this.LastUpdated.Width = 95;
			// 
			// FileName
			// 
			this.FileName.FillWeight = 51.09408F;
			this.FileName.HeaderText = "File";
			this.FileName.Name = "FileName";
			this.FileName.Width = 372;
			// 
			// FullPath
			// 
			this.FullPath.HeaderText = "FullPath";
			this.FullPath.Name = "FullPath";
			this.FullPath.ReadOnly = true;
			this.FullPath.Visible = false;
			this.FullPath.Width = 100;
			// 
			// contextMenuStrip1
			// 
			this.contextMenuStrip1.Font = new System.Drawing.Font("Segoe UI", 9F);
			this.contextMenuStrip1.Name = "contextMenuStrip1";
			this.contextMenuStrip1.Size = new System.Drawing.Size(61, 4);
			this.contextMenuStrip1.Opening += new System.ComponentModel.CancelEventHandler(this.contextMenuStrip1_Opening);
			// 
			// ModList
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Controls.Add(this.ModGridView);
			this.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
			this.Name = "ModList";
			this.Size = new System.Drawing.Size(883, 573);
			this.Load += new System.EventHandler(this.ModList_Load);
			((System.ComponentModel.ISupportInitialize)(this.ModGridView)).EndInit();
			this.ResumeLayout(false);
		}

		#endregion

		private ComponentFactory.Krypton.Toolkit.KryptonDataGridView ModGridView;
		private ComponentFactory.Krypton.Toolkit.KryptonContextMenu kryptonContextMenu1;
		private System.Windows.Forms.ContextMenuStrip contextMenuStrip1;
		private ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn Status;
		private ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn Column1;
		private ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn Author;
		private ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn CreatedOn;
		private ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn LastUpdated;
		private ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn FileName;
		private ComponentFactory.Krypton.Toolkit.KryptonDataGridViewTextBoxColumn FullPath;
	}
}
