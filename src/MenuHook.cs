/*
 * Adds a MODS button to the game's main menu, plus the page canvas it opens, and registers that
 * page in MenuManager's private page table through reflection. Ready is meant to be polled until
 * the menu's buttons and their explicit navigation exist. Installed detects an existing button by
 * name. Uninstall removes the page entry, the button and the page canvas, then reconnects Credits
 * and Quit. Install builds the page, clones Credits into the button and splices it into
 * navigation. Install dereferences the layout and both buttons without checks, so it needs Ready
 * to have returned true.
 */
using AGDKit;
using Menus;
using Menus.Utility;
using System;
using System.Collections;
using System.Linq;
using TMPro;
using UnityEngine;
using UnityEngine.UI;

namespace ModManager
{
    // Adds a MODS entry to the main menu and the page it opens.
    internal static class MenuHook
    {
        // A page key outside the game's own list.
        public const int PageKey = 100;
        /// <summary>
        /// Casting the number lets it key menuPages and SetPage even though the enum names no such
        /// value.
        /// </summary>
        public static MenuManager.MenuPage Page { get { return (MenuManager.MenuPage)PageKey; } }

        // The main menu once MenuManager.Instance exists AND its buttons have
        // been built and wired.
        public static bool Ready(out string why)
        {
            why = null;
            if (MenuManager.Instance == null) { why = "no MenuManager"; return false; }
            Transform layout = LayoutOf();
            if (layout == null) { why = "no main menu layout"; return false; }
            Transform quit = layout.Find("Quit Main Menu Button");
            Transform credits = layout.Find("Credits Main Menu Button");
            if (quit == null || credits == null) { why = "main menu buttons not built yet"; return false; }
            // Buttons exist, but their navigation is wired after them.
            Selectable s = quit.GetComponent<Selectable>();
            // Explicit mode with selectOnUp set on Quit is taken as the sign that wiring has
            // finished, because Install copies and rewrites these links.
            if (s == null || s.navigation.mode != Navigation.Mode.Explicit || s.navigation.selectOnUp == null) { why = "main menu navigation not wired yet"; return false; }
            return true;
        }

        public static bool Installed()
        {
            Transform layout = LayoutOf();
            // Matches the name Install gives the cloned button.
            return layout != null && layout.Find("Mods Main Menu Button") != null;
        }

        // The main menu layout: the "Main" canvas directly under "Canvases".
        private static Transform LayoutOf()
        {
            // Passing true includes inactive canvases, so the menu is found while hidden; the
            // first match wins even if it lacks a VerticalLayoutGroup child.
            foreach (Canvas c in UnityEngine.Object.FindObjectsOfType<Canvas>(true))
            {
                if (c.name != "Main" || c.transform.parent == null || c.transform.parent.name != "Canvases") continue;
                return c.transform.Find("VerticalLayoutGroup");
            }
            return null;
        }

        // Removes a previous injection from the current main menu.
        public static void Uninstall()
        {
            MenuManager mgr = MenuManager.Instance;
            // If the private field is missing or not a dictionary, removing the page entry is
            // skipped.
            IDictionary d = mgr != null ? Reflect.Get<object>(mgr, "menuPages") as IDictionary : null;
            if (d != null && d.Contains(Page)) d.Remove(Page);

            Transform lg = LayoutOf();
            if (lg == null) return;              // no main menu here: nothing of ours to take out
            Transform ours = lg.Find("Mods Main Menu Button");
            if (ours != null)
            {
                Transform cred = lg.Find("Credits Main Menu Button");
                Transform quit = lg.Find("Quit Main Menu Button");
                // Credits and Quit were looked up before the destroy, which Unity carries out at
                // the end of the frame.
                UnityEngine.Object.Destroy(ours.gameObject);
                // Re-link what our button was spliced into.
                Selectable above = cred != null ? cred.GetComponent<Selectable>() : null;
                Selectable below = quit != null ? quit.GetComponent<Selectable>() : null;
                if (above != null && below != null)
                {
                    // Navigation is a struct, so each one is copied, changed and assigned back.
                    Navigation nc = above.navigation; nc.selectOnDown = below;  above.navigation = nc;
                    Navigation nq = below.navigation; nq.selectOnUp = above;    below.navigation = nq;
                }
            }

            // The page canvas is not under the main menu layout, so it is
            // looked up beside the menu canvas.
            Transform page = lg.parent.parent.Find("Mods");
            if (page != null) UnityEngine.Object.Destroy(page.gameObject);
        }

