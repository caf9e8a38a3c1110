/*
 * Draws a modal settings window over a dimmed backdrop and fills its scrolling body with either a
 * mod's options or its perk tier editor, chosen from the selected id and tab. Build must run once
 * before Show, because Show and RebuildDetails write into the header texts, tab pills and scroll
 * content it creates. Show records the id and tab, snapshots both lock flags and calls
 * RebuildDetails, which clears the content and switches to a tab the mod can actually fill. Update
 * polls the lock flags every frame and rebuilds only the visible tab when one changes. Perk lists
 * are scanned once per mod id and then kept.
 */
using System.Collections.Generic;
using UnityEngine;
using UnityEngine.Events;
using UnityEngine.InputSystem;
using UnityEngine.UI;
using AGD.Modding;

namespace ModManager
{
    // One settings window for everything: the tiers page swaps detail panes
    // instead of opening a second window.
    internal class SettingsPage : MonoBehaviour
    {
        /// <summary>
        /// The body is inset by FooterH at the bottom and HeaderH at the top, so changing a bar
        /// height also moves the body's edges to match.
        /// </summary>
        const float WinW = 1320f, WinH = 900f, HeaderH = 104f, FooterH = 112f;
        static readonly Color GoodTxt = new Color(0.17f, 0.58f, 0.28f);
        static readonly Color WarnTxt = new Color(0.78f, 0.52f, 0.10f);
        static readonly Color PillBg = new Color(0.965f, 0.961f, 0.973f);
        static readonly Color OnDark = new Color(0.80f, 0.79f, 0.80f);

        /// <summary>
        /// Invoked by Back, from Escape, the gamepad east button or the BACK pill; the page never
        /// hides itself, so the subscriber must do the closing.
        /// </summary>
        public System.Action Closed;
        /// <summary>
        /// Returns the BACK pill made in BuildFooter, so it is null until Build has run.
        /// </summary>
        public Selectable DefaultSelectable { get { return _back; } }

        bool _built;
        /// <summary>
        /// Last seen lock states, kept so Update rebuilds only on a change; Show refreshes them so
        /// opening the page causes no second rebuild.
        /// </summary>
        bool _lockSeen, _tierLockSeen;
        string _selected;
        /// <summary>
        /// Any other value makes RebuildDetails choose for itself: options if the mod has any,
        /// otherwise tiers.
        /// </summary>
        int _tab;       // 1 options, 2 perk rarity

        /// <summary>
        /// _dragLayer is the masked window rect, handed to TierEditor together with the scroll
        /// view.
        /// </summary>
        RectTransform _detailContent, _dragLayer;

        // Cached per mod: the card name list only changes between sessions, so
        // scanning once keeps the editor from reloading every card's sprite on
        // each refresh.
        readonly Dictionary<string, List<TierEditor.Entry>> _cards
            = new Dictionary<string, List<TierEditor.Entry>>();
        TierEditor _editor;                 // set by BuildTiers, null on options
        ScrollRect _detailScroll;
        TMPro.TextMeshProUGUI _title, _subtitle;
        Button _tabOptions, _tabRarity, _back;
        GameObject _tabsRow;

        // Host's settings replace yours while you're in their lobby, so poll
        // and redraw the list when that changes.
        void Update()
        {
            // Each flag rebuilds only when its own tab is showing; a change seen while on the
            // other tab is still recorded, and that tab reads the fresh state when it is next
            // built.
            if (_lockSeen != Options.FromHost)
            {
                _lockSeen = Options.FromHost;
                if (_tab == 1) RebuildDetails();
            }
            // The tier lock counts only while the tier system is available, the same expression
            // that Show stores.
            bool tl = PerkTiers.Available && PerkTiers.Locked;
            if (_tierLockSeen != tl)
            {
                _tierLockSeen = tl;
                if (_tab == 2) RebuildDetails();
            }
            // Either device may be absent, so each is null-checked; wasPressedThisFrame is true
            // for one frame per press, so Back fires once.
            var kb = Keyboard.current; var pad = Gamepad.current;
            if ((kb != null && kb.escapeKey.wasPressedThisFrame)
                || (pad != null && pad.buttonEast.wasPressedThisFrame))
                Back();
        }

