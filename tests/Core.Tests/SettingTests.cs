/*
 * Tests setting handling. SettingTags.Read turns a setting's "ModManager." tags into a control,
 * visibility rules, and item and entry rules, with a message for each tag it refuses. ApplyModes
 * chooses live or restart. ValueInput.Normalize and Canonical turn typed text into the stored form
 * or a reason, and WritePlan wraps that into a write with a note or a refusal. KeyChords
 * normalizes chords and steps a key capture.
 */
namespace Core.Tests;

public class SettingTests
{
    /// <summary>
    /// Key names chords may use; "Q" is absent, and Mouse0 is present but still refused in a chord
    /// below.
    /// </summary>
    static readonly string[] Keys = ["A", "F5", "LeftControl", "LeftShift", "RightAlt", "Escape", "Mouse0", "None"];

    [Fact]
    public void ReadsASettingsTags()
    {
        // The first Control wins and is matched without regard to case; spaces around a tag are
        // trimmed; ';' splits ShowWhen rules, '|' splits their values, and a bare name means
        // "true"; ChoiceZh is keyed in lower case; the number 42 is skipped without a message.
        var read = SettingTags.Read(["ModManager.Control=itemcounts", "ModManager.Control=List", " ModManager.ShowWhen=Mode=Normal|Hard;Reset ",
            "ModManager.Advanced", "ModManager.WorldRule", "ModManager.ChoiceZh=Easy=简单", "ModManager.MaxKinds=2", "ModManager.MaxCount=4",
            "ModManager.AutoWhenBlank", "ModManager.Makes=2", "ModManager.ReturnsOf=Cost", "ModManager.Live", 42, "ModManager.Shiny"]);
        Assert.Equal(SettingControl.ItemCounts, read.Control);
        Assert.Equal([("Mode", "Normal|Hard"), ("Reset", "true")], read.ShowWhen.Select(rule => (rule.Target, string.Join("|", rule.Values))));
        Assert.True(read.IsAdvanced && read.IsWorldRule);
        Assert.Equal("简单", read.ChoiceZh["easy"]);
        Assert.Equal(new ItemRules(2, 4, true), read.Rules);
        Assert.Equal((2, "Cost"), (read.Makes, read.ReturnsOf));
        Assert.Equal(["ModManager.Shiny is not a tag the Mod Manager knows"], read.Ignored);
        // Restart wins when both Live and Restart are tagged; a watched setting with no tags
        // applies live.
        Assert.Equal(ApplyMode.Restart, ApplyModes.ForSetting(["ModManager.Live", "ModManager.Restart"], false));
        Assert.Equal(ApplyMode.Live, ApplyModes.ForSetting([], isWatched: true));
    }

    /// <summary>
    /// Each bad tag gives exactly one message and sets no Makes value; Makes and the other item
    /// tags are refused without an ItemList or ItemCounts control.
    /// </summary>
    [Theory]
    [InlineData("ModManager.Control=Slider", "ModManager.Control=Slider: the control must be one of Item, ItemList, ItemCounts, Category, List")]
    [InlineData("ModManager.MaxKinds=0", "ModManager.MaxKinds=0 must be a whole number, 1 or more")]
    [InlineData("ModManager.ChoiceZh=Easy", "ModManager.ChoiceZh=Easy must be ChoiceZh=choice=name")]
    [InlineData("ModManager.ShowWhen=", "ModManager.ShowWhen= names no setting")]
    [InlineData("ModManager.EntryRange=5|1", "ModManager.EntryRange=5|1 must be EntryRange=lowest|highest, the lowest first")]
    [InlineData("ModManager.EntryChoices=Cage", "ModManager.EntryChoices=Cage must name two or more choices split by |, with no commas or colons in them")]
    [InlineData("ModManager.Makes=2", "MaxKinds, MaxCount, AutoWhenBlank, Makes and ReturnsOf need ModManager.Control=ItemList or ItemCounts, so they are not used")]
    public void ListsATagItCannotUse(string tag, string why)
    {
        var read = SettingTags.Read([tag]);
        Assert.Equal([why], read.Ignored);
        Assert.Null(read.Makes);
    }

