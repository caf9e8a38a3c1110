/*
 * Checks text a player typed for one setting and rewrites it in a single stored form, or returns a
 * reason in English and Chinese for refusing it. Normalize picks a checker by the setting's kind.
 * Each list checker uses the same steps: the shared helpers split entries at commas, read ids as
 * plain digits, drop or refuse repeats, count kinds and join the result with single commas.
 * Canonical runs the same list checkers on a value that is already stored, with limits loosened,
 * so the stored text takes a single layout.
 */
namespace ModManager.Core;

/// <summary>
/// Checks a typed setting value and puts it in the form the game reads — numbers clamped
/// to their range, keys given their proper names, item lists joined with single commas
/// and no spaces.
/// </summary>
public static class ValueInput
{
    /// <summary>The explicit empty-list edit some settings offer.</summary>
    public const string NoItems = "none";

    private static readonly char[] Blanks = { ' ', '\t' };

    /// <summary>
    /// Returns the normalized value, or an English + Chinese reason it is not valid.
    /// <paramref name="raw"/> for text is used as typed, not trimmed.
    /// </summary>
    public static Normalized Normalize(SettingKind kind, string raw) => kind switch
    {
        SettingKind.Toggle => Toggle(raw.Trim()),
        SettingKind.Number number => Number(number, raw.Trim()),
        SettingKind.Choice choice => Choice(choice, raw.Trim()),
        SettingKind.Hotkey hotkey => Hotkey(hotkey, raw),
        SettingKind.Text => new Normalized.Accepted(raw, false),
        SettingKind.Item or SettingKind.Category => Id(raw.Trim()),
        SettingKind.ItemList list => ItemList(list, raw),
        SettingKind.ItemCounts counts => ItemCounts(counts, raw),
        SettingKind.EntryList entries => EntryList(entries, raw),
        _ => throw new ArgumentOutOfRangeException(nameof(kind), kind, null),
    };

    /// <summary>
    /// Re-expresses a stored list value in the tool's canonical layout: entries in the
    /// setting's own order, separated by single commas with no spaces. A value the tool
    /// would not accept, or one already in that layout, comes back unchanged.
    /// </summary>
    public static string Canonical(SettingKind kind, string value)
    {
        // The kind is copied with its limits relaxed: "none" is read as an ordinary entry, so it
        // fails as an id and comes back unchanged, and an entry list over its kind limit still
        // gets rewritten.
        Normalized? normalized = kind switch
        {
            SettingKind.ItemList list => ItemList(list with { AutoWhenBlank = false }, value),
            SettingKind.ItemCounts counts => ItemCounts(counts with { AutoWhenBlank = false }, value),
            SettingKind.EntryList entries => EntryList(entries with { MaxKinds = null }, value),
            _ => null,
        };
        return normalized is Normalized.Accepted accepted ? accepted.Value : value;
    }

    private static Normalized Toggle(string raw)
    {
        // Any casing is accepted, but the stored value is always lower case, e.g. "TRUE" becomes
        // "true".
        if (raw.Equals("true", StringComparison.OrdinalIgnoreCase)) return new Normalized.Accepted("true", false);
        if (raw.Equals("false", StringComparison.OrdinalIgnoreCase)) return new Normalized.Accepted("false", false);
        return Reject("Must be on or off.", "只能是开或关。");
    }

    private static Normalized Number(SettingKind.Number kind, string raw)
    {
        // Parsing is culture-invariant, so "1.5" is read the same on every system. A comma decimal
        // or an infinite or NaN result counts as not a number.
        if (!double.TryParse(raw, System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, out var parsed) || !double.IsFinite(parsed))
            return Reject("Must be a number.", "必须是数字。");
        // Fractions are refused for whole-number kinds, not rounded, while out-of-range values are
        // clamped. The flag passed to Accepted is true only when clamping changed the number: with
        // Min 0 and Max 10, "12" is stored as "10" and flagged, and "2.5" is refused.
        if (kind.IsWhole && parsed != Math.Floor(parsed)) return Reject("Must be a whole number.", "必须是整数。");
        var clamped = Clamp(parsed, kind.Min, kind.Max);
        return new Normalized.Accepted(
            kind.IsWhole ? ((long)clamped).ToString(System.Globalization.CultureInfo.InvariantCulture)
                         : clamped.ToString(System.Globalization.CultureInfo.InvariantCulture),
            clamped != parsed);
    }

    /// <summary>Clamps into whichever bounds a number has; an unset bound is no limit.</summary>
    private static double Clamp(double value, double? min, double? max)
    {
        // The lower bound is tested first, so a value below Min returns Min without looking at
        // Max.
        if (min is { } low && value < low) return low;
        if (max is { } high && value > high) return high;
        return value;
    }

