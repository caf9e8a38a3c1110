// Stand-in for UnityEngine.Events (UnityEvent, UnityAction), uGUI's UnityEngine.EventSystems (EventSystem,
// pointer/drag/submit handlers, ExecuteEvents) and UnityEngine.UI (Canvas parts, Graphic, Image, Selectable, Button,
// Toggle, Slider, ScrollRect, layout groups and elements, masks). Controls keep their state and fire their events
// as Unity's do; a click, submit or drag arrives through ExecuteEvents. Nothing is drawn; Canvas.ForceUpdateCanvases
// and LayoutRebuilder run a short layout pass (Layout, below), and a ScrollRect moves its content.
using System;
using System.Collections.Generic;
using System.Linq;
using UnityEngine.Events;
using UnityEngine.EventSystems;

namespace UnityEngine.Events
{
    public delegate void UnityAction();
    public delegate void UnityAction<T0>(T0 a);
    public delegate void UnityAction<T0, T1>(T0 a, T1 b);

    public abstract class UnityEventBase
    {
        internal readonly List<Delegate> calls = new List<Delegate>();
        public void RemoveAllListeners() => calls.Clear();
        /// <summary>
        /// Always 0 because the stub keeps no Inspector-assigned listeners, whereas Unity counts
        /// the persistent ones.
        /// </summary>
        public int GetPersistentEventCount() => 0;
        internal void Fire(params object[] args) { foreach (var d in calls.ToList()) d.DynamicInvoke(args); }
    }
    [Serializable]
    public class UnityEvent : UnityEventBase
    {
        public void AddListener(UnityAction a) => calls.Add(a);
        public void RemoveListener(UnityAction a) => calls.Remove(a);
        public void Invoke() { foreach (var d in calls.ToList()) ((UnityAction)d)(); }
    }
    [Serializable]
    public class UnityEvent<T0> : UnityEventBase
    {
        public void AddListener(UnityAction<T0> a) => calls.Add(a);
        public void RemoveListener(UnityAction<T0> a) => calls.Remove(a);
        public void Invoke(T0 v) { foreach (var d in calls.ToList()) ((UnityAction<T0>)d)(v); }
    }
}

namespace UnityEngine.EventSystems
{
    public interface IEventSystemHandler { }
    public interface IPointerClickHandler : IEventSystemHandler { void OnPointerClick(PointerEventData e); }
    public interface IPointerDownHandler : IEventSystemHandler { void OnPointerDown(PointerEventData e); }
    public interface IPointerUpHandler : IEventSystemHandler { void OnPointerUp(PointerEventData e); }
    public interface IPointerEnterHandler : IEventSystemHandler { void OnPointerEnter(PointerEventData e); }
    public interface IPointerExitHandler : IEventSystemHandler { void OnPointerExit(PointerEventData e); }
    public interface IInitializePotentialDragHandler : IEventSystemHandler { void OnInitializePotentialDrag(PointerEventData e); }
    public interface IBeginDragHandler : IEventSystemHandler { void OnBeginDrag(PointerEventData e); }
    public interface IDragHandler : IEventSystemHandler { void OnDrag(PointerEventData e); }
    public interface IEndDragHandler : IEventSystemHandler { void OnEndDrag(PointerEventData e); }
    public interface IDropHandler : IEventSystemHandler { void OnDrop(PointerEventData e); }
    public interface IScrollHandler : IEventSystemHandler { void OnScroll(PointerEventData e); }
    public interface ISelectHandler : IEventSystemHandler { void OnSelect(BaseEventData e); }
    public interface IDeselectHandler : IEventSystemHandler { void OnDeselect(BaseEventData e); }
    public interface ISubmitHandler : IEventSystemHandler { void OnSubmit(BaseEventData e); }
    public interface ICancelHandler : IEventSystemHandler { void OnCancel(BaseEventData e); }

    public class UIBehaviour : MonoBehaviour
    {
        public virtual bool IsActive() => isActiveAndEnabled;
    }