        void Back()
        {
            if (Closed != null) Closed();
        }

        // ---- layout ---------------------------------------------------------

        public void Build()
        {
            // A second Build call returns early and keeps the widgets already made.
            if (_built) return;
            _built = true;
            Ui.Init();
            var root = (RectTransform)transform;

            // The full-screen dim is created first, so it sits behind the window.
            Ui.Stretch(Ui.Img(root, "Dim", new Color(0, 0, 0, 0.45f), null, true).rectTransform, 0, 0, 0, 0);

            var window = Ui.Node("Window", root);
            Ui.Anchor(window, new Vector2(0.5f, 0.5f), new Vector2(0.5f, 0.5f),
                new Vector2(0.5f, 0.5f), Vector2.zero, new Vector2(WinW, WinH));
            // The shadow is optional and is a sibling of the mask, so the mask never clips the
            // part that overhangs the window's edges.
            if (Ui.Shadow != null)
                Ui.Stretch(Ui.Img(window, "Shadow", Color.white, Ui.Shadow, false).rectTransform,
                    -40, -70, -40, -10);
            var mask = Ui.Img(window, "Mask", Ui.Body, Ui.Round, true);
            Ui.Stretch(mask.rectTransform, 0, 0, 0, 0);
            // The Mask clips everything under it to the rounded image, which is why header, footer
            // and body are all parented to win rather than window.
            mask.gameObject.AddComponent<Mask>();
            var win = mask.rectTransform;
            _dragLayer = win;

            BuildHeader(win);
            BuildFooter(win);

            var body = Ui.Node("Body", win);
            // With a FooterH bottom inset and a HeaderH top inset, the body fills exactly the gap
            // between the two bars.
            Ui.Stretch(body, 0f, FooterH, 0f, HeaderH);
            Ui.VGroup(body.gameObject, 12f, new RectOffset(40, 40, 22, 22), TextAnchor.UpperLeft);

            var tabs = Row(body, 14f, 66f);
            _tabsRow = tabs.gameObject;
            // A click only sets _tab and rebuilds; RebuildDetails may still move to the other tab
            // if this one has nothing to show.
            _tabOptions = Ui.Pill(tabs, "OPTIONS", PillBg, Ui.Dark, 300f, 62f,
                delegate { _tab = 1; RebuildDetails(); }, 28f);
            _tabRarity = Ui.Pill(tabs, "PERK RARITY", PillBg, Ui.Dark, 300f, 62f,
                delegate { _tab = 2; RebuildDetails(); }, 28f);

            // Scroll returns the content rect that RebuildDetails clears and refills, and hands
            // back the ScrollRect through the out parameter.
            _detailContent = Ui.Scroll(body, "Details", out _detailScroll, 12f,
                new RectOffset(6, 6, 8, 28));
            Ui.Size(_detailScroll.gameObject, -1, -1, 1, 1);
        }

        void BuildHeader(RectTransform parent)
        {
            var header = Ui.Img(parent, "Header", Ui.Dark, null, true);
            Ui.Anchor(header.rectTransform, new Vector2(0, 1), new Vector2(1, 1),
                new Vector2(0.5f, 1f), Vector2.zero, new Vector2(0, HeaderH));

            // The title spans the left 60% of the header and the subtitle the right 40%, each with
            // a 40 px margin; auto-sizing shrinks a long mod name from 56 down to 30 instead of
            // overflowing.
            _title = Ui.Text(header.rectTransform, "", 56f, Ui.HeaderText,
                TMPro.TextAlignmentOptions.Left, false);
            Ui.Anchor(_title.rectTransform, new Vector2(0, 0), new Vector2(0.6f, 1f),
                new Vector2(0f, 0.5f), new Vector2(40f, 0f), new Vector2(-40f, 0f));
            _title.alignment = TMPro.TextAlignmentOptions.Left;
            _title.enableAutoSizing = true;
            _title.fontSizeMin = 30f;
            _title.fontSizeMax = 56f;

            _subtitle = Ui.Text(header.rectTransform, "", 28f, OnDark,
                TMPro.TextAlignmentOptions.Right, false);
            Ui.Anchor(_subtitle.rectTransform, new Vector2(0.6f, 0), new Vector2(1, 1),
                new Vector2(1f, 0.5f), new Vector2(-40f, 0f), new Vector2(-40f, 0f));
        }

