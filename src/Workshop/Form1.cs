/*
 * Stacks the editor, mod list and upload pages as fill-docked controls in one window and switches
 * between them by visibility. The static get is how other code reaches the window, so the window
 * must exist before that code runs.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ModManager
{
	// The main window: the mod editor, the mod list and the upload page, one shown at a time.
	public class Form1 : Form
	{
		/// <summary>
		/// Set by the constructor, so it holds the last window built.
		/// </summary>
		public static Form1 get;

		WorkshopUploader workshopUploader = new WorkshopUploader { Dock = DockStyle.Fill };
		ModList modList = new ModList { Dock = DockStyle.Fill, Visible = false };
		UploadingWindow uploadingWindow = new UploadingWindow { Dock = DockStyle.Fill, Visible = false };
		MenuStrip menu = new MenuStrip();

		public Form1()
		{
			get = this;
			Text = "Workshop Mod Editor";
			ClientSize = new Size(1000, 680);
			var saveAll = new ToolStripMenuItem("Save All", null, (sender, e) => workshopUploader.SaveAll()) { ShortcutKeys = Keys.Control | Keys.S };
			menu.Items.Add(new ToolStripMenuItem("Mod Editor", null, (sender, e) => GoToModEditor()));
			menu.Items.Add(new ToolStripMenuItem("Mod List", null, (sender, e) => ShowPage(modList)));
			menu.Items.Add(saveAll);
			Controls.Add(workshopUploader);
			Controls.Add(modList);
			Controls.Add(uploadingWindow);
			// Added last, so it docks first, at the top. The fill-docked pages take the space
			// below it.
			Controls.Add(menu);
			MainMenuStrip = menu;
		}

		void ShowPage(Control page)
		{
			workshopUploader.Visible = page == workshopUploader;
			modList.Visible = page == modList;
			uploadingWindow.Visible = page == uploadingWindow;
		}

		public void GoToModEditor()
		{
			ShowPage(workshopUploader);
		}

		/// <summary>
		/// Needs a Form1 to have been built already, since it goes through get. The upload page is
		/// shown first, then filled.
		/// </summary>
		public static void GoUploading(string title, string description, string imagePath, string contentFolder, string tags, UploadingWindow.ModStatus status)
		{
			get.ShowPage(get.uploadingWindow);
			get.uploadingWindow.CreateItem(title, description, imagePath, contentFolder, tags, status);
		}
	}
}