    public class EventSystem : UIBehaviour
    {
        public static EventSystem current { get; set; }
        public GameObject currentSelectedGameObject { get; private set; }
        /// <summary>
        /// Only stored; Unity's EventSystem selects it on start.
        /// </summary>
        public GameObject firstSelectedGameObject { get; set; }
        public bool sendNavigationEvents { get; set; } = true;
        protected virtual void OnEnable() { if (current == null) current = this; }
        /// <summary>
        /// Leaves current null even while another EventSystem is enabled, whereas Unity falls back
        /// to the next enabled one.
        /// </summary>
        protected virtual void OnDisable() { if (current == this) current = null; }
        public void SetSelectedGameObject(GameObject go)
        {
            // There is no guard against selecting from inside a select or deselect handler, which
            // Unity refuses with an error.
            if (currentSelectedGameObject == go) return;
            var data = new BaseEventData(this);
            if (currentSelectedGameObject != null) ExecuteEvents.Execute(currentSelectedGameObject, data, ExecuteEvents.deselectHandler);
            currentSelectedGameObject = go;
            if (go != null) ExecuteEvents.Execute(go, data, ExecuteEvents.selectHandler);
        }
    }

    public class BaseEventData
    {
        public BaseEventData(EventSystem eventSystem) { this.eventSystem = eventSystem; }
        internal EventSystem eventSystem;
        public GameObject selectedObject => eventSystem?.currentSelectedGameObject;
        public bool used { get; private set; }
        public void Use() => used = true;
    }

    public class PointerEventData : BaseEventData
    {
        public enum InputButton { Left, Right, Middle }
        public PointerEventData(EventSystem eventSystem) : base(eventSystem) { }
        public Vector2 position { get; set; }
        public Vector2 delta { get; set; }
        public Vector2 pressPosition { get; set; }
        public Vector2 scrollDelta { get; set; }
        public InputButton button { get; set; }
        public int clickCount { get; set; } = 1;
        public Camera pressEventCamera { get; set; }
        public Camera enterEventCamera { get; set; }
        public GameObject pointerPress { get; set; }
        public GameObject pointerDrag { get; set; }
        public bool dragging { get; set; }
    }

    public static class ExecuteEvents
    {
        public delegate void EventFunction<T1>(T1 handler, BaseEventData eventData);
        static PointerEventData P(BaseEventData d) => (PointerEventData)d;
        public static EventFunction<IPointerClickHandler> pointerClickHandler { get; } = (h, d) => h.OnPointerClick(P(d));
        public static EventFunction<IPointerDownHandler> pointerDownHandler { get; } = (h, d) => h.OnPointerDown(P(d));
        public static EventFunction<IPointerUpHandler> pointerUpHandler { get; } = (h, d) => h.OnPointerUp(P(d));
        public static EventFunction<IPointerEnterHandler> pointerEnterHandler { get; } = (h, d) => h.OnPointerEnter(P(d));
        public static EventFunction<IPointerExitHandler> pointerExitHandler { get; } = (h, d) => h.OnPointerExit(P(d));
        public static EventFunction<IInitializePotentialDragHandler> initializePotentialDrag { get; } = (h, d) => h.OnInitializePotentialDrag(P(d));
        public static EventFunction<IBeginDragHandler> beginDragHandler { get; } = (h, d) => h.OnBeginDrag(P(d));
        public static EventFunction<IDragHandler> dragHandler { get; } = (h, d) => h.OnDrag(P(d));
        public static EventFunction<IEndDragHandler> endDragHandler { get; } = (h, d) => h.OnEndDrag(P(d));
        public static EventFunction<IDropHandler> dropHandler { get; } = (h, d) => h.OnDrop(P(d));
        public static EventFunction<IScrollHandler> scrollHandler { get; } = (h, d) => h.OnScroll(P(d));
        public static EventFunction<ISelectHandler> selectHandler { get; } = (h, d) => h.OnSelect(d);
        public static EventFunction<IDeselectHandler> deselectHandler { get; } = (h, d) => h.OnDeselect(d);
        public static EventFunction<ISubmitHandler> submitHandler { get; } = (h, d) => h.OnSubmit(d);
        public static EventFunction<ICancelHandler> cancelHandler { get; } = (h, d) => h.OnCancel(d);

        static IEnumerable<T> Handlers<T>(GameObject go) where T : IEventSystemHandler
            => go == null || !go.activeInHierarchy ? Enumerable.Empty<T>()
             : go.GetComponents<Component>().Where(c => !(c is Behaviour b) || b.isActiveAndEnabled).OfType<T>().ToList();