        void BuildFooter(RectTransform parent)
        {
            var footer = Ui.Img(parent, "Footer", Ui.Dark, null, true);
            Ui.Anchor(footer.rectTransform, new Vector2(0, 0), new Vector2(1, 0),
                new Vector2(0.5f, 0f), Vector2.zero, new Vector2(0, FooterH));
            // The footer lays out left to right, so the BACK pill comes first and the wrapping
            // note follows it.
            var l = Ui.HGroup(footer.gameObject, 18f, new RectOffset(34, 34, 0, 0), TextAnchor.MiddleLeft);
            l.childForceExpandHeight = false;   // honour the BACK pill's height
            _back = Ui.Pill(footer.rectTransform, "BACK", PillBg, Ui.Dark,
                220f, 74f, delegate { Back(); }, 34f);
            var note = Ui.Text(footer.rectTransform,
                "Changes save on their own. In a friend's lobby the host's GAME values and tiers are used.",
                23f, OnDark, TMPro.TextAlignmentOptions.Left, true);
            Ui.Size(note.gameObject, -1, -1, 1, 0);
        }

        /// <summary>
        /// Builds a horizontal layout row whose children keep their own heights; a positive h fixes
        /// the row's height, while zero or less leaves it to the layout.
        /// </summary>
        static RectTransform Row(Transform parent, float spacing, float h)
        {
            var row = Ui.Node("Row", parent);
            var l = Ui.HGroup(row.gameObject, spacing, null, TextAnchor.MiddleLeft);
            l.childForceExpandHeight = false;
            if (h > 0f) Ui.Size(row.gameObject, -1, h, -1, -1);
            return row;
        }

        /// <summary>
        /// Linear search of the discovered mods; null when the list is missing or nothing matches,
        /// and the first match wins if an id appears twice.
        /// </summary>
        static DiscoveredMod ModOf(string modId)
        {
            var mods = LocalModProvider.Mods;
            return mods == null ? null
                : System.Linq.Enumerable.FirstOrDefault(mods, m => m != null && m.ModId == modId);
        }

        /// <summary>
        /// True only if a loaded plugin belongs to this mod id; null plugins and null Mod
        /// references are skipped.
        /// </summary>
        static bool IsLoaded(string modId)
        {
            var loaded = ModAssemblyLoader.LoadedPlugins;
            return loaded != null && System.Linq.Enumerable.Any(loaded,
                p => p != null && p.Mod != null && p.Mod.ModId == modId);
        }

        // The perks a mod (or the base game) registered, for the tier editor.
        List<TierEditor.Entry> CardsOf(string modId)
        {
            List<TierEditor.Entry> list;
            // A cache hit returns the same list instance, so the tier editor and the RESET pill
            // share one list.
            if (_cards.TryGetValue(modId, out list)) return list;
            list = new List<TierEditor.Entry>();
            try
            {
                // "base-game" is the id used throughout this page for the unmodded game, whose
                // perks come from a separate lookup.
                var perks = modId == "base-game"
                    ? ModContent.VanillaPerks()
                    : ModContent.PerksOf(modId);
                foreach (var p in perks)
                {
                    // Entries with no perk object are skipped; the perk asset's name becomes the
                    // key that tiers are stored under.
                    if (p.Perk == null) continue;
                    list.Add(new TierEditor.Entry
                        { Key = p.Perk.name, Title = p.Title, Icon = p.Icon });
                }
            }
            catch (System.Exception e) { AGDKit.Kit.Warn("content scan: " + e.Message); }
            // The list is cached even after a scan throws, so a failing mod keeps its partial or
            // empty list and is not rescanned for the life of this page.
            _cards[modId] = list;
            return list;
        }

