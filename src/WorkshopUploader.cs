/*
 * Hosts a mod-folder browser: the user picks a mod directory, the control mirrors its files and
 * subfolders in a tree view, and double-clicking a node opens it in the matching embedded editor
 * or in the shell's default program. Context menus on the root node create template Lua and JSON
 * files or copy in images and models, each into a fixed subfolder made on demand. Much of the
 * state is static (the open mod path, its parsed config, the saved settings and the `get`
 * instance), so the folder must be chosen through LoadModFolderStuff or LoadDirectory before any
 * add or create action builds paths. Settings persist as JSON in modManagerSavedInfo under the key
 * "lastOpened", which Load reads to reopen the last mod.
 */
using System;
using System.Windows.Forms;
using System.IO;
using System.Text;
using ComponentFactory.Krypton.Toolkit;
using Ionic.Zip;
using System.ComponentModel;

namespace ModManager
{
	public partial class WorkshopUploader : UserControl
	{
		/// <summary>
		/// Instance used by the static SetDirty; it is assigned in both the constructor and the
		/// Load handler, so the most recently created or loaded control wins.
		/// </summary>
		public static WorkshopUploader get;

		/// <summary>
		/// Menu shown for every node below the root: refresh the tree or open Explorer on
		/// folderOfSelected.
		/// </summary>
		ContextMenu OtherNodeContextMenu = new ContextMenu();
		MenuItem ShowInExplorer = new MenuItem("Show in Explorer");
		MenuItem RefreshButton = new MenuItem("Refresh");
		/// <summary>
		/// Menu shown only for the root (level 0) node; its Add and New submenus are filled in the
		/// constructor.
		/// </summary>
		ContextMenu mainNodeContextMenu = new ContextMenu();
		MenuItem ContextAddMenuItem = new MenuItem("Add");
		MenuItem AddIcon = new MenuItem("Add Icon");
		MenuItem AddTexture = new MenuItem("Add Texture");
		MenuItem AddModel = new MenuItem("Add Model");
		MenuItem AddPaintbrush = new MenuItem("Add Paintbrush");
		MenuItem AddFace = new MenuItem("Add Face");
		MenuItem AddSkin = new MenuItem("Add Skin");
		MenuItem ContextNewMenuItem = new MenuItem("New");
		MenuItem NewGlobalScript = new MenuItem("New Global Script");
		MenuItem NewEntity = new MenuItem("New Entity");
		MenuItem NewItem = new MenuItem("New Item");
		MenuItem NewMail = new MenuItem("New Mail");
		MenuItem NewQuest = new MenuItem("New Quest");
		MenuItem NewCrafting = new MenuItem("New Crafting Recipe");
		MenuItem NewUpgrade = new MenuItem("New Upgrade");
		/// <summary>
		/// Node last right-clicked, recorded before either menu is shown.
		/// </summary>
		TreeNode clickedNode;

		/// <summary>
		/// Parent directory of the right-clicked node's path; ShowExplorer opens this, so for a
		/// folder node it is that folder's parent.
		/// </summary>
		string folderOfSelected;

		public WorkshopUploader()
		{
			WorkshopUploader.get = this;
			InitializeComponent();
			// Each Add item forwards to AddImage and each New item to NewScriptOrJson with its own
			// ModContentType, so one handler serves every kind.
			OtherNodeContextMenu.MenuItems.Add(RefreshButton);
			OtherNodeContextMenu.MenuItems.Add(ShowInExplorer);
			ShowInExplorer.Click += ShowExplorer;
			RefreshButton.Click += (sender, args) => RefreshTreeView();

			mainNodeContextMenu.MenuItems.Add("Refresh", (sender, args) => RefreshTreeView());
			mainNodeContextMenu.MenuItems.Add(ContextAddMenuItem);
			ContextAddMenuItem.MenuItems.Add(AddIcon);
			AddIcon.Click += (sender, args) => AddImage(sender, args, ModContentType.Icon);
			ContextAddMenuItem.MenuItems.Add(AddTexture);
			AddTexture.Click += (sender, args) => AddImage(sender, args, ModContentType.Texture);
			ContextAddMenuItem.MenuItems.Add(AddModel);
			AddModel.Click += (sender, args) => AddImage(sender, args, ModContentType.Model);
			ContextAddMenuItem.MenuItems.Add(AddPaintbrush);
			AddPaintbrush.Click += (sender, args) => AddImage(sender, args, ModContentType.Paintbrush);
			ContextAddMenuItem.MenuItems.Add(AddFace);
			AddFace.Click += (sender, args) => AddImage(sender, args, ModContentType.Face);
			ContextAddMenuItem.MenuItems.Add(AddSkin);
			AddSkin.Click += (sender, args) => AddImage(sender, args, ModContentType.Skin);

			mainNodeContextMenu.MenuItems.Add(ContextNewMenuItem);
			ContextNewMenuItem.MenuItems.Add(NewGlobalScript);
			NewGlobalScript.Click += (sender, args) => NewScriptOrJson(sender, args, ModContentType.GlobalScript);
			ContextNewMenuItem.MenuItems.Add(NewEntity);
			NewEntity.Click += (sender, args) => NewScriptOrJson(sender, args, ModContentType.Entity);
			ContextNewMenuItem.MenuItems.Add(NewItem);
			NewItem.Click += (sender, args) => NewScriptOrJson(sender, args, ModContentType.Item);
			ContextNewMenuItem.MenuItems.Add(NewMail);
			NewMail.Click += (sender, args) => NewScriptOrJson(sender, args, ModContentType.Mail);
			ContextNewMenuItem.MenuItems.Add(NewQuest);
			NewQuest.Click += (sender, args) => NewScriptOrJson(sender, args, ModContentType.Quest);
			ContextNewMenuItem.MenuItems.Add(NewCrafting);
			NewCrafting.Click += (sender, args) => NewScriptOrJson(sender, args, ModContentType.Crafting);
			ContextNewMenuItem.MenuItems.Add(NewUpgrade);
			NewUpgrade.Click += (sender, args) => NewScriptOrJson(sender, args, ModContentType.Upgrade);
		}

