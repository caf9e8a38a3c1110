/*
 * Reads one setting's tags into a SettingTagsRead that the settings panel can use, and lists every
 * tag it could not use along with the reason. Read looks at each tag once and routes it by its
 * prefix to a small parser. Each parser either stores a value or adds a message to the shared
 * ignored list. For a tag that holds one value, the first valid one is kept. For ChoiceZh and
 * ChoicePreview, the last tag for a choice wins. After the loop, rules that do not fit the chosen
 * control are cleared. So the returned record only carries rules that the control can use.
 */
#nullable enable

using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace ModManager.Core;

/// <summary>
/// What a setting's tags asked for, as the Mod Manager understands it.
/// </summary>
/// <param name="Control">
/// How the panel makes the setting, from <c>ModManager.Control=</c>; <c>null</c> when the setting asks for
/// none, or for one that is not known.
/// </param>
/// <param name="ShowWhen">
/// The rules from <c>ModManager.ShowWhen=</c>: the settings that must hold one of the given values for this
/// one to show. Empty when the setting asks for none, and always shows.
/// </param>
/// <param name="IsAdvanced">Whether <c>ModManager.Advanced</c> is among the tags.</param>
/// <param name="Ignored">The tags that could not be used, each saying why.</param>
public sealed record SettingTagsRead(
        SettingControl? Control,
        IReadOnlyList<ShowRule> ShowWhen,
        bool IsAdvanced,
        IReadOnlyList<string> Ignored)
{
    /// <summary>
    /// The Chinese name of each choice, keyed by the choice, from <c>ModManager.ChoiceZh=</c>.
    /// </summary>
    public IReadOnlyDictionary<string, string> ChoiceZh { get; init; } = new Dictionary<string, string>();

    /// <summary>
    /// The tooltip of each choice, keyed by the choice, from <c>ModManager.ChoicePreview=</c>.
    /// </summary>
    public IReadOnlyDictionary<string, string> ChoicePreview { get; init; } = new Dictionary<string, string>();

    /// <summary>
    /// Whether <c>ModManager.WorldRule</c> is among the tags.
    /// </summary>
    public bool IsWorldRule { get; init; }

    /// <summary>
    /// How many of the items of a list the player may ask for, what <c>ModManager.MaxKinds</c>,
    /// <c>ModManager.MaxCount</c> and <c>ModManager.AutoWhenBlank</c> say.
    /// </summary>
    public ItemRules Rules { get; init; } = ItemRules.None;

    /// <summary>
    /// What <c>ModManager.Makes</c> says.
    /// </summary>
    public int? Makes { get; init; }

    /// <summary>
    /// The setting named by <c>ModManager.ReturnsOf</c>.
    /// </summary>
    public string? ReturnsOf { get; init; }

    /// <summary>
    /// What a List's entries are to be, what <c>ModManager.EntryChoices</c> and <c>ModManager.EntryRange</c> say.
    /// </summary>
    public EntryRules Entry { get; init; } = EntryRules.None;
}

/// <summary>
/// Reads the tags of a setting into what the settings panel understands.
/// </summary>
/// <remarks>
/// Kept apart from both the panel and the config file access, so it is
/// testable, no dependency on anything the game provides.
/// </remarks>
public static class SettingTags
{
    /// <summary>The tag naming a setting's control: the value is one of the <see cref="SettingControl"/> names.</summary>
    public const string ControlPrefix = "ModManager.Control=";

    /// <summary>
    /// The tag naming the settings a setting shows with, separated with <c>;</c>: each is a setting's key,
    /// optionally followed by <c>=</c> and the values, separated with <c>|</c>, that let this one show.
    /// A bare key stands for <c>key=true</c>.
    /// </summary>
    /// <remarks>
    /// Example: <c>ModManager.ShowWhen=Mode=Normal|Hard;Reset</c> shows the setting while Mode is Normal or
    /// Hard and Reset is true.
    /// </remarks>
    public const string ShowWhenPrefix = "ModManager.ShowWhen=";