        bool HasTiers(string id)
        {
            // Tiers need the tier system, a loaded mod (the base game is exempt) and at least one
            // card; the card check fills the cache as a side effect.
            if (!PerkTiers.Available) return false;
            if (id != "base-game" && !IsLoaded(id)) return false;
            return CardsOf(id).Count > 0;
        }

        // Seed friends are an option, so a mod with them shows the options tab
        // even when it has no sliders.
        bool HasPicker(string id)
        {
            // The base game never gets a friend picker, since it has no discovered mod or root
            // path.
            var m = id == "base-game" ? null : ModOf(id);
            return m != null && FriendPicker.Wanted(m.RootPath);
        }

        public bool HasSettings(string id)
        {
            return System.Linq.Enumerable.Any(Options.For(id)) || HasTiers(id) || HasPicker(id);
        }

        /// <summary>
        /// tab is 1 for options and 2 for perk rarity; any other value lets RebuildDetails choose.
        /// </summary>
        public void Show(string modId, int tab)
        {
            _selected = modId;
            _tab = tab;     // 1 options, 2 perk rarity
            _lockSeen = Options.FromHost;
            _tierLockSeen = PerkTiers.Available && PerkTiers.Locked;
            RebuildDetails();
        }

        public string Selected { get { return _selected; } }
        public bool HasPerkTiers(string id) { return HasTiers(id); }

        public bool PerformDrag(string key, int tier)
        {
            // Forces a layout pass so the editor acts on current rects; returns false whenever the
            // tiers tab is not built.
            Canvas.ForceUpdateCanvases();
            return _editor != null && _editor.PerformDrag(key, tier);
        }

        public void ScrollDetails(float fromTop)
        {
            Canvas.ForceUpdateCanvases();
            // ScrollRect's vertical position is 1 at the top, so fromTop is inverted: 0.25 becomes
            // 0.75, and values outside 0 to 1 are clamped first.
            _detailScroll.verticalNormalizedPosition = 1f - Mathf.Clamp01(fromTop);
        }

        static void ShowTab(Button b, bool on)
        {
            // Hides the button's parent object, not the button itself.
            b.transform.parent.gameObject.SetActive(on);
        }

        void RebuildDetails()
        {
            // Clears the old widgets, scrolls to the top and drops the editor, so PerformDrag
            // returns false until BuildTiers makes a new one.
            Ui.Clear(_detailContent);
            _detailScroll.verticalNormalizedPosition = 1f;
            _editor = null;
            bool isBase = _selected == "base-game";
            var mod = isBase ? null : ModOf(_selected);
            // An id with no discovered mod blanks the header, hides the tabs and leaves the body
            // empty.
            if (mod == null && !isBase)
            {
                _title.text = ""; _subtitle.text = "";
                _tabsRow.SetActive(false);
                return;
            }
            string id = _selected;
            int optCount = System.Linq.Enumerable.Count(Options.For(id));
            bool hasOpts = optCount > 0 || HasPicker(id);
            bool hasTiers = HasTiers(id);
            // Trace for a mod with no options and no cards, starting from tab 0: this line gives
            // 2, the line after next turns it back to 1, and the body falls through to "Nothing to
            // change here."
            if (_tab != 1 && _tab != 2) _tab = hasOpts ? 1 : 2;
            if (_tab == 1 && !hasOpts) _tab = 2;
            if (_tab == 2 && !hasTiers) _tab = 1;
            // The tab row is shown only when both tabs have content; a mod with just one never
            // sees a tab bar.
            _tabsRow.SetActive(hasOpts && hasTiers);
            ShowTab(_tabOptions, hasOpts);
            ShowTab(_tabRarity, hasTiers);
            Tab(_tabOptions, _tab == 1);
            Tab(_tabRarity, _tab == 2);
            // The count covers Options entries only, not the friend picker; three options read
            // "OPTIONS (3)", and the base game uses "WEAPONS (3)".
            _tabOptions.GetComponentInChildren<TMPro.TMP_Text>().text =
                optCount == 0 ? "OPTIONS"
                : (isBase ? "WEAPONS (" : "OPTIONS (") + optCount + ")";
            // The title falls back to the mod id when the mod has no name.
            _title.text = isBase ? "Base Game" : (mod.Name ?? mod.ModId);
            _subtitle.text = isBase ? "A Gentlemen's Dispute" : "v" + mod.Version;

            if (_tab == 2 && hasTiers) BuildTiers(id);
            else if (hasOpts) BuildOptions(id);
            else Line("Nothing to change here.", 25f, Ui.Muted);
        }