		void ShowExplorer(object sender, EventArgs e)
		{
			// The path is wrapped in quotes so a folder with spaces reaches Explorer as a single
			// argument.
			System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo
			{
				Arguments = "\"" + this.folderOfSelected + "\"",
				FileName = "explorer.exe"
			};

			System.Diagnostics.Process.Start(startInfo);
		}

		public void NewScriptOrJson(object sender, EventArgs e, ModContentType modContentType)
		{
			// The switch only seeds the default suggested in the input box; the user can rename it
			// before anything is written.
			string fileName = "File Name";

			switch (modContentType)
			{
				case ModContentType.GlobalScript:
					fileName = "g_new_file_name.lua";
					break;
				case ModContentType.Entity:
					fileName = "NewEntity.lua";
					break;
				case ModContentType.Item:
					fileName = "NewItem.json";
					break;
				case ModContentType.Mail:
					fileName = "NewMail.json";
					break;
				case ModContentType.Quest:
					fileName = "NewQuest.json";
					break;
				case ModContentType.Crafting:
					fileName = "NewCraftingRecipe.json";
					break;
				case ModContentType.Upgrade:
					fileName = "NewUpgrade.json";
					break;
			}

			// InputBox edits fileName through ref, so from here on fileName is the user's final
			// choice, not the default.
			if (InputHelper.InputBox("Creating New File", "New file name:", ref fileName) == DialogResult.OK)
			{
				var finalPath = "";
				// Name without extension becomes the "id" and display fields of the JSON
				// templates, e.g. "Apple.json" gives id "Apple".
				var tempNameFinal = System.IO.Path.GetFileNameWithoutExtension(fileName);

				switch (modContentType)
				{
					case ModContentType.GlobalScript:
						// Global scripts go straight into the mod root, not a subfolder, and are
						// refused unless the name begins with "g_".
						if (!fileName.StartsWith("g_")) { MessageBox.Show("Error! Global scripts MUST have names starting with g_"); return; };
						finalPath = WorkshopUploader.currentlyViewingMod + "\\" + fileName;
						// The StreamWriter(string) constructor creates the file or truncates an
						// existing one with the same name.
						using (var textFileCreate = new StreamWriter(finalPath))
						{
							textFileCreate.WriteLine("function OnTemplate()");
							textFileCreate.WriteLine("    -- This function gets called when the mod is first imported into the game. Here you'd do initialization things.");
							textFileCreate.WriteLine("end");
						}
						break;
					case ModContentType.Entity:
						// Each entity gets its own folder named after the file, e.g. "Tree.lua"
						// ends up at entities\Tree\Tree.lua.
						finalPath = EnsureFolderExists("entities");
						var entityFolderName = System.IO.Path.GetFileNameWithoutExtension(fileName);
						if (!System.IO.Directory.Exists(finalPath + "\\" + entityFolderName))
						{ System.IO.Directory.CreateDirectory(finalPath + "\\" + entityFolderName); }
						finalPath = finalPath + "\\" + entityFolderName + "\\" + fileName;
						using (var textFileCreate = new StreamWriter(finalPath))
						{
							textFileCreate.WriteLine("function OnTemplate()");
							textFileCreate.WriteLine("    -- This function gets called when the mod is first imported into the game. Here you'd do things like adding models, colliders and making an entity a buildable.");
							textFileCreate.WriteLine("end");
							textFileCreate.WriteLine("    ");
							textFileCreate.WriteLine("-- The function OnClone() gets called by the engine whenever this entity is cloned.\r\n-- Anything that needs to be unique to this entity's instance should go on the OnClone function.\r\nfunction OnClone()\r\nend");
						}
						break;
					case ModContentType.Item:
						// Item, mail, quest and crafting files share one pattern: subfolder made
						// on demand, then a JSON skeleton with placeholder values.
						finalPath = EnsureFolderExists("items") + "\\" + fileName;
						using (var textFileCreate = new StreamWriter(finalPath))
						{
							textFileCreate.WriteLine("{");
							textFileCreate.WriteLine("    \"itemtype\" : \"misc\",\r\n    \"id\" : \"" + tempNameFinal + "\",\r\n    \"name\" : \"" + tempNameFinal + "\",\r\n    \"desc\" : \"Item Description\",\r\n    \"icon\" : \"IconFile\",\r\n    \"buy\" : 1000,\r\n    \"sell\" : 500,\r\n    \"stacksTo\" : 90,\r\n    \"clothTemplate\" : \"ClothingPrefabName\",\r\n    \"vTemplate\" : \"VisualPrefabName\",\r\n    \"pickTemplate\" : \"PickupPrefabName\",\r\n    \"visualBind\" :  \"none\",\r\n    \"requires\": \"EventIDRequired\",\r\n    \"hasGlitter\" : false,\r\n    \"alwaysLoad\" : false,\r\n    \"shoppable\" : false,\r\n    \"chestAvailable\" : false");
							textFileCreate.WriteLine("}");
						}
						break;
					case ModContentType.Mail:
						finalPath = EnsureFolderExists("mail") + "\\" + fileName;
						using (var textFileCreate = new StreamWriter(finalPath))
						{
							textFileCreate.WriteLine("{");
							textFileCreate.WriteLine("    \"id\" : \"" + tempNameFinal + "\",\r\n    \"relativeToId\" : \"Relative To Id\",\r\n    \"day\" : 0,\r\n    \"dontSendIf\" : \"Dont Send If\",\r\n    \"from\" : \"From\",\r\n    \"subject\" : \"" + tempNameFinal + "\",\r\n    \"letter\" : \"Letter\",\r\n    \"signature\" : \"Signature\",\r\n    \"items\" : \"Items\",\r\n    \"seasonSpecific\" : \"Season Specific\",\r\n    \"repeatable\" : \"Repeatable\"");
							textFileCreate.WriteLine("}");
						}
						break;
					case ModContentType.Quest:
						finalPath = EnsureFolderExists("quests") + "\\" + fileName;
						using (var textFileCreate = new StreamWriter(finalPath))
						{
							textFileCreate.WriteLine("{");
							textFileCreate.WriteLine("    \"id\" : \"" + tempNameFinal + "\",\r\n    \"relativeToId\" : \"Relative To Id\",\r\n    \"day\" : 0,\r\n    \"secondaryRequirement\" : \"Secondary Requirement\",\r\n    \"dontReceiveIf\" : \"Dont Receive If\",\r\n    \"questTitle\" : \"" + tempNameFinal + "\",\r\n    \"text\" : \"Text\",\r\n    \"questType\" : \"Quest Type\",\r\n    \"uponCompletion\" : \"Upon Completion\",\r\n    \"getFrom\" : \"Get From\",\r\n    \"deliverTo\" : \"Deliver To\",\r\n    \"seasonSpecific\" : \"Season Specific\",\r\n    \"questAsksFor\" : \"Quest Asks For\",\r\n    \"asksForExtraText\" : \"Asks For Extra Text\",\r\n    \"npcShowsUp\" : false,\r\n    \"repeatable\" : false,\r\n    \"autotrigger\" : false,\r\n    \"itemReward\" : \"Daisy : 1, Poop : 1\",\r\n    \"goldReward\" : 100,\r\n    \"rewardIcon\" : \"Reward Icon\",\r\n    \"rewardText\" : \"Reward Text\",\r\n    \"specialAreas\" : \"285, 5, 128\"");
							textFileCreate.WriteLine("}");
						}
						break;
					case ModContentType.Crafting:
						finalPath = EnsureFolderExists("crafting") + "\\" + fileName;
						using (var textFileCreate = new StreamWriter(finalPath))
						{
							textFileCreate.WriteLine("{");
							textFileCreate.WriteLine("    \"id\" : \"" + tempNameFinal + "\",\r\n    \"craftedFrom\" : \"Daisy : 5, Poop : 2\",\r\n    \"craftingMachine\" : \"Workbench_1\",\r\n    \"craftingCommand\" : \"Craft\",\r\n    \"craftingRequires\" : \"\",\r\n    \"base\" : false");
							textFileCreate.WriteLine("}");
						}
						break;
					case ModContentType.Upgrade:
						finalPath = EnsureFolderExists("upgrades") + "\\" + fileName;
						MessageBox.Show("Upgrades are not available as mods yet, sorry about that.");
						break;
				}
			}
			// Runs whether the dialog was confirmed or cancelled, so the tree is always rebuilt
			// from disk.
			RefreshTreeView();
		}

