/*
 * Builds the mod screens' UI from code on top of one shared pair of sprites. Init must run first:
 * until it does, Round is null, so Pill, Card, Checkbox and MakeSlider draw plain square blocks
 * instead of rounded panels. Node gives each piece a RectTransform under its parent, and Img, Text
 * and the widgets build on Node. Size puts a LayoutElement on a piece, and HGroup and VGroup place
 * it. Scroll, Card and Pill each return the inner object that content goes into, so a caller sizes
 * the outer object and fills the inner one.
 */
using System;
using TMPro;
using UnityEngine;
using UnityEngine.UI;

namespace ModManager
{
    // The screens' uGUI builder: nodes, rounded panels and cards, text, pills, checkboxes, sliders and scroll lists in
    // the menu's palette, sized through LayoutElements and placed by the engine's layout groups.
    internal static class Ui
    {
        public static readonly Color Body = new Color(0.93f, 0.92f, 0.93f);
        public static readonly Color Dark = new Color(0.16f, 0.14f, 0.16f);
        public static readonly Color HeaderText = new Color(0.98f, 0.97f, 0.95f);
        public static readonly Color Muted = new Color(0.459f, 0.435f, 0.459f);
        public static readonly Color Gold = new Color(0.80f, 0.60f, 0.22f);
        public static readonly Color Red = new Color(0.74f, 0.17f, 0.17f);
        public static readonly Color RedText = new Color(1f, 0.96f, 0.94f);
        public static readonly Color Bad = new Color(0.80f, 0.20f, 0.18f);
        public static readonly Color RowBg = new Color(1f, 1f, 1f);
        public static readonly Color RowEdge = new Color(0.84f, 0.83f, 0.85f);
        /// <summary>
        /// Both sprites stay null until Init runs. Img with a null sprite falls back to a plain,
        /// unsliced color block.
        /// </summary>
        public static Sprite Round, Shadow;

        // The rounded panel sprite (9-sliced) and the soft window shadow, drawn once.
        public static void Init()
        {
            // Makes Init safe to call again, so each texture is built only once.
            if (Round != null) return;
            // A 64 px white square with 16 px corner radius and a 1.2 px soft edge gives crisp
            // rounded corners. Images tint it to their own color.
            Round = Blob(64, 16f, 1.2f, Color.white);
            // The wide 40 px falloff with a 48 px radius makes a blurred shadow. Alpha is 0.35
            // only near the center and fades to 0 at the rim.
            Shadow = Blob(128, 48f, 40f, new Color(0f, 0f, 0f, 0.35f));
        }

        private static Sprite Blob(int size, float radius, float soft, Color c)
        {
            var tex = new Texture2D(size, size, TextureFormat.RGBA32, false);
            var px = new Color[size * size];
            float half = size / 2f;
            for (int y = 0; y < size; y++)
                for (int x = 0; x < size; x++)
                {
                    // Distance past the inner square whose corners are the arc centres. For size
                    // 64 and radius 16 that square is 16 px from the centre, so pixel x = 0 gives
                    // |0.5 - 32| - 16 = 15.5, and central pixels give 0.
                    float dx = Mathf.Max(0f, Mathf.Abs(x + 0.5f - half) - (half - radius));
                    float dy = Mathf.Max(0f, Mathf.Abs(y + 0.5f - half) - (half - radius));
                    // Alpha is full when at least soft pixels inside the arc and zero outside it.
                    // Edge pixel (0, 32) gives (16 - 15.5) / 1.2 = 0.42. Corner pixel (0, 0) lies
                    // at distance 21.9, past the radius, so it is transparent.
                    px[y * size + x] = new Color(c.r, c.g, c.b, c.a * Mathf.Clamp01((radius - Mathf.Sqrt(dx * dx + dy * dy)) / soft));
                }
            tex.SetPixels(px);
            tex.Apply();
            // The border equal to the radius lets Image.Type.Sliced stretch the middle while each
            // corner keeps its drawn size.
            return Sprite.Create(tex, new Rect(0, 0, size, size), new Vector2(0.5f, 0.5f), 100f, 0, SpriteMeshType.FullRect,
                                 new Vector4(radius, radius, radius, radius));
        }