        static void Tab(Button b, bool on)
        {
            // The selected pill is drawn red with red text, the other in the pale pill colour with
            // dark text.
            var img = b.targetGraphic;
            var head = b.GetComponentInChildren<TMPro.TMP_Text>();
            img.color = on ? Ui.Red : PillBg;
            head.color = on ? Ui.RedText : Ui.Dark;
        }

        void Section(string title)
        {
            var h = Ui.Text(_detailContent, title, 28f, Ui.Gold,
                TMPro.TextAlignmentOptions.Left, false);
            Ui.Size(h.gameObject, -1, 44f, -1, -1);
        }

        /// <summary>
        /// Adds a wrapping, left-aligned line to the details content and returns it for callers
        /// that need it.
        /// </summary>
        TMPro.TextMeshProUGUI Line(string s, float size, Color c)
        {
            return Ui.Text(_detailContent, s, size, c, TMPro.TextAlignmentOptions.Left, true);
        }

        // ---- perk tiers -----------------------------------------------------

        void BuildTiers(string id)
        {
            // The lock is read once here, which holds because Update rebuilds this tab whenever
            // the lock changes.
            bool locked = PerkTiers.Locked;
            var cards = CardsOf(id);
            var bar = Row(_detailContent, 16f, 66f);
            string note = "Drag a card onto a tier, or click a card and then a tier. " +
                "Unsorted cards are dealt like Common. Your tiers apply when you host.";
            if (locked) note =
                "You are in someone else's lobby: the host's tiers decide the deal and can't be changed here.";
            var label = Ui.Text(bar, note, 21f, Ui.Muted, TMPro.TextAlignmentOptions.Left, true);
            Ui.Size(label.gameObject, -1, 66f, 1, 0);
            // RESET clears the tier of every card this mod registered, then rebuilds so the editor
            // shows them back in their default place.
            var reset = Ui.Pill(bar, "RESET", PillBg, Ui.Dark, 200f, 56f, delegate
            {
                foreach (var card in cards) PerkTiers.Reset(card.Key);
                RebuildDetails();
            }, 26f);
            reset.interactable = !locked;
            // The editor is made after the bar, so it appears below it, and it is the only object
            // that PerformDrag talks to.
            _editor = new TierEditor(_detailContent, cards, _dragLayer, _detailScroll);
        }

        // ---- generic settings -----------------------------------------------

        void BuildOptions(string id)
        {
            // The picker is added even when the mod has no options, and in that case it is all
            // this tab shows.
            if (HasPicker(id)) FriendPicker.Build(_detailContent, id);
            if (!System.Linq.Enumerable.Any(Options.For(id))) return;
            string note = "GAME options are used when you host; in a friend's lobby their " +
                "values win. LOCAL options only change your own game.";
            if (Options.FromHost) note = "You are in someone else's lobby: GAME options show " +
                "the host's values and can't be changed here.";
            Line(note, 22f, Ui.Muted);
            var resetRow = Row(_detailContent, 12f, 70f);
            Ui.Pill(resetRow, "RESET ALL", PillBg, Ui.Dark, 260f, 62f,
                delegate { Options.ResetMod(id); RebuildDetails(); }, 28f);

            // A header is emitted whenever the group changes to a non-empty name, so groups should
            // be consecutive: A, A, none, A prints an "A" header twice.
            string group = null;
            foreach (var o in Options.For(id))
            {
                if (o.Group != group && !string.IsNullOrEmpty(o.Group))
                {
                    Section(o.Group.ToUpperInvariant());
                    if (!string.IsNullOrEmpty(o.GroupNote)) Line(o.GroupNote, 21f, Ui.Muted);
                }
                group = o.Group;
                // Options with a rarity kind get the compact weight row; all others get the full
                // option card.
                if (o.Rarity != RarityKind.None) AddRarity(o); else AddOption(o);
            }
        }