    /// <summary>
    /// The tag showing a setting only among the advanced ones.
    /// </summary>
    public const string AdvancedTag = "ModManager.Advanced";
    /// <summary>
    /// The tag giving a choice its Chinese name in the panel, <c>ModManager.ChoiceZh=choice=name</c>.
    /// </summary>
    public const string ChoiceZhPrefix = "ModManager.ChoiceZh=";

    /// <summary>
    /// The tag giving a choice a tooltip in the panel, <c>ModManager.ChoicePreview=choice=text</c>.
    /// </summary>
    public const string ChoicePreviewPrefix = "ModManager.ChoicePreview=";

    /// <summary>
    /// The tag naming how many kinds of the item there may be, <c>ModManager.MaxKinds=2</c> for at most two.
    /// </summary>
    public const string MaxKindsPrefix = "ModManager.MaxKinds=";

    /// <summary>
    /// The tag naming how many of the items there may be in all, <c>ModManager.MaxCount=4</c> for at most four.
    /// </summary>
    public const string MaxCountPrefix = "ModManager.MaxCount=";

    /// <summary>
    /// The tag <c>ModManager.AutoWhenBlank</c>.
    /// </summary>
    public const string AutoWhenBlankTag = "ModManager.AutoWhenBlank";

    /// <summary>
    /// The tag naming how many each chosen item stands for, <c>ModManager.Makes=2</c>.
    /// </summary>
    public const string MakesPrefix = "ModManager.Makes=";

    /// <summary>
    /// The tag naming another setting, <c>ModManager.ReturnsOf=key</c>.
    /// </summary>
    public const string ReturnsOfPrefix = "ModManager.ReturnsOf=";

    /// <summary>
    /// The tag giving a List a fixed set of entries, <c>ModManager.EntryChoices=Cage|Snail</c>, which cannot be used with EntryRange.
    /// </summary>
    public const string EntryChoicesPrefix = "ModManager.EntryChoices=";

    /// <summary>
    /// The tag giving a List a range of entries, <c>ModManager.EntryRange=1|2</c>, which cannot be used with EntryChoices.
    /// </summary>
    public const string EntryRangePrefix = "ModManager.EntryRange=";

    /// <summary>
    /// The tag marking a setting as a world rule, <c>ModManager.WorldRule</c>.
    /// </summary>
    public const string WorldRuleTag = "ModManager.WorldRule";