        public static RectTransform Node(string name, Transform parent)
        {
            var go = new GameObject(name, typeof(RectTransform));
            // Layer 5 is Unity's built-in UI layer.
            go.layer = 5;
            // worldPositionStays false keeps the new node's local values relative to the parent
            // instead of preserving a world placement.
            go.transform.SetParent(parent, false);
            return (RectTransform)go.transform;
        }

        public static Image Img(Transform parent, string name, Color color, Sprite sprite = null, bool raycast = false)
        {
            var img = Node(name, parent).gameObject.AddComponent<Image>();
            img.color = color;
            img.sprite = sprite;
            // Only a sprite is 9-sliced; without one the image is a flat rectangle.
            img.type = sprite != null ? Image.Type.Sliced : Image.Type.Simple;
            // Off by default, so decorations don't take clicks. Buttons, cards, scroll areas and
            // the checkbox pass true.
            img.raycastTarget = raycast;
            return img;
        }

        // Fills the parent, inset by the given edges.
        public static void Stretch(RectTransform r, float left, float bottom, float right, float top)
        {
            r.anchorMin = Vector2.zero;
            r.anchorMax = Vector2.one;
            r.offsetMin = new Vector2(left, bottom);
            // offsetMax is measured from the top-right corner, so insets are negated. Stretch(r,
            // 14, 0, 14, 0) pulls both sides in by 14.
            r.offsetMax = new Vector2(-right, -top);
        }

        public static void Anchor(RectTransform r, Vector2 min, Vector2 max, Vector2 pivot, Vector2 pos, Vector2 size)
        {
            r.anchorMin = min;
            r.anchorMax = max;
            r.pivot = pivot;
            r.anchoredPosition = pos;
            // sizeDelta adds to the span between the anchors. On point anchors it is the full
            // size. On anchors spread 0..1 in x, a width of 0 means exactly the parent's width.
            r.sizeDelta = size;
        }

        public static HorizontalLayoutGroup HGroup(GameObject go, float spacing, RectOffset pad = null, TextAnchor align = TextAnchor.UpperLeft)
        {
            var g = Group(go.AddComponent<HorizontalLayoutGroup>(), spacing, pad, align);
            // Children keep their LayoutElement widths instead of sharing the leftover space
            // equally. Only those given flexW grow.
            g.childForceExpandWidth = false;
            return g;
        }

        public static VerticalLayoutGroup VGroup(GameObject go, float spacing, RectOffset pad = null, TextAnchor align = TextAnchor.UpperLeft)
        {
            var g = Group(go.AddComponent<VerticalLayoutGroup>(), spacing, pad, align);
            // The same for heights in a column, so rows keep the heights set with Size.
            g.childForceExpandHeight = false;
            return g;
        }

        private static T Group<T>(T g, float spacing, RectOffset pad, TextAnchor align) where T : HorizontalOrVerticalLayoutGroup
        {
            g.spacing = spacing;
            // A missing pad means zero padding.
            g.padding = pad ?? new RectOffset();
            g.childAlignment = align;
            // The group sets child sizes itself, which is what makes the LayoutElements from Size
            // take effect.
            g.childControlWidth = g.childControlHeight = true;
            return g;
        }

        // -1 leaves a value unset: w is the preferred (and least) width, minH the least (and preferred) height.
        public static LayoutElement Size(GameObject go, float w = -1, float minH = -1, float flexW = -1, float flexH = -1)
        {
            LayoutElement le = go.GetComponent<LayoutElement>();
            // Reuses an existing LayoutElement, so several Size calls on one object add to the
            // same one.
            if (le == null) le = go.AddComponent<LayoutElement>();
            if (w >= 0) le.minWidth = le.preferredWidth = w;
            if (minH >= 0) le.minHeight = le.preferredHeight = minH;
            if (flexW >= 0) le.flexibleWidth = flexW;
            if (flexH >= 0) le.flexibleHeight = flexH;
            return le;
        }