		public void AddImage(object sender, EventArgs e, ModContentType modContentType)
		{
			// Show the dialog and get result.
			openFileDialog1.Multiselect = true;
			// Defaults to image files; only the Model type swaps the suggested name and filter to
			// .obj and .fbx.
			openFileDialog1.FileName = "Image File";
			openFileDialog1.Filter = "Image files (*.jpg, *.jpeg, *.png) | *.jpg; *.jpeg; *.png;";
			if (modContentType == ModContentType.Model)
			{
				openFileDialog1.FileName = "Model File";
				openFileDialog1.Filter = "Model files (*.obj, *.fbx) | *.obj; *.fbx;";
			}
			if (openFileDialog1.ShowDialog() == DialogResult.OK)
			{
				foreach (String file in openFileDialog1.FileNames)
				{
					// A leading backslash is kept on the name so it can be appended straight to a
					// folder path, e.g. icons + "\a.png".
					string fileName = "\\" + Path.GetFileName(file);
					string fileNameNoExtension = Path.GetFileNameWithoutExtension(file);
					string originalPath = file;
					string finalPath = "";
					switch (modContentType)
					{
						case ModContentType.Icon:
							finalPath = EnsureFolderExists("icons") + fileName;
							break;
						case ModContentType.Texture:
							finalPath = EnsureFolderExists("textures") + fileName;
							break;
						case ModContentType.Model:
							finalPath = EnsureFolderExists("models") + fileName;
							break;
						case ModContentType.Paintbrush:
							finalPath = EnsureFolderExists("paintbrushes") + fileName;
							break;
						case ModContentType.Face:
							// Faces and skins get one folder per file, named without extension,
							// e.g. "smile.png" becomes faces\smile\smile.png; continue skips the
							// shared copy below.
							finalPath = EnsureFolderExists("faces") + "\\" + fileNameNoExtension;
							if (!Directory.Exists(finalPath)) { Directory.CreateDirectory(finalPath); }
							// An existing target is reported and that file is skipped; the
							// remaining selected files still go through.
							if (File.Exists(finalPath + fileName)) { MessageBox.Show("Error! " + finalPath + fileName + " already exists."); continue; }
							File.Copy(originalPath, finalPath + fileName);
							RefreshTreeView();
							continue;
						case ModContentType.Skin:
							finalPath = EnsureFolderExists("skins") + "\\" + fileNameNoExtension;
							if (!Directory.Exists(finalPath)) { Directory.CreateDirectory(finalPath); }
							if (File.Exists(finalPath + fileName)) { MessageBox.Show("Error! " + finalPath + fileName + " already exists."); continue; }
							// Unlike faces, a skin also gets a generated JSON descriptor written
							// next to the copied image.
							CreateNewSkinFromFile(finalPath, fileNameNoExtension, finalPath + fileName, originalPath);
							RefreshTreeView();
							continue;
					}
					// File.Copy without overwrite would throw on an existing file, so the check
					// turns that into a message and moves on.
					if (File.Exists(finalPath))
					{
						MessageBox.Show("Error! " + finalPath + " already exists.");
					}
					else
					{
						File.Copy(originalPath, finalPath);
					}
				}
				// Reloaded once after the whole selection for the simple types; faces and skins
				// refresh after each file instead.
				LoadDirectory(WorkshopUploader.currentlyViewingMod);
			}
		}

