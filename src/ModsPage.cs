/*
 * Builds and drives the mods screen as a Unity UI panel. It shows a list of discovered mods with a
 * base-game row on top, a detail pane whose tabs show a mod's info, its options or its perk tiers,
 * and a footer that applies queued enable/disable changes. Build creates the fixed widgets once,
 * and OnEnable reloads the data through Open each time the page shows. Every change then goes
 * through RefreshRows, RefreshFooter and RebuildDetails, which redraw from Pending, Options and
 * PerkTiers rather than from a copy of their own. The detail pane is torn down and rebuilt on
 * every tab or selection change, so widgets made there live only until the next rebuild, while
 * content scans stay cached in _content.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using AGD.Modding;
using AGDKit;
using Menus;
using TMPro;
using UnityEngine;
using UnityEngine.Events;
using UnityEngine.UI;

namespace ModManager
{
    // The whole mods screen: mod list, party code, per-mod detail (file, checksum, load
    // error, perk/gun grid), per-mod configuration, and Apply & Quit.
    internal class ModsPage : MonoBehaviour
    {
        /// <summary>
        /// Window size in canvas units. The body is stretched between header and footer bands of
        /// HeaderH and FooterH, so the list and detail columns get 900 - 104 - 124 = 672 units of
        /// height.
        /// </summary>
        private const float WinW = 1560f;
        private const float WinH = 900f;
        private const float HeaderH = 104f;
        private const float FooterH = 124f;
        /// <summary>
        /// Pseudo id for the base-game row. It is never in _mods, so code that looks a selection up
        /// by id checks for it first.
        /// </summary>
        private const string BaseGameId = "base-game";
        /// <summary>
        /// The BACK button, which is null until Build has run.
        /// </summary>
        public Selectable DefaultSelectable => _back;

        /// <summary>
        /// Status text colours: GoodTxt for running and LOCAL, WarnTxt for queued changes and
        /// non-default values, and ErrTxt for the footer error on the dark band.
        /// </summary>
        private static readonly Color GoodTxt = new Color(0.17f, 0.58f, 0.28f);
        private static readonly Color WarnTxt = new Color(0.78f, 0.52f, 0.10f);
        private static readonly Color PillBg = new Color(0.965f, 0.961f, 0.973f);
        private static readonly Color ErrTxt = new Color(1f, 0.64f, 0.60f);
        private static readonly Color OnDark = new Color(0.80f, 0.79f, 0.80f);

        /// <summary>
        /// _built keeps Build from running twice.
        /// </summary>
        private bool _built;
        /// <summary>
        /// _lockSeen and _tierLockSeen hold the last host-lock states Update saw, so it rebuilds
        /// only when one of them flips.
        /// </summary>
        private bool _lockSeen;
        private bool _tierLockSeen;
        private void OnEnable()
        {
            // Widgets are made on the first enable only; every later enable just reloads data
            // through Open.
            if (!_built) Build();
            Open();
        }

        private void Update()
        {
            MenuManager mm = MenuManager.Instance;
            // Does nothing unless the menu manager is showing this page, so the polling and back
            // key are idle while another page is up.
            if (mm == null || mm.Page.Value != MenuHook.Page) return;
            // Host state can change while the menu's open; relock live.
            if (_lockSeen != Options.FromHost)
            {
                _lockSeen = Options.FromHost;
                // Only the options tab shows the lock, so other tabs need no rebuild.
                if (_tab == TabOptions) RebuildDetails();
            }
            // The rarity tab only counts as locked when the tier system is available at all.
            bool tierLocked = PerkTiers.Available && PerkTiers.Locked;
            if (_tierLockSeen != tierLocked) { _tierLockSeen = tierLocked; if (_tab == TabRarity) RebuildDetails(); }
            UnityEngine.InputSystem.Keyboard kb = UnityEngine.InputSystem.Keyboard.current;
            UnityEngine.InputSystem.Gamepad gp = UnityEngine.InputSystem.Gamepad.current;
            // Escape or the gamepad east button goes back to the start page. This is checked once
            // per frame with the Input System's wasPressedThisFrame.
            if ((kb != null && kb.escapeKey.wasPressedThisFrame) || (gp != null && gp.buttonEast.wasPressedThisFrame)) Back();
        }

        /// <summary>
        /// Leaves for the menu's start page; nothing here clears Pending, so queued changes survive
        /// going back.
        /// </summary>
        private static void Back()
        {
            MenuManager mm = MenuManager.Instance;
            if (mm != null) mm.SetPageToStart();
        }

        public bool HasPerkTiers(string id) { return HasTiers(id); }
        /// <summary>
        /// Forces a canvas layout pass first, so card and tier rects sit in their laid-out
        /// positions. Returns false while no tier editor exists, which is on any tab but PERK
        /// RARITY.
        /// </summary>
        public bool PerformDrag(string key, int tier)
        {
            Canvas.ForceUpdateCanvases();
            return _editor != null && _editor.PerformDrag(key, tier);
        }
        /// <summary>
        /// fromTop is a 0..1 fraction from the top, but ScrollRect counts from the bottom, so 0.25
        /// maps to 0.75. Values outside 0..1 are clamped.
        /// </summary>
        public void ScrollDetails(float fromTop)
        {
            Canvas.ForceUpdateCanvases();
            _detailScroll.verticalNormalizedPosition = 1f - Mathf.Clamp01(fromTop);
        }
        private const int TabAbout = 0;
        private const int TabOptions = 1;
        private const int TabRarity = 2;
        private int _tab;
        private string _selected;             // mod id, or "base-game"
        private string _partyCode = "";
        /// <summary>
        /// Footer error text from a failed apply. Any checkbox, UNDO or reopen of the page clears
        /// it.
        /// </summary>
        private string _message;
        private List<DiscoveredMod> _mods = new List<DiscoveredMod>();
        /// <summary>
        /// Mod rows by mod id, rebuilt with the list. The base row isn't in here; only its edge
        /// image is kept, in _baseEdge.
        /// </summary>
        private readonly Dictionary<string, ListRow> _rows = new Dictionary<string, ListRow>();
        /// <summary>
        /// Content scans by mod id, kept across reopenings and including empty results.
        /// </summary>
        private readonly Dictionary<string, Content> _content = new Dictionary<string, Content>();
        private RectTransform _listContent, _detailContent;
        /// <summary>
        /// The masked window rect, handed to TierEditor as the layer that dragged cards move on.
        /// </summary>
        private RectTransform _dragLayer;
        private Image _baseEdge;
        /// <summary>
        /// Set only by BuildTiers and reset to null on every detail rebuild.
        /// </summary>
        private TierEditor _editor;
        private ScrollRect _listScroll, _detailScroll;
        private TextMeshProUGUI _count, _code, _title, _subtitle, _footMsg;
        private Button _tabAbout, _tabOptions, _tabRarity, _undo, _apply, _back;
        private GameObject _tabsRow;
        /// <summary>
        /// Widgets of one mod row, kept so RefreshRows can restyle the row without rebuilding it.
        /// RefreshCheck is the setter Ui.Checkbox hands back for the checkbox's shown state.
        /// </summary>
        private class ListRow
        {
            public DiscoveredMod Mod;
            public Image Edge, Face;
            public TextMeshProUGUI Name, Sub;
            public Action<bool> RefreshCheck;
            public Button Check;
        }
        private void Open()
        {
            // Reloads the mod list and party code on every open and drops any old footer error.
            _mods = Mods();
            _partyCode = PartyCode();
            _message = null;
            // Keeps the old selection if it is the base game or still installed. Otherwise it
            // picks the first mod that isn't this menu's own, falls back to that one, and falls
            // back to null with no mods, which leaves the detail pane blank.
            if (_selected == null || _selected != BaseGameId && _mods.All(m => m.ModId != _selected))
            {
                DiscoveredMod first = _mods.FirstOrDefault(m => m.ModId != Kit.ModId) ?? _mods.FirstOrDefault();
                _selected = first != null ? first.ModId : null;
            }
            _code.text = _partyCode;
            BuildList();
            RebuildDetails();
            RefreshFooter();
        }

        public void Build()
        {
            // Creates the widget tree once: a dimming overlay, a centred fixed-size window with an
            // optional shadow, a masked rounded body, header and footer bands, and a horizontal
            // body holding the list and detail columns.
            if (_built) return;
            _built = true;
            Ui.Init();
            RectTransform root = (RectTransform)transform;
            Image dim = Ui.Img(root, "Dim", new Color(0f, 0f, 0f, 0.28f), null);
            Ui.Stretch(dim.rectTransform, 0, 0, 0, 0);
            RectTransform win = Ui.Node("Window", root);
            Ui.Anchor(win, new Vector2(.5f, .5f), new Vector2(.5f, .5f), new Vector2(.5f, .5f),
                      Vector2.zero, new Vector2(WinW, WinH));
            if (Ui.Shadow != null)
            {
                Image sh = Ui.Img(win, "Shadow", Color.white, Ui.Shadow, false);
                // The negative insets let the shadow spill 40 units past each side, and further
                // below the window than above it.
                Ui.Stretch(sh.rectTransform, -40f, -70f, -40f, -10f);
            }
            Image mask = Ui.Img(win, "Mask", Ui.Body, Ui.Round);
            Ui.Stretch(mask.rectTransform, 0, 0, 0, 0);
            // The mask clips everything in the window to the rounded shape, including tier cards
            // dragged on _dragLayer.
            mask.gameObject.AddComponent<Mask>();
            RectTransform w = mask.rectTransform;
            _dragLayer = w;

            BuildHeader(w);
            BuildFooter(w);

            RectTransform body = Ui.Node("Body", w);
            // Leaves FooterH at the bottom and HeaderH at the top free for the two bands.
            Ui.Stretch(body, 0, FooterH, 0, HeaderH);
            Ui.HGroup(body.gameObject, 30f, new RectOffset(34, 34, 28, 28));

            // ---- left: mod list ----
            RectTransform left = Ui.Node("Left", body);
            Ui.Size(left.gameObject, 560f, -1, 0, 1);
            Ui.VGroup(left.gameObject, 12f);
            _count = Ui.Text(left, "", 26f, Ui.Muted);
            Ui.Size(_count.gameObject, -1, 34, -1, -1);
            _listContent = Ui.Scroll(left, "List", out _listScroll, 12f, new RectOffset(8, 8, 8, 12));
            Ui.Size(_listScroll.gameObject, -1, -1, 1, 1);
            Ui.Size(Ui.Text(left, "Everyone in a party needs the same mods. Friends whose party codes match can play together.", 21f, Ui.Muted, TextAlignmentOptions.Left, true).gameObject, -1, 64, -1, -1);

            // ---- right: detail ----
            RectTransform right = Ui.Node("Right", body);
            Ui.Size(right.gameObject, -1, -1, 1, 1);
            Ui.VGroup(right.gameObject, 12f);
            _title = Ui.Text(right, "", 46f, Ui.Dark);
            Ui.Size(_title.gameObject, -1, 56, -1, -1);
            _subtitle = Ui.Text(right, "", 24f, Ui.Muted);
            Ui.Size(_subtitle.gameObject, -1, 32, -1, -1);
            RectTransform tabRow = Row(right, 14f, 66f);
            _tabsRow = tabRow.gameObject;
            // Each tab just stores its index and rebuilds. RebuildDetails falls back to ABOUT if
            // the chosen tab isn't offered for the selection.
            _tabAbout = Ui.Pill(tabRow, "ABOUT", PillBg, Ui.Dark, 220f, 62f,
                                () => { _tab = TabAbout; RebuildDetails(); }, 28f);
            _tabOptions = Ui.Pill(tabRow, "OPTIONS", PillBg, Ui.Dark, 280f, 62f,
                                  () => { _tab = TabOptions; RebuildDetails(); }, 28f);
            _tabRarity = Ui.Pill(tabRow, "PERK RARITY", PillBg, Ui.Dark, 300f, 62f,
                                 () => { _tab = TabRarity; RebuildDetails(); }, 28f);
            _detailContent = Ui.Scroll(right, "Details", out _detailScroll, 12f, new RectOffset(6, 6, 8, 28));
            Ui.Size(_detailScroll.gameObject, -1, -1, 1, 1);
        }

        // title band with the party code
        private void BuildHeader(RectTransform parent)
        {
            Image top = Ui.Img(parent, "Header", Ui.Dark, null);
            Ui.Anchor(top.rectTransform, new Vector2(0, 1), new Vector2(1, 1), new Vector2(.5f, 1f), Vector2.zero, new Vector2(0, HeaderH));
            TextMeshProUGUI title = Ui.Text(top.rectTransform, "MODS", 68f, Ui.HeaderText);
            // pinned to the left half of the band
            Ui.Anchor(title.rectTransform, new Vector2(0, 0), new Vector2(.5f, 1), new Vector2(0, .5f), new Vector2(40f, 0f), new Vector2(0, 0));
            title.alignment = TextAlignmentOptions.Left;
            Ui.Anchor(Ui.Text(top.rectTransform, "PARTY CODE", 21f, OnDark, TextAlignmentOptions.Right).rectTransform,
                      new Vector2(1, 1), new Vector2(1, 1), new Vector2(1, 1), new Vector2(-40f, -14f), new Vector2(400f, 28f));
            // Open fills this with the party code.
            _code = Ui.Text(top.rectTransform, "", 42f, Ui.Gold, TextAlignmentOptions.Right);
            Ui.Anchor(_code.rectTransform, new Vector2(1, 0), new Vector2(1, 0), new Vector2(1, 0), new Vector2(-40f, 12f), new Vector2(400f, 56f));
        }

        private void BuildFooter(RectTransform parent)
        {
            Image foot = Ui.Img(parent, "Footer", Ui.Dark, null);
            Ui.Anchor(foot.rectTransform, new Vector2(0, 0), new Vector2(1, 0), new Vector2(.5f, 0f), Vector2.zero, new Vector2(0, FooterH));
            Ui.HGroup(foot.gameObject, 18f, new RectOffset(34, 34, 0, 0), TextAnchor.MiddleLeft).childForceExpandHeight = false;
            _back = Ui.Pill(foot.rectTransform, "BACK", PillBg, Ui.Dark, 220f, 78f, Back, 34f);
            _footMsg = Ui.Text(foot.rectTransform, "", 25f, Ui.Gold, TextAlignmentOptions.Left, true);
            Ui.Size(_footMsg.gameObject, -1, -1, 1, 0);
            Ui.Pill(foot.rectTransform, "FOLDER", PillBg, Ui.Dark, 210f, 78f, () => OpenFolder(ModPaths.InstallModsPath), 30f);
            // UNDO drops every queued enable/disable change and the error text, then redraws the
            // rows, footer and details from the restored state.
            _undo = Ui.Pill(foot.rectTransform, "UNDO", PillBg, Ui.Dark, 190f, 78f, () => { Pending.Clear(); _message = null; RefreshAll(); }, 30f);
            // RefreshFooter hides UNDO and APPLY while nothing is pending.
            _apply = Ui.Pill(foot.rectTransform, "APPLY & QUIT", Ui.Red, Ui.RedText, 360f, 78f, ApplyAndQuit, 32f);
        }

        // a layout row that isn't a button: needs its own group to partition its children
        private static RectTransform Row(Transform parent, float spacing, float h)
        {
            RectTransform r = Ui.Node("Row", parent);
            Ui.HGroup(r.gameObject, spacing, null, TextAnchor.MiddleLeft).childForceExpandHeight = false;
            // A height of zero or less leaves the row's height to the layout.
            if (h > 0) Ui.Size(r.gameObject, -1, h, -1, -1);
            return r;
        }

        private static List<DiscoveredMod> Mods()
        {
            // Returns a fresh list of mods with a usable id, sorted case-insensitively by display
            // name, or by id when a mod has no name. The list is empty when the provider has none.
            IReadOnlyList<DiscoveredMod> all = LocalModProvider.Mods;
            if (all == null) return new List<DiscoveredMod>();
            return all.Where(m => m != null && !string.IsNullOrEmpty(m.ModId))
                      .OrderBy(m => m.Name ?? m.ModId, StringComparer.OrdinalIgnoreCase).ToList();
        }

        private static bool IsLoaded(DiscoveredMod m)
        {
            IReadOnlyList<LoadedModPlugin> plugs = ModAssemblyLoader.LoadedPlugins;
            // A mod counts as running only if a loaded plugin carries the same mod id; being
            // enabled is not enough.
            return plugs != null && plugs.Any(p => p != null && p.Mod != null && p.Mod.ModId == m.ModId);
        }
        private static string PartyCode()
        {
            // Hashes the id, version and content hash of every loaded plugin's mod with SHA-256
            // and shows the first eight hex digits. Ordinal sorting by id makes the code
            // independent of load order, so players running the same mods get the same code, while
            // any changed version or content hash changes it.
            IReadOnlyList<LoadedModPlugin> plugs = ModAssemblyLoader.LoadedPlugins;
            // With no running mods the page shows fixed text instead of a hash.
            if (plugs == null || plugs.Count == 0) return "no mods";
            StringBuilder sb = new StringBuilder();
            foreach (DiscoveredMod m in plugs.Where(p => p != null && p.Mod != null)
                                             .Select(p => p.Mod).OrderBy(m => m.ModId, StringComparer.Ordinal))
                sb.Append(m.ModId).Append(':').Append(m.Version).Append(':').Append(m.ContentHash).Append(';');
            using (SHA256 sha = SHA256.Create())
            {
                string h = BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(sb.ToString()))).Replace("-", "");
                // BitConverter gives uppercase hex pairs joined by dashes. Once the dashes are
                // removed, a digest beginning 3FA91C07 becomes 3FA9-1C07.
                return h.Substring(0, 4) + "-" + h.Substring(4, 4);
            }
        }

        /// <summary>
        /// One mod's scanned content: name/icon pairs for the ABOUT grids, plus tier-editor entries
        /// for perks that have a perk asset.
        /// </summary>
        private class Content
        {
            public List<KeyValuePair<string, Sprite>> Perks = new List<KeyValuePair<string, Sprite>>();
            public List<KeyValuePair<string, Sprite>> Items = new List<KeyValuePair<string, Sprite>>();
            // keyed by the perk asset's name
            public List<TierEditor.Entry> Cards = new List<TierEditor.Entry>();
        }
        private Content ContentOf(string modId)
        {
            // Scans a mod's perks and items once and caches the result. If the scan throws
            // partway, the exception is logged and whatever was collected so far is cached.
            if (_content.TryGetValue(modId, out Content c)) return c;
            c = new Content();
            try
            {
                bool baseGame = modId == BaseGameId;
                foreach (ModContent.PerkEntry e in baseGame ? ModContent.VanillaPerks() : ModContent.PerksOf(modId))
                {
                    c.Perks.Add(new KeyValuePair<string, Sprite>(e.Title, e.Icon));
                    // Only perks with an asset get a tier card. The card key is the asset's name,
                    // which RESET later passes to PerkTiers.Reset.
                    if (e.Perk != null) c.Cards.Add(new TierEditor.Entry { Key = e.Perk.name, Title = e.Title, Icon = e.Icon });
                }
                foreach (Items.Item it in baseGame ? ModContent.VanillaItems() : ModContent.ItemsOf(modId))
                    c.Items.Add(new KeyValuePair<string, Sprite>(baseGame ? ModContent.PrettyBase(it.name) : ModContent.Pretty(it.name.Substring(modId.Length + 1)), it.icon));
            }
            catch (Exception e) { Kit.Warn("content scan: " + e.Message); }
            _content[modId] = c;
            return c;
        }

        private static string Short(string hash)
        {
            // Shows the first 12 characters of a hash, all of it if it is shorter, or "-" when it
            // is null or empty.
            return string.IsNullOrEmpty(hash) ? "-" : hash.Substring(0, Math.Min(12, hash.Length));
        }

        private static void OpenFolder(string path)
        {
            // Quoting the path keeps a folder name with spaces as one explorer argument. A failure
            // is only logged.
            try { System.Diagnostics.Process.Start("explorer.exe", "\"" + path + "\""); }
            catch (Exception e) { Kit.Warn("open folder: " + e.Message); }
        }


        // ---------- list ----------

        private static void Status(DiscoveredMod m, out string status, out Color col)
        {
            // A queued change wins over everything, then a broken manifest, then running, then
            // enabled-but-not-running as FAILED, and otherwise OFF. For example, a valid, enabled
            // mod with nothing queued and no loaded plugin reads FAILED in red.
            bool desired = Pending.Desired(m);
            // The queued label follows the desired state, so queuing a running mod off reads OFF
            // AFTER RESTART.
            if (Pending.IsQueued(m)) { status = desired ? "ON AFTER RESTART" : "OFF AFTER RESTART"; col = WarnTxt; return; }
            if (!m.IsValid) { status = "BROKEN"; col = Ui.Bad; return; }
            if (IsLoaded(m)) { status = "RUNNING"; col = GoodTxt; return; }
            if (m.IsEnabled) { status = "FAILED"; col = Ui.Bad; return; }
            status = "OFF"; col = Ui.Muted;
        }

        // Base game row on top, then a two-line row (name + version/status) per mod.
        private void BuildList()
        {
            // Destroys the old row objects and forgets their entries, so RefreshRows only touches
            // live rows.
            Ui.Clear(_listContent);
            _rows.Clear();
            // the base game sits at the top of the list
            AddBaseRow();
            foreach (DiscoveredMod m in _mods) AddRow(m);
            if (_mods.Count == 0)
                Ui.Text(_listContent, "No mods found.", 28f, Ui.Muted);
            // Scrolls back to the top after every rebuild.
            _listScroll.verticalNormalizedPosition = 1f;
            RefreshRows();
        }

        private void AddBaseRow()
        {
            // The same card as a mod row, but with no checkbox; clicking it only selects the base
            // game.
            Image face = Ui.Card(_listContent, "Mod " + BaseGameId, Ui.RowBg);
            Transform rowT = face.rectTransform.parent;
            Ui.Size(rowT.gameObject, -1, 104f, -1, -1);
            Transform ed = rowT.Find("Edge");
            // The card's parent holds an "Edge" child. RefreshRows turns that child red when the
            // base game is selected.
            _baseEdge = ed != null ? ed.GetComponent<Image>() : null;
            Button rowBtn = face.gameObject.AddComponent<Button>();
            rowBtn.targetGraphic = face;
            ColorBlock cb = rowBtn.colors;
            // ColorBlock tints multiply the graphic's colour, so 1.04 slightly brightens the row
            // on hover and 0.90 darkens it on press.
            cb.highlightedColor = new Color(1.04f, 1.04f, 1.04f);
            cb.pressedColor = new Color(0.90f, 0.90f, 0.90f);
            rowBtn.colors = cb;
            rowBtn.onClick.AddListener(() => Select(BaseGameId));
            Ui.HGroup(face.gameObject, 18f, new RectOffset(20, 20, 10, 10), TextAnchor.MiddleLeft).childForceExpandHeight = false;
            RectTransform texts = Ui.Node("Texts", face.rectTransform);
            Ui.VGroup(texts.gameObject, 2f, null, TextAnchor.MiddleLeft);
            Ui.Size(texts.gameObject, -1, -1, 1, 0);
            Ui.Size(Ui.Text(texts, "Base Game", 33f, Ui.Dark).gameObject, -1, 42, -1, -1);
            Ui.Size(Ui.Text(texts, "The game's own weapons and perks", 22f, Ui.Muted).gameObject, -1, 28, -1, -1);
        }

        private void AddRow(DiscoveredMod m)
        {
            ListRow row = new ListRow { Mod = m };
            bool own = m.ModId == Kit.ModId;
            Image face = Ui.Card(_listContent, "Mod " + m.ModId, Ui.RowBg);
            Transform rowT = face.rectTransform.parent;
            Ui.Size(rowT.gameObject, -1, 104f, -1, -1);
            row.Face = face;
            Transform ed = rowT.Find("Edge");
            row.Edge = ed != null ? ed.GetComponent<Image>() : null;
            // row click = open detail (checkbox has its own Button, so no conflict)
            Button rowBtn = face.gameObject.AddComponent<Button>();
            rowBtn.targetGraphic = face;
            ColorBlock cb = rowBtn.colors;
            cb.highlightedColor = new Color(1.04f, 1.04f, 1.04f);
            cb.pressedColor = new Color(0.90f, 0.90f, 0.90f);
            rowBtn.colors = cb;
            // Copied to a local so the click closure keeps this row's id.
            string id = m.ModId;
            rowBtn.onClick.AddListener(() => Select(id));
            Ui.HGroup(face.gameObject, 18f, new RectOffset(20, 20, 10, 10), TextAnchor.MiddleLeft).childForceExpandHeight = false;
            // Ticking only queues the change in Pending. The row, footer and details then redraw
            // from Pending.
            row.Check = Ui.Checkbox(face.rectTransform, Pending.Desired(m), on =>
            {
                Pending.Set(m, on);
                _message = null;
                RefreshAll();
            }, out row.RefreshCheck, 54f);
            // This menu's own mod can't be toggled from its own list.
            row.Check.interactable = !own;
            RectTransform texts = Ui.Node("Texts", face.rectTransform);
            Ui.VGroup(texts.gameObject, 2f, null, TextAnchor.MiddleLeft);
            Ui.Size(texts.gameObject, -1, -1, 1, 0);
            row.Name = Ui.Text(texts, m.Name ?? m.ModId, 33f, Ui.Dark);
            Ui.Size(row.Name.gameObject, -1, 42, -1, -1);
            row.Sub = Ui.Text(texts, "", 22f, Ui.Muted);
            Ui.Size(row.Sub.gameObject, -1, 28, -1, -1);
            // Keyed by id, so a duplicate id would replace the earlier entry while both cards stay
            // in the list.
            _rows[m.ModId] = row;
        }

        private void RefreshRows()
        {
            // Counts running mods for the header line, e.g. "5 installed, 3 running".
            int loaded = _mods.Count(IsLoaded);
            _count.text = _mods.Count + " installed, " + loaded + " running";
            foreach (var kv in _rows)
            {
                ListRow r = kv.Value;
                DiscoveredMod m = r.Mod;
                string status; Color col;
                Status(m, out status, out col);
                // The name greys out as soon as the desired state is off, before any restart.
                bool on = Pending.Desired(m);
                r.Name.color = on ? Ui.Dark : Ui.Muted;
                // Reads e.g. "v1.2.0    RUNNING", with "(this menu)" after the version for this
                // menu's own mod.
                r.Sub.text = "v" + m.Version + (m.ModId == Kit.ModId ? "   (this menu)" : "")
                             + "    " + status;
                r.Sub.color = col;
                r.RefreshCheck(on);
                // Only the selected row's edge is red.
                if (r.Edge != null) r.Edge.color = m.ModId == _selected ? Ui.Red : Ui.RowEdge;
            }
            if (_baseEdge != null) _baseEdge.color = _selected == BaseGameId ? Ui.Red : Ui.RowEdge;
        }

        private void Select(string modId)
        {
            // Clicking the row that is already selected does nothing; a new selection always opens
            // on ABOUT.
            if (_selected == modId) return;
            _selected = modId;
            _tab = TabAbout;
            RefreshRows();
            RebuildDetails();
        }

        public void Show(string modId, int tab)
        {
            // A public way to jump to a mod and tab. Unlike Select it doesn't skip an unchanged
            // selection, and it also refreshes the footer. An unknown id blanks the pane, and a
            // tab the mod doesn't offer falls back to ABOUT.
            _selected = modId;
            _tab = tab;
            RefreshRows();
            RefreshFooter();
            RebuildDetails();
        }

        private void RefreshAll() { RefreshRows(); RefreshFooter(); RebuildDetails(); }

        private void RefreshFooter()
        {
            // Any queued change shows UNDO, APPLY and a count: 1 gives "1 change pending" and 3
            // gives "3 changes pending". The error message only shows when nothing is pending.
            bool dirty = Pending.Count > 0;
            // Hides the pill's parent, so the whole pill leaves the footer layout.
            _undo.transform.parent.gameObject.SetActive(dirty);
            _apply.transform.parent.gameObject.SetActive(dirty);
            if (dirty) { _footMsg.color = Ui.Gold; _footMsg.text = Pending.Count + " change" + (Pending.Count == 1 ? "" : "s") + " pending. Applied when the game closes."; }
            else if (!string.IsNullOrEmpty(_message)) { _footMsg.color = ErrTxt; _footMsg.text = _message; }
            else _footMsg.text = "";
        }

        private bool HasTiers(string id)
        {
            // Perk tiers need the tier system, and a mod must also be running. Because of the &&
            // order, ContentOf, which caches, is only reached for the base game or a running mod.
            if (!PerkTiers.Available) return false;
            if (id == BaseGameId) return ContentOf(id).Cards.Count > 0;
            DiscoveredMod m = _mods.FirstOrDefault(x => x.ModId == id);
            return m != null && IsLoaded(m) && ContentOf(id).Cards.Count > 0;
        }

        /// <summary>
        /// Hides the wrapper around a tab pill, so the strip closes up.
        /// </summary>
        private static void ShowTab(Button b, bool on) { b.transform.parent.gameObject.SetActive(on); }

        private void RebuildDetails()
        {
            // Starts from an empty pane scrolled to the top each time.
            Ui.Clear(_detailContent);
            _detailScroll.verticalNormalizedPosition = 1f;
            // Dropped so that PerformDrag returns false until BuildTiers makes a new editor.
            _editor = null;
            bool baseGame = _selected == BaseGameId;
            DiscoveredMod m = baseGame ? null : _mods.FirstOrDefault(x => x.ModId == _selected);
            // The selection matches no mod, or is null: blank header, no tabs, empty pane.
            if (m == null && !baseGame) { _title.text = ""; _subtitle.text = ""; _tabsRow.SetActive(false); return; }

            string id = baseGame ? BaseGameId : m.ModId;
            int optCount = Options.For(id).Count();
            // options is only a tab when there's configuration to show
            bool hasOptions = optCount > 0;
            bool hasTiers = HasTiers(id);
            // Falls back to ABOUT when the remembered tab isn't offered, e.g. after moving to a
            // mod with no options.
            if (_tab == TabOptions && !hasOptions) _tab = TabAbout;
            if (_tab == TabRarity && !hasTiers) _tab = TabAbout;
            // The strip only shows when there is a tab besides ABOUT.
            _tabsRow.SetActive(hasOptions || hasTiers);
            ShowTab(_tabOptions, hasOptions);
            ShowTab(_tabRarity, hasTiers);
            Tab(_tabAbout, _tab == TabAbout);
            Tab(_tabOptions, _tab == TabOptions);
            Tab(_tabRarity, _tab == TabRarity);
            // Base-game options are labelled as weapons, so five options read "WEAPONS (5)" there
            // and "OPTIONS (5)" for a mod.
            if (hasOptions) _tabOptions.GetComponentInChildren<TMP_Text>().text = (baseGame ? "WEAPONS (" : "OPTIONS (") + optCount + ")";

            if (baseGame)
            {
                _title.text = "Base Game";
                _subtitle.text = "A Gentlemen's Dispute";
            }
            else
            {
                _title.text = m.Name ?? m.ModId;
                _subtitle.text = m.ModId + "    v" + m.Version;
            }

            if (_tab == TabRarity) BuildTiers(id);
            else if (_tab == TabOptions) BuildOptions(id);
            else if (baseGame) BuildBaseAbout();
            else { string status; Color c; Status(m, out status, out c); BuildAbout(m, status, c); }
        }

        private static void Tab(Button b, bool on)
        {
            // The active tab is red with light text; the others keep the plain pill colours.
            b.targetGraphic.color = on ? Ui.Red : PillBg;
            b.GetComponentInChildren<TMP_Text>().color = on ? Ui.RedText : Ui.Dark;
        }

        private void Section(string title)
        {
            Ui.Size(Ui.Text(_detailContent, title, 28f, Ui.Gold).gameObject, -1, 44, -1, -1);
        }

        private TextMeshProUGUI Line(string s, float size, Color c)
        {
            return Ui.Text(_detailContent, s, size, c, TextAlignmentOptions.Left, true);
        }

        private void BuildBaseAbout()
        {
            Line("The game's own weapons and perk cards. Use the tabs above to change how often each weapon shows up and which tier each perk card is in.", 25f, Ui.Dark);
            Content base_ = ContentOf(BaseGameId);
            if (base_.Items.Count > 0)
            {
                Section("WEAPONS (" + base_.Items.Count + ")");
                Grid(base_.Items);
            }
            if (base_.Perks.Count > 0)
            {
                Section("PERKS (" + base_.Perks.Count + ")");
                Grid(base_.Perks);
            }
        }

        // one card per perk, fixed tier strip to drag it between
        private void BuildTiers(string id)
        {
            // While the host's tiers are in force this disables only RESET; the text below
            // explains the lock.
            bool locked = PerkTiers.Locked;
            List<TierEditor.Entry> entries = ContentOf(id).Cards;
            RectTransform row = Row(_detailContent, 16f, 66f);
            Ui.Size(Ui.Text(row, locked
                ? "You are in someone else's lobby: the host's tiers decide the deal and can't be changed here."
                : "Drag a card onto a tier, or click a card and then a tier. Unsorted cards are dealt like Common. Your tiers apply when you host.",
                21f, Ui.Muted, TextAlignmentOptions.Left, true).gameObject, -1, 66, 1, 0);
            // RESET is off while the host's tiers are in force
            Ui.Pill(row, "RESET", PillBg, Ui.Dark, 200f, 56f, () =>
            {
                // Resets just this mod's cards by asset name, then rebuilds so a new editor shows
                // the restored tiers.
                foreach (TierEditor.Entry e in entries) PerkTiers.Reset(e.Key);
                RebuildDetails();
            }, 26f).interactable = !locked;
            // The editor lays its cards out in the detail pane, drags them on _dragLayer and
            // scrolls _detailScroll. It is kept in _editor for PerformDrag.
            _editor = new TierEditor(_detailContent, entries, _dragLayer, _detailScroll);
        }

        private void BuildAbout(DiscoveredMod m, string status, Color col)
        {
            // Status first, then hash and path, then the reason a mod can't run, an open-folder
            // button, an optional friend picker, and the content grids only for a running mod.
            Ui.Size(Line(status, 30f, col).gameObject, -1, 40, -1, -1);
            Line("Content hash  " + Short(m.ContentHash), 23f, Ui.Muted);
            Line(m.RootPath, 21f, Ui.Muted);
            if (!m.IsValid) Line("Can't load: " + m.ValidationError, 25f, Ui.Bad);
            else if (m.IsEnabled && !IsLoaded(m))
            {
                string le = ModAssemblyLoader.LastLoadError;
                // An enabled mod that isn't running gets the loader's last error text appended,
                // when there is one.
                Line("Enabled but not running." + (string.IsNullOrEmpty(le) ? "" : " Last load error: " + le), 25f, Ui.Bad);
            }
            // opens the mod's own folder
            RectTransform row = Row(_detailContent, 12f, 70f);
            // Copied for the click closure.
            string path = m.RootPath;
            Ui.Pill(row, "OPEN FOLDER", PillBg, Ui.Dark, 300f, 62f, () => OpenFolder(path), 28f);
            if (FriendPicker.Wanted(m.RootPath)) FriendPicker.Build(_detailContent, m.ModId);
            // Mods that aren't running are never scanned from here, so nothing is cached for them.
            if (!IsLoaded(m)) { Line("Not running, so its content isn't listed.", 25f, Ui.Muted); return; }
            Content content = ContentOf(m.ModId);
            if (content.Items.Count == 0 && content.Perks.Count == 0)
            {
                Line("Adds no weapons or perks.", 25f, Ui.Muted);
                return;
            }
            if (content.Items.Count > 0)
            {
                Section("WEAPONS (" + content.Items.Count + ")");
                Grid(content.Items);
            }
            if (content.Perks.Count > 0)
            {
                Section("PERKS (" + content.Perks.Count + ")");
                Grid(content.Perks);
            }
        }

        private void Grid(List<KeyValuePair<string, Sprite>> entries)
        {
            RectTransform grid = Ui.Node("Grid", _detailContent);
            // Two fixed columns of 430 by 68 cells, each holding an icon and a name. n entries
            // take ceil(n/2) rows, so 5 weapons make 3 rows.
            GridLayoutGroup g = grid.gameObject.AddComponent<GridLayoutGroup>();
            g.cellSize = new Vector2(430f, 68f);
            g.spacing = new Vector2(14f, 8f);
            g.constraint = GridLayoutGroup.Constraint.FixedColumnCount;
            g.constraintCount = 2;
            foreach (KeyValuePair<string, Sprite> e in entries)
            {
                RectTransform cell = Ui.Node("Cell", grid);
                Ui.HGroup(cell.gameObject, 14f, null, TextAnchor.MiddleLeft).childForceExpandHeight = false;
                Ui.SpriteIcon(cell, e.Value, 60f);
                Ui.Size(Ui.Text(cell, e.Key, 27f, Ui.Dark).gameObject, -1, 60, 1, 0);
            }
        }

        private void BuildOptions(string id)
        {
            // RESET ALL restores the mod's options and rebuilds the pane. The options follow under
            // group headings, each as a rarity card or a regular option row.
            Line(Options.FromHost
                ? "You are in someone else's lobby: GAME options show the host's values and can't be changed here."
                : "GAME options are used when you host; in a friend's lobby their values win. LOCAL options only change your own game.", 22f, Ui.Muted);
            RectTransform row = Row(_detailContent, 12f, 70f);
            Ui.Pill(row, "RESET ALL", PillBg, Ui.Dark, 260f, 62f,
                    () => { Options.ResetMod(id); RebuildDetails(); }, 28f);
            string lastGroup = null;
            foreach (OptionDef d in Options.For(id))
            {
                // A heading appears when an option's non-empty group differs from the previous
                // option's. lastGroup updates on every option, so groups A, A, none, A print
                // heading A twice, before the first and the fourth option.
                if (d.Group != lastGroup && !string.IsNullOrEmpty(d.Group))
                {
                    Section(d.Group.ToUpperInvariant());
                    if (!string.IsNullOrEmpty(d.GroupNote)) Line(d.GroupNote, 21f, Ui.Muted);
                }
                lastGroup = d.Group;
                if (d.Rarity != RarityKind.None) AddRarity(d);
                else AddOption(d);
            }
        }

        // rarity values of zero or less read as "never", and whole steps lose their decimals
        private static string ShowNum(OptionDef d, double v)
        {
            // For a rarity option, 0 or below shows "never".
            if (d.Rarity != RarityKind.None && v <= 0) return "never";
            // whole is true only for a step of 1 or more that is an integer within 1e-9. Step 1
            // shows 3 as "3"; step 0.25 shows 1.5 as "1.5" and 2 as "2", since "0.##" drops
            // trailing zeros.
            bool whole = d.Step >= 1 && Math.Abs(d.Step - Math.Round(d.Step)) < 1e-9;
            // Invariant culture keeps the decimal point a dot whatever the system locale.
            return d.Prefix + v.ToString(whole ? "0" : "0.##", CultureInfo.InvariantCulture) + d.Suffix;
        }

        private void AddRarity(OptionDef d)
        {
            // Only GAME options lock in someone else's lobby; a LOCAL rarity stays editable.
            bool locked = Options.FromHost && d.Host;
            Image face = Ui.Card(_detailContent, "Rarity " + d.Id, Ui.RowBg);
            Ui.Size(face.rectTransform.parent.gameObject, -1, 84f, -1, -1);
            Ui.HGroup(face.gameObject, 18f, new RectOffset(20, 24, 8, 8), TextAnchor.MiddleLeft).childForceExpandHeight = false;
            Ui.SpriteIcon(face.rectTransform, d.Icon, 60f);
            Ui.Size(Ui.Text(face.rectTransform, d.Label, 29f, Ui.Dark).gameObject, -1, 44, 1, 0);
            TextMeshProUGUI k = Ui.Text(face.rectTransform, "", 29f, Ui.Dark, TextAlignmentOptions.Right);
            Action show = () =>
            {
                k.text = ShowNum(d, Options.Num(d, locked));
                // The readout stays dark at the default and turns the warning colour otherwise.
                // When locked, the host's effective text is compared with the default text.
                k.color = (locked ? Options.Effective(d) == d.DefaultText : Options.IsDefault(d)) ? Ui.Dark : WarnTxt;
            };
            Slider sl = Ui.MakeSlider(face.rectTransform, (float)d.Min, (float)d.Max, (float)d.Step,
                        (float)Options.Num(d, locked), v => { Options.SetOwn(d, OptionDef.Fmt(v)); show(); }, 280f);
            sl.interactable = !locked;
            Ui.Size(k.gameObject, 110f, 44f, -1f, -1f);
            show();
        }

        private void AddOption(OptionDef d)
        {
            // The lock again applies only to GAME options while the host's values are in force.
            bool locked = Options.FromHost && d.Host;
            Image face = Ui.Card(_detailContent, "Opt " + d.Id, Ui.RowBg);
            Ui.Size(face.rectTransform.parent.gameObject, -1f, 96f, -1f, -1f);
            Ui.HGroup(face.gameObject, 22f, new RectOffset(24, 24, 12, 12), TextAnchor.MiddleLeft).childForceExpandHeight = false;
            RectTransform text = Ui.Node("Text", face.rectTransform);
            Ui.VGroup(text.gameObject, 2f, null, TextAnchor.MiddleLeft);
            Ui.Size(text.gameObject, -1, -1, 1, 0);
            RectTransform titleRow = Row(text, 14f, 40);
            Ui.Size(Ui.Text(titleRow, d.Label, 31f, Ui.Dark).gameObject, -1, 40, -1, -1);
            // The tag tells whether the value is GAME, decided by the host, or LOCAL.
            Ui.Size(Ui.Text(titleRow, d.Host ? "GAME" : "LOCAL", 20f, d.Host ? WarnTxt : GoodTxt,
                            TextAlignmentOptions.Left).gameObject, -1, 40, -1, -1);
            if (!string.IsNullOrEmpty(d.Info)) Ui.Text(text, d.Info, 21f, Ui.Muted, TextAlignmentOptions.Left, true);
            // When locked, shows the host's value in player terms through Pretty.
            if (locked) Ui.Text(text, "Host's value: " + Pretty(d, Options.Effective(d)), 21f, WarnTxt, TextAlignmentOptions.Left, true);

            RectTransform control = Ui.Node("Control", face.rectTransform);
            Ui.HGroup(control.gameObject, 16f, null, TextAnchor.MiddleRight).childForceExpandHeight = false;
            if (d.Kind == OptKind.Number)
            {
                TextMeshProUGUI value = Ui.Text(control, "", 30f, Ui.Dark, TextAlignmentOptions.Right);
                Ui.Size(value.gameObject, 100f, 44f, -1f, -1f);
                Action show = () =>
                {
                    double v = Options.Num(d, locked);
                    value.text = ShowNum(d, v);
                    value.color = (locked ? Options.Effective(d) == d.DefaultText : Options.IsDefault(d)) ? Ui.Dark : WarnTxt;
                };
                Slider sl = Ui.MakeSlider(control, (float)d.Min, (float)d.Max, (float)d.Step,
                            (float)Options.Num(d, locked), v => { Options.SetOwn(d, OptionDef.Fmt(v)); show(); }, 240f);
                sl.interactable = !locked;
                value.transform.SetAsLastSibling();   // slider, then readout right
                show();
            }
            else if (d.Kind == OptKind.Toggle)
            {
                // Toggles are stored as "true" and "false"; any other stored value shows unticked.
                Ui.Checkbox(control, (locked ? Options.Effective(d) : Options.Own(d)) == "true",
                       on => Options.SetOwn(d, on ? "true" : "false"), out _, 54f).interactable = !locked;
            }
            else
            {
                // Declared before it is assigned so the click closure can relabel its own pill.
                Button pill = null;
                Func<string> cur = () => locked ? Options.Effective(d) : Options.Own(d);
                pill = Ui.Pill(control, cur(), PillBg, Ui.Dark, 320f, 62f, () =>
                {
                    // Cycles from the player's own value. With 3 choices index 2 wraps to 0, and a
                    // value not in the list gives -1, so the next pick is the first choice.
                    int i = Array.IndexOf(d.Choices, Options.Own(d));
                    Options.SetOwn(d, d.Choices[(i + 1) % d.Choices.Length]);
                    pill.GetComponentInChildren<TMP_Text>().text = cur();
                }, 28f);
                pill.interactable = !locked;
            }
        }

        // a stored option value as the player reads it
        private static string Pretty(OptionDef d, string v)
        {
            // Any toggle text other than "true" reads "off".
            if (d.Kind == OptKind.Toggle) return v == "true" ? "on" : "off";
            if (d.Kind == OptKind.Number)
            {
                double n;
                // Numbers are parsed with invariant culture and formatted by ShowNum; text that
                // doesn't parse is shown unchanged.
                return double.TryParse(v, NumberStyles.Float, CultureInfo.InvariantCulture, out n) ? ShowNum(d, n) : v;
            }
            return v;
        }

        private void ApplyAndQuit()
        {
            // Writes the queued changes. On any failure the game keeps running and the failures
            // are listed in the footer text.
            List<string> fail = Pending.Apply();
            if (fail.Count > 0)
            {
                _message = "Couldn't save: " + string.Join("; ", fail.ToArray()) + " The game's Mods folder may be read-only; edit \"enabled\" in mod.json by hand.";
                RefreshFooter();
                return;
            }
            // Options are saved only after every queued change was written, and just before the
            // application quits.
            Options.Save();
            Application.Quit();
        }
    }
}