        /// <summary>Sends the event to the target's active handlers of T; true if there was one.</summary>
        public static bool Execute<T>(GameObject target, BaseEventData eventData, EventFunction<T> functor) where T : IEventSystemHandler
        {
            var hs = Handlers<T>(target).ToList();
            foreach (var h in hs)
                try { functor(h, eventData); } catch (Exception e) { Debug.LogException(e); }
            return hs.Count > 0;
        }
        public static GameObject GetEventHandler<T>(GameObject root) where T : IEventSystemHandler
        {
            for (var t = root?.transform; t != null; t = t.parent) if (CanHandleEvent<T>(t.gameObject)) return t.gameObject;
            return null;
        }
        public static bool CanHandleEvent<T>(GameObject go) where T : IEventSystemHandler => Handlers<T>(go).Any();
        public static GameObject ExecuteHierarchy<T>(GameObject root, BaseEventData data, EventFunction<T> f) where T : IEventSystemHandler
        {
            var go = GetEventHandler<T>(root);
            if (go != null) Execute(go, data, f);
            return go;
        }
    }

    public abstract class BaseRaycaster : UIBehaviour { }
}

namespace UnityEngine
{
    public enum RenderMode { ScreenSpaceOverlay, ScreenSpaceCamera, WorldSpace }

    [RequireComponent(typeof(RectTransform))]
    public sealed class Canvas : Behaviour
    {
        public RenderMode renderMode { get; set; }
        public int sortingOrder { get; set; }
        public bool overrideSorting { get; set; }
        public bool pixelPerfect { get; set; }
        public float scaleFactor { get; set; } = 1f;
        public Camera worldCamera { get; set; }
        public bool isRootCanvas => transform.parent == null || transform.parent.GetComponentInParent<Canvas>(true) == null;
        public Canvas rootCanvas { get { Canvas c = this; for (var t = transform.parent; t != null; t = t.parent) { var p = t.gameObject.GetComponent<Canvas>(); if (p != null) c = p; } return c; } }
        /// <summary>Lays out every active root canvas (nothing is drawn).</summary>
        public static void ForceUpdateCanvases()
        {
            foreach (var c in FindObjectsOfType<Canvas>().Where(c => c.isRootCanvas).ToList()) UI.Layout.Run((RectTransform)c.transform);
        }
    }

    public sealed class CanvasGroup : Behaviour
    {
        public float alpha { get; set; } = 1f;
        public bool interactable { get; set; } = true;
        public bool blocksRaycasts { get; set; } = true;
        public bool ignoreParentGroups { get; set; }
    }
    public sealed class CanvasRenderer : Component { }
}

namespace UnityEngine.UI
{
    /// <summary>
    /// The settings are only stored; Unity's CanvasScaler computes the canvas's scaleFactor from
    /// the screen and sets it.
    /// </summary>
    public class CanvasScaler : UIBehaviour
    {
        public enum ScaleMode { ConstantPixelSize, ScaleWithScreenSize, ConstantPhysicalSize }
        public enum ScreenMatchMode { MatchWidthOrHeight, Expand, Shrink }
        public ScaleMode uiScaleMode { get; set; }
        public Vector2 referenceResolution { get; set; } = new Vector2(800, 600);
        public ScreenMatchMode screenMatchMode { get; set; }
        public float matchWidthOrHeight { get; set; }
        public float scaleFactor { get; set; } = 1f;
    }
    public class GraphicRaycaster : BaseRaycaster { public bool ignoreReversedGraphics { get; set; } = true; }

    [RequireComponent(typeof(RectTransform))]
    public abstract class Graphic : UIBehaviour
    {
        public virtual Color color { get; set; } = Color.white;
        public virtual bool raycastTarget { get; set; } = true;
        public virtual Material material { get; set; }
        public RectTransform rectTransform => (RectTransform)transform;
        public Canvas canvas => GetComponentInParent<Canvas>(true);
        public virtual void SetAllDirty() { }
    }
    public abstract class MaskableGraphic : Graphic { public bool maskable { get; set; } = true; }