		/// <summary>
		/// Copies the skin image to desiredPath and writes skinFolder\&lt;name&gt;.json whose id,
		/// name and texture all equal the file name without extension. The caller must ensure
		/// desiredPath does not exist, since File.Copy here does not overwrite.
		/// </summary>
		public void CreateNewSkinFromFile(string skinFolder, string filenameNoExtension, string desiredPath, string originalPath)
		{
			File.Copy(originalPath, desiredPath);
			using (var textFileCreate = new StreamWriter(Path.Combine(skinFolder, filenameNoExtension + ".json")))
			{
				textFileCreate.WriteLine("{");
				textFileCreate.WriteLine("    \"id\" : \"" + filenameNoExtension + "\",");
				textFileCreate.WriteLine("    \"name\" : \"" + filenameNoExtension + "\",");
				textFileCreate.WriteLine("    \"texture\" : \"" + filenameNoExtension + "\",");
				textFileCreate.WriteLine("    \"animal\" : \"Cat,Bunny,Bear,Fox,Badger,Chipmunk,Dragon,Bird,Dog,Horse\",");
				textFileCreate.WriteLine("    \"_preview\" : \"To use a custom preview texture remove leading _ and type the filename without extension here\",");
				textFileCreate.WriteLine("    \"_glitter\" : \"Remove the leading _ to make it glitter\"");
				textFileCreate.WriteLine("}");
			}
			RefreshTreeView();
		}