    private static Normalized Choice(SettingKind.Choice kind, string raw)
    {
        // The stored text is the option's own spelling, not the typed one. The first
        // case-insensitive match in option order wins.
        foreach (var option in kind.Options)
            if (option.Equals(raw, StringComparison.OrdinalIgnoreCase))
                return new Normalized.Accepted(option, false);
        return Reject("Not one of the choices.", "不在可选项中。");
    }

    private static Normalized Hotkey(SettingKind.Hotkey kind, string raw)
    {
        // Raw text is not trimmed by Normalize for hotkeys, but each part is trimmed here, so
        // blanks around "+" do no harm.
        var parts = raw.Split('+').Select(part => part.Trim()).ToArray();
        var keys = new List<string>();
        // Several parts are refused outright when the kind takes no modifiers, before any name is
        // looked up.
        if (parts.Length > 1 && !kind.AllowsModifiers) return Reject("Takes a single key.", "只能设置一个按键。");
        foreach (var part in parts)
        {
            // Names match case-insensitively and keep the casing from KeyNames, and the parts are
            // joined with " + " in the order typed.
            var name = kind.KeyNames.FirstOrDefault(key => key.Equals(part, StringComparison.OrdinalIgnoreCase));
            if (name is null) return Reject("Not a key name: " + part, "不是有效的按键名称：" + part);
            keys.Add(name);
        }
        return new Normalized.Accepted(string.Join(" + ", keys), false);
    }

    private static Normalized Id(string raw)
        => IdOf(raw) is { } id
            ? new Normalized.Accepted(id.ToString(System.Globalization.CultureInfo.InvariantCulture), false)
            : Reject("Must be a whole number, 0 or more.", "必须是不小于 0 的整数。");

    private static Normalized ItemList(SettingKind.ItemList kind, string raw)
    {
        // The empty-list word is only recognised when the kind allows it. It is stored lower case
        // whatever casing was typed.
        if (kind.AutoWhenBlank && IsNoItems(raw)) return new Normalized.Accepted(NoItems, false);
        var ids = new List<int>();
        foreach (var entry in Entries(raw))
        {
            if (IdOf(entry) is not { } id) return Reject("Not an item id: " + entry, "不是有效的物品编号：" + entry);
            // Repeats are dropped silently and the first position is kept, e.g. "5, 3,5,,7" gives
            // "5,3,7". Empty entries were already removed by Entries.
            if (!ids.Contains(id)) ids.Add(id);
        }
        // The kind limit counts distinct ids, so repeats never push a list over it.
        if (kind.MaxKinds is { } most && ids.Count > most) return TooMany(most);
        return new Normalized.Accepted(string.Join(
            ",", ids.Select(id => id.ToString(System.Globalization.CultureInfo.InvariantCulture))), false);
    }

    private static Normalized ItemCounts(SettingKind.ItemCounts kind, string raw)
    {
        if (kind.AutoWhenBlank && IsNoItems(raw)) return new Normalized.Accepted(NoItems, false);
        var entries = new List<(int Id, int Count)>();
        bool clamped = false;
        foreach (var entry in Entries(raw))
        {
            var sides = entry.Split(':');
            // Exactly one colon is required, so "7" and "7:1:2" are both refused. Each side is
            // trimmed before being read as digits.
            if (sides.Length != 2 || IdOf(sides[0].Trim()) is not { } id)
                return Reject("Not an item and amount, such as 1203:5: " + entry,
                             "不是「物品:数量」格式，例如 1203:5：" + entry);
            if (IdOf(sides[1].Trim()) is not { } count || count < 1)
                return Reject("The amount must be 1 or more: " + entry, "数量必须不小于 1：" + entry);
            // Unlike plain item lists, a repeated id here is an error rather than being merged,
            // because the two amounts could differ.
            if (entries.Any(found => found.Id == id)) return Reject("Item listed twice: " + id, "物品重复：" + id);
            // An amount above MaxCount is lowered, not refused, and the flag records it: with
            // MaxCount 99, "7:150" becomes "7:99".
            if (kind.MaxCount is { } ceiling && count > ceiling)
            {
                count = ceiling;
                clamped = true;
            }
            entries.Add((id, count));
        }
        if (kind.MaxKinds is { } most && entries.Count > most) return TooMany(most);
        return new Normalized.Accepted(string.Join(
            ",", entries.Select(entry => entry.Id.ToString(System.Globalization.CultureInfo.InvariantCulture)
                                         + ":" + entry.Count.ToString(System.Globalization.CultureInfo.InvariantCulture))),
            clamped);
    }

