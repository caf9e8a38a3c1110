/*
 * A recursive reader parses by moving one shared index through the text. Running off the end
 * throws IndexOutOfRangeException, and bad syntax throws FormatException. The constructor catches
 * both and leaves the value NULL. Numbers keep their original text, so printing reproduces them as
 * read. SetField builds objects in insertion order and replaces in place. Print walks the same
 * structure back out.
 */
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace ModManager
{
	// A JSON value: object (keys/list), array (list), string or number (str), bool (b) or null.
	// Reading tolerates single backslashes inside strings, as in paths ("C:\Users\x.png"): only \" \\ and \/
	// are escapes, any other backslash stays as it is. Text that can't be read gives a null value.
	public class JSONObject
	{
		public enum Type { NULL, STRING, NUMBER, OBJECT, ARRAY, BOOL }
		public enum JSONPretty { NotPretty, Pretty }

		public Type type = Type.NULL;
		public List<string> keys = new List<string>();
		public List<JSONObject> list = new List<JSONObject>();
		public string str;
		public bool b;

		/// <summary>
		/// A new object on each access, so changing one doesn't affect others.
		/// </summary>
		public static JSONObject nullJO { get { return new JSONObject(); } }

		public JSONObject() { }

		public JSONObject(string text, int maxDepth = -2, bool storeExcess = false, bool strict = false)
		{
			try
			{
				int i = 0;
				JSONObject read = Read(text, ref i);
				SkipSpace(text, ref i);
				// Trailing non-space text leaves the value NULL, so "{} x" gives null. Null text
				// is not guarded: SkipSpace reads its Length and throws NullReferenceException,
				// which neither catch takes.
				if (i < text.Length) return;
				type = read.type; keys = read.keys; list = read.list; str = read.str; b = read.b;
			}
			catch (System.FormatException) { }
			catch (System.IndexOutOfRangeException) { }
		}

		public static JSONObject Create() { return new JSONObject { type = Type.OBJECT }; }
		public static JSONObject Create(string text) { return new JSONObject(text); }
		public static JSONObject Create(string text, int maxDepth, bool storeExcess, bool strict) { return new JSONObject(text, maxDepth, storeExcess, strict); }

		public string GetString(string key, string fallback)
		{
			// The fallback comes back for a non-object, a missing key or a non-string value: a
			// stored number 5 gives the fallback.
			int index = type == Type.OBJECT ? keys.IndexOf(key) : -1;
			return index >= 0 && list[index].type == Type.STRING ? list[index].str : fallback;
		}

		public void SetField(string key, string value)
		{
			SetField(key, new JSONObject { type = Type.STRING, str = value });
		}

		public void SetField(string key, JSONObject value)
		{
			// SetField turns a NULL value into an object. An existing key keeps its position.
			if (type == Type.NULL) type = Type.OBJECT;
			int index = keys.IndexOf(key);
			if (index >= 0) { list[index] = value; return; }
			keys.Add(key);
			list.Add(value);
		}

		public string Print(JSONPretty pretty = JSONPretty.NotPretty)
		{
			var sb = new StringBuilder();
			Print(sb, pretty == JSONPretty.Pretty, 0);
			return sb.ToString();
		}

		void Print(StringBuilder sb, bool pretty, int depth)
		{
			switch (type)
			{
				// Backslashes are doubled before quotes are escaped. Otherwise the backslash added
				// before a quote would be doubled too. a\b prints as "a\\b" and reads back as a\b.
				case Type.STRING: sb.Append('"').Append(str.Replace("\\", "\\\\").Replace("\"", "\\\"")).Append('"'); return;
				case Type.NUMBER: sb.Append(str); return;
				case Type.BOOL: sb.Append(b ? "true" : "false"); return;
				case Type.NULL: sb.Append("null"); return;
			}
			bool isObject = type == Type.OBJECT;
			sb.Append(isObject ? '{' : '[');
			for (int n = 0; n < list.Count; n++)
			{
				if (n > 0) sb.Append(',');
				// Pretty output puts each member on its own line, 4 spaces per nesting level.
				if (pretty) sb.Append("\r\n").Append(' ', 4 * (depth + 1));
				if (isObject) sb.Append('"').Append(keys[n]).Append(pretty ? "\" : " : "\":");
				list[n].Print(sb, pretty, depth + 1);
			}
			// Empty containers stay on one line as {} or [].
			if (pretty && list.Count > 0) sb.Append("\r\n").Append(' ', 4 * depth);
			sb.Append(isObject ? '}' : ']');
		}

		static void SkipSpace(string s, ref int i)
		{
			while (i < s.Length && char.IsWhiteSpace(s[i])) i++;
		}

		static JSONObject Read(string s, ref int i)
		{
			SkipSpace(s, ref i);
			// At the end of the text this index throws, so the constructor gives null. Empty text
			// is handled the same way.
			char c = s[i];
			if (c == '{' || c == '[')
			{
				var value = new JSONObject { type = c == '{' ? Type.OBJECT : Type.ARRAY };
				char end = c == '{' ? '}' : ']';
				i++;
				SkipSpace(s, ref i);
				if (s[i] == end) { i++; return value; }
				while (true)
				{
					SkipSpace(s, ref i);
					if (value.type == Type.OBJECT)
					{
						if (s[i] != '"') throw new System.FormatException();
						value.keys.Add(ReadString(s, ref i));
						SkipSpace(s, ref i);
						// The post-increment consumes the colon.
						if (s[i++] != ':') throw new System.FormatException();
					}
					value.list.Add(Read(s, ref i));
					SkipSpace(s, ref i);
					// Each member must be followed by a comma or the closing bracket. "[1,]"
					// reaches Read at ']', which parses as an empty number and throws.
					c = s[i++];
					if (c == end) return value;
					if (c != ',') throw new System.FormatException();
				}
			}
			if (c == '"') return new JSONObject { type = Type.STRING, str = ReadString(s, ref i) };
			foreach (var word in new[] { "true", "false", "null" })
			{
				if (string.CompareOrdinal(s, i, word, 0, word.Length) == 0)
				{
					i += word.Length;
					return new JSONObject { type = word == "null" ? Type.NULL : Type.BOOL, b = word == "true" };
				}
			}
			int start = i;
			while (i < s.Length && "+-0123456789.eE".IndexOf(s[i]) >= 0) i++;
			double number;
			string text = s.Substring(start, i - start);
			if (!double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out number)) throw new System.FormatException();
			return new JSONObject { type = Type.NUMBER, str = text };
		}

		static string ReadString(string s, ref int i)
		{
			var sb = new StringBuilder();
			i++;
			while (true)
			{
				// An unterminated string runs off the end and throws.
				char c = s[i++];
				if (c == '"') return sb.ToString();
				// Only \" \\ and \/ are decoded. "C:\Users" keeps its backslash and U, and \n
				// stays a backslash and n rather than becoming a newline.
				if (c == '\\' && i < s.Length && (s[i] == '"' || s[i] == '\\' || s[i] == '/')) c = s[i++];
				sb.Append(c);
			}
		}
	}
}