		/// <summary>
		/// Rebuilds the whole tree from currentlyViewingMod; there is no incremental update.
		/// </summary>
		public void RefreshTreeView()
		{
			LoadDirectory(WorkshopUploader.currentlyViewingMod);
		}

		/// <summary>
		/// Returns currentlyViewingMod plus "\" plus folder, creating the directory first if
		/// needed, with no trailing separator. Example: mod C:\M and "icons" gives C:\M\icons.
		/// </summary>
		public string EnsureFolderExists(string folder)
		{
			string temp = WorkshopUploader.currentlyViewingMod + "\\" + folder;
			if (!Directory.Exists(temp))
			{
				Directory.CreateDirectory(temp);

			}

			return temp;
		}

		private void myMenuItem_Click(Object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Only right clicks act: the root node gets the main menu, any other node records its
		/// parent folder and gets the short menu.
		/// </summary>
		private void Treeview1_MouseClick(object sender, TreeNodeMouseClickEventArgs e)
		{
			if (e.Button == MouseButtons.Right)
			{

				clickedNode = e.Node;
				if (e.Node.Level == 0)
				{
					ContextMenuMainModNode(e.Node, e.Location);
					return;
				}

				// Tag holds the node's full path as set by LoadFiles or LoadSubDirectories, e.g.
				// C:\M\items\a.json gives C:\M\items.
				this.folderOfSelected = Path.GetDirectoryName((string)e.Node.Tag);
				OtherNodeContextMenu.Show(treeView1, e.Location);
			}
		}

		

		private void ContextMenuMainModNode(TreeNode clickedNode, System.Drawing.Point p)
		{

			mainNodeContextMenu.Show(treeView1, p);
		}


		private void kryptonLabel1_Paint(object sender, PaintEventArgs e)
		{

		}

		private void selectFolderButton_Click(object sender, EventArgs e)
		{
			this.ResultButtonClicked();
		}

		/// <summary>
		/// The designated way to "click" the result button from code.
		/// 
		/// Call this if you need to open file browser dialog.
		/// </summary>
		public void ResultButtonClicked()
		{
			// The dialog opens at the folder currently typed in the text box.
			folderBrowserDialog1.SelectedPath = textBox1.Text;
			if (folderBrowserDialog1.ShowDialog() == DialogResult.OK)
			{
				textBox1.Text = folderBrowserDialog1.SelectedPath;
				this.LoadFromTextBox();
			}
		}

		/// <summary>
		/// Loads the typed folder as the current mod, saves it as "lastOpened" only when it
		/// changed, and then opens config.json in the mod editor if that file exists.
		/// </summary>
		public void LoadFromTextBox()
		{
			if (Directory.Exists(textBox1.Text))
			{
				this.LoadModFolderStuff();

				// Comparing before saving avoids rewriting the settings file when the same mod is
				// reopened.
				if (WorkshopUploader.savedInfo.GetString("lastOpened", string.Empty) != textBox1.Text)
				{
					WorkshopUploader.savedInfo.SetField("lastOpened", textBox1.Text);
					this.SaveInfo();
				}
				
				// Open the mod config file as soon as we load the directory
				if (File.Exists(this.configJsonPath))
				{
					this.HideAllUserControls();
					this.createOrEditNewMod1.LoadTextInto(this.configJsonPath);
					this.createOrEditNewMod1.Show();
				}					
			}
		}

		/// <summary>
		/// Refuses an empty path, a missing folder, or the mods base folder itself, so the base
		/// folder cannot become the open mod.
		/// </summary>
		private void LoadModFolderStuff()
		{
			treeView1.Nodes.Clear();

			// Slashes are normalised before comparing, so C:/x/Mods and C:\x\Mods count as the
			// same folder; letter case is not normalised.
			if (textBox1.Text != "" && Directory.Exists(textBox1.Text) && textBox1.Text.Replace('/', '\\') != modsBaseFolder.Replace('/', '\\'))
			{
				// currentlyViewingMod must be set before LoadConfigFile, because configJsonPath is
				// built from it.
				WorkshopUploader.currentlyViewingMod = textBox1.Text;
				// With an empty name, a missing config.json is created as {"name":""}.
				LoadConfigFile(string.Empty);
				LoadDirectory(WorkshopUploader.currentlyViewingMod);
				return;
			}
			
			MessageBox.Show("Select Directory!!");
		}

		/// <summary>
		/// Always derived from the static currentlyViewingMod, so it follows whichever mod was
		/// loaded last.
		/// </summary>
		public string configJsonPath
		{
			get
			{
				return WorkshopUploader.currentlyViewingMod + "\\config.json";
			}
		}

		/// <summary>
		/// Creates config.json holding only a "name" field when absent and keeps that object as the
		/// current config; otherwise parses the existing file.
		/// </summary>
		public void LoadConfigFile(string desiredName)
		{
			if (!File.Exists(this.configJsonPath))
			{
				JSONObject tempObject = JSONObject.Create();
				tempObject.SetField("name", desiredName);

				using (StreamWriter streamWriter = System.IO.File.CreateText(configJsonPath))
				{
					streamWriter.WriteLine(tempObject.Print(JSONObject.JSONPretty.NotPretty));
				}

				WorkshopUploader.currentConfigFile = tempObject;
				return;
			}

			WorkshopUploader.currentConfigFile = LoadConfigFromFile(configJsonPath);
		}

		/// <summary>
		/// Reads the file, collapses every doubled backslash into a single one, then parses the
		/// text. A missing file yields an empty JSONObject rather than an error.
		/// </summary>
		public static JSONObject LoadConfigFromFile(string path)
		{
			if (File.Exists(path))
			{
				string wholeTextFile = System.IO.File.ReadAllText(path);
				if (wholeTextFile.Contains("\\\\"))
				{
					wholeTextFile = wholeTextFile.Replace("\\\\", "\\");
				}

				return JSONObject.Create(wholeTextFile, -2, false, false);
			}
			else
			{
				return JSONObject.Create();
			}
		}

		/// <summary>
		/// Rebuilds the tree: the root node is the folder itself, files are added before subfolders
		/// at every level, and the recursion runs depth first. State image 0 marks folders and 1
		/// marks files; each Tag is the full path.
		/// </summary>
		public void LoadDirectory(string Dir)
		{
			// Sets both the text box and the static mod path, so callers that pass a directory
			// also change the current mod.
			textBox1.Text = Dir;
			WorkshopUploader.currentlyViewingMod = textBox1.Text;
			treeView1.Nodes.Clear();
			DirectoryInfo di = new DirectoryInfo(Dir);
			TreeNode tds = treeView1.Nodes.Add(di.Name);
			tds.Tag = di.FullName;
			tds.StateImageIndex = 0;

			this.LoadFiles(Dir, tds);
			this.LoadSubDirectories(Dir, tds);

			tds.ExpandAll();
		}

		private void WorkshopUploader_Load(object sender, EventArgs e)
		{
			WorkshopUploader.get = this;

			// Saved settings get the same doubled-backslash collapse as config files before
			// parsing; with no file, an empty object is used.
			if (File.Exists(modManagerSavedInfo))
			{
				string wholeTextFile = System.IO.File.ReadAllText(modManagerSavedInfo);
				if (wholeTextFile.Contains("\\\\")) { wholeTextFile = wholeTextFile.Replace("\\\\", "\\"); }
				WorkshopUploader.savedInfo = new JSONObject(wholeTextFile, -2, false, false);
			}
			else
			{
				WorkshopUploader.savedInfo = new JSONObject();
			}

			// The base folder is shown first; a remembered "lastOpened" path below replaces it and
			// loads that mod.
			textBox1.Text = modsBaseFolder;

			// Both editors fill the area and start hidden, since only one editor panel is shown at
			// a time.
			itemEditor1.Dock = DockStyle.Fill;
			this.itemEditor1.Hide();

			luaEditor1.Dock = DockStyle.Fill;
			this.luaEditor1.Hide();

			if (this.luaEditor1 != null)
			{
				this.luaEditor1.LoadCustomSyntaxHighlighter();
			}

			if (!Directory.Exists(modsBaseFolder))
			{
				Directory.CreateDirectory(modsBaseFolder);
			}

			var lastOpened = WorkshopUploader.savedInfo.GetString("lastOpened", string.Empty);
			if (!string.IsNullOrEmpty(lastOpened))
			{
				this.textBox1.Text = lastOpened;
				this.LoadFromTextBox();
			}
		}

		/// <summary>
		/// The settings file is deleted and then rewritten in compact JSON from savedInfo.
		/// </summary>
		public void SaveInfo()
		{
			if (File.Exists(modManagerSavedInfo))
			{
				File.Delete(modManagerSavedInfo);
			}

			if (!File.Exists(modManagerSavedInfo))
			{
				using (var textFileCreate = File.CreateText(modManagerSavedInfo))
				{
					textFileCreate.Write(WorkshopUploader.savedInfo.Print(JSONObject.JSONPretty.NotPretty));
				}
			}
		}

		/// <summary>
		/// Recursive walk: for each subfolder it adds a node, its files, then its own subfolders,
		/// so deep trees follow the disk layout exactly.
		/// </summary>
		private void LoadSubDirectories(string dir, TreeNode td)
		{
			string[] subdirectoryEntries = Directory.GetDirectories(dir);
			foreach (string subdirectory in subdirectoryEntries)
			{
				DirectoryInfo di = new DirectoryInfo(subdirectory);
				TreeNode tds = td.Nodes.Add(di.Name);
				tds.StateImageIndex = 0;
				tds.Tag = di.FullName;
				LoadFiles(subdirectory, tds);
				LoadSubDirectories(subdirectory, tds);
				UpdateProgress();
			}
		}
		private void LoadFiles(string dir, TreeNode td)
		{
			// The "*.*" pattern lists every file in this folder only; subfolders are handled by
			// LoadSubDirectories.
			string[] Files = Directory.GetFiles(dir, "*.*");
			foreach (string file in Files)
			{
				FileInfo fi = new FileInfo(file);
				TreeNode tds = td.Nodes.Add(fi.Name);
				tds.Tag = fi.FullName;
				tds.StateImageIndex = 1;
				UpdateProgress();
			}

		}

		private void UpdateProgress()
		{

		}

	

		/// <summary>
		/// The tooltip shows the hovered node's full path and is only reassigned when the node
		/// changes, so moving within one node does not reset it.
		/// </summary>
		private void treeView1_MouseMove(object sender, MouseEventArgs e)
		{
			TreeNode node = this.treeView1.GetNodeAt(e.X, e.Y);
			if (node != null && node.Tag != null)
			{
				if (node.Tag.ToString() != this.toolTip1.GetToolTip(this.treeView1))
				{
					this.toolTip1.SetToolTip(this.treeView1, node.Tag.ToString());
				}
			}
			else
			{
				this.toolTip1.SetToolTip(this.treeView1, "");
			}
		}

		/// <summary>
		/// Writes every buffered editor text to its path, clears the dirty marker on the matching
		/// node, then empties the buffer.
		/// </summary>
		public void SaveAll()
		{
			foreach (var pair in LuaEditor.textInEditorMemory)
			{
				File.WriteAllText(pair.Key, pair.Value);
				WorkshopUploader.SetDirty(pair.Key);
			}
			LuaEditor.textInEditorMemory.Clear();
		}


		/// <summary>
		/// Finds the node whose Tag equals path exactly; status true shows "name *" in brown, false
		/// restores the plain name in black. Example: tag C:\M\a.lua with true gives "a.lua *".
		/// </summary>
		public static void SetDirty(string path, bool status = false)
		{
			if (WorkshopUploader.get == null)
			{
				return;
			}
			TreeNode findNode = null;

			// FromID searches only below each root, so the root node itself is never matched.
			foreach (TreeNode treeNode in get.treeView1.Nodes)
			{
				findNode = WorkshopUploader.FromID(path, treeNode);
				if (findNode != null)
				{
					break;
				}
			}
			if (findNode != null)
			{
				var directoryInfo = new DirectoryInfo((string)findNode.Tag);
				findNode.Text = status ? string.Format("{0} *", directoryInfo.Name) : directoryInfo.Name;
				findNode.ForeColor = status ? System.Drawing.Color.Brown : System.Drawing.Color.Black;
			}
			
		}

		private void kryptonTreeView1_AfterSelect(object sender, TreeViewEventArgs e)
		{
			
		}

		private void createOrEditNewMod1_Load(object sender, EventArgs e)
		{
			this.createOrEditNewMod1.Hide();
		}

		private void treeView1_AfterSelect(object sender, TreeViewEventArgs e)
		{
			
		}

		/// <summary>
		/// Returns the text after the last occurrence of character, e.g. "a/b/c.txt" with "/" gives
		/// "c.txt"; when absent LastIndexOf is -1, pos becomes 0 and the whole string returns.
		/// </summary>
		string GetAfterLastCharacter(string str, string character)
		{
			int pos = str.LastIndexOf(character) + 1;
			return str.Substring(pos, str.Length - pos);
		}

		/// <summary>
		/// Hides all three editors so that whichever is shown next is the only visible one.
		/// </summary>
		public void HideAllUserControls()
		{
			itemEditor1.Hide();
			luaEditor1.Hide();
			createOrEditNewMod1.Hide();
		}
	

		/// <summary>
		/// Depth-first search comparing each Tag with Equals; the first match in tree order wins
		/// and null means not found.
		/// </summary>
		public static TreeNode FromID(string itemId, TreeNode rootNode)
		{
			foreach (TreeNode node in rootNode.Nodes)
			{
				if (node.Tag.Equals(itemId))
				{
					return node;
				}
				TreeNode wantedNode = FromID(itemId, node);
				if (wantedNode != null)
				{
					return wantedNode;
				}
			}
			return null;
		}


		/// <summary>
		/// Chooses a viewer by path: config.json opens the mod editor, .lua opens the Lua editor,
		/// .json under an "items" folder opens the item editor, and other .json opens the Lua
		/// editor in JSON mode.
		/// </summary>
		private void treeView1_NodeDoubleClick(object sender, TreeNodeMouseClickEventArgs e)
		{
			try
			{
				var nodePath = (string)e.Node.Tag;
				if (Path.GetFileName((string)e.Node.Tag) == "config.json")
				{
					this.HideAllUserControls();
					this.createOrEditNewMod1.LoadTextInto((string)e.Node.Tag);
					this.createOrEditNewMod1.Show();
					return;
				}
				else if (Path.GetExtension((string)e.Node.Tag) == ".lua")
				{
					// When LoadTextInto returns false the editor is not shown and control falls
					// through to the default-program launch below.
					if (this.luaEditor1.LoadTextInto((string)e.Node.Tag))
					{
						this.HideAllUserControls();

						this.luaEditor1.SetLuaEditor();
						this.luaEditor1.Show();
						return;
					}
				}
				else if (Path.GetExtension((string)e.Node.Tag) == ".json")
				{
					// If this is an item json, use my cool item editor.
					if (this.PathIsChildOfFolder(nodePath, "items"))
					{
						itemEditor1.filePathEditing = nodePath;
						itemEditor1.LoadFile();
						this.HideAllUserControls();
						itemEditor1.Show();
						return;
					}
					else
					{
						if (this.luaEditor1.LoadTextInto((string)e.Node.Tag))
						{
							this.HideAllUserControls();

							this.luaEditor1.SetJsonEditor();
							this.luaEditor1.Show();
							//Stop it from auto-setting isChanged to true.
							this.luaEditor1.fctb.IsChanged = false;
							return;
						}
					}
				}
				// Open file with default program
				if (((string)e.Node.Tag).Contains("."))
				{
					// Any path containing a dot, which can include a folder name, is handed to the
					// shell; a Win32Exception from this is shown as "File not found."
					System.Diagnostics.Process.Start((string)e.Node.Tag);
				}
			}
			catch (System.ComponentModel.Win32Exception)
			{
				MessageBox.Show("File not found.");
			}
		}

		/// <summary>
		/// Same JSON-mode opening as the double-click branch, for callers outside the tree.
		/// </summary>
		public void LoadAsJSON(string filePath)
		{
			if (this.luaEditor1.LoadTextInto(filePath))
			{
				this.HideAllUserControls();

				this.luaEditor1.SetJsonEditor();
				this.luaEditor1.Show();
				//Stop it from auto-setting isChanged to true.
				this.luaEditor1.fctb.IsChanged = false;
			}
		}

		/// <summary>
		/// Lowercases the path and tests for "\folder\" or "/folder/" anywhere in it, so folder
		/// must be passed in lowercase; C:\Mod\Items\a.json matches "items", and so does any path
		/// with an ancestor of that name.
		/// </summary>
		public bool PathIsChildOfFolder(string pathToFile, string folder)
		{
			return pathToFile.ToLower().Contains(string.Format("\\{0}\\", folder)) || pathToFile.ToLower().Contains(string.Format("/{0}/", folder));
		}

		private void luaEditor1_Load(object sender, EventArgs e)
		{

		}

		private void clearFolderButton_Click(object sender, EventArgs e)
		{
		}

		private void itemEditor1_Load(object sender, EventArgs e)
		{

		}


		/// <summary>
		/// All of these folders are built once from the user profile under AppData\LocalLow; Load
		/// creates modsBaseFolder if it is missing.
		/// </summary>
		public static string myCreatedModsBaseFolder = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\\AppData\\LocalLow\\GaldaDex\\GardenPaws\\MyCreatedModPacks";
		public static string packedModsBaseFolder = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\\AppData\\LocalLow\\GaldaDex\\GardenPaws\\PackedMods";
		public static string installedModsBaseFolder = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\\AppData\\LocalLow\\GaldaDex\\GardenPaws\\InstalledMods";
		public static string modsBaseFolder = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\\AppData\\LocalLow\\GaldaDex\\GardenPaws\\Mods";
		/// <summary>
		/// Settings file read in Load and rewritten by SaveInfo; it holds the "lastOpened" mod
		/// path.
		/// </summary>
		public static string modManagerSavedInfo = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + "\\AppData\\LocalLow\\GaldaDex\\GardenPaws\\modmanager.json";


		/// <summary>
		/// Root folder of the open mod; every add, create, refresh and config path is built from
		/// it.
		/// </summary>
		public static string currentlyViewingMod;
		/// <summary>
		/// Config parsed or created by LoadConfigFile for the open mod.
		/// </summary>
		public static JSONObject currentConfigFile;
		/// <summary>
		/// Settings loaded in Load and written out by SaveInfo.
		/// </summary>
		public static JSONObject savedInfo;
	}
}
