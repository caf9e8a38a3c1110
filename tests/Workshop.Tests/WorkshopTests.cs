/*
 * Drives the workshop program's editor through its real controls and checks the files it writes
 * and the tree it shows. Each test gets a fresh temp folder holding one mod, MyMod, with a script,
 * an item and a quest, and points the program's static paths at it. Start builds the main form,
 * and Tree and Field read private controls by reflection. Raise and MenuClick stand in for mouse
 * clicks on tree nodes. Answering runs a click while a timer answers each modal dialog it opens
 * from a queue of replies, and returns the message-box texts.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using FastColoredTextBoxNS;
using ModManager;
using Xunit;

// Drives the workshop program's own controls, as a user would, on a hand-made mods folder, answering
// its dialogs. Runs under Mono + Xvfb with MONO_IOMAP=all (the program builds "\" paths).
public class WorkshopTests : IDisposable
{
	/// <summary>
	/// A new folder per test instance, so tests never see each other's files; Dispose deletes all
	/// of it.
	/// </summary>
	readonly string root = Path.Combine(Path.GetTempPath(), "workshop-" + Guid.NewGuid().ToString("N"));
	readonly string mod, explorerLog;
	readonly List<Form> forms = new List<Form>();

	/// <summary>
	/// Climbs from the test binaries' folder to the first ancestor holding stubs/explorer and puts
	/// that folder first on PATH, ahead of everything else, for the whole run.
	/// </summary>
	static WorkshopTests()
	{
		string dir = AppDomain.CurrentDomain.BaseDirectory;
		while (!Directory.Exists(Path.Combine(dir, "stubs", "explorer"))) dir = Path.GetDirectoryName(dir);
		Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "stubs", "explorer") + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));
	}

	public WorkshopTests()
	{
		// The mod has a script, an item and a quest; the tests below count on exactly these files
		// and their contents.
		mod = Path.Combine(root, "Mods", "MyMod");
		Directory.CreateDirectory(Path.Combine(mod, "items"));
		Directory.CreateDirectory(Path.Combine(mod, "quests"));
		File.WriteAllText(Path.Combine(mod, "g_main.lua"), "function OnTemplate()\nend\n");
		File.WriteAllText(Path.Combine(mod, "items", "Hat.json"), "{\"id\":\"Hat\",\"buy\":1000,\"hasGlitter\":false}");
		File.WriteAllText(Path.Combine(mod, "quests", "Q1.json"), "{\"id\":\"Q1\"}");
		// These are static fields of the program, so every test sets them again before any form is
		// made.
		WorkshopUploader.modsBaseFolder = Path.Combine(root, "Mods");
		WorkshopUploader.modManagerSavedInfo = Path.Combine(root, "modmanager.json");
		// The editor's memory of unsaved text is static too; clearing it keeps one test's edits
		// out of the next.
		LuaEditor.textInEditorMemory.Clear();
		explorerLog = Path.Combine(root, "explorer.log");
		// Read back by TreeMenus_RefreshAndShowInExplorer to see which folder "Show in Explorer"
		// asked for.
		Environment.SetEnvironmentVariable("EXPLORER_LOG", explorerLog);
	}

	public void Dispose()
	{
		forms.ForEach(f => f.Dispose());
		Directory.Delete(root, true);
	}

	internal static T Field<T>(object o, string name)
	{
		// Looks on the runtime type first, then on each base type in turn, so private fields
		// declared in a base class are found too.
		for (var type = o.GetType(); ; type = type.BaseType)
		{
			var field = type.GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
			if (field != null) return (T)field.GetValue(o);
		}
	}

	static WorkshopUploader Editor { get { return WorkshopUploader.get; } }
	static TreeView Tree { get { return Field<TreeView>(Editor, "treeView1"); } }

	Form1 Start(bool withModOpen = true)
	{
		// Writes the program's saved "last opened" record with backslashes escaped for JSON, so
		// the new form opens MyMod at start.
		if (withModOpen) File.WriteAllText(WorkshopUploader.modManagerSavedInfo, "{\"lastOpened\":\"" + mod.Replace("\\", "\\\\") + "\"}");
		var form = new Form1();
		// Kept so Dispose can dispose every form a test opened, including a second one made by a
		// restart.
		forms.Add(form);
		form.Show();
		return form;
	}

	static string[] TreeFiles()
	{
		var names = new List<string>();
		Action<TreeNode> walk = null;
		// Depth-first: a node's text is added before the texts of its children.
		walk = n => { names.Add(n.Text); foreach (TreeNode c in n.Nodes) walk(c); };
		foreach (TreeNode n in Tree.Nodes) walk(n);
		return names.ToArray();
	}

	TreeNode Node(string relative)
	{
		// Finds a node by the file's full path, searching under the root node, which is the open
		// mod.
		return WorkshopUploader.FromID(Path.Combine(mod, relative), Tree.Nodes[0]);
	}

	static void Raise(string handler, TreeNode node, MouseButtons button)
	{
		// Calls the TreeView's protected handler as a real click would: one click for the right
		// button, two for any other, at point (5, 5).
		typeof(TreeView).GetMethod(handler, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Tree, new object[] { new TreeNodeMouseClickEventArgs(node, button, button == MouseButtons.Right ? 1 : 2, 5, 5) });
	}

	// Right-clicks a tree node and clicks the menu item at path (e.g. "Add", "Add Face") of the menu it opened
	// (Mono's menu tracks the mouse until it is closed: it is closed as soon as it is open).
	static void MenuClick(TreeNode node, params string[] path)
	{
		// The root node (level 0) and the other nodes each have their own context menu.
		var menu = Field<ContextMenu>(Editor, node.Level == 0 ? "mainNodeContextMenu" : "OtherNodeContextMenu");
		// Hide is posted with BeginInvoke so it runs after the menu has opened; the handler comes
		// off again right after the click, so later popups stay open.
		EventHandler close = (s, e) => Tree.BeginInvoke((Action)(() => typeof(ContextMenu).GetMethod("Hide", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(menu, null)));
		menu.Popup += close;
		Raise("OnNodeMouseClick", node, MouseButtons.Right);
		menu.Popup -= close;
		Menu items = menu;
		// Walks down the menu by item text, one level per entry in path; the last item found is
		// the one clicked.
		foreach (var text in path) items = items.MenuItems.Cast<MenuItem>().First(m => m.Text == text);
		((MenuItem)items).PerformClick();
	}

	// Runs action and answers the modal dialogs it opens, in order: a DialogResult closes a message box,
	// a string picks a folder or is typed into an input box, a string[] picks files. Returns the messages shown.
	internal static string[] Answering(Action action, params object[] replies)
	{
		var shown = new List<string>();
		var answered = new HashSet<Form>();
		var queue = new Queue<object>(replies);
		int ticks = 0;
		// The timer ticks on the UI thread, so it still runs while action is blocked inside a
		// modal dialog's own message loop.
		using (var timer = new Timer { Interval = 50 })
		{
			timer.Tick += (s, e) =>
			{
				foreach (var f in Application.OpenForms.Cast<Form>().ToList())
				{
					// Each dialog is answered once; the answered set keeps a dialog that is still
					// closing from taking a second reply.
					if (!f.Visible || !f.Modal || answered.Contains(f)) continue;
					// Mono's file dialog makes thumbnails of the images in its folder: closing it before they are made can deadlock.
					if (f.GetType().Name == "DialogForm" && Field<CommonDialog>(f, "owner") is FileDialog && ++ticks % 10 != 0) continue;
					// With ticks counted only here, a file dialog is first answered on the tenth
					// tick it is seen, about half a second after it opens.
					answered.Add(f);
					if (f.GetType().Name == "MessageBoxForm")
					{
						shown.Add(Field<string>(f, "msgbox_text"));
						// A message box takes the next reply as its result, or Cancel when no
						// replies are left.
						f.DialogResult = queue.Count > 0 ? (DialogResult)queue.Dequeue() : DialogResult.Cancel;
						continue;
					}
					// Any other dialog with no reply left is cancelled.
					if (queue.Count == 0) { f.DialogResult = DialogResult.Cancel; continue; }
					var reply = queue.Dequeue();
					if (f.GetType().Name == "DialogForm")
					{
						var owner = Field<CommonDialog>(f, "owner");
						if (owner is FileDialog)
						{
							var files = (string[])reply;
							// One file goes in as it is; several are quoted and joined with
							// spaces, e.g. "a.png" "b.png", as the dialog's name box takes them.
							Field<ComboBox>(owner, "fileNameComboBox").Text = files.Length == 1 ? files[0] : string.Join(" ", files.Select(n => "\"" + n + "\""));
							// The file dialog closes through its own open button, so its result is
							// not set here.
							f.BeginInvoke((Action)Field<Button>(owner, "openSaveButton").PerformClick);
							continue;
						}
						((FolderBrowserDialog)owner).SelectedPath = (string)reply;
					}
					else f.Controls.OfType<TextBox>().First().Text = (string)reply;
					// A folder picker or an input box is accepted once its path or text has been
					// filled in.
					f.DialogResult = DialogResult.OK;
				}
			};
			timer.Start();
			action();
		}
		// Every reply given must have been used by a dialog.
		Assert.Empty(queue);
		return shown.ToArray();
	}

	string Image(string name)
	{
		string path = Path.Combine(root, "pictures", name);
		Directory.CreateDirectory(Path.GetDirectoryName(path));
		// A 4 by 4 PNG: just enough to be a real image file to pick in a dialog.
		using (var bitmap = new Bitmap(4, 4)) bitmap.Save(path, System.Drawing.Imaging.ImageFormat.Png);
		return path;
	}

	[Fact]
	public void OpenModFolder_ShowsItsFilesMakesItsConfigAndIsOpenedAgainAtTheNextStart()
	{
		// The program writes the Mods folder with "\" and the folder picker here answers with "/": it is still no mod.
		WorkshopUploader.modsBaseFolder = root + "\\Mods";
		Start(false);
		var choose = Field<Button>(Editor, "selectFolderButton");
		// Picking the Mods folder itself only shows this message, answered with OK, and nothing is
		// loaded.
		Assert.Equal(new[] { "Select Directory!!" }, Answering(() => choose.PerformClick(), Path.Combine(root, "Mods"), DialogResult.OK));
		Assert.Empty(Tree.Nodes);
		Assert.False(File.Exists(Path.Combine(root, "Mods", "config.json")));

		Answering(() => choose.PerformClick(), mod);
		// The tree lists the mod's root node, its folders and every file, plus the config.json the
		// program has just made.
		Assert.Equal(new[] { "Hat.json", "MyMod", "Q1.json", "config.json", "g_main.lua", "items", "quests" }, TreeFiles().OrderBy(n => n, StringComparer.Ordinal));
		Assert.Equal("{\"name\":\"\"}", File.ReadAllText(Path.Combine(mod, "config.json")).Trim());
		Assert.True(Field<CreateOrEditNewMod>(Editor, "createOrEditNewMod1").Visible);

		// Started without writing the saved record: the mod comes back only because the program
		// stored it itself when it was chosen.
		Start(false);
		Assert.Equal("MyMod", Tree.Nodes[0].Text);
	}

	[Theory]
	[InlineData("config.json", "createOrEditNewMod1", null)]
	[InlineData("g_main.lua", "luaEditor1", Language.Lua)]
	[InlineData("quests/Q1.json", "luaEditor1", Language.JSON)]
	[InlineData("items/Hat.json", "itemEditor1", null)]
	public void DoubleClickingAFile_OpensItInItsEditor(string file, string editor, Language? language)
	{
		// A named config lets the mod-info case check that the name is shown.
		File.WriteAllText(Path.Combine(mod, "config.json"), "{\"name\":\"Hats\"}");
		Start();
		Raise("OnNodeMouseDoubleClick", Node(file), MouseButtons.Left);
		foreach (var name in new[] { "createOrEditNewMod1", "luaEditor1", "itemEditor1" })
			Assert.Equal(name == editor, Field<Control>(Editor, name).Visible);
		var shown = Field<Control>(Editor, editor);
		if (shown is LuaEditor)
		{
			Assert.Equal(File.ReadAllText(Path.Combine(mod, file)), ((LuaEditor)shown).fctb.Text);
			Assert.Equal(language, ((LuaEditor)shown).fctb.Language);
			Assert.False(((LuaEditor)shown).fctb.IsChanged);
		}
		else if (shown is ItemEditor)
		{
			var rows = Field<DataGridView>(shown, "fields").Rows.Cast<DataGridViewRow>().Select(r => r.Cells[0].Value + "=" + r.Cells[1].Value);
			// One row per JSON field, in file order, with false written in lower case.
			Assert.Equal(new[] { "id=Hat", "buy=1000", "hasGlitter=false" }, rows);
		}
		else Assert.Equal("Hats", Field<TextBox>(shown, "modNameTextBox").Text);
	}

	[Fact]
	public void EditingTheModInfo_SavesItToConfigJson()
	{
		Start();
		var info = Field<CreateOrEditNewMod>(Editor, "createOrEditNewMod1");
		Field<TextBox>(info, "modNameTextBox").Text = "Hats";
		Field<TextBox>(info, "modAuthorTextBox").Text = "Ann";
		Field<RichTextBox>(info, "DescriptionTextBox").Text = "Two \"hats\"";
		Field<RadioButton>(info, "PublicRadio").Checked = true;
		// Checking FriendsOnly after Public leaves Public unchecked, which the last assertion
		// checks, and the state is saved as "friends".
		Field<RadioButton>(info, "FriendsOnlyRadio").Checked = true;
		Field<CheckBox>(info, "clothingCB").Checked = Field<CheckBox>(info, "otherCB").Checked = true;
		string preview = Image("preview.png");
		// Picking the preview image shows no message at all.
		Assert.Empty(Answering(() => Field<Button>(info, "SelectImage").PerformClick(), (object)new[] { preview }));
		Field<Button>(info, "SaveButton").PerformClick();

		var saved = WorkshopUploader.LoadConfigFromFile(Path.Combine(mod, "config.json"));
		// Checked tags are saved as one comma-joined string, and the image path is saved as it was
		// picked.
		Assert.Equal(new[] { "Hats", "Ann", "Two \"hats\"", "friends", "clothing,other", preview },
			new[] { "name", "author", "description", "state", "tags", "imagepath" }.Select(k => saved.GetString(k, null)));
		Assert.False(Field<RadioButton>(info, "PublicRadio").Checked);
	}

	[Fact]
	public void EditingAScript_MarksItAndSaveAllWritesIt()
	{
		var form = Start();
		Raise("OnNodeMouseDoubleClick", Node("g_main.lua"), MouseButtons.Left);
		Field<LuaEditor>(Editor, "luaEditor1").fctb.Text = "function OnTemplate()\n  print(1)\nend\n";
		// An unsaved change adds " *" to the node's text.
		Assert.Equal("g_main.lua *", Node("g_main.lua").Text);

		Field<MenuStrip>(form, "menu").Items.Cast<ToolStripMenuItem>().First(m => m.Text == "Save All").PerformClick();
		Assert.Equal("function OnTemplate()\n  print(1)\nend\n", File.ReadAllText(Path.Combine(mod, "g_main.lua")));
		Assert.Equal("g_main.lua", Node("g_main.lua").Text);
		// Save All writes the text to disk, takes the mark off and empties the unsaved-text
		// memory.
		Assert.Empty(LuaEditor.textInEditorMemory);
	}

	[Theory]
	[InlineData("Add Icon", "icons/a.png", "icons/b.png")]
	[InlineData("Add Paintbrush", "paintbrushes/a.png", "paintbrushes/b.png")]
	[InlineData("Add Face", "faces/a/a.png", "faces/b/b.png")]
	[InlineData("Add Skin", "skins/a/a.png", "skins/a/a.json", "skins/b/b.png", "skins/b/b.json")]
	public void AddingAssets_CopiesEveryChosenFileIntoTheMod(string menuItem, params string[] expected)
	{
		Start();
		string[] chosen = { Image("a.png"), Image("b.png") };
		// Both images are chosen at once in a single file dialog.
		Answering(() => MenuClick(Tree.Nodes[0], "Add", menuItem), (object)chosen);
		foreach (var file in expected)
		{
			Assert.True(File.Exists(Path.Combine(mod, file)), file);
			Assert.NotNull(Node(file));
		}
		// A skin gets its own folder and a JSON file whose texture is the image's name without its
		// extension.
		if (menuItem == "Add Skin")
			Assert.Equal("a", WorkshopUploader.LoadConfigFromFile(Path.Combine(mod, "skins/a/a.json")).GetString("texture", null));
		// A file added again is refused with a message, as the other assets are.
		Assert.Contains("already exists", Answering(() => MenuClick(Tree.Nodes[0], "Add", menuItem), (object)new[] { chosen[0] }).Single());
	}

	[Theory]
	[InlineData("New Global Script", "g_shop.lua", "g_shop.lua", "function OnTemplate()")]
	[InlineData("New Entity", "Cart.lua", "entities/Cart/Cart.lua", "function OnClone()")]
	[InlineData("New Item", "Scarf.json", "items/Scarf.json", "Scarf")]
	[InlineData("New Mail", "Hello.json", "mail/Hello.json", "Hello")]
	[InlineData("New Quest", "Find.json", "quests/Find.json", "Find")]
	[InlineData("New Crafting Recipe", "Bench.json", "crafting/Bench.json", "Bench")]
	public void NewFiles_AreMadeFromTheirTemplates(string menuItem, string name, string file, string expected)
	{
		Start();
		// The name typed into the input box becomes the file name; the menu item decides the
		// folder it goes in.
		Answering(() => MenuClick(Tree.Nodes[0], "New", menuItem), name);
		string path = Path.Combine(mod, file);
		Assert.NotNull(Node(file));
		if (name.EndsWith(".lua")) Assert.Contains(expected, File.ReadAllText(path));
		else Assert.Equal(expected, WorkshopUploader.LoadConfigFromFile(path).GetString("id", null));
		// A new item carries its name in "name" as well as in "id".
		if (menuItem == "New Item") Assert.Equal(expected, WorkshopUploader.LoadConfigFromFile(path).GetString("name", null));
	}

	[Fact]
	public void NewGlobalScript_WithoutTheG_Prefix_IsRefused()
	{
		Start();
		Assert.Equal(new[] { "Error! Global scripts MUST have names starting with g_" },
			Answering(() => MenuClick(Tree.Nodes[0], "New", "New Global Script"), "shop.lua", DialogResult.OK));
		Assert.False(File.Exists(Path.Combine(mod, "shop.lua")));
	}

	[Fact]
	public void TreeMenus_RefreshAndShowInExplorer()
	{
		Start();
		File.WriteAllText(Path.Combine(mod, "items", "Boot.json"), "{}");
		// Refresh from a child node also picks up a file added to its folder.
		MenuClick(Node("items/Hat.json"), "Refresh");
		Assert.NotNull(Node("items/Boot.json"));
		File.WriteAllText(Path.Combine(mod, "notes.txt"), "");
		MenuClick(Tree.Nodes[0], "Refresh");
		Assert.NotNull(Node("notes.txt"));

		MenuClick(Node("items/Hat.json"), "Show in Explorer");
		// Waits up to 100 times 50 ms, five seconds, for the program started from PATH to write
		// its log.
		for (int i = 0; i < 100 && !File.Exists(explorerLog); i++) System.Threading.Thread.Sleep(50);
		Assert.Equal(Path.Combine(mod, "items"), File.ReadAllText(explorerLog).Trim());
	}

	[Theory]
	[InlineData(@"{""imagepath"":""C:\Users\x\new.png""}", @"C:\Users\x\new.png")]
	[InlineData(@"{""imagepath"" : ""C:\\Users\\x\\new.png""}", @"C:\Users\x\new.png")]
	[InlineData(@"{""imagepath"":""say \""hi\"" \/""}", @"say ""hi"" /")]
	[InlineData(@"{""imagepath"":7}", "fallback")]
	[InlineData(@"{""name"":""x""}", "fallback")]
	[InlineData(@"{""imagepath"":""x"",}", "fallback")]
	[InlineData(@"not json", "fallback")]
	public void JSONObject_ReadsStringsWithSingleBackslashes_AndFallsBackElsewhere(string text, string expected)
	{
		string file = Path.Combine(root, "read.json");
		File.WriteAllText(file, text);
		Assert.Equal(expected, WorkshopUploader.LoadConfigFromFile(file).GetString("imagepath", "fallback"));
		// The file loader and JSONObject.Create give the same result for each input.
		Assert.Equal(expected, JSONObject.Create(text).GetString("imagepath", "fallback"));
	}

	[Fact]
	public void JSONObject_PrintReadsBackTheSame()
	{
		var json = JSONObject.Create("{\"buy\":1000,\"ok\":false,\"list\":[1,\"a\"],\"none\":null}");
		json.SetField("imagepath", "C:\\Users\\x\\new \"1\".png");
		// Setting a string on a numeric field replaces it, so buy is printed as "1" in quotes.
		json.SetField("buy", "1");
		string file = Path.Combine(root, "print.json");
		File.WriteAllText(file, json.Print(JSONObject.JSONPretty.NotPretty));
		// Fields keep their order, the new field goes last, and backslashes and quotes inside
		// strings are escaped.
		Assert.Equal("{\"buy\":\"1\",\"ok\":false,\"list\":[1,\"a\"],\"none\":null,\"imagepath\":\"C:\\\\Users\\\\x\\\\new \\\"1\\\".png\"}", File.ReadAllText(file));
		Assert.Equal("C:\\Users\\x\\new \"1\".png", WorkshopUploader.LoadConfigFromFile(file).GetString("imagepath", null));
		// The shared empty object answers every lookup with the fallback given.
		Assert.Equal("fallback", JSONObject.nullJO.GetString("name", "fallback"));
	}
}