    /// <summary>
    /// Reads one setting's tags, any one may be missing.
    /// </summary>
    public static SettingTagsRead Read(IEnumerable<object> tags)
    {
        // This stays null unless a tag names a known control, so a setting without a usable
        // control tag gets null here.
        SettingControl? control = null;
        var showWhen = new List<ShowRule>();
        var advanced = false;
        var worldRule = false;
        var ignored = new List<string>();
        // Choice keys ignore letter case, so "Cage" and "cage" fill the same entry, and a later
        // tag replaces the earlier name.
        var choiceZh = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        var choicePreview = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        int? maxKinds = null;
        int? maxCount = null;
        int? makes = null;
        string? returnsOf = null;
        var autoWhenBlank = false;
        IReadOnlyList<string>? entryChoices = null;
        (double Min, double Max)? entryRange = null;

        // A null tag list counts as empty, and tags that are not strings are skipped. Each tag is
        // trimmed, so leading spaces do not hide its prefix. Prefixes are then matched by exact
        // case.
        foreach (var tag in (tags ?? Array.Empty<object>()).OfType<string>().Select(tag => tag.Trim()))
        {
            if (tag.StartsWith(ControlPrefix, StringComparison.Ordinal))
            {
                // ControlOf ignores letter case, so "ModManager.Control= itemlist" gives ItemList.
                var chosen = ControlOf(tag[ControlPrefix.Length..].Trim());
                if (chosen is null)
                {
                    // The message lists every SettingControl name, so a mod author can see the
                    // spellings allowed.
                    ignored.Add($"{tag}: the control must be one of {string.Join(", ", Enum.GetNames(typeof(SettingControl)))}");
                }
                else
                {
                    // Only the first known control is kept, and later control tags are dropped
                    // without any message.
                    control ??= chosen.Value;
                }
            }
            else if (tag.StartsWith(ShowWhenPrefix, StringComparison.Ordinal))
            {
                // Every ShowWhen tag adds to the same list, so two tags act like one tag with its
                // parts joined by ";".
                AddRules(showWhen, tag, ignored);
            }
            else if (tag == AdvancedTag)
            {
                advanced = true;
            }
            else if (tag == WorldRuleTag)
            {
                worldRule = true;
            }
            else if (tag.StartsWith(ChoiceZhPrefix, StringComparison.Ordinal))
            {
                AddChoiceZh(choiceZh, tag, ignored);
            }
            else if (tag.StartsWith(ChoicePreviewPrefix, StringComparison.Ordinal))
            {
                AddChoicePreview(choicePreview, tag, ignored);
            }
            else if (tag.StartsWith(MaxKindsPrefix, StringComparison.Ordinal))
            {
                // A bad value gives null and a message, which leaves the slot open for a later
                // valid tag. For example, "MaxKinds=0" then "MaxKinds=3" gives 3. Once a value is
                // set, later tags are not read.
                maxKinds ??= Positive(tag, MaxKindsPrefix, ignored);
            }
            else if (tag.StartsWith(MaxCountPrefix, StringComparison.Ordinal))
            {
                maxCount ??= Positive(tag, MaxCountPrefix, ignored);
            }
            else if (tag == AutoWhenBlankTag)
            {
                autoWhenBlank = true;
            }
            else if (tag.StartsWith(MakesPrefix, StringComparison.Ordinal))
            {
                makes ??= Positive(tag, MakesPrefix, ignored);
            }
            else if (tag.StartsWith(ReturnsOfPrefix, StringComparison.Ordinal))
            {
                // The target is only trimmed and checked for being non-empty. Whether such a
                // setting exists is not checked here.
                var target = tag[ReturnsOfPrefix.Length..].Trim();
                if (target.Length > 0)
                {
                    returnsOf ??= target;
                }
                else
                {
                    ignored.Add($"{tag} names no setting");
                }
            }
            else if (tag.StartsWith(EntryChoicesPrefix, StringComparison.Ordinal))
            {
                // Parts are trimmed, empty ones are dropped, and duplicates are merged ignoring
                // case, keeping the first spelling. For example, "Cage|cage|Snail" becomes [Cage,
                // Snail].
                var choices = tag[EntryChoicesPrefix.Length..].Split('|')
                    .Select(choice => choice.Trim()).Where(choice => choice.Length > 0)
                    .Distinct(StringComparer.OrdinalIgnoreCase).ToList();
                // At least two choices must remain after merging, so "Cage|Cage" fails. No choice
                // may hold a comma or a colon.
                if (choices.Count >= 2 && choices.All(choice => choice.IndexOfAny(Separators) < 0))
                {
                    entryChoices ??= choices;
                }
                else
                {
                    ignored.Add($"{tag} must name two or more choices split by |, with no commas or colons in them");
                }
            }
            else if (tag.StartsWith(EntryRangePrefix, StringComparison.Ordinal))
            {
                // Range returns null on a bad tag, so a later EntryRange tag can still fill the
                // slot.
                entryRange ??= Range(tag, ignored);
            }
            else if (tag.StartsWith("ModManager.", StringComparison.Ordinal) && tag != ApplyModes.LiveTag && tag != ApplyModes.RestartTag)
            {
                // Known tags are tested first, so only unknown ModManager tags reach this point.
                // ModManager.Live and ModManager.Restart pass here without a message. A tag such
                // as "ModManager.Advanced=x" does not equal AdvancedTag exactly, so it is reported
                // here.
                ignored.Add($"{tag} is not a tag the Mod Manager knows");
            }
            // Anything else was never about the Mod Manager: BepInEx's own tags stay untouched.
        }
        // Min and Max are both null when no valid range was read.
        var entry = new EntryRules(entryChoices, entryRange?.Min, entryRange?.Max);
        // Below, this is compared with ItemRules.None to tell whether any item tag was given.
        var rules = new ItemRules(maxKinds, maxCount, autoWhenBlank);

        // Item rules are only used with ItemList, ItemCounts or List; Makes and ReturnsOf not with List.
        if (control is not (SettingControl.ItemList or SettingControl.ItemCounts or SettingControl.List))
        {
            // A null control falls in here too. All the item tags are then dropped together with a
            // single message.
            if (rules != ItemRules.None || makes is not null || returnsOf is not null)
            {
                ignored.Add("MaxKinds, MaxCount, AutoWhenBlank, Makes and ReturnsOf need ModManager.Control=ItemList or ItemCounts, so they are not used");
                // The item values are cleared so the record never carries item rules for a control
                // that cannot use them.
                rules = ItemRules.None;
                makes = null;
                returnsOf = null;
            }
        }
        else if (control == SettingControl.List)
        {
            // List keeps MaxKinds, MaxCount and AutoWhenBlank, but not Makes or ReturnsOf.
            if (makes is not null || returnsOf is not null)
            {
                ignored.Add("Makes and ReturnsOf need ModManager.Control=ItemList or ItemCounts, so they are not used on List");
                makes = null;
                returnsOf = null;
            }
        }
        // This runs after the item checks, and entry rules need List. The branch below is reached
        // only when the control is List, or when there are no entry rules at all.
        if (control != SettingControl.List && entry != EntryRules.None)
        {
            ignored.Add("EntryChoices and EntryRange need ModManager.Control=List, so they are not used");
            entry = EntryRules.None;
        }
        else if (entry.Choices is not null && entry.Min is not null)
        {
            // EntryChoices wins over EntryRange. Min and Max are cleared together, so a range is
            // never left half set.
            ignored.Add("EntryChoices and EntryRange cannot both be used, so EntryRange is not");
            entry = entry with { Min = null, Max = null };
        }

        // ShowWhen and Ignored are handed over as the lists built above.
        return new SettingTagsRead(control, showWhen, advanced, ignored)
        {
            ChoiceZh = choiceZh,
            ChoicePreview = choicePreview,
            IsWorldRule = worldRule,
            Rules = rules,
            Makes = makes,
            ReturnsOf = returnsOf,
            Entry = entry,
        };
    }

