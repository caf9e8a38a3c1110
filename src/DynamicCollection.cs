/*
 * Supplies autocomplete suggestions on demand. Each enumeration takes the text segment before the
 * last dot of the menu's fragment as a class name, then yields method items from two lists the
 * caller fills. Names in customMethods are yielded when that segment is "this", and JSON entries
 * in hardMethods keyed by the segment get description and example tooltips.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections;
using FastColoredTextBoxNS;

namespace ModManager
{
    class DynamicCollection : IEnumerable<AutocompleteItem>
    {
		AutocompleteMenu menu;
		FastColoredTextBox tb;
		public List<string> customMethods = new List<string>();
		public Dictionary<string, List<JSONObject>> hardMethods = new Dictionary<string, List<JSONObject>>();
		public DynamicCollection(AutocompleteMenu menu, FastColoredTextBox tb) 
		{
			this.menu = menu;
			this.tb = tb;
		}

		#region IEnumerable<AutocompleteItem> Members

		public IEnumerator<AutocompleteItem> GetEnumerator()
		{
			string[] keywords = menu.Fragment.Text.Split('.');
			// With no dot there is no class segment; "Foo.Ba" splits into ["Foo","Ba"], giving
			// className "Foo".
			if (keywords.Length < 2) yield break;
			string className = keywords[keywords.Length - 2];
			//custom
			if (className == "this")
			{
				for (int i = 0; i < customMethods.Count; i++)
				{
					var item = new FastColoredTextBoxNS.MethodAutocompleteItem(customMethods[i]);
					item.ToolTipTitle = customMethods[i];
					item.ToolTipText = "Custom Method";

					yield return item;
				}
			}
			
			//hardcode
			if (hardMethods.ContainsKey(className) && hardMethods[className] != null)
			{
				// An empty list ends enumeration early, after any custom items already yielded.
				if (hardMethods[className].Count <= 0) { yield break; }
				foreach (JSONObject j in hardMethods[className])
				{
					// An entry without "modMethod" produces just "()".
					var item = new FastColoredTextBoxNS.MethodAutocompleteItem(j.GetString("modMethod", string.Empty) + "()");
					item.ToolTipTitle = j.GetString("modMethod", string.Empty);
					item.ToolTipText = j.GetString("modDesc", string.Empty) + Environment.NewLine + j.GetString("modExample", string.Empty);

					yield return item;
				}
			}

			yield break;
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
		{
			return GetEnumerator();
		}

		#endregion
	}
}