        public static ModsPage Install()
        {
            MenuManager mgr = MenuManager.Instance;
            Transform layout = LayoutOf();
            Transform canvasTr = layout.parent.parent; // Main > Canvases

            Transform credits = layout.Find("Credits Main Menu Button");
            Transform quit = layout.Find("Quit Main Menu Button");
            Canvas parentCanvas = layout.GetComponentInParent<Canvas>();

            GameObject pageGo = new GameObject("Mods", typeof(RectTransform));
            // Layer 5 is Unity's UI layer; the page starts inactive so it stays hidden on the
            // menu.
            pageGo.layer = 5;
            pageGo.SetActive(false);
            pageGo.transform.SetParent(canvasTr, false);
            Canvas canvas = pageGo.AddComponent<Canvas>();
            canvas.renderMode = RenderMode.ScreenSpaceOverlay;
            // One above the menu canvas, so the page draws over it; 1 when there is no parent
            // canvas.
            canvas.sortingOrder = parentCanvas != null ? parentCanvas.sortingOrder + 1 : 1;
            // Scaling seeded from the main menu canvas.
            CanvasScaler scaler = pageGo.AddComponent<CanvasScaler>();
            CanvasScaler src = parentCanvas != null ? parentCanvas.GetComponent<CanvasScaler>() : null;
            scaler.uiScaleMode = CanvasScaler.ScaleMode.ScaleWithScreenSize;
            // These fall back to 1920x1080 and a half width-height match when the menu has no
            // scaler.
            scaler.referenceResolution = src != null ? src.referenceResolution : new Vector2(1920, 1080);
            scaler.screenMatchMode = src != null ? src.screenMatchMode : CanvasScaler.ScreenMatchMode.MatchWidthOrHeight;
            scaler.matchWidthOrHeight = src != null ? src.matchWidthOrHeight : 0.5f;

            pageGo.AddComponent<GraphicRaycaster>();
            pageGo.AddComponent<CanvasGroup>();
            ModsPage page = pageGo.AddComponent<ModsPage>();
            // Build runs before RegisterPage, which is handed page.DefaultSelectable.
            page.Build();

            IDictionary menuPages = Reflect.Get<object>(mgr, "menuPages") as IDictionary;
            if (menuPages == null) throw new InvalidOperationException("MenuManager.menuPages not found");
            // The indexer overwrites any stale entry for this key rather than throwing on a
            // duplicate.
            menuPages[Page] = new Transform[] { pageGo.transform };

            // Clone Credits so the layout, size, font and hover are the game's own.
            GameObject btnGo = UnityEngine.Object.Instantiate(credits.gameObject, layout);
            btnGo.name = "Mods Main Menu Button";
            // Takes Quit's index, which moves Quit one place after the new button.
            btnGo.transform.SetSiblingIndex(quit.GetSiblingIndex());

            TextButton textButton = btnGo.GetComponent<TextButton>();
            if (textButton != null) textButton.enabled = false;

            // Set the label and drop any localizer that would overwrite it.
            foreach (TMP_Text text in btnGo.GetComponentsInChildren<TMP_Text>(true)) text.text = "MODS";
            // Matched by type name only, so any component with either name is removed.
            Component[] localizers = btnGo.GetComponentsInChildren<Component>(true)
                .Where(c => c != null && (c.GetType().Name == "GameObjectLocalizer" || c.GetType().Name == "LocalizeStringEvent"))
                .ToArray();
            foreach (Component localizer in localizers) UnityEngine.Object.Destroy(localizer);

            Button btn = btnGo.GetComponent<Button>();
            // Cloned from Credits, so its click listeners are replaced.
            Reflect.Set(btn, "m_OnClick", new Button.ButtonClickedEvent());
            // Reads MenuManager.Instance at click time instead of keeping the manager captured at
            // install.
            btn.onClick.AddListener(delegate { MenuManager.Instance.SetPage(Page); });

            // Refit the container to the new label.
            AutoSizeTextContainer sizer = btnGo.GetComponent<AutoSizeTextContainer>();
            // A failed refit is ignored, leaving the cloned size.
            if (sizer != null) { try { sizer.Refresh(); } catch (Exception) { } }

            // Splice MODS into navigation between Credits and Quit.
            Selectable crs = credits.GetComponent<Selectable>();
            Selectable qts = quit.GetComponent<Selectable>();
            Selectable mods = btnGo.GetComponent<Selectable>();
            Navigation modsNav = mods.navigation;
            modsNav.mode = Navigation.Mode.Explicit;
            modsNav.selectOnUp = crs;    // Credits
            modsNav.selectOnDown = qts;  // Quit Main Menu
            mods.navigation = modsNav;
            Navigation crsNav = crs.navigation; crsNav.selectOnDown = mods; crs.navigation = crsNav;
            Navigation qtsNav = qts.navigation; qtsNav.selectOnUp = mods;  qts.navigation = qtsNav;

            // Forces the layout to place the new button in this frame rather than later.
            LayoutRebuilder.ForceRebuildLayoutImmediate((RectTransform)layout);

            // A failure here only warns; the page is already in menuPages.
            try { mgr.RegisterPage(Page, page.DefaultSelectable); }
            catch (Exception e) { Kit.Warn("RegisterPage: " + e.Message); }

            Kit.Log("Mods page registered (page key " + PageKey + "), MODS button added");
            return page;
        }
    }
}
