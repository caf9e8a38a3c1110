// Stand-in for the game's own code that mods reach: the design database (GameDesignData, DisputeLib.GameSingleton),
// items, perks and tags, the seasonal art switch (Core.GameObjectEventOverride) and the main menu (Menus): the
// MenuManager shows one page's objects at a time, and MainMenuScene.Load lays the menu out as the game does, its
// navigation wired on the manager's first frame.
using System;
using System.Collections.Generic;
using System.Linq;
using TMPro;
using UnityEngine;
using UnityEngine.EventSystems;
using UnityEngine.Localization.PropertyVariants;
using UnityEngine.UI;

public class GameDesignData : ScriptableObject
{
    public List<Items.Item> itemList = new List<Items.Item>();
    public List<Game.Perk> perks = new List<Game.Perk>();
    public List<Game.ItemTag> itemTagList = new List<Game.ItemTag>();
}

namespace DisputeLib
{
    public static class GameSingleton
    {
        public static GameDesignData GameDesignData { get; set; }
    }
}

namespace Items
{
    public class Item : ScriptableObject
    {
        public GameObject prefab;
        public Sprite icon;
        public AnimatorOverrideController OverrideController;
        public float speedModifier = 1f;
    }
}

namespace Game
{
    public enum PerkCategory { Common, Uncommon, Rare, Epic, Legendary, Mythic }
    public class ItemTag : ScriptableObject { }
    public class Perk : ScriptableObject
    {
        public enum PerkValueCategory { Constant, Percentage, Multiplier }
        public int availability;
        public float chanceModifier = 1f;
        public PerkValueCategory valueCategory;
        public PerkCategory perkCategory;
        public Sprite icon;
        public bool isConsumable;
        public bool dontIncludeInPool;
    }
}

namespace Core
{
    // Swaps in other art for events (seasons): each override names the object it shows.
    public class GameObjectEventOverride : MonoBehaviour
    {
        [Serializable] public class Override { public string eventName; public GameObject value; }
        [SerializeField] List<Override> overrides = new List<Override>();
        public void Add(string eventName, GameObject value) => overrides.Add(new Override { eventName = eventName, value = value });
    }
}

namespace UrbanNightmare
{
    // The game's namespace that mod code imports; nothing in it is used here.
    public static class Namespace { }
}

namespace Menus
{
    public class TextButton : MonoBehaviour { }

    public class MenuManager : MonoBehaviour
    {
        public enum MenuPage { Start, Settings, Credits }
        public class Observable<T>
        {
            public T Value { get; internal set; }
        }

        public static MenuManager Instance { get; private set; }
        public Observable<MenuPage> Page { get; } = new Observable<MenuPage>();
        Dictionary<MenuPage, Transform[]> menuPages = new Dictionary<MenuPage, Transform[]>();
        readonly Dictionary<MenuPage, Selectable> _defaults = new Dictionary<MenuPage, Selectable>();
        internal Transform layout;

        void Awake() { Instance = this; }
        void OnDestroy() { if (Instance == this) Instance = null; }
        // The buttons' navigation is wired once they all exist.
        void Start()
        {
            var s = layout.Cast<Transform>().Select(t => t.GetComponent<Selectable>()).Where(x => x != null).ToList();
            for (int i = 0; i < s.Count; i++)
                s[i].navigation = new Navigation
                { mode = Navigation.Mode.Explicit, selectOnUp = i > 0 ? s[i - 1] : null, selectOnDown = i + 1 < s.Count ? s[i + 1] : null };
        }

        internal void AddPage(MenuPage p, params Transform[] objects) => menuPages[p] = objects;

        public void SetPage(MenuPage p)
        {
            foreach (var kv in menuPages.ToList())
                foreach (var t in kv.Value) if (t != null) t.gameObject.SetActive(kv.Key == p);
            Page.Value = p;
            if (_defaults.TryGetValue(p, out var d) && d != null) EventSystem.current?.SetSelectedGameObject(d.gameObject);
        }
        public void SetPageToStart() => SetPage(MenuPage.Start);
        public void RegisterPage(MenuPage p, Selectable defaultSelectable) => _defaults[p] = defaultSelectable;
    }

    public static class MainMenuScene
    {
        /// <summary>Loads the main menu scene: Canvases/Main/VerticalLayoutGroup with the Play, Settings, Credits and
        /// Quit buttons, a Credits page, an event system and the MenuManager on the start page.</summary>
        public static MenuManager Load()
        {
            UnityEngine.SceneManagement.SceneManager.LoadScene("MainMenu");
            new GameObject("EventSystem").AddComponent<EventSystem>();
            var canvases = new GameObject("Canvases").transform;
            var main = Canvas(canvases, "Main", 0);
            var layout = new GameObject("VerticalLayoutGroup", typeof(RectTransform)).transform;
            layout.SetParent(main, false);
            layout.gameObject.AddComponent<VerticalLayoutGroup>().spacing = 12;
            var credits = Canvas(canvases, "Credits", 1);
            credits.gameObject.SetActive(false);
            var mm = new GameObject("MenuManager").AddComponent<MenuManager>();
            mm.layout = layout;
            mm.AddPage(MenuManager.MenuPage.Start, main);
            mm.AddPage(MenuManager.MenuPage.Credits, credits);
            Button("Play", layout, () => Debug.Log("Play"));
            Button("Settings", layout, () => Debug.Log("Settings"));
            Button("Credits", layout, () => MenuManager.Instance.SetPage(MenuManager.MenuPage.Credits));
            Button("Quit", layout, Application.Quit);
            mm.SetPageToStart();
            return mm;
        }

        static Transform Canvas(Transform parent, string name, int order)
        {
            var go = new GameObject(name, typeof(RectTransform));
            go.transform.SetParent(parent, false);
            var c = go.AddComponent<Canvas>();
            c.sortingOrder = order;
            var s = go.AddComponent<CanvasScaler>();
            s.uiScaleMode = CanvasScaler.ScaleMode.ScaleWithScreenSize;
            s.referenceResolution = new Vector2(1920, 1080);
            s.matchWidthOrHeight = 0.5f;
            go.AddComponent<GraphicRaycaster>();
            return go.transform;
        }

        static void Button(string label, Transform layout, UnityEngine.Events.UnityAction click)
        {
            var go = new GameObject(label + " Main Menu Button", typeof(RectTransform));
            go.SetActive(false);    // a scene's objects wake with their saved fields in place
            go.transform.SetParent(layout, false);
            var b = go.AddComponent<Button>();
            b.targetGraphic = go.AddComponent<Image>();
            b.onClick.AddListener(click);
            go.AddComponent<TextButton>();
            go.AddComponent<Utility.AutoSizeTextContainer>();
            var text = new GameObject("Text", typeof(RectTransform));
            text.transform.SetParent(go.transform, false);
            text.AddComponent<TextMeshProUGUI>().fontSize = 48;
            go.AddComponent<GameObjectLocalizer>().Text = label.ToUpperInvariant();
            go.SetActive(true);
        }
    }
}

namespace Menus.Utility
{
    // Fits a menu button's width to its label.
    public class AutoSizeTextContainer : MonoBehaviour
    {
        public float padding = 40f;
        public void Refresh()
        {
            var t = GetComponentInChildren<TMP_Text>(true);
            var rt = (RectTransform)transform;
            if (t != null) rt.sizeDelta = new Vector2(t.preferredWidth + padding, rt.sizeDelta.y);
        }
    }
}