    public class Image : MaskableGraphic
    {
        public enum Type { Simple, Sliced, Tiled, Filled }
        public enum FillMethod { Horizontal, Vertical, Radial90, Radial180, Radial360 }
        public Sprite sprite { get; set; }
        public Sprite overrideSprite { get; set; }
        public Type type { get; set; }
        public bool preserveAspect { get; set; }
        public bool fillCenter { get; set; } = true;
        public FillMethod fillMethod { get; set; } = FillMethod.Radial360;
        public float fillAmount { get => _fill; set => _fill = Mathf.Clamp01(value); }
        float _fill = 1f;
        public float pixelsPerUnitMultiplier { get; set; } = 1f;
    }
    public class RawImage : MaskableGraphic
    {
        public Texture texture { get; set; }
        public Rect uvRect { get; set; } = new Rect(0, 0, 1, 1);
    }

    public class Mask : UIBehaviour { public bool showMaskGraphic { get; set; } = true; }
    public class RectMask2D : UIBehaviour { }
    public class Outline : UIBehaviour { public Color effectColor { get; set; } = new Color(0, 0, 0, 0.5f); public Vector2 effectDistance { get; set; } = new Vector2(1, -1); }
    public class Shadow : Outline { }

    public struct ColorBlock
    {
        public Color normalColor { get; set; }
        public Color highlightedColor { get; set; }
        public Color pressedColor { get; set; }
        public Color selectedColor { get; set; }
        public Color disabledColor { get; set; }
        public float colorMultiplier { get; set; }
        public float fadeDuration { get; set; }
        public static ColorBlock defaultColorBlock => new ColorBlock
        {
            normalColor = Color.white, highlightedColor = new Color(0.96f, 0.96f, 0.96f), pressedColor = new Color(0.78f, 0.78f, 0.78f),
            selectedColor = new Color(0.96f, 0.96f, 0.96f), disabledColor = new Color(0.78f, 0.78f, 0.78f, 0.5f), colorMultiplier = 1f, fadeDuration = 0.1f,
        };
    }

    public struct Navigation
    {
        [Flags] public enum Mode { None = 0, Horizontal = 1, Vertical = 2, Automatic = 3, Explicit = 4 }
        public Mode mode { get; set; }
        public bool wrapAround { get; set; }
        public Selectable selectOnUp { get; set; }
        public Selectable selectOnDown { get; set; }
        public Selectable selectOnLeft { get; set; }
        public Selectable selectOnRight { get; set; }
        public static Navigation defaultNavigation => new Navigation { mode = Mode.Automatic };
    }

    public class Selectable : UIBehaviour, IPointerDownHandler, IPointerUpHandler, IPointerEnterHandler, IPointerExitHandler, ISelectHandler, IDeselectHandler
    {
        public enum Transition { None, ColorTint, SpriteSwap, Animation }
        public bool interactable { get; set; } = true;
        public Graphic targetGraphic { get; set; }
        public ColorBlock colors { get; set; } = ColorBlock.defaultColorBlock;
        public Navigation navigation { get; set; } = Navigation.defaultNavigation;
        public Transition transition { get; set; } = Transition.ColorTint;
        public Image image { get => targetGraphic as Image; set => targetGraphic = value; }
        public bool IsInteractable()
        {
            if (!interactable) return false;
            for (var t = transform; t != null; t = t.parent)
            {
                var g = t.gameObject.GetComponent<CanvasGroup>();
                if (g != null && g.enabled) { if (!g.interactable) return false; if (g.ignoreParentGroups) break; }
            }
            return true;
        }
        public virtual void Select() => EventSystem.current?.SetSelectedGameObject(gameObject);
        /// <summary>
        /// Any button selects here, even with navigation mode None, whereas Unity selects only on
        /// the left button and only when navigation is not None.
        /// </summary>
        public virtual void OnPointerDown(PointerEventData e) { if (IsInteractable()) Select(); }
        public virtual void OnPointerUp(PointerEventData e) { }
        public virtual void OnPointerEnter(PointerEventData e) { }
        public virtual void OnPointerExit(PointerEventData e) { }
        public virtual void OnSelect(BaseEventData e) { }
        public virtual void OnDeselect(BaseEventData e) { }
    }

    public class Button : Selectable, IPointerClickHandler, ISubmitHandler
    {
        [Serializable] public class ButtonClickedEvent : UnityEvent { }
        [SerializeField] ButtonClickedEvent m_OnClick = new ButtonClickedEvent();
        public ButtonClickedEvent onClick { get => m_OnClick; set => m_OnClick = value; }
        void Press() { if (IsActive() && IsInteractable()) m_OnClick.Invoke(); }
        public virtual void OnPointerClick(PointerEventData e) { if (e.button == PointerEventData.InputButton.Left) Press(); }
        public virtual void OnSubmit(BaseEventData e) => Press();
    }

