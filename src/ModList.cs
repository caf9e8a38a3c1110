/*
 * Lists mods in a grid and installs or uninstalls them through a right-click menu.
 * LoadSteamModList rebuilds everything: it reads installed config.json files into three lookups
 * keyed by name plus author, then adds rows for packed .gpmod archives and, while Steam runs, for
 * subscribed workshop items. Each row's hidden last cell holds the archive path, which menu
 * handlers read back through lastMouseOverRow. Every install or uninstall ends by reloading the
 * whole list.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Ionic.Zip;
using Steamworks.Ugc;


namespace ModManager
{
	public partial class ModList : UserControl
	{
		/// <summary>
		/// Row index captured when the menu opens; the handlers read it later, so it must still
		/// name the same row when an item is clicked.
		/// </summary>
		private int lastMouseOverRow;
		/// <summary>
		/// Keys are the name and author from each installed config.json joined with no separator
		/// and compared case-insensitively; name "Foo" and author "Bar" give "FooBar".
		/// </summary>
		public HashSet<string> installedModNamesAndAuthor = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
		/// <summary>
		/// These map the same key to the installed folder and to that folder's last write time; a
		/// later config.json with the same key overwrites the earlier entry.
		/// </summary>
		public Dictionary<string, string> installedModFolderDictionary = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
		public Dictionary<string, DateTime> installedModFolderUpdated = new Dictionary<string, DateTime>(StringComparer.OrdinalIgnoreCase);

		public ModList()
		{
			InitializeComponent();
		}

		private void ModGridView_CellContentClick(object sender, DataGridViewCellEventArgs e)
		{
		}

		private void ModList_Load(object sender, EventArgs e)
		{
			ModGridView.ContextMenuStrip = contextMenuStrip1;
			ModGridView.MouseClick += new MouseEventHandler(this.ModGridView_MouseClick);
			LoadSteamModList();
		}

		private void ModGridView_MouseClick(object sender, MouseEventArgs e)
		{
			if (e.Button == MouseButtons.Right)
			{
				ContextMenu cm = new ContextMenu();
				MenuItem refreshMenu = new MenuItem("Refresh");
				refreshMenu.Click += (object o, EventArgs args) => { LoadSteamModList(); };
				cm.MenuItems.Add(refreshMenu);
				// HitTest gives a negative row index for empty space or the header, so only
				// Refresh is offered there.
				int rowIndex = ModGridView.HitTest(e.X, e.Y).RowIndex;
				if (rowIndex >= 0)
				{
					// The last cell is the hidden FullPath column; the key read from its
					// config.json decides whether Uninstall or Install is offered.
					string fullPath = ModGridView.Rows[rowIndex].Cells[ModGridView.Rows[rowIndex].Cells.Count - 1].Value.ToString();
					JSONObject jsonFile = FindConfigJson(fullPath);
					string modNameAndAuthor = jsonFile.GetString("name", "") + jsonFile.GetString("author", "");
					MenuItem showInExplorer = new MenuItem("Show in Explorer");
					lastMouseOverRow = rowIndex;
					showInExplorer.Click += new EventHandler(ShowInExplorerRow);
					cm.MenuItems.Add(showInExplorer);
					if (installedModNamesAndAuthor.Contains(modNameAndAuthor))
					{
						MenuItem uninstallMenu = new MenuItem("Uninstall");
						lastMouseOverRow = rowIndex;
						uninstallMenu.Click += new EventHandler(UninstallRow);
						cm.MenuItems.Add(uninstallMenu);
					}
					else
					{
						MenuItem installMenu = new MenuItem("Install");
						lastMouseOverRow = rowIndex;
						installMenu.Click += new EventHandler(InstallRow);
						cm.MenuItems.Add(installMenu);
					}
				}
				cm.Show(ModGridView, new Point(e.X, e.Y));
			}
		}

		private void UninstallRow(object sender, EventArgs e)
		{
			string fullPath = ModGridView.Rows[lastMouseOverRow].Cells[ModGridView.Rows[lastMouseOverRow].Cells.Count - 1].Value.ToString();
			if (File.Exists(fullPath))
			{
				JSONObject jsonFile = FindConfigJson(fullPath);
				string modNameAndAuthor = jsonFile.GetString("name", "") + jsonFile.GetString("author", "");
				string folder = string.Empty;
				// Uninstall goes ahead only when the key maps to an installed folder that still
				// exists; otherwise the click does nothing.
				if (installedModFolderDictionary.TryGetValue(modNameAndAuthor, out folder) && Directory.Exists(folder))
				{
					DialogResult result = MessageBox.Show("Would you like to uninstall the mod?", "Are you sure?", MessageBoxButtons.YesNo);
					if (result == DialogResult.Yes)
					{
						Directory.Delete(folder, true);
						LoadSteamModList();
						MessageBox.Show("Mod uninstalled successfully");
					}
				}
			}
		}

		private void ShowInExplorerRow(object sender, EventArgs e)
		{
			// Opens Explorer on the folder holding the archive; quoting keeps a path with spaces
			// as one argument.
			string argument = Path.GetDirectoryName(ModGridView.Rows[lastMouseOverRow].Cells[ModGridView.Rows[lastMouseOverRow].Cells.Count - 1].Value.ToString());

			System.Diagnostics.Process.Start(new ProcessStartInfo()
			{
				Arguments = "\"" + argument + "\"",
				FileName = "explorer.exe"
			});
		}

		private void InstallRow(object sender, EventArgs e)
		{
			string fullPath = ModGridView.Rows[lastMouseOverRow].Cells[ModGridView.Rows[lastMouseOverRow].Cells.Count - 1].Value.ToString();
			if (File.Exists(fullPath))
			{
				// The target folder is named after the archive without its extension, so Foo.gpmod
				// installs into the installed base folder plus \Foo.
				string folderName = Program.installedModsBaseFolder + "\\" + Path.GetFileNameWithoutExtension(fullPath);
				if (Directory.Exists(folderName))
				{
					DialogResult result = MessageBox.Show("Would you like to overwrite the folder?", "Folder already exists", MessageBoxButtons.YesNo);
					if (result == DialogResult.Yes)
					{
						Directory.Delete(folderName, true);
						InstallFile(fullPath, folderName);
					}
				}
				else
				{
					InstallFile(fullPath,folderName);
				}
			}
			else
			{
				MessageBox.Show("Could not find file " + fullPath);
			}
		}

		public void InstallFile(string fileName,string installDirectory)
		{
			using (ZipFile zip = ZipFile.Read(fileName))
			{
				foreach (ZipEntry entry in zip)
				{
					// Entries whose resolved path would land outside the install folder, such as
					// names with ../, are skipped; the rest overwrite existing files.
					if (IsInsideFolder(installDirectory, entry.FileName))
					{
						entry.Extract(installDirectory, ExtractExistingFileAction.OverwriteSilently);
					}
				}
			}
			MessageBox.Show("Mod installed successfully");
			LoadSteamModList();
		}

		private static bool IsInsideFolder(string baseFolder, string entryName)
		{
			// A trailing separator is forced onto the root so a sibling folder sharing a prefix
			// fails the check; root C:\Mods\ rejects C:\Mods2\x.
			string root = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
			string target = Path.GetFullPath(Path.Combine(root, entryName));
			return target.StartsWith(root, StringComparison.OrdinalIgnoreCase);
		}

		public async void LoadSteamModList()
		{
			// Rows and lookups are cleared, then installed mods are read first because AddRow
			// takes each row's status from these lookups.
			ModGridView.Rows.Clear();
			installedModNamesAndAuthor.Clear();
			installedModFolderDictionary.Clear();
			installedModFolderUpdated.Clear();
			
			foreach (var iMod in Directory.GetFiles(Program.installedModsBaseFolder, "config.json", SearchOption.AllDirectories))
			{
				var json = JSONObject.Create(File.ReadAllText(iMod));
				var name = json.GetString("name", "") + json.GetString("author", "");
				installedModNamesAndAuthor.Add(name);
				installedModFolderDictionary[name] = Directory.GetParent(iMod).FullName;
				installedModFolderUpdated[name] = Directory.GetParent(iMod).LastWriteTime;
			}
			foreach (var localMod in Directory.GetFiles(Program.packedModsBaseFolder, "*.gpmod", SearchOption.AllDirectories))
			{
				FileInfo info = new FileInfo(localMod);
				AddRow(true, info.CreationTime.ToShortDateString(), info.LastWriteTime.ToShortDateString(), Path.GetFileName(localMod), localMod,false);
			}
			if (Program.IsSteamRunning)
			{
				var query = Query.All.WhereUserSubscribed();
				int tries = 1;
				bool done = false;
				int resultFoundSoFar = 0;
				// Pages are requested from 1 while fewer than 100 have been tried. The total check
				// runs before a page's entries are counted, so one page past the last is still
				// fetched; a page with no value stops at once.
				while (!done && tries < 100)
				{
					var asyncData = await query.GetPageAsync(tries);
					var totalCount = asyncData.HasValue ? asyncData.Value.TotalCount : 0;
					tries++;
					if (totalCount <= resultFoundSoFar)
					{
						done = true;
					}
					if (!asyncData.HasValue)
					{
						break;
					}
					foreach (var item in asyncData.Value.Entries)
					{
						resultFoundSoFar++;
						string directoryPath = item.Directory;
						// Items whose folder is not on disk produce no rows; each .gpmod in an
						// item's folder becomes its own row.
						string[] files = Directory.Exists(directoryPath) ? Directory.GetFiles(directoryPath, "*.gpmod", SearchOption.AllDirectories) : null;
						for (int i = 0; files != null && i < files.Length; i++)
						{
							JSONObject jsonFile = FindConfigJson(files[i]);
							string modNameAndAuthor = jsonFile.GetString("name", "") + jsonFile.GetString("author", "");
							bool outdated = false;
							if (installedModFolderUpdated.ContainsKey(modNameAndAuthor))
							{
								// Outdated means the installed folder was last written before the
								// workshop item's update time.
								outdated = installedModFolderUpdated[modNameAndAuthor] < item.Updated;
							}
							AddRow(item.IsInstalled, item.Created.ToShortDateString(), item.Updated.ToShortDateString(), Path.GetFileName(files[i]), files[i], true, outdated);
						}
					}
				}
			}
		}

		public void AddRow(bool downloaded, string createdstring, string updatedstring, string filename, string fullPath,bool steamDownloaded = true, bool outdated = false)
		{
			JSONObject jsonFile = FindConfigJson(fullPath);
			string modNameAndAuthor = jsonFile.GetString("name", "") + jsonFile.GetString("author", "");
			bool installed = installedModNamesAndAuthor.Contains(modNameAndAuthor);
			// Status order: outdated first, then installed, then downloaded, split into Downloaded
			// for Steam and Local otherwise, else Not Downloaded. The name cell falls back to the
			// file name.
			var rowObject = new object[] { outdated ? "Old Installed" : (installed ? "Installed" : (downloaded ? (steamDownloaded ? "Downloaded" : "Local") : "Not Downloaded"))
				, jsonFile.GetString("name", filename)
				, jsonFile.GetString("author", "")
				, createdstring
				, updatedstring
				, filename
				, fullPath };
			ModGridView.Rows.Add(rowObject);
		}

		

		public JSONObject FindConfigJson(string fullPath)
		{
			if (File.Exists(fullPath) && ZipFile.IsZipFile(fullPath))
			{
				using (ZipFile zip = ZipFile.Read(fullPath))
				{
					foreach (ZipEntry file in zip)
					{
						// Only an entry whose name lowercases to config.json and starts with a
						// lowercase c matches; entries in subfolders carry a path prefix and are
						// skipped.
						if (file.FileName[0] == 'c' && file.FileName.ToLower() == "config.json")
						{
							using (var stream = file.OpenReader())
							{
								using (var reader = new StreamReader(stream))
								{
									var contents = reader.ReadToEnd();
									//some mods seem to have \\ instead of / messing up the reader, this also changes escaped backslashes in paths in the config json
									if (contents.Contains(@"\\"))
									{
										contents = contents.Replace(@"\\", @"\");
									}
									return JSONObject.Create(contents);
								}
							}
						}
					}
				}
			}
			return JSONObject.nullJO;
		}

		private void contextMenuStrip1_Opening(object sender, CancelEventArgs e)
		{

		}
	}
}