    /// <summary>
    /// Checks a list of ids, each with a value when the kind has choices or a number.
    /// A value outside the kind's choices is rejected; a number outside the range is
    /// clamped and reported. Repeated ids are dropped when entries carry no value.
    /// </summary>
    private static Normalized EntryList(SettingKind.EntryList kind, string raw)
    {
        if (kind.AutoWhenBlank && IsNoItems(raw)) return new Normalized.Accepted(NoItems, false);
        // Choices take priority over a number: when both are set, only the choice check below
        // runs.
        var wantsValue = kind.Choices is not null || kind.HasNumber;
        var entries = new List<(string Id, string? Value)>();
        bool clamped = false;
        foreach (var raw_entry in Entries(raw))
        {
            var pair = raw_entry.Split(':');
            var id = pair[0].Trim();
            // An id is refused if it is empty or contains a blank, or if the colon count does not
            // match the kind. Entries must carry a value exactly when the kind wants one.
            if (id.Length == 0 || id.IndexOfAny(Blanks) >= 0 || pair.Length > 2
                || (pair.Length == 2) != wantsValue)
                return wantsValue
                    ? Reject("Not an entry and its value, such as 12:" + Example(kind) + ": " + raw_entry,
                             "不是「编号:值」格式，例如 12:" + Example(kind) + "：" + raw_entry)
                    : Reject("Not an entry id: " + raw_entry, "不是有效的编号：" + raw_entry);
            // Ids are compared without case, and the first spelling is the one stored.
            if (entries.Any(found => found.Id.Equals(id, StringComparison.OrdinalIgnoreCase)))
            {
                // A repeat with no value is skipped like in item lists. A repeat that carries a
                // value is refused, since the two values could differ.
                if (!wantsValue) continue;
                return Reject("Listed twice: " + id, "重复：" + id);
            }
            string? value = null;
            if (kind.Choices is { } choices)
            {
                value = choices.FirstOrDefault(choice => choice.Equals(pair[1].Trim(), StringComparison.OrdinalIgnoreCase));
                if (value is null) return Reject("Must be one of " + string.Join(", ", choices) + ": " + raw_entry,
                                                "只能是 " + string.Join("、", choices) + " 之一：" + raw_entry);
            }
            else if (kind.HasNumber)
            {
                // Values are reprinted after parsing, so "a:1.50" is stored as "a:1.5". With Min 0
                // and Max 3, "b:9" becomes "b:3" and sets the flag.
                if (!double.TryParse(pair[1].Trim(), System.Globalization.NumberStyles.Float,
                        System.Globalization.CultureInfo.InvariantCulture, out var number) || !double.IsFinite(number))
                    return Reject("The value must be a number: " + raw_entry, "值必须是数字：" + raw_entry);
                var bounded = Clamp(number, kind.Min, kind.Max);
                clamped |= bounded != number;
                value = bounded.ToString(System.Globalization.CultureInfo.InvariantCulture);
            }
            entries.Add((id, value));
        }
        // This counts entries after repeats are skipped, and Canonical lifts this limit by passing
        // a null MaxKinds.
        if (kind.MaxKinds is { } most && entries.Count > most)
            return Reject("At most " + most + " entries.", "最多 " + most + " 项。");
        return new Normalized.Accepted(string.Join(
            ",", entries.Select(found => found.Value is null ? found.Id : found.Id + ":" + found.Value)), clamped);
    }

    /// <summary>
    /// Gives the sample value shown in the format error: the first choice, otherwise Min, otherwise
    /// 1. For example, Min 0.5 shows "12:0.5".
    /// </summary>
    private static string Example(SettingKind.EntryList kind)
        => kind.Choices is { Count: > 0 } choices ? choices[0] : (kind.Min ?? 1).ToString(System.Globalization.CultureInfo.InvariantCulture);

    private static bool IsNoItems(string raw) => raw.Trim().Equals(NoItems, StringComparison.OrdinalIgnoreCase);

    private static Normalized.Rejected TooMany(int most) => Reject("At most " + most + " different items.", "最多 " + most + " 种物品。");

    /// <summary>
    /// Splits at commas, trims each piece and drops empty ones, so stray or trailing commas are
    /// ignored.
    /// </summary>
    private static IEnumerable<string> Entries(string raw)
        => raw.Split(',').Select(part => part.Trim()).Where(part => part.Length > 0);

    /// <summary>A whole number written with digits only: no sign, blanks or separators.</summary>
    private static int? IdOf(string text)
        => int.TryParse(text, System.Globalization.NumberStyles.None,
                        System.Globalization.CultureInfo.InvariantCulture, out var id)
            ? id : null;

    private static Normalized.Rejected Reject(string english, string chinese)
        => new(new BilingualText(english, chinese));
}
