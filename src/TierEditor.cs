using System;
using System.Collections.Generic;
using System.Linq;
using TMPro;
using UnityEngine;
using UnityEngine.EventSystems;
using UnityEngine.UI;

namespace ModManager;

/// Click-to-pick, drag-and-drop editor for perk rarity tiers. The tiers are fixed
/// (Common ... Mythic); what you control is which perks sit in each. Click a card and then
/// a lane to move it, or drag a card onto the lane under the cursor. While
/// PerkTiers.Locked is true the cards are shown but cannot be moved.
internal class TierEditor
{
  public class Entry
  {
    public string Key;
    public string Title;
    public Sprite Icon;
  }

  private class Lane
  {
    public int Tier;                        // -1 = unsorted
    public RectTransform Root;
    public RectTransform Grid;
    public Image Edge;
    public TextMeshProUGUI Head;
    public LayoutElement Size;
  }

  const int Cols = 3;
  const float CellW = 268f, CellH = 58f, Gap = 8f;
  const float EdgeBand = 80f, ScrollSpeed = 1100f;   // content px per second at full push
  static readonly Color Hot = new Color(0.804f, 0.576f, 0.259f);

  readonly List<Entry> _entries;
  readonly List<Lane> _lanes = new List<Lane>();
  readonly RectTransform _dragLayer;
  readonly ScrollRect _scroll;
  readonly bool _locked;
  string _picked;
  int _hot = -2;

  public TierEditor(Transform parent, List<Entry> entries, RectTransform dragLayer, ScrollRect scroll)
  {
    _entries = entries.OrderBy(e => e.Title, StringComparer.OrdinalIgnoreCase).ToList();
    _dragLayer = dragLayer;
    _scroll = scroll;
    _locked = PerkTiers.Locked;

    AddLane(parent, -1);
    for (int t = 0; t < PerkTiers.Count; t++) AddLane(parent, t);
    Refresh();
  }

  static Color Blend(Color a, Color b, float k)
      => new Color(a.r + (b.r - a.r) * k, a.g + (b.g - a.g) * k, a.b + (b.b - a.b) * k, 1f);

  void AddLane(Transform parent, int tier)
  {
    var lane = new Lane { Tier = tier };
    var stripe = tier < 0 ? Ui.Muted : PerkTiers.Colors[tier];
    // Each sorted lane gets its rarity's stripe and a fill tinted toward it;
    // Unsorted gets a muted stripe on the neutral base.
    var card = Ui.Card(parent, "Lane " + (tier < 0 ? "unsorted" : PerkTiers.Names[tier]),
        Blend(Ui.RowBg, stripe, tier < 0 ? 0f : 0.13f));
    lane.Root = (RectTransform)card.transform.parent;
    var edge = lane.Root.Find("Edge");
    lane.Edge = edge != null ? edge.GetComponent<Image>() : null;
    lane.Size = Ui.Size(lane.Root.gameObject, minH: 120f);

    var bar = Ui.Img(card.rectTransform, "Stripe", stripe);
    bar.gameObject.AddComponent<LayoutElement>().ignoreLayout = true;
    Ui.Anchor(bar.rectTransform, new Vector2(0, 0f), new Vector2(0, 1f), new Vector2(0f, 0.5f),
        new Vector2(14f, 0), new Vector2(10f, -32f));

    Ui.VGroup(card.gameObject, spacing: 8f, pad: new RectOffset(40, 20, 12, 14), align: TextAnchor.UpperLeft);
    lane.Head = Ui.Text(card.rectTransform, "", 27f, Ui.Dark, TextAlignmentOptions.MidlineLeft);
    lane.Head.richText = true;
    Ui.Size(lane.Head.gameObject, minH: 36f);

    lane.Grid = Ui.Node("Cards", card.rectTransform);
    var grid = lane.Grid.gameObject.AddComponent<GridLayoutGroup>();
    grid.cellSize = new Vector2(CellW, CellH);
    grid.spacing = new Vector2(Gap, Gap);
    grid.constraint = GridLayoutGroup.Constraint.FixedColumnCount;
    grid.constraintCount = Cols;

    var btn = card.gameObject.AddComponent<Button>();
    btn.targetGraphic = card;
    var cb = btn.colors;
    cb.highlightedColor = new Color(1.03f, 1.03f, 1.03f);
    cb.pressedColor = new Color(0.94f, 0.94f, 0.94f);
    btn.colors = cb;
    int target = tier;
    btn.onClick.AddListener(() => { if (_picked != null && !_locked) MoveTo(_picked, target); });
    _lanes.Add(lane);
  }