    /// <summary>
    /// One tag's two numbers joined by | with the lower end first, for a list's range.
    /// </summary>
    static (double Min, double Max)? Range(string tag, List<string> ignored)
    {
        // Exactly two parts are needed, so "1|2|3" and "5" are both refused.
        var numbers = tag[EntryRangePrefix.Length..].Split('|');
        // Float allows a sign, a decimal point, an exponent and surrounding spaces, but no
        // thousands separators. With the invariant culture, "0.5" reads the same on every machine.
        var style = NumberStyles.Float;
        // IsFinite refuses infinity and NaN, which double.TryParse can read. Since max must be
        // greater than min, "2|2" and "5|1" are both refused.
        if (numbers.Length == 2
            && double.TryParse(numbers[0].Trim(), style, CultureInfo.InvariantCulture, out var min)
            && double.TryParse(numbers[1].Trim(), style, CultureInfo.InvariantCulture, out var max)
            && double.IsFinite(min) && double.IsFinite(max) && max > min)
        {
            return (min, max);
        }
        // A refused range is reported, and null leaves the caller's slot empty.
        ignored.Add($"{tag} must be EntryRange=lowest|highest, the lowest first");
        return null;
    }

    /// <summary>
    /// One tag's number, a whole number of 1 or more.
    /// </summary>
    static int? Positive(string tag, string prefix, List<string> ignored)
    {
        // NumberStyles.None accepts digits only, so "+3", "3.0" and "1,000" fail. A number too
        // large for int fails TryParse, and value > 0 refuses 0.
        if (int.TryParse(tag[prefix.Length..].Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out var value)
            && value > 0)
        {
            return value;
        }
        ignored.Add($"{tag} must be a whole number, 1 or more");
        return null;
    }

