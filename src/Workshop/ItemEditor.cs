using System;
using System.IO;
using System.Windows.Forms;

namespace ModManager
{
	// Edits an item file (items\*.json): one row per field; Save writes the fields back.
	public class ItemEditor : UserControl
	{
		public string filePathEditing;
		JSONObject item;
		DataGridView fields = new DataGridView { Dock = DockStyle.Fill, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill };
		Button saveButton = new Button { Text = "Save", Dock = DockStyle.Bottom };

		public ItemEditor()
		{
			fields.Columns.Add("Key", "Field");
			fields.Columns.Add("Value", "Value");
			fields.Columns[0].ReadOnly = true;
			Controls.Add(fields);
			Controls.Add(saveButton);
			saveButton.Click += (sender, e) => SaveFile();
		}

		public void LoadFile()
		{
			item = WorkshopUploader.LoadConfigFromFile(filePathEditing);
			fields.Rows.Clear();
			for (int i = 0; i < item.keys.Count; i++)
			{
				var value = item.list[i];
				fields.Rows.Add(item.keys[i], value.type == JSONObject.Type.STRING ? value.str : value.Print());
			}
		}

		void SaveFile()
		{
			if (item == null || item.type != JSONObject.Type.OBJECT) return;
			foreach (DataGridViewRow row in fields.Rows)
			{
				string key = (string)row.Cells[0].Value, text = Convert.ToString(row.Cells[1].Value);
				if (item.list[row.Index].type == JSONObject.Type.STRING) item.SetField(key, text);
				else item.SetField(key, JSONObject.Create(text));
			}
			File.WriteAllText(filePathEditing, item.Print(JSONObject.JSONPretty.Pretty));
		}
	}
}