  void AddChip(Lane lane, Entry e)
  {
    var root = Ui.Node("Card " + e.Title, lane.Grid);
    // Each chip keeps the colours of the lane it sits in -- the rarity's own colour for
    // the edge of a sorted chip, neutral for one in the holding tank -- so the player can
    // see what a perk is worth by reading which belt it lies in. Picking it is the one
    // exception: it turns amber.
    var picked = e.Key == _picked;
    var edge = picked ? Hot : (lane.Tier < 0 ? Ui.RowEdge : PerkTiers.Colors[lane.Tier]);

    // The border is just the background drawn behind a slightly smaller face.
    var border = Ui.Img(root, "Edge", edge, Ui.Round);
    Ui.Stretch(border.rectTransform, 0f, 0f, 0f, 0f);
    var face = Ui.Img(root, "Face", picked ? Blend(Ui.RowBg, Hot, 0.22f) : Ui.RowBg, Ui.Round, true);
    Ui.Stretch(face.rectTransform, 3f, 3f, 3f, 3f);

    var row = Ui.HGroup(face.gameObject, spacing: 10f, pad: new RectOffset(10, 10, 4, 4),
        align: TextAnchor.MiddleLeft);
    row.childForceExpandHeight = false;
    Ui.SpriteIcon(face.rectTransform, e.Icon, 42f);
    var lbl = Ui.Text(face.rectTransform, e.Title, 24f, Ui.Dark, TextAlignmentOptions.MidlineLeft);
    lbl.enableAutoSizing = true;
    lbl.fontSizeMin = 14f;
    lbl.fontSizeMax = 24f;
    Ui.Size(lbl.gameObject, -1f, 46f, 1f, 0f);

    if (!_locked) face.gameObject.AddComponent<ChipDrag>().Init(this, e, root, face);
  }

  public void Refresh()
  {
    foreach (var lane in _lanes) Ui.Clear(lane.Grid);
    var counts = new int[_lanes.Count];
    foreach (var e in _entries)
    {
      var t = PerkTiers.Sorted(e.Key) ? PerkTiers.Of(e.Key) : -1;
      if (t < -1 || t >= PerkTiers.Count) t = -1;
      AddChip(_lanes[t + 1], e);
      counts[t + 1]++;
    }

    var sum = 0.0;
    foreach (var w in PerkTiers.Weights) sum += w;
    for (int k = 0; k < _lanes.Count; k++)
    {
      var lane = _lanes[k];
      var name = lane.Tier < 0 ? "UNSORTED" : PerkTiers.Names[lane.Tier].ToUpperInvariant();
      var odds = lane.Tier < 0 ? "dealt like Common"
          : sum > 0 ? Math.Round(PerkTiers.Weights[lane.Tier] / sum * 100.0, 1).ToString("0.#",
              System.Globalization.CultureInfo.InvariantCulture) + "% of deals" : "";
      lane.Head.text = name + "   <size=75%><color=#756F75>" + odds + "  -  "
          + counts[k] + (counts[k] == 1 ? " card" : " cards") + "</color></size>";
      var rows = Math.Max(1, (counts[k] + Cols - 1) / Cols);
      lane.Size.preferredHeight = 56f + rows * CellH + (rows - 1) * Gap + 14f;
    }
    SetHot(-2);
  }