    public class ToggleGroup : UIBehaviour
    {
        internal readonly List<Toggle> toggles = new List<Toggle>();
        public bool allowSwitchOff { get; set; }
    }

    public class Toggle : Selectable, IPointerClickHandler, ISubmitHandler
    {
        [Serializable] public class ToggleEvent : UnityEvent<bool> { }
        bool _on;
        ToggleGroup _group;
        public ToggleEvent onValueChanged = new ToggleEvent();
        public Graphic graphic;
        public ToggleGroup group
        {
            get => _group;
            set { _group?.toggles.Remove(this); _group = value; _group?.toggles.Add(this); }
        }
        public bool isOn { get => _on; set => Set(value, true); }
        public void SetIsOnWithoutNotify(bool value) => Set(value, false);
        void Set(bool value, bool notify)
        {
            if (_on == value) return;
            if (!value && _group != null && !_group.allowSwitchOff && _group.toggles.Count(t => t.isOn) == 1) return;
            _on = value;
            // Turns the graphic's component off, whereas Unity fades its alpha to 0 and leaves it
            // enabled.
            if (graphic != null) graphic.enabled = value;
            // Other toggles are switched off through isOn, so they fire onValueChanged even when
            // this one was set without notify, and an inactive group still counts; Unity passes
            // the no-notify choice on and uses only an active group.
            if (value && _group != null) foreach (var t in _group.toggles.Where(t => t != this && t.isOn).ToList()) t.isOn = false;
            if (notify) onValueChanged.Invoke(value);
        }
        void Press() { if (IsActive() && IsInteractable()) isOn = !isOn; }
        public virtual void OnPointerClick(PointerEventData e) { if (e.button == PointerEventData.InputButton.Left) Press(); }
        public virtual void OnSubmit(BaseEventData e) => Press();
    }

    public class Slider : Selectable, IDragHandler
    {
        public enum Direction { LeftToRight, RightToLeft, BottomToTop, TopToBottom }
        [Serializable] public class SliderEvent : UnityEvent<float> { }
        float _min, _max = 1f, _value;
        bool _whole;
        public SliderEvent onValueChanged { get; set; } = new SliderEvent();
        /// <summary>
        /// fillRect and handleRect are only stored; Unity moves their anchors to show the value.
        /// </summary>
        public RectTransform fillRect { get; set; }
        public RectTransform handleRect { get; set; }
        public Direction direction { get; set; }
        public float minValue { get => _min; set { _min = value; Set(_value, true); } }
        public float maxValue { get => _max; set { _max = value; Set(_value, true); } }
        public bool wholeNumbers { get => _whole; set { _whole = value; Set(_value, true); } }
        public float value { get => _value; set => Set(value, true); }
        public float normalizedValue
        {
            get => Mathf.Approximately(_min, _max) ? 0f : Mathf.InverseLerp(_min, _max, _value);
            set => this.value = Mathf.Lerp(_min, _max, value);
        }
        public void SetValueWithoutNotify(float v) => Set(v, false);
        void Set(float v, bool notify)
        {
            v = Mathf.Clamp(v, Math.Min(_min, _max), Math.Max(_min, _max));
            if (_whole) v = Mathf.Round(v);
            if (_value == v) return;
            _value = v;
            if (notify) onValueChanged.Invoke(v);
        }
        /// <summary>A drag sets the value from where the pointer is across the slider's rect.</summary>
        public virtual void OnDrag(PointerEventData e)
        {
            // Any pointer button drags here and the slider's own rect is measured, whereas Unity
            // drags only with the left button, measures the handle's or fill's container and keeps
            // the grab offset; a press alone does not set the value here as it does in Unity.
            if (!IsActive() || !IsInteractable()) return;
            var rt = (RectTransform)transform;
            RectTransformUtility.ScreenPointToLocalPointInRectangle(rt, e.position, e.pressEventCamera, out var local);
            var r = rt.rect;
            bool horiz = direction == Direction.LeftToRight || direction == Direction.RightToLeft;
            float t = horiz ? Mathf.InverseLerp(r.xMin, r.xMax, local.x) : Mathf.InverseLerp(r.yMin, r.yMax, local.y);
            if (direction == Direction.RightToLeft || direction == Direction.TopToBottom) t = 1f - t;
            normalizedValue = t;
        }
    }