    [Fact]
    public void DropsEntryRulesThatDoNotFitTheControl()
    {
        // EntryChoices and EntryRange are not used together: the choices stay and the range is
        // dropped with a message; without the List control, EntryRange gives no rules at all.
        var list = SettingTags.Read(["ModManager.Control=List", "ModManager.EntryChoices=Cage|Snail", "ModManager.EntryRange=1|2"]);
        Assert.Equal(["Cage", "Snail"], list.Entry.Choices);
        Assert.Null(list.Entry.Min);
        Assert.Equal(["EntryChoices and EntryRange cannot both be used, so EntryRange is not"], list.Ignored);
        Assert.Equal(EntryRules.None, SettingTags.Read(["ModManager.EntryRange=1|2"]).Entry);
    }

    /// <summary>
    /// Clamping cases: 12 becomes the maximum of 10, -1e1 the minimum of 0, an amount of 20 the
    /// MaxCount of 9, and 3 the range top of 2. Text is trimmed, choice and key names take their
    /// listed case, "012" loses its leading zero, and repeats are dropped with the first kept,
    /// which for entries is matched without regard to case. "NONE" is accepted because
    /// AutoWhenBlank is set.
    /// </summary>
    [Theory]
    [InlineData("toggle", " TRUE ", "true", false)]
    [InlineData("toggle", "yes", "Must be on or off.", false)]
    [InlineData("whole", "7", "7", false)]
    [InlineData("whole", "12", "10", true)]
    [InlineData("whole", "2.5", "Must be a whole number.", false)]
    [InlineData("float", "-1e1", "0", true)]
    [InlineData("float", "NaN", "Must be a number.", false)]
    [InlineData("choice", "hard", "Hard", false)]
    [InlineData("choice", "Medium", "Not one of the choices.", false)]
    [InlineData("hotkey", "a + leftcontrol", "A + LeftControl", false)]
    [InlineData("hotkey", "A + Q", "Not a key name: Q", false)]
    [InlineData("key", "A + LeftShift", "Takes a single key.", false)]
    [InlineData("item", "012", "12", false)]
    [InlineData("item", "-1", "Must be a whole number, 0 or more.", false)]
    [InlineData("items", "5, 3,5 ,7", "5,3,7", false)]
    [InlineData("items", "NONE", "none", false)]
    [InlineData("items", "1,2,3,4", "At most 3 different items.", false)]
    [InlineData("counts", "1203:5, 7:20", "1203:5,7:9", true)]
    [InlineData("counts", "7:0", "The amount must be 1 or more: 7:0", false)]
    [InlineData("counts", "7:1,7:2", "Item listed twice: 7", false)]
    [InlineData("counts", "7", "Not an item and amount, such as 1203:5: 7", false)]
    [InlineData("entries", "a, B, b", "a,B", false)]
    [InlineData("entries", "a b", "Not an entry id: a b", false)]
    [InlineData("choices", "a:cage,b:SNAIL", "a:Cage,b:Snail", false)]
    [InlineData("choices", "a:Dog", "Must be one of Cage, Snail: a:Dog", false)]
    [InlineData("choices", "a", "Not an entry and its value, such as 12:Cage: a", false)]
    [InlineData("range", "a:1.5,b:3", "a:1.5,b:2", true)]
    [InlineData("range", "a:1,a:2", "Listed twice: a", false)]
    public void NormalizesTypedValues(string kind, string raw, string expected, bool clamped)
    {
        SettingKind setting = kind switch
        {
            "toggle" => new SettingKind.Toggle(),
            "whole" => new SettingKind.Number(true, 0, 10),
            "float" => new SettingKind.Number(false, 0, null),
            "choice" => new SettingKind.Choice(["Easy", "Hard"]),
            "hotkey" => new SettingKind.Hotkey(Keys, AllowsModifiers: true),
            "key" => new SettingKind.Hotkey(Keys, AllowsModifiers: false),
            "item" => new SettingKind.Item(),
            "items" => new SettingKind.ItemList(MaxKinds: 3, AutoWhenBlank: true),
            "counts" => new SettingKind.ItemCounts(MaxCount: 9),
            "entries" => new SettingKind.EntryList(),
            "choices" => new SettingKind.EntryList(Choices: ["Cage", "Snail"]),
            _ => new SettingKind.EntryList(Min: 1, Max: 2),
        };
        var result = ValueInput.Normalize(setting, raw);
        // A rejection is compared by its English reason, with clamped fixed at false.
        Assert.Equal((expected, clamped), result is Normalized.Accepted accepted ? (accepted.Value, accepted.WasClamped) : (((Normalized.Rejected)result).Reason.English, false));
    }