        // Values render with their real units, trailing zeros left: 77 % and 4
        // hits for a whole knob, 0.5x / 1.5x for a multiplier. "never" marks a
        // zero rarity weight.
        static string ShowNum(OptionDef o, double v)
        {
            // A rarity weight of zero or below reads "never" instead of a number.
            if (o.Rarity != RarityKind.None && v <= 0.0) return "never";
            // A whole step of at least 1 prints with no decimals, so 77 shows as 77; a step of
            // 0.25 uses "0.##", giving 1.5 and 1. Invariant culture keeps the decimal point a dot.
            bool whole = o.Step >= 1.0
                && System.Math.Abs(o.Step - System.Math.Round(o.Step)) < 1e-9;
            return o.Prefix + v.ToString(whole ? "0" : "0.##",
                    System.Globalization.CultureInfo.InvariantCulture) + o.Suffix;
        }

        // A seed's weight: one row per perk, weapon or curse, with the slider
        // right where you can compare it to the others. 0 disables the seed.
        void AddRarity(OptionDef o)
        {
            // Only host-scoped options lock in someone else's lobby; local options stay editable.
            bool locked = Options.FromHost && o.Host;
            var card = Ui.Card(_detailContent, "Rarity " + o.Id, Ui.RowBg, true);
            var tile = card.rectTransform.parent;
            Ui.Size(tile.gameObject, -1, 84f, -1, -1);
            var l = Ui.HGroup(card.gameObject, 18f, new RectOffset(20, 24, 8, 8));
            l.childForceExpandHeight = false;
            Ui.SpriteIcon(card.rectTransform, o.Icon, 60f);
            var name = Ui.Text(card.rectTransform, o.Label, 29f, Ui.Dark,
                TMPro.TextAlignmentOptions.Left, false);
            Ui.Size(name.gameObject, -1, 44f, 1, 0);
            var val = Ui.Text(card.rectTransform, "", 29f, Ui.Dark, TMPro.TextAlignmentOptions.Right, false);
            // The value text turns the warning colour when it differs from the default; while
            // locked it compares the host's effective text with the default text.
            System.Action show = delegate
            {
                double v = Options.Num(o, locked);
                val.text = ShowNum(o, v);
                val.color = (locked ? Options.Effective(o) == o.DefaultText : Options.IsDefault(o)) ? Ui.Dark : WarnTxt;
            };
            // Slider moves store the value through OptionDef.Fmt and repaint the text; a locked
            // slider starts at the host's value and cannot be moved.
            var s = Ui.MakeSlider(card.rectTransform, (float)o.Min, (float)o.Max, (float)o.Step,
                (float)Options.Num(o, locked),
                delegate (float f) { Options.SetOwn(o, OptionDef.Fmt(f)); show(); }, 280f);
            s.interactable = !locked;
            Ui.Size(val.gameObject, 110f, 44f, -1, -1);
            show();
        }

