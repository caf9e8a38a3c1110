/*
 * Lets one mod pick a single Steam friend as its target and keeps that choice in a per-mod JSON
 * file under the app's persistent data folder. Build lays out the panel and loads the friend list
 * the first time it is needed. Fill then makes one clickable row per friend. Picking a row and
 * CLEAR both call Save and then Recolor. Recolor rereads the file on every call, so the file is
 * the only record of the current pick. The static fields are shared by every mod's panel, so the
 * friend list is loaded once and the most recently built panel is the one that gets updated.
 */
using AGDKit;
using Steamworks;
using System;
using System.Collections.Generic;
using System.IO;
using TMPro;
using UnityEngine;
using UnityEngine.UI;

namespace ModManager
{
    // Pick who to target, named directly from Steam's friend list. The pick
    // is per mod, written once when chosen: target.json beside its data.
    internal static class FriendPicker
    {
        /// <summary>
        /// Face and Label stay null until Fill builds a row for this friend; Recolor skips friends
        /// whose Face is null.
        /// </summary>
        private sealed class Friend
        {
            public string Name;
            public ulong Id;
            public Image Face;
            public TextMeshProUGUI Label;
        }

        /// <summary>
        /// Null means the list was never loaded; Build loads it lazily and REFRESH reloads it.
        /// </summary>
        private static List<Friend> _friends;
        private static TextMeshProUGUI _current;
        private static GameObject _clear;
        /// <summary>
        /// Remembers the last scroll content so REFRESH can refill it without being handed the list
        /// again.
        /// </summary>
        private static RectTransform _list;

        // A mod says it wants targeting by shipping assets/friend-picker.txt.
        public static bool Wanted(string rootPath)
        {
            // Any IO or path error counts as not wanted rather than failing the caller.
            try { return File.Exists(Path.Combine(Path.Combine(rootPath, "assets"), "friend-picker.txt")); }
            catch (Exception) { return false; }
        }

        private static string FileOf(string modId)
        {
            // Example: modId "abc" gives persistentDataPath/ModData/abc/target.json.
            return Path.Combine(Path.Combine(Path.Combine(Application.persistentDataPath, "ModData"), modId), "target.json");
        }

        // The stored pick, or empty.
        private static string Current(string modId, out ulong id)
        {
            // The id stays 0 when there is no file or no valid number, and Recolor reads 0 as
            // nobody picked.
            id = 0;
            try
            {
                string path = FileOf(modId);
                if (!File.Exists(path)) return "";
                string json = File.ReadAllText(path);
                ulong.TryParse(Field(json, "steamId"), out id);
                return Field(json, "name");
            }
            catch (Exception) { return ""; }
        }

        // One field out of one flat json line written by Save only.
        private static string Field(string json, string key)
        {
            // Reads the text between the first two quotes after the key's colon; for
            // {"steamId":"42","name":"Bob"}, the key "name" yields "Bob".
            int k = json.IndexOf("\"" + key + "\"", StringComparison.Ordinal);
            if (k < 0) return "";
            k = json.IndexOf(':', k);
            if (k < 0) return "";
            int a = json.IndexOf('"', k), b = json.IndexOf('"', a + 1);
            if (a < 0 || b < 0) return "";
            return json.Substring(a + 1, b - a - 1);
        }

        // Null clears it, deleting the file so the mod drops back to its default.
        private static void Save(string modId, Friend f)
        {
            try
            {
                string path = FileOf(modId);
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                if (f == null) { if (File.Exists(path)) File.Delete(path); return; }
                // Removing backslashes and quotes keeps the name readable by Field, which stops at
                // the next quote.
                string name = f.Name.Replace("\\", "").Replace("\"", "");
                // The id is written quoted because Field only reads quoted values.
                File.WriteAllText(path, "{\"steamId\":\"" + f.Id + "\",\"name\":\"" + name + "\"}");
            }
            catch (Exception e) { Kit.Warn("friend picker: " + e.Message); }
        }