    public class Scrollbar : Selectable
    {
        [Serializable] public class ScrollEvent : UnityEvent<float> { }
        public ScrollEvent onValueChanged { get; set; } = new ScrollEvent();
        /// <summary>
        /// Fires on every assignment, changed or not, whereas Unity fires only when the value
        /// changes.
        /// </summary>
        public float value { get => _v; set { _v = Mathf.Clamp01(value); onValueChanged.Invoke(_v); } }
        float _v;
        public float size { get; set; } = 0.2f;
    }

    public class ScrollRect : UIBehaviour, IScrollHandler
    {
        public enum MovementType { Unrestricted, Elastic, Clamped }
        public enum ScrollbarVisibility { Permanent, AutoHide, AutoHideAndExpandViewport }
        [Serializable] public class ScrollRectEvent : UnityEvent<Vector2> { }
        Vector2 _pos = new Vector2(0, 1);
        public RectTransform content { get; set; }
        public RectTransform viewport { get; set; }
        public bool horizontal { get; set; } = true;
        public bool vertical { get; set; } = true;
        public MovementType movementType { get; set; } = MovementType.Elastic;
        public float scrollSensitivity { get; set; } = 1f;
        public bool inertia { get; set; } = true;
        public float decelerationRate { get; set; } = 0.135f;
        /// <summary>
        /// Scrollbars are only stored; Unity keeps their value and size in step with the content.
        /// </summary>
        public Scrollbar verticalScrollbar { get; set; }
        public Scrollbar horizontalScrollbar { get; set; }
        public ScrollbarVisibility verticalScrollbarVisibility { get; set; }
        public ScrollRectEvent onValueChanged { get; set; } = new ScrollRectEvent();
        public Vector2 normalizedPosition
        {
            get => _pos;
            set
            {
                _pos = value;
                // Only the content's y moves, to (1 − y) × overflow: content 500 high in a 200
                // viewport at y 0.25 sits at 225. The getter returns the stored value and the
                // event fires at once even when nothing changed, whereas Unity reads the position
                // back from the content and fires only after the content moves.
                if (content != null && viewport != null)   // the content's top slides up by the part of its overflow scrolled past
                    content.anchoredPosition = new Vector2(content.anchoredPosition.x, (1f - _pos.y) * Mathf.Max(0f, content.rect.height - viewport.rect.height));
                onValueChanged.Invoke(_pos);
            }
        }
        public float verticalNormalizedPosition { get => _pos.y; set => normalizedPosition = new Vector2(_pos.x, Mathf.Clamp01(value)); }
        public float horizontalNormalizedPosition { get => _pos.x; set => normalizedPosition = new Vector2(Mathf.Clamp01(value), _pos.y); }
        /// <summary>
        /// Empty, because no velocity is kept, so inertia, decelerationRate and elastic movement
        /// have no effect.
        /// </summary>
        public void StopMovement() { }
        /// <summary>A wheel step moves the view by scrollSensitivity pixels of the content's overflow.</summary>
        public virtual void OnScroll(PointerEventData e)
        {
            if (!vertical || content == null || viewport == null) return;
            float overflow = content.rect.height - viewport.rect.height;
            // The result is clamped to [0, 1] whatever movementType is set, and a rect that
            // scrolls only horizontally ignores the wheel, unlike Unity. With an overflow of 300,
            // a scrollDelta.y of 1 and a sensitivity of 30, the position rises by 0.1.
            if (overflow > 0) verticalNormalizedPosition += e.scrollDelta.y * scrollSensitivity / overflow;
        }
    }