        public static TextMeshProUGUI Text(Transform parent, string s, float size, Color color,
                                           TextAlignmentOptions align = TextAlignmentOptions.MidlineLeft, bool wrap = false)
        {
            var t = Node("Text", parent).gameObject.AddComponent<TextMeshProUGUI>();
            t.text = s;
            t.fontSize = size;
            t.color = color;
            t.alignment = align;
            t.enableWordWrapping = wrap;
            // Single-line text ends in an ellipsis when too long. Wrapped text may run past its
            // box instead of being cut.
            t.overflowMode = wrap ? TextOverflowModes.Overflow : TextOverflowModes.Ellipsis;
            // The pointer passes through labels to the button or panel under them.
            t.raycastTarget = false;
            return t;
        }

        // A rounded button in a slot of its own size; hiding the slot hides the button.
        public static Button Pill(Transform parent, string label, Color bg, Color fg, float w, float h, Action onClick, float fontSize)
        {
            var slot = Node("Pill " + label, parent);
            // The slot carries the size. The face stretches to fill it.
            Size(slot.gameObject, w, h);
            // The face, not the slot, is the button and the click target.
            var face = Img(slot, "Face", bg, Round, true);
            Stretch(face.rectTransform, 0, 0, 0, 0);
            var b = face.gameObject.AddComponent<Button>();
            b.targetGraphic = face;
            // onClick is only called on a click, so a null onClick fails then rather than here.
            b.onClick.AddListener(() => onClick());
            // The label is centred with 14 units kept clear on each side.
            Stretch(Text(face.rectTransform, label, fontSize, fg, TextAlignmentOptions.Center).rectTransform, 14, 0, 14, 0);
            return b;
        }

        // A vertical list that scrolls; returns the content its rows go into.
        public static RectTransform Scroll(Transform parent, string name, out ScrollRect sr, float spacing, RectOffset pad)
        {
            var root = Img(parent, name, new Color(0f, 0f, 0f, 0f), null, true);   // the wheel works over the gaps too
            sr = root.gameObject.AddComponent<ScrollRect>();
            sr.horizontal = false;
            // Clamped stops the list at its ends with no elastic overshoot.
            sr.movementType = ScrollRect.MovementType.Clamped;
            // Scroll distance per mouse-wheel step, in canvas units.
            sr.scrollSensitivity = 40f;
            var vp = Node("Viewport", root.rectTransform);
            Stretch(vp, 0, 0, 0, 0);
            // Rows scrolled outside the viewport are clipped.
            vp.gameObject.AddComponent<RectMask2D>();
            var content = Node("Content", vp);
            // Top-anchored and full-width with the pivot at the top, so the content grows downward
            // as rows are added.
            Anchor(content, new Vector2(0, 1), new Vector2(1, 1), new Vector2(0.5f, 1f), Vector2.zero, Vector2.zero);
            VGroup(content.gameObject, spacing, pad);
            // Height follows the rows' total preferred height. The scroll range is that height
            // minus the viewport's.
            content.gameObject.AddComponent<ContentSizeFitter>().verticalFit = ContentSizeFitter.FitMode.PreferredSize;
            sr.viewport = vp;
            sr.content = content;
            return content;
        }

        // A row panel: an "Edge" drawn behind a slightly smaller face; the face is returned, the row is its parent.
        public static Image Card(Transform parent, string name, Color face, bool raycast = true)
        {
            var root = Node(name, parent);
            // The edge fills the row and takes no clicks.
            Stretch(Img(root, "Edge", RowEdge, Round).rectTransform, 0, 0, 0, 0);
            var f = Img(root, "Face", face, Round, raycast);
            // Inset by 2, so a 2-unit RowEdge border shows around the face. To size the card in a
            // layout, Size the face's parent, not the face.
            Stretch(f.rectTransform, 2, 2, 2, 2);
            return f;
        }