        void AddOption(OptionDef o)
        {
            bool locked = Options.FromHost && o.Host;
            var card = Ui.Card(_detailContent, "Opt " + o.Id, Ui.RowBg, true);
            var tile = card.rectTransform.parent;
            // Rough wrap estimate of 85 characters per line, rounded up; the host-value line adds
            // one more. Height is max(96, 72 + 27 × lines): no info gives 96, 170 characters give
            // 2 lines and 126.
            int wrapLines = string.IsNullOrEmpty(o.Info) ? 0 : (o.Info.Length + 84) / 85;
            wrapLines += locked ? 1 : 0;
            Ui.Size(tile.gameObject, -1, Mathf.Max(96f, 72f + 27f * wrapLines), -1, -1);
            var l = Ui.HGroup(card.gameObject, 22f, new RectOffset(24, 24, 12, 12));
            l.childForceExpandHeight = false;

            var text = Ui.Node("Text", card.rectTransform);
            Ui.VGroup(text.gameObject, 2f, null, TextAnchor.MiddleLeft);
            Ui.Size(text.gameObject, 0f, -1, 1, 0);

            // Title row: the name and the badge state their own width here.
            var titleRow = Row(text, 14f, 40f);
            var name = Ui.Text(titleRow, o.Label, 31f, Ui.Dark, TMPro.TextAlignmentOptions.Left, false);
            Ui.Size(name.gameObject, -1f, 40f, -1, -1);
            // Host-scoped options are badged GAME in the warning colour, the rest LOCAL in green.
            var badge = Ui.Text(titleRow, o.Host ? "GAME" : "LOCAL", 20f,
                o.Host ? WarnTxt : GoodTxt, TMPro.TextAlignmentOptions.Left, false);
            Ui.Size(badge.gameObject, -1f, 40f, -1, -1);
            if (!string.IsNullOrEmpty(o.Info))
                Ui.Text(text, o.Info, 21f, Ui.Muted, TMPro.TextAlignmentOptions.Left, true);
            // While locked, the host's value is shown in readable form under the description.
            if (locked)
                Ui.Text(text, "Host's value: " + Pretty(o, Options.Effective(o)), 21f, WarnTxt,
                    TMPro.TextAlignmentOptions.Left, true);

            var controlRow = Ui.Node("Control", card.rectTransform);
            var cr = Ui.HGroup(controlRow.gameObject, 16f, null, TextAnchor.MiddleRight);
            cr.childForceExpandHeight = false;
            // The value text is created before the slider and then moved after it, so it ends up
            // on the slider's right.
            if (o.Kind == OptKind.Number)
            {
                var val = Ui.Text(controlRow, "", 30f, Ui.Dark, TMPro.TextAlignmentOptions.Right, false);
                Ui.Size(val.gameObject, 100f, 44f, -1, -1);
                System.Action show = delegate
                {
                    double v = Options.Num(o, locked);
                    val.text = ShowNum(o, v);
                    val.color = (locked ? Options.Effective(o) == o.DefaultText : Options.IsDefault(o)) ? Ui.Dark : WarnTxt;
                };
                var s = Ui.MakeSlider(controlRow, (float)o.Min, (float)o.Max, (float)o.Step,
                    (float)Options.Num(o, locked),
                    delegate (float f) { Options.SetOwn(o, OptionDef.Fmt(f)); show(); }, 240f);
                s.interactable = !locked;
                val.transform.SetAsLastSibling();   // right of the slider
                show();
            }
            else if (o.Kind == OptKind.Toggle)
            {
                // The box reflects the host's value when locked and your own otherwise, and counts
                // as ticked only for the exact string "true".
                var t = Ui.Checkbox(controlRow, (locked ? Options.Effective(o) : Options.Own(o)) == "true",
                    delegate (bool on) { Options.SetOwn(o, on ? "true" : "false"); }, out _, 54f);
                t.interactable = !locked;
            }
            else
            {
                // The pill is declared first so its click handler can refer to it when updating
                // its own label.
                Button pill = null;
                System.Func<string> cur = delegate { return locked ? Options.Effective(o) : Options.Own(o); };
                pill = Ui.Pill(controlRow, cur(), PillBg, Ui.Dark, 320f, 62f, delegate
                {
                    // Cycles from your own value to the next choice, wrapping from the last to the
                    // first; an unknown value gives index -1, so the next choice is Choices[0].
                    int i = System.Array.IndexOf(o.Choices, Options.Own(o));
                    Options.SetOwn(o, o.Choices[(i + 1) % o.Choices.Length]);
                    pill.GetComponentInChildren<TMPro.TMP_Text>().text = cur();
                }, 28f);
                pill.interactable = !locked;
            }
        }

        /// <summary>
        /// Toggles read as on or off, and numbers go through ShowNum when they parse with invariant
        /// culture; any other kind, or a number that fails to parse, is shown as the raw string.
        /// </summary>
        static string Pretty(OptionDef o, string v)
        {
            if (o.Kind == OptKind.Toggle) return v == "true" ? "on" : "off";
            if (o.Kind != OptKind.Number) return v;
            double d;
            return double.TryParse(v, System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, out d) ? ShowNum(o, d) : v;
        }
    }
}