    public interface ILayoutElement { }
    public abstract class LayoutGroup : UIBehaviour, ILayoutElement
    {
        public RectOffset padding { get; set; } = new RectOffset();
        public TextAnchor childAlignment { get; set; }
    }
    public abstract class HorizontalOrVerticalLayoutGroup : LayoutGroup
    {
        public float spacing { get; set; }
        public bool childForceExpandWidth { get; set; } = true;
        public bool childForceExpandHeight { get; set; } = true;
        /// <summary>
        /// childControlWidth/Height, childScale and reverseArrangement are only stored: the pass
        /// below always sizes children and keeps their order, unlike Unity.
        /// </summary>
        public bool childControlWidth { get; set; } = true;
        public bool childControlHeight { get; set; } = true;
        public bool childScaleWidth { get; set; }
        public bool childScaleHeight { get; set; }
        public bool reverseArrangement { get; set; }
    }
    public class HorizontalLayoutGroup : HorizontalOrVerticalLayoutGroup { }
    public class VerticalLayoutGroup : HorizontalOrVerticalLayoutGroup { }
    public class GridLayoutGroup : LayoutGroup
    {
        public enum Corner { UpperLeft, UpperRight, LowerLeft, LowerRight }
        public enum Axis { Horizontal, Vertical }
        public enum Constraint { Flexible, FixedColumnCount, FixedRowCount }
        public Vector2 cellSize { get; set; } = new Vector2(100, 100);
        public Vector2 spacing { get; set; }
        public Corner startCorner { get; set; }
        public Axis startAxis { get; set; }
        public Constraint constraint { get; set; }
        public int constraintCount { get; set; } = 2;
    }
    public class LayoutElement : UIBehaviour, ILayoutElement
    {
        public bool ignoreLayout { get; set; }
        public float minWidth { get; set; } = -1;
        public float minHeight { get; set; } = -1;
        public float preferredWidth { get; set; } = -1;
        public float preferredHeight { get; set; } = -1;
        public float flexibleWidth { get; set; } = -1;
        public float flexibleHeight { get; set; } = -1;
        public int layoutPriority { get; set; } = 1;
    }
    public class ContentSizeFitter : UIBehaviour
    {
        public enum FitMode { Unconstrained, MinSize, PreferredSize }
        public FitMode horizontalFit { get; set; }
        public FitMode verticalFit { get; set; }
    }
    /// <summary>
    /// Only stored; no aspect is applied, unlike Unity's fitter, which resizes its object.
    /// </summary>
    public class AspectRatioFitter : UIBehaviour
    {
        public enum AspectMode { None, WidthControlsHeight, HeightControlsWidth, FitInParent, EnvelopeParent }
        public AspectMode aspectMode { get; set; }
        public float aspectRatio { get; set; } = 1f;
    }
    public static class LayoutRebuilder
    {
        public static void ForceRebuildLayoutImmediate(RectTransform layoutRoot) => Layout.Run(layoutRoot);
        /// <summary>
        /// Empty: layout runs only when ForceRebuildLayoutImmediate or Canvas.ForceUpdateCanvases
        /// is called, whereas Unity rebuilds marked layouts before drawing.
        /// </summary>
        public static void MarkLayoutForRebuild(RectTransform rect) { }
    }

    // The layout pass, uGUI's in short: a horizontal or vertical group gives each child its preferred size along its
    // axis (a LayoutElement's, a text's, or the child's own group's) and the spare room to the flexible ones (all of them
    // when forced to expand), across it the group's inner size when forced to expand or flexible, else the preferred
    // size, aligned; a grid places fixed cells by rows; a content size fitter gives its object its preferred height.
    internal static class Layout
    {
        public static void Run(RectTransform rt)
        {
            var fit = rt.GetComponent<ContentSizeFitter>();
            // Only the vertical PreferredSize fit is applied; horizontal fits and MinSize are
            // ignored, unlike Unity.
            if (fit != null && fit.verticalFit == ContentSizeFitter.FitMode.PreferredSize) rt.sizeDelta = new Vector2(rt.sizeDelta.x, Pref(rt, 1));
            var g = rt.GetComponent<LayoutGroup>();
            if (g is HorizontalOrVerticalLayoutGroup hv) Line(rt, hv, hv is VerticalLayoutGroup ? 1 : 0);
            if (g is GridLayoutGroup grid)
            {
                // The grid always uses constraintCount columns from the top left, whatever the
                // constraint, startCorner, startAxis or childAlignment; Unity's Flexible
                // constraint fits as many columns as the width allows.
                int cols = Math.Max(1, grid.constraintCount), i = 0;
                foreach (var k in Kids(rt))
                {
                    Place(k, grid.padding.left + i % cols * (grid.cellSize.x + grid.spacing.x), grid.padding.top + i / cols * (grid.cellSize.y + grid.spacing.y), grid.cellSize.x, grid.cellSize.y);
                    i++;
                }
            }
            foreach (var c in rt.children.OfType<RectTransform>().Where(c => c.gameObject.activeSelf).ToList()) Run(c);
        }