        // Steam's own friend list, sorted by name. Empty when Steam is not connected.
        private static void Load()
        {
            // Replaced before the try, so a Steam failure leaves an empty list rather than null,
            // and Build will not try to load it again.
            _friends = new List<Friend>();
            try
            {
                int n = SteamFriends.GetFriendCount(EFriendFlags.k_EFriendFlagImmediate);
                for (int i = 0; i < n; i++)
                {
                    CSteamID id = SteamFriends.GetFriendByIndex(i, EFriendFlags.k_EFriendFlagImmediate);
                    _friends.Add(new Friend { Id = id.m_SteamID, Name = SteamFriends.GetFriendPersonaName(id) });
                }
                // Case-insensitive ordinal order, so "alice" and "Bob" sort as a, b.
                _friends.Sort((a, b) => string.Compare(a.Name, b.Name, StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception e) { Kit.Warn("friend picker: steam friends unavailable: " + e.Message); }
        }

        public static void Build(RectTransform parent, string modId)
        {
            Ui.Size(Ui.Text(parent, "TARGET", 28, Ui.Gold).gameObject, -1, 44, -1, -1);

            // Self is not a friend; it sits apart.
            string selfFlag = Path.Combine(Path.GetDirectoryName(FileOf(modId)), "self.flag");
            RectTransform row = Ui.Node("Self", parent);
            Ui.HGroup(row.gameObject, 16, null, TextAnchor.MiddleLeft).childForceExpandHeight = false;
            Ui.Size(row.gameObject, -1, 56, -1, -1);
            Ui.Checkbox(row, File.Exists(selfFlag), delegate (bool want)
            {
                try
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(selfFlag));
                    if (want) File.WriteAllText(selfFlag, "1"); else File.Delete(selfFlag);
                }
                catch (Exception e) { Kit.Warn("friend picker: " + e.Message); }
            }, out _);
            Ui.Text(row, "Target myself (solo testing)", 27, Ui.Dark);

            // Who is picked now, tinted on the rows as well.
            _current = Ui.Text(parent, "", 27, Ui.Dark);
            Ui.Size(_current.gameObject, -1, 38, -1, -1);

            RectTransform buttons = Ui.Node("Buttons", parent);
            Ui.HGroup(buttons.gameObject, 12, null, TextAnchor.MiddleLeft).childForceExpandHeight = false;
            Ui.Size(buttons.gameObject, -1, 66, -1, -1);
            Color bg = new Color(0.965f, 0.961f, 0.973f);
            // Passes a null list so Fill reuses the remembered _list.
            Ui.Pill(buttons, "REFRESH", bg, Ui.Dark, 220, 60, delegate { Load(); Fill(parent, modId, null); }, 27);
            // Keeps the pill's parent, which Recolor hides while nothing is picked.
            _clear = Ui.Pill(buttons, "CLEAR", bg, Ui.Dark, 190, 60, delegate
            {
                Save(modId, null);
                Recolor(modId);
            }, 27).transform.parent.gameObject;

            ScrollRect sr;
            RectTransform list = Ui.Scroll(parent, "Friends", out sr, 8, new RectOffset(6, 6, 6, 10));
            Ui.Size(sr.gameObject, -1, 330, -1, -1);
            // Loads only once; later builds reuse the cached friends until REFRESH.
            if (_friends == null) Load();
            Fill(parent, modId, list);
        }

        private static void Fill(RectTransform parent, string modId, RectTransform list)
        {
            // With a null list and nothing remembered there is nowhere to draw, so it returns.
            if (list != null) _list = list;
            if (_list == null) return;
            // Clearing first stops REFRESH from adding a second copy of every row.
            Ui.Clear(_list);
            foreach (Friend f in _friends)
            {
                // Each click handler captures its own friend.
                Friend fr = f;
                Image row = Ui.Card(_list, "Friend", Ui.RowBg);
                Ui.Size(row.rectTransform.parent.gameObject, -1, 58, -1, -1);
                Button b = row.gameObject.AddComponent<Button>();  // pick anywhere, not just on the name
                b.targetGraphic = row;
                b.onClick.AddListener(delegate
                {
                    Save(modId, fr);
                    Recolor(modId);
                });
                TextMeshProUGUI label = Ui.Text(row.rectTransform, f.Name, 27, Ui.Dark);
                Ui.Stretch(label.rectTransform, 18, 0, 18, 0);
                // Stored so Recolor can tint this row without searching the UI.
                f.Face = row;
                f.Label = label;
            }
            Recolor(modId);
        }

        private static void Recolor(string modId)
        {
            ulong pick;
            string name = Current(modId, out pick);
            // A pick of 0 covers a missing file as well as an unparsable id.
            if (_current != null) _current.text = pick == 0 ? "Nobody picked." : "Target: " + name;
            if (_clear != null) _clear.SetActive(pick != 0);
            if (_friends == null) return;
            foreach (Friend f in _friends)
            {
                if (f.Face == null) continue;
                // Requires a nonzero pick so that no row lights up when nothing is picked.
                bool on = f.Id == pick && pick != 0;
                f.Face.color = on ? Ui.Red : Ui.RowBg;
                f.Label.color = on ? Ui.RedText : Ui.Dark;
            }
        }
    }
}