  public void Pick(string key)
  {
    if (_locked) return;
    _picked = _picked == key ? null : key;
    Refresh();
  }

  void MoveTo(string key, int tier)
  {
    var from = PerkTiers.Sorted(key) ? PerkTiers.Of(key) : -1;
    _picked = null;
    if (from != tier) PerkTiers.Set(key, tier);
    Refresh();
  }

  /// Movement-test hook: perform the same drag a player would, onto lane `tier`, and
  /// report whether it ran. Goes through ChipDrag.OnBeginDrag/OnDrag/OnEndDrag with real
  /// PointerEventData cast at the target lane's centre -- the exact code path, not a stand-in.
  public bool PerformDrag(string key, int tier)
  {
    ChipDrag chip = null;
    foreach (var c in _lanes[0].Root.parent.GetComponentsInChildren<ChipDrag>())
      if (c.Key == key) chip = c;
    if (chip == null || EventSystem.current == null || tier < -1 || tier + 1 >= _lanes.Count) return false;
    var canvas = chip.GetComponentInParent<Canvas>();
    var cam = canvas != null && canvas.rootCanvas.renderMode != RenderMode.ScreenSpaceOverlay
        ? canvas.rootCanvas.worldCamera : null;
    var dest = _lanes[tier + 1].Root;
    var start = RectTransformUtility.WorldToScreenPoint(cam, chip.transform.position);
    var end = RectTransformUtility.WorldToScreenPoint(cam, dest.TransformPoint(dest.rect.center));
    var ev = new PointerEventData(EventSystem.current) { position = start };
    ExecuteEvents.Execute(chip.gameObject, ev, ExecuteEvents.beginDragHandler);
    ev.position = end;
    ExecuteEvents.Execute(chip.gameObject, ev, ExecuteEvents.dragHandler);
    ExecuteEvents.Execute(chip.gameObject, ev, ExecuteEvents.endDragHandler);
    return true;
  }

  /// The card as it looks on the menu, lifted onto the drag layer above the scroll viewport
  /// so it is never clipped against the lanes it is dragged across.
  public GameObject MakeGhost(RectTransform chip)
  {
    var go = UnityEngine.Object.Instantiate(chip.gameObject, _dragLayer, false);
    foreach (var d in go.GetComponentsInChildren<ChipDrag>()) UnityEngine.Object.Destroy(d);
    var cg = go.AddComponent<CanvasGroup>();
    cg.blocksRaycasts = false;            // so EndDrag still reaches the chip behind it
    cg.alpha = 0.93f;
    var rt = (RectTransform)go.transform;
    rt.pivot = rt.anchorMin = rt.anchorMax = new Vector2(0.5f, 0.5f);
    rt.sizeDelta = new Vector2(CellW, CellH);
    go.transform.localScale = Vector3.one * 1.07f;   // reads as held, not moved
    go.transform.SetAsLastSibling();                 // and on top of the lane it crosses
    return go;
  }

  public void MoveGhost(GameObject ghost, Vector2 screen, Camera cam)
  {
    if (RectTransformUtility.ScreenPointToWorldPointInRectangle(_dragLayer, screen, cam, out var world))
      ghost.transform.position = world;
  }

  int LaneAt(Vector2 screen, Camera cam)
  {
    // Only while the cursor is over the editor at all -- dropped anywhere else, the chip
    // stays where it was picked up.
    if (!RectTransformUtility.RectangleContainsScreenPoint(_scroll.viewport, screen, cam)) return -2;
    for (int k = 0; k < _lanes.Count; k++)
      if (RectTransformUtility.RectangleContainsScreenPoint(_lanes[k].Root, screen, cam))
        return _lanes[k].Tier;
    return -2;
  }

  void SetHot(int tier)
  {
    _hot = tier;
    foreach (var lane in _lanes)
      if (lane.Edge != null)
        lane.Edge.color = lane.Tier == tier ? Hot : Ui.RowEdge;
  }

