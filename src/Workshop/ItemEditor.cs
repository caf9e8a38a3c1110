/*
 * Shows the top-level fields of a JSON file read-only in a two-column grid. filePathEditing must
 * be set before LoadFile.
 */
using System.Windows.Forms;

namespace ModManager
{
	// Shows an item file (items\*.json): one row per field.
	public class ItemEditor : UserControl
	{
		public string filePathEditing;
		DataGridView fields = new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false, AllowUserToDeleteRows = false, RowHeadersVisible = false, AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill };

		public ItemEditor()
		{
			fields.Columns.Add("Key", "Field");
			fields.Columns.Add("Value", "Value");
			Controls.Add(fields);
		}

		public void LoadFile()
		{
			JSONObject item = WorkshopUploader.LoadConfigFromFile(filePathEditing);
			fields.Rows.Clear();
			for (int i = 0; i < item.keys.Count; i++)
			{
				var value = item.list[i];
				// Strings appear without quotes; other values appear as compact JSON. Arrays and
				// non-object files have no keys, so they show no rows.
				fields.Rows.Add(item.keys[i], value.type == JSONObject.Type.STRING ? value.str : value.Print());
			}
		}
	}
}
