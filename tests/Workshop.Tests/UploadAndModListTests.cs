/*
 * Drives the workshop program's WinForms screens in process to upload a hand-made mod and to
 * install, uninstall and list mods. It checks the folders and item.json files written under the
 * folder named by STEAM_STANDIN_FOLDER. The constructor gives each test a fresh temporary root,
 * writes a mod there, points WorkshopUploader's static folder fields at it and sets the
 * environment variables; Dispose frees the forms and deletes the root. Start mirrors Main, Upload
 * clicks the info form's upload button while WorkshopTests.Answering replies to message boxes, and
 * RowMenu right-clicks a grid row and picks a menu item.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Ionic.Zip;
using ModManager;
using Xunit;

// The workshop program's forms share static state: its tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Uploads a hand-made mod from its info form and works the mod list, on the Steam stand-in (its items in a
// temporary folder), running or not as each test starts it. Runs under Mono + Xvfb with MONO_IOMAP=all.
public class UploadAndModListTests : IDisposable
{
	/// <summary>
	/// A new GUID per instance, and xUnit makes one instance per test, so every test gets its own
	/// root.
	/// </summary>
	readonly string root = Path.Combine(Path.GetTempPath(), "workshop-" + Guid.NewGuid().ToString("N"));
	readonly string mod, store, packed, installed, explorerLog;
	/// <summary>
	/// Each Form1 that Start shows, disposed in Dispose.
	/// </summary>
	readonly List<Form> forms = new List<Form>();

	public UploadAndModListTests()
	{
		mod = Path.Combine(root, "Mods", "Hats");
		store = Path.Combine(root, "steam");
		packed = Path.Combine(root, "PackedMods");
		installed = Path.Combine(root, "InstalledMods");
		explorerLog = Path.Combine(root, "explorer.log");
		Directory.CreateDirectory(Path.Combine(mod, "items"));
		string preview = Path.Combine(root, "preview.png");
		// A 4×4 PNG that config.json names as imagepath; the first upload test expects it stored
		// as preview.png beside the item.
		using (var bitmap = new Bitmap(4, 4)) bitmap.Save(preview, System.Drawing.Imaging.ImageFormat.Png);
		// The tags "clothing,other" are expected back as the JSON array ["clothing","other"], and
		// state public as visibility public.
		File.WriteAllText(Path.Combine(mod, "config.json"), "{\"name\":\"Hats\",\"author\":\"Ann\",\"description\":\"Two hats\",\"state\":\"public\",\"tags\":\"clothing,other\",\"imagepath\":\"" + preview + "\"}");
		File.WriteAllText(Path.Combine(mod, "g_main.lua"), "function OnTemplate()\nend\n");
		File.WriteAllText(Path.Combine(mod, "items", "Hat.json"), "{\"id\":\"Hat\"}");
		// notes.exe is empty and must stay out of the pack, which the first upload test expects to
		// hold only config.json, g_main.lua and items/Hat.json.
		File.WriteAllText(Path.Combine(mod, "notes.exe"), "");
		WorkshopUploader.modsBaseFolder = Path.Combine(root, "Mods");
		WorkshopUploader.modManagerSavedInfo = Path.Combine(root, "modmanager.json");
		// lastOpened points at the Hats folder; the first uploaded item carries that mod's title
		// and description.
		File.WriteAllText(WorkshopUploader.modManagerSavedInfo, "{\"lastOpened\":\"" + mod + "\"}");
		WorkshopUploader.myCreatedModsBaseFolder = Path.Combine(root, "MyCreatedModPacks");
		WorkshopUploader.packedModsBaseFolder = packed;
		WorkshopUploader.installedModsBaseFolder = installed;
		// Environment variables are process-wide and outlive the test; every constructor
		// overwrites them with its own root.
		Environment.SetEnvironmentVariable("STEAM_STANDIN_FOLDER", store);
		Environment.SetEnvironmentVariable("EXPLORER_LOG", explorerLog);
	}

	public void Dispose()
	{
		// Forms are disposed before their root folder is deleted.
		forms.ForEach(f => f.Dispose());
		Directory.Delete(root, true);
	}

	static T Field<T>(object o, string name) { return WorkshopTests.Field<T>(o, name); }

	// Starts the program as its Main does, with Steam running or not.
	Form1 Start(bool steamRunning)
	{
		// Setting null removes the variable, so only "1" marks Steam as running.
		Environment.SetEnvironmentVariable("STEAM_STANDIN_RUNNING", steamRunning ? "1" : null);
		Program.Start();
		var form = new Form1();
		forms.Add(form);
		form.Show();
		return form;
	}

	/// <summary>
	/// Read anew on each use from whatever instance WorkshopUploader.get returns at that moment.
	/// </summary>
	static CreateOrEditNewMod Info { get { return Field<CreateOrEditNewMod>(WorkshopUploader.get, "createOrEditNewMod1"); } }

	static string[] Upload(params object[] replies)
	{
		// The tests compare the result with the texts of the message boxes shown, one reply per
		// box in order; an empty result means no box appeared.
		return WorkshopTests.Answering(() => Field<Button>(Info, "kryptonButton2").PerformClick(), replies);
	}

	/// <summary>
	/// Each stored item sits in a subfolder named by its id, holding item.json; the first item gets
	/// id 1.
	/// </summary>
	string StoredItem(int id) { return File.ReadAllText(Path.Combine(store, id.ToString(), "item.json")); }

	[Fact]
	public void Upload_PacksTheModPublishesItAndASecondUploadUpdatesTheItem()
	{
		var form = Start(true);
		Assert.Equal(new[] { "This workshop item was successfully created!" }, Upload(DialogResult.OK));
		var page = Field<UploadingWindow>(form, "uploadingWindow");
		// The uploading window ends at 100 of 100, and the uploader form is visible again
		// afterwards.
		Assert.Equal(100, Field<ProgressBar>(page, "progressBar1").Value);
		Assert.Equal("Uploading file to steam workshop 100 / 100", Field<Label>(page, "label1").Text);
		Assert.True(WorkshopUploader.get.Visible);

		// Names are sorted ordinally so the assert does not depend on zip entry order.
		string pack = Path.Combine(root, "MyCreatedModPacks", "Hats.gpmod");
		using (var zip = ZipFile.Read(pack))
			Assert.Equal(new[] { "config.json", "g_main.lua", "items/Hat.json" }, zip.EntryFileNames.OrderBy(n => n, StringComparer.Ordinal));
		// The content stored for item 1 must be byte-for-byte the pack written locally.
		Assert.Equal(File.ReadAllBytes(pack), File.ReadAllBytes(Path.Combine(store, "1", "content", "Hats.gpmod")));
		Assert.True(File.Exists(Path.Combine(store, "1", "preview.png")));
		foreach (var part in new[] { "\"title\":\"Hats\"", "\"description\":\"Two hats\"", "\"visibility\":\"public\"", "\"tags\":[\"clothing\",\"other\"]" })
			Assert.Contains(part, StoredItem(1));

		// A changed description sent by a second upload must update item 1 instead of adding a
		// folder.
		Field<RichTextBox>(Info, "DescriptionTextBox").Text = "Three hats";
		Upload(DialogResult.OK);
		Assert.Single(Directory.GetDirectories(store));
		Assert.Contains("\"description\":\"Three hats\"", StoredItem(1));
	}

	[Fact]
	public void Upload_SendsTheChosenVisibilityAndTags()
	{
		Start(true);
		// Unchecking the three tag boxes must send tags as null, and the private radio sends
		// visibility private.
		foreach (var box in new[] { "clothingCB", "otherCB", "itemsCB" }) Field<CheckBox>(Info, box).Checked = false;
		Field<RadioButton>(Info, "PrivateRadioButton").Checked = true;
		Upload(DialogResult.OK);
		Assert.Contains("\"visibility\":\"private\",\"tags\":null", StoredItem(1));
	}

	[Fact]
	public void Upload_WithoutSteam_SaysSo()
	{
		var form = Start(false);
		// With Steam not running, no message box appears; the reason shows in the uploading window
		// and no pack is written.
		Assert.Empty(Upload());
		Assert.True(Field<UploadingWindow>(form, "uploadingWindow").Visible);
		Assert.Equal("Steam is not running: the mod can't be uploaded.", Field<Label>(Field<UploadingWindow>(form, "uploadingWindow"), "label1").Text);
		Assert.False(File.Exists(Path.Combine(root, "MyCreatedModPacks", "Hats.gpmod")));

		// Steam quits after the start: the query fails, the upload ends with a message and goes back to the editor.
		Environment.SetEnvironmentVariable("STEAM_STANDIN_RUNNING", "1");
		Program.Start();
		Steamworks.SteamClient.Shutdown();
		// The uploading window is still showing from the first attempt; choosing Mod Editor brings
		// the info form back before the next click.
		ChooseMenu(form, "Mod Editor");
		// Single asserts exactly one box, whose text starts with this.
		Assert.StartsWith("Can't create workshop item!", Upload(DialogResult.OK).Single());
		Assert.True(WorkshopUploader.get.Visible);
		// No store folder at all means nothing was published.
		Assert.False(Directory.Exists(store));
	}

	// Mod list fixtures: packs in PackedMods, installed mods, and Steam items (subscribed or not) with their files.
	static void Pack(string file, string name, params string[] otherEntries)
	{
		// Each pack holds a config.json with the given name, plus one entry containing "x" for
		// each extra name, used as given even when it starts with "../".
		Directory.CreateDirectory(Path.GetDirectoryName(file));
		using (var zip = new ZipFile())
		{
			zip.AddEntry("config.json", "{\"name\":\"" + name + "\",\"author\":\"Ann\"}");
			foreach (var entry in otherEntries) zip.AddEntry(entry, "x");
			zip.Save(file);
		}
	}

	void Installed(string name, DateTime changed)
	{
		Directory.CreateDirectory(Path.Combine(installed, name));
		File.WriteAllText(Path.Combine(installed, name, "config.json"), "{\"name\":\"" + name + "\",\"author\":\"Ann\"}");
		// Set after config.json is written, because writing the file changes the folder's time
		// again. Inst gets now and Old a far earlier time; the list expects Installed for Inst and
		// Old Installed for Old.
		Directory.SetLastWriteTime(Path.Combine(installed, name), changed);
	}

	void SteamItem(int id, string name, bool subscribed)
	{
		Directory.CreateDirectory(Path.Combine(store, id.ToString()));
		// owner, subscribed flag and created and updated times go into item.json; content holds a
		// pack of the same name.
		File.WriteAllText(Path.Combine(store, id.ToString(), "item.json"), "{\"id\":" + id + ",\"title\":\"" + name + "\",\"owner\":5,\"subscribed\":" + (subscribed ? "true" : "false") + ",\"created\":\"2025-01-01T00:00:00\",\"updated\":\"2025-06-01T00:00:00\"}");
		Pack(Path.Combine(store, id.ToString(), "content", name + ".gpmod"), name);
	}

	ModList ShowModList(bool steamRunning)
	{
		// Local is only packed, Inst is packed and installed, Sub and Old are subscribed with Old
		// also installed, and Other is not subscribed.
		Pack(Path.Combine(packed, "Local.gpmod"), "Local");
		Pack(Path.Combine(packed, "Inst.gpmod"), "Inst");
		Installed("Inst", DateTime.Now);
		SteamItem(7, "Sub", true);
		SteamItem(8, "Old", true);
		Installed("Old", new DateTime(2020, 1, 1));
		SteamItem(9, "Other", false);
		return OpenModList(Start(steamRunning));
	}

	static void ChooseMenu(Form1 form, string text)
	{
		Field<MenuStrip>(form, "menu").Items.Cast<ToolStripMenuItem>().First(m => m.Text == text).PerformClick();
	}

	static ModList OpenModList(Form1 form)
	{
		ChooseMenu(form, "Mod List");
		return Field<ModList>(form, "modList");
	}

	static DataGridView Grid(ModList list) { return Field<DataGridView>(list, "ModGridView"); }

	static string[] Rows(ModList list)
	{
		// Each row becomes "name=status" from cell 1 and cell 0, sorted ordinally; for example the
		// pack Local that is not installed gives "Local=Local".
		return Grid(list).Rows.Cast<DataGridViewRow>().Select(r => r.Cells[1].Value + "=" + r.Cells[0].Value).OrderBy(s => s, StringComparer.Ordinal).ToArray();
	}

	// Right-clicks the row of the named mod and clicks an item of the menu it opens (closed as soon as it is open:
	// Mono's menu tracks the mouse until then).
	static void RowMenu(ModList list, string name, string item)
	{
		var grid = Grid(list);
		// The display rectangle of the name cell in the named row; First throws when no row has
		// that name.
		var cell = grid.GetCellDisplayRectangle(1, grid.Rows.Cast<DataGridViewRow>().First(r => (string)r.Cells[1].Value == name).Index, false);
		// active_tracker is a non-public Mono field on Control; the TopMenu of its value is the
		// menu left open.
		var tracker = typeof(Control).GetField("active_tracker", BindingFlags.NonPublic | BindingFlags.Instance);
		Menu menu = null;
		// Mono's menu loop runs no timers, but it does run what is invoked: a worker watches for the menu and closes it.
		var watcher = new System.Threading.Thread(() =>
		{
			// Polls every 20 ms, walking from the grid up through its parents until one has a
			// tracker with a menu.
			while (menu == null)
			{
				for (Control c = grid; c != null && menu == null; c = c.Parent)
				{
					object t = tracker.GetValue(c);
					if (t != null) menu = (Menu)t.GetType().GetField("TopMenu", BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance).GetValue(t);
				}
				System.Threading.Thread.Sleep(20);
			}
			// BeginInvoke queues Hide on the UI thread, where the menu loop runs it; that ends the
			// loop so OnMouseClick can return.
			grid.BeginInvoke((Action)(() => typeof(ContextMenu).GetMethod("Hide", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(menu, null)));
		});
		watcher.Start();
		// A right click 5 pixels inside the cell, sent straight to OnMouseClick; the call blocks
		// in the menu loop until the watcher hides the menu.
		typeof(Control).GetMethod("OnMouseClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(grid, new object[] { new MouseEventArgs(MouseButtons.Right, 1, cell.X + 5, cell.Y + 5, 0) });
		watcher.Join();
		// menu is set once Join returns, so the item is clicked by text while the menu is no
		// longer showing.
		menu.MenuItems.Cast<MenuItem>().First(m => m.Text == item).PerformClick();
	}

	[Theory]
	[InlineData(true, "Inst=Installed", "Local=Local", "Old=Old Installed", "Sub=Downloaded")]
	[InlineData(false, "Inst=Installed", "Local=Local")]
	public void ModList_ShowsLocalInstalledAndSubscribedMods(bool steamRunning, params string[] expected)
	{
		// With Steam off only the two packs show; Other never shows because it is not subscribed.
		Assert.Equal(expected, Rows(ShowModList(steamRunning)));
	}

	[Fact]
	public void ModList_InstallsUninstallsRefreshesAndShowsInExplorer()
	{
		var list = ShowModList(true);
		// Install extracts the pack into InstalledMods/Local, and the row's status turns from
		// Local to Installed.
		Assert.Equal(new[] { "Mod installed successfully" }, WorkshopTests.Answering(() => RowMenu(list, "Local", "Install"), DialogResult.OK));
		Assert.True(File.Exists(Path.Combine(installed, "Local", "config.json")));
		Assert.Contains("Local=Installed", Rows(list));

		// Answering No keeps the folder; the next try answers Yes and then OK, and the row goes
		// back to Local.
		WorkshopTests.Answering(() => RowMenu(list, "Local", "Uninstall"), DialogResult.No);
		Assert.True(Directory.Exists(Path.Combine(installed, "Local")));
		Assert.Equal(new[] { "Would you like to uninstall the mod?", "Mod uninstalled successfully" },
			WorkshopTests.Answering(() => RowMenu(list, "Local", "Uninstall"), DialogResult.Yes, DialogResult.OK));
		Assert.False(Directory.Exists(Path.Combine(installed, "Local")));
		Assert.Contains("Local=Local", Rows(list));

		// A pack added after the list opened shows only after Refresh.
		Pack(Path.Combine(packed, "New.gpmod"), "New");
		RowMenu(list, "Local", "Refresh");
		Assert.Contains("New=Local", Rows(list));

		RowMenu(list, "Local", "Show in Explorer");
		// Waits up to 100 × 50 ms for the file named by EXPLORER_LOG, which must then hold the
		// PackedMods path.
		for (int i = 0; i < 100 && !File.Exists(explorerLog); i++) System.Threading.Thread.Sleep(50);
		Assert.Equal(packed, File.ReadAllText(explorerLog).Trim());
	}

	[Fact]
	public void Install_OverAnExistingFolder_AsksFirst_AndRefusesEntriesPointingOutside()
	{
		// The pack has an entry pointing above its folder and a normal nested one; the installed
		// folder already exists with stale.txt.
		Pack(Path.Combine(packed, "Evil.gpmod"), "Evil", "../escaped.txt", "icons/a.png");
		Directory.CreateDirectory(Path.Combine(installed, "Evil"));
		File.WriteAllText(Path.Combine(installed, "Evil", "stale.txt"), "");
		var list = OpenModList(Start(false));
		// The existing folder brings an overwrite question first; after Yes, stale.txt is gone.
		Assert.Equal(new[] { "Would you like to overwrite the folder?", "Mod installed successfully" },
			WorkshopTests.Answering(() => RowMenu(list, "Evil", "Install"), DialogResult.Yes, DialogResult.OK));
		// Paths are made relative to the mod folder and use '/', so the list compares the same
		// with either separator.
		Assert.Equal(new[] { "config.json", "icons/a.png" }, Directory.GetFiles(Path.Combine(installed, "Evil"), "*", SearchOption.AllDirectories)
			.Select(f => f.Substring(Path.Combine(installed, "Evil").Length + 1).Replace('\\', '/')).OrderBy(f => f, StringComparer.Ordinal));
		// The "../escaped.txt" entry must not be written beside the mod folder.
		Assert.False(File.Exists(Path.Combine(installed, "escaped.txt")));
	}
}