        static List<RectTransform> Kids(RectTransform rt)
            => rt.children.OfType<RectTransform>().Where(c => c.gameObject.activeSelf && !(c.GetComponent<LayoutElement>()?.ignoreLayout ?? false)).ToList();

        static float Flex(RectTransform rt, int axis)
        {
            var le = rt.GetComponent<LayoutElement>();
            return le == null ? 0 : Math.Max(0, axis == 0 ? le.flexibleWidth : le.flexibleHeight);
        }

        static float Pref(RectTransform rt, int axis)
        {
            var le = rt.GetComponent<LayoutElement>();
            float min = le == null ? -1 : axis == 0 ? le.minWidth : le.minHeight, pref = le == null ? -1 : axis == 0 ? le.preferredWidth : le.preferredHeight;
            if (pref >= 0) return Math.Max(pref, min);
            float own = 0;
            var g = rt.GetComponent<LayoutGroup>();
            var text = rt.GetComponent<TMPro.TMP_Text>();
            if (g is HorizontalOrVerticalLayoutGroup hv)
            {
                var kids = Kids(rt).Select(k => Pref(k, axis)).ToList();
                bool along = hv is VerticalLayoutGroup == (axis == 1);
                own = (axis == 0 ? hv.padding.horizontal : hv.padding.vertical)
                    + (along ? kids.Sum() + hv.spacing * Math.Max(0, kids.Count - 1) : kids.DefaultIfEmpty(0).Max());
            }
            else if (g is GridLayoutGroup grid)
            {
                int n = Kids(rt).Count, cols = Math.Max(1, grid.constraintCount), rows = (n + cols - 1) / cols;
                own = axis == 0 ? grid.padding.horizontal + cols * grid.cellSize.x + (cols - 1) * grid.spacing.x
                                : grid.padding.vertical + rows * grid.cellSize.y + Math.Max(0, rows - 1) * grid.spacing.y;
            }
            else if (text != null) own = axis == 0 ? text.preferredWidth : text.preferredHeight;
            return Math.Max(own, min);
        }

        static void Line(RectTransform rt, HorizontalOrVerticalLayoutGroup g, int axis)
        {
            var kids = Kids(rt);
            var size = rt.rect.size;
            float inner = (axis == 0 ? size.x - g.padding.horizontal : size.y - g.padding.vertical) - g.spacing * Math.Max(0, kids.Count - 1);
            float across = axis == 0 ? size.y - g.padding.vertical : size.x - g.padding.horizontal;
            bool expand = axis == 0 ? g.childForceExpandWidth : g.childForceExpandHeight, expandAcross = axis == 0 ? g.childForceExpandHeight : g.childForceExpandWidth;
            var prefs = kids.Select(k => Pref(k, axis)).ToList();
            var flex = kids.Select(k => expand ? Math.Max(1, Flex(k, axis)) : Flex(k, axis)).ToList();
            float spare = Math.Max(0, inner - prefs.Sum()), total = flex.Sum();
            int col = (int)g.childAlignment % 3, row = (int)g.childAlignment / 3;
            float pos = (axis == 0 ? g.padding.left : g.padding.top) + (total > 0 ? 0 : spare * (axis == 0 ? col : row) / 2f);
            for (int i = 0; i < kids.Count; i++)
            {
                float len = prefs[i] + (total > 0 ? spare * flex[i] / total : 0), a = Pref(kids[i], 1 - axis);
                float cross = expandAcross || Flex(kids[i], 1 - axis) > 0 || a <= 0 ? across : Math.Min(a, across);
                float at = (axis == 0 ? g.padding.top : g.padding.left) + (across - cross) * (axis == 0 ? row : col) / 2f;
                if (axis == 0) Place(kids[i], pos, at, len, cross); else Place(kids[i], at, pos, cross, len);
                pos += len + g.spacing;
            }
        }

        // x from the parent's left edge, y down from its top edge.
        static void Place(RectTransform c, float x, float y, float w, float h)
        {
            c.anchorMin = c.anchorMax = new Vector2(0, 1);
            c.sizeDelta = new Vector2(w, h);
            c.anchoredPosition = new Vector2(x + c.pivot.x * w, -(y + (1 - c.pivot.y) * h));
        }
    }
}