        // A box that flips on click and reports it; refresh shows a state without reporting it.
        public static Button Checkbox(Transform parent, bool on, Action<bool> changed, out Action<bool> refresh, float size = 48f)
        {
            var box = Img(parent, "Checkbox", Body, Round, true);
            Size(box.gameObject, size, size);
            var mark = Img(box.rectTransform, "Check", Red, Round);
            // The mark is inset by 20% per side. A 48 box gives a 9.6 inset and a 28.8 square
            // mark.
            Stretch(mark.rectTransform, size * 0.2f, size * 0.2f, size * 0.2f, size * 0.2f);
            var b = box.gameObject.AddComponent<Button>();
            b.targetGraphic = box;
            // The closures below share this local, so a click and a refresh both see the latest
            // state.
            bool state = on;
            Action<bool> show = v => { state = v; mark.gameObject.SetActive(v); };
            // Shows the starting state without calling changed.
            show(on);
            // Flips first, then reports the new value.
            b.onClick.AddListener(() => { show(!state); changed(state); });
            // refresh is show itself, so a refresh also sets the state the next click flips from.
            refresh = show;
            return b;
        }

        // A horizontal slider whose values snap to min + n * step.
        public static Slider MakeSlider(Transform parent, float min, float max, float step, float value, Action<float> changed, float width)
        {
            var root = Node("Slider", parent);
            Size(root.gameObject, width, 44f);
            var track = Img(root, "Track", RowEdge, Round, true);
            // The track is a 10-high bar stretched across the slider and centred vertically.
            Anchor(track.rectTransform, new Vector2(0, 0.5f), new Vector2(1, 0.5f), new Vector2(0.5f, 0.5f), Vector2.zero, new Vector2(0, 10f));
            var fill = Img(track.rectTransform, "Fill", Red, Round);
            Stretch(fill.rectTransform, 0, 0, 0, 0);
            var area = Node("Handle Area", root);
            // Inset by 14, half the 28 handle, so the handle stays inside the slider at both ends.
            Stretch(area, 14, 0, 14, 0);
            var handle = Img(area, "Handle", Dark, Round, true);
            Anchor(handle.rectTransform, new Vector2(0, 0.5f), new Vector2(0, 0.5f), new Vector2(0.5f, 0.5f), Vector2.zero, new Vector2(28f, 28f));
            var s = root.gameObject.AddComponent<Slider>();
            s.fillRect = fill.rectTransform;
            s.handleRect = handle.rectTransform;
            s.targetGraphic = handle;
            // Range before value: Slider clamps to its current range, which starts at 0..1. A
            // value of 3 set first would end up as 1.
            s.minValue = min;
            s.maxValue = max;
            // The starting value does not call changed.
            s.SetValueWithoutNotify(value);
            s.onValueChanged.AddListener(v =>
            {
                // Snaps to the grid without firing the listener again. With min 0 and step 0.5, a
                // drag to 1.3 gives 1.3 / 0.5 = 2.6, which rounds to 3, giving 1.5. A step of 0 or
                // less leaves v as dragged. changed is called on every move, even when the snapped
                // value repeats.
                if (step > 0) { v = Mathf.Clamp(min + Mathf.Round((v - min) / step) * step, min, max); s.SetValueWithoutNotify(v); }
                changed(v);
            });
            return s;
        }

        public static Image SpriteIcon(Transform parent, Sprite sprite, float size)
        {
            // A missing sprite shows a RowEdge grey square. A present one is tinted white, so it
            // keeps its own colors.
            var img = Img(parent, "Icon", sprite != null ? Color.white : RowEdge, sprite);
            // Overrides the sliced type Img chose for a sprite, so the icon is drawn whole.
            // preserveAspect keeps it from stretching to the square.
            img.type = Image.Type.Simple;
            img.preserveAspect = true;
            Size(img.gameObject, size, size);
            return img;
        }

        // Takes every child out of the layout now and destroys it at the end of the frame.
        public static void Clear(Transform t)
        {
            foreach (Transform c in t)
            {
                c.gameObject.SetActive(false);
                // Destroy is deferred, so iterating the transform while destroying still visits
                // each child.
                UnityEngine.Object.Destroy(c.gameObject);
            }
        }
    }
}