    [Fact]
    public void PlansAWriteWithItsNote()
    {
        var number = Make.Setting("com.a", "Speed", "1", "1", new SettingKind.Number(false, 0, 5));
        // A value in range is written with no note; 9 is clamped to 5 with a note that is not a
        // warning; a read-only setting is refused.
        Assert.Equal(new WritePlan.Write("2.5", null), WritePlan.For(number, "2.5"));
        var clamped = Assert.IsType<WritePlan.Write>(WritePlan.For(number, "9"));
        Assert.Equal(("5", false, "Out of range, set to 5."), (clamped.Value, clamped.Note.IsWarning, clamped.Note.Text.English));
        Assert.Equal("This setting can't be changed here.", Assert.IsType<WritePlan.Refuse>(WritePlan.For(number with { IsReadOnly = true }, "2")).Note.Text.English);
        // Canonical gives "1,2" when two kinds are allowed, but returns the raw text when only one
        // is allowed.
        Assert.Equal(("1,2", " 1, 2", "none"), (ValueInput.Canonical(new SettingKind.ItemList(MaxKinds: 2), " 1, 2"), ValueInput.Canonical(new SettingKind.ItemList(MaxKinds: 1), " 1, 2"), ValueInput.Canonical(new SettingKind.ItemList(AutoWhenBlank: true), "none")));
    }

    /// <summary>
    /// A valid chord puts the main key first and then the modifiers in name order. Two main keys, a
    /// repeated modifier, Mouse0, or a key not in the list gives null.
    /// </summary>
    [Theory]
    [InlineData("leftshift + a + leftcontrol", "A + LeftControl + LeftShift")]
    [InlineData("LeftShift", "LeftShift")]
    [InlineData("A + F5", null)]
    [InlineData("A + LeftControl + leftcontrol", null)]
    [InlineData("Mouse0", null)]
    [InlineData("Q", null)]
    public void NormalizesKeyChords(string text, string? chord) => Assert.Equal(chord, KeyChords.Normalize(text, Keys));

    /// <summary>
    /// Each row gives the pressed keys, the held keys and whether modifiers are allowed. A main key
    /// with modifiers allowed captures it together with the held modifiers. Without modifiers, a
    /// single key is captured and held modifiers are ignored, and a modifier pressed alone counts
    /// as the key. With modifiers allowed, a lone modifier or Mouse0 keeps waiting. Escape cancels
    /// even when pressed with A.
    /// </summary>
    [Theory]
    [InlineData("A", "LeftShift,LeftControl", true, "A + LeftControl + LeftShift")]
    [InlineData("LeftControl,A", "LeftControl", true, "A + LeftControl")]
    [InlineData("A", "LeftShift", false, "A")]
    [InlineData("LeftShift", "LeftShift", false, "LeftShift")]
    [InlineData("LeftShift", "LeftShift", true, "Waiting")]
    [InlineData("Mouse0", "", true, "Waiting")]
    [InlineData("A,Escape", "", true, "Cancelled")]
    public void StepsAKeyCapture(string pressed, string held, bool allowsModifiers, string step)
    {
        // Empty entries are removed from the held list, so a blank held list becomes an empty
        // array rather than one empty key.
        var result = KeyChords.Step(pressed.Split(','), held.Split(',', StringSplitOptions.RemoveEmptyEntries), allowsModifiers);
        Assert.Equal(step, result is CaptureStep.Captured captured ? captured.Value : result.GetType().Name);
    }
}