    /// <summary>
    /// The control a tag names, any letter case: <c>null</c> for one that is not known.
    /// </summary>
    static SettingControl? ControlOf(string name)
    {
        // The enum values are tried in their declared order, and each name is compared ignoring
        // letter case.
        foreach (SettingControl candidate in Enum.GetValues(typeof(SettingControl)))
        {
            if (candidate.ToString().Equals(name, StringComparison.OrdinalIgnoreCase))
            {
                return candidate;
            }
        }
        return null;
    }

    /// <summary>
    /// Adds the rules of one show-when tag: parts separated with <c>;</c>, each a key or key=value|value.
    /// </summary>
    static void AddRules(List<ShowRule> rules, string tag, List<string> ignored)
    {
        // Empty parts are dropped, so "A;;B;" gives two rules, A and B.
        var parts = tag[ShowWhenPrefix.Length..].Split(';').Select(part => part.Trim())
            .Where(part => part.Length > 0).ToList();
        // A tag with no parts is reported once, and nothing is added for it.
        if (parts.Count == 0)
        {
            ignored.Add($"{tag} names no setting");
        }
        foreach (var part in parts)
        {
            // Only the first "=" splits the name from the values, so "Mode=a=b" gives Mode with
            // the value "a=b".
            var equals = part.IndexOf('=');
            var name = (equals < 0 ? part : part[..equals]).Trim();
            // A bare key means "true". ShowRules compares values ignoring case, so a current value
            // of "True" matches.
            var values = (equals < 0 ? new List<string> { "true" } : part[(equals + 1)..].Split('|')
                .Select(value => value.Trim()).Where(value => value.Length > 0).ToList());
            // "=x" has no name, and "Mode=" or "Mode=|" has no values. Each is reported, while the
            // other parts of the same tag are still kept.
            if (name.Length > 0 && values.Count > 0)
            {
                rules.Add(new ShowRule(name, values));
            }
            else
            {
                ignored.Add($"{tag}: \"{part}\" must be a setting's key, or key=value");
            }
        }
    }

    /// <summary>
    /// Adds one tag naming a choice's Chinese name, <c>ModManager.ChoiceZh=choice=name</c>.
    /// </summary>
    static void AddChoiceZh(Dictionary<string, string> choiceZh, string tag, List<string> ignored)
    {
        // The text after the prefix is split at its first "=", so the Chinese name itself may
        // contain "=".
        var rest = tag[ChoiceZhPrefix.Length..];
        var equals = rest.IndexOf('=');
        // When there is no "=", both pieces are empty, so the tag is reported below.
        var choice = equals < 0 ? "" : rest[..equals].Trim();
        var name = equals < 0 ? "" : rest[(equals + 1)..].Trim();
        if (choice.Length > 0 && name.Length > 0)
        {
            choiceZh[choice] = name;
        }
        else
        {
            ignored.Add($"{tag} must be ChoiceZh=choice=name");
        }
    }

    /// <summary>
    /// Adds one tag for a choice's tooltip, <c>ModManager.ChoicePreview=choice=text</c>.
    /// </summary>
    static void AddChoicePreview(Dictionary<string, string> choicePreview, string tag, List<string> ignored)
    {
        // This is split the same way as ChoiceZh. The tooltip text after the first "=" is stored
        // as written.
        var rest = tag[ChoicePreviewPrefix.Length..];
        var equals = rest.IndexOf('=');
        var choice = equals < 0 ? "" : rest[..equals].Trim();
        var html = equals < 0 ? "" : rest[(equals + 1)..].Trim();
        if (choice.Length > 0 && html.Length > 0)
        {
            choicePreview[choice] = html;
        }
        else
        {
            ignored.Add($"{tag} must be ChoicePreview=choice=html");
        }
    }

    /// <summary>
    /// These characters are only checked inside EntryChoices entries.
    /// </summary>
    static readonly char[] Separators = { ',', ':' };
}
