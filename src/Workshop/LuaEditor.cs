using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;
using FastColoredTextBoxNS;

namespace ModManager
{
	// The text editor of the mod editor, in Lua or JSON mode. Edits are kept, per file, in
	// textInEditorMemory (marking the file in the tree) until WorkshopUploader.SaveAll writes them.
	public class LuaEditor : UserControl
	{
		public static Dictionary<string, string> textInEditorMemory = new Dictionary<string, string>();

		public FastColoredTextBox fctb = new FastColoredTextBox { Dock = DockStyle.Fill };
		string filePath;
		bool loading;

		public LuaEditor()
		{
			Controls.Add(fctb);
			fctb.TextChanged += (sender, e) =>
			{
				if (loading || filePath == null) return;
				textInEditorMemory[filePath] = fctb.Text;
				WorkshopUploader.SetDirty(filePath, true);
			};
		}

		public bool LoadTextInto(string path)
		{
			if (!File.Exists(path)) return false;
			string text;
			if (!textInEditorMemory.TryGetValue(path, out text)) text = File.ReadAllText(path);
			loading = true;
			filePath = path;
			fctb.Text = text;
			fctb.IsChanged = false;
			loading = false;
			return true;
		}

		public void SetLuaEditor()
		{
			fctb.Language = Language.Lua;
		}

		public void SetJsonEditor()
		{
			fctb.Language = Language.JSON;
		}

		public void LoadCustomSyntaxHighlighter()
		{
			SetLuaEditor();
		}
	}
}