  public void Hover(Vector2 screen, Camera cam)
  {
    var tier = LaneAt(screen, cam);
    if (tier != _hot) SetHot(tier);
  }

  public void Drop(Entry e, Vector2 screen, Camera cam)
  {
    var tier = LaneAt(screen, cam);
    SetHot(-2);
    if (tier == -2) return;
    MoveTo(e.Key, tier);
  }

  /// Lists can run longer than the scroll area. While a chip is being dragged and the
  /// cursor is inside the viewport's top or bottom band, the list scrolls toward that end
  /// at a fixed rate, so a drop can still reach a lane that is not currently visible.
  public void AutoScroll(Vector2 screen, Camera cam)
  {
    var vp = _scroll.viewport;
    if (vp == null || !RectTransformUtility.ScreenPointToLocalPointInRectangle(vp, screen, cam, out var local))
      return;
    var overflow = _scroll.content.rect.height - vp.rect.height;
    if (overflow <= 1f) return;

    var dir = 0f;
    var fromTop = vp.rect.yMax - local.y;        // distance below the top edge
    var fromBottom = local.y - vp.rect.yMin;     // distance above the bottom edge
    if (fromTop < EdgeBand) dir = Mathf.Clamp01((EdgeBand - fromTop) / EdgeBand);
    else if (fromBottom < EdgeBand) dir = -Mathf.Clamp01((EdgeBand - fromBottom) / EdgeBand);
    if (dir == 0f) return;

    _scroll.verticalNormalizedPosition =
        Mathf.Clamp01(_scroll.verticalNormalizedPosition + dir * ScrollSpeed * Time.unscaledDeltaTime / overflow);
  }
}

/// The card chip itself: press-and-drag between lanes, click to pick it up instead.
internal class ChipDrag : MonoBehaviour, IBeginDragHandler, IDragHandler, IEndDragHandler, IPointerClickHandler
{
  TierEditor _ed;
  TierEditor.Entry _e;
  RectTransform _root;
  Image _face;
  GameObject _ghost;
  GhostFollow _follow;

  public string Key => _e.Key;

  public void Init(TierEditor ed, TierEditor.Entry e, RectTransform root, Image face)
  { _ed = ed; _e = e; _root = root; _face = face; }

  public void OnBeginDrag(PointerEventData ev)
  {
    _ghost = _ed.MakeGhost(_root);
    // Ties the ghost's pointer state to the editor's auto-scroll, which has to keep
    // running while the cursor sits still inside the viewport's scroll band.
    _follow = _ghost.AddComponent<GhostFollow>();
    _follow.Ed = _ed;
    var c = _face.color;
    _face.color = new Color(c.r, c.g, c.b, 0.35f);   // the lane under it stays readable
    OnDrag(ev);
  }

  public void OnDrag(PointerEventData ev)
  {
    if (_ghost == null) return;
    _follow.Pos = ev.position;
    _follow.Cam = ev.pressEventCamera;
    _ed.MoveGhost(_ghost, ev.position, ev.pressEventCamera);
    _ed.Hover(ev.position, ev.pressEventCamera);
  }

  public void OnEndDrag(PointerEventData ev)
  {
    if (_ghost != null) UnityEngine.Object.Destroy(_ghost);
    _ghost = null;
    var c = _face.color;
    _face.color = new Color(c.r, c.g, c.b, 1f);
    _ed.Drop(_e, ev.position, ev.pressEventCamera);
  }

  public void OnPointerClick(PointerEventData ev)
  {
    _ed.Pick(_e.Key);
  }
}

/// Rides on each drag ghost and re-applies the drag every frame, so the editor's
/// auto-scroll can run while the cursor holds still at the viewport edge.
internal class GhostFollow : MonoBehaviour
{
  public TierEditor Ed;
  public Vector2 Pos;
  public Camera Cam;

  void Update()
  {
    if (Ed != null) Ed.AutoScroll(Pos, Cam);
  }
}
