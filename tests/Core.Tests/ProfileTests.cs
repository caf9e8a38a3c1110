/*
 * Tests profiles. ShareCode packs a profile into "SLMM1-" text and reads it back; it also reads
 * the list from COPY MOD LIST. ProfileShelf keeps several codes in one text and leaves the other
 * lines alone. Profile.Of captures the current mods and changed settings, and ProfilePlan.For
 * compares a wanted profile with the current mods to list the steps needed.
 */
namespace Core.Tests;

public class ProfileTests
{
    /// <summary>
    /// Tabs, a newline, a backslash and an empty setting value test that the packed body survives
    /// characters it may use as separators.
    /// </summary>
    static readonly Profile Sample = new("Evening\trun", [new("com.a", "A", "1.0", true), new("com.b", "B\tline\nx\\", "", false, SettingsKnown: false)],
        [new("com.a", "General", "Speed", "2.5"), new("com.a", "Keys", "Open", "")], CarriesSettings: true);

    [Fact]
    public void ProfileSurvivesAShareCodeAndTheShelf()
    {
        var code = ShareCode.Write(Sample);
        Assert.StartsWith("SLMM1-", code);
        Assert.DoesNotContain(code, char.IsWhiteSpace);

        // Surrounding spaces and a newline inserted into the code are tolerated; the tab in the
        // profile name comes back as a space.
        var (profile, problem) = ShareCode.Read("  " + code.Insert(20, "\n") + " ");
        Assert.Null(problem);
        Assert.Equal(Sample.Mods, profile!.Mods);
        Assert.Equal(Sample.Settings, profile.Settings);
        Assert.Equal("Evening run", profile.Name);

        // Read skips the broken code, while Unread returns the comment line and the broken code in
        // their order, so writing the shelf again can keep them.
        var text = ProfileShelf.Write([profile], ["# my notes"]);
        Assert.Equal("Evening run", Assert.Single(ProfileShelf.Read(text + "SLMM1-broken\r\n")).Name);
        Assert.Equal(["# my notes", "SLMM1-broken"], ProfileShelf.Unread(text + "SLMM1-broken\r\n"));
        Assert.True(ProfileShelf.FitsACode(Sample));
    }

    /// <summary>
    /// A blank paste, plain text, a code too short to hold a body, and characters outside the code
    /// alphabet each get their own message.
    /// </summary>
    [Theory]
    [InlineData("   ", "Paste a profile code or a mod list first.")]
    [InlineData("hello", "This is not a profile code or a list from COPY MOD LIST.")]
    [InlineData("SLMM1-AAAAAAAA", "The code is cut off or changed. Copy it again from where it was shared.")]
    [InlineData("SLMM1-!!", "The code is cut off or changed. Copy it again from where it was shared.")]
    public void RefusesTextThatIsNoProfile(string pasted, string problem) =>
        Assert.Equal(problem, ShareCode.Read(pasted).Problem!.English);

    [Fact]
    public void RefusesACodeChangedAfterPacking()
    {
        var code = ShareCode.Write(Sample);
        // Changing one character near the end must be caught as Broken; 200,001 characters is
        // refused as TooBig before any decoding.
        var changed = code[..^3] + (code[^3] == 'A' ? 'B' : 'A') + code[^2..];
        Assert.Equal(ShareCode.Problems.Broken, ShareCode.Read(changed).Problem);
        Assert.Equal(ShareCode.Problems.TooBig, ShareCode.Read(new string('x', 200_001)).Problem);
    }

    [Theory]
    [InlineData("m\tcom.a\tA\t1.0\t1\t1\ne\t2\n")]
    [InlineData("n\tx\nm\tcom.a\tA\t1.0\t2\t1\ne\t1\n")]
    [InlineData("n\tx\nm\t\tA\t1.0\t1\t1\ne\t1\n")]
    [InlineData("n\tx\ne\tmany\n")]
    public void RefusesABodyWhoseRecordsDoNotAddUp(string body) =>
        Assert.Equal(ShareCode.Problems.Broken, ShareCode.Read(ExiledToolkit.Kit.ShareCodec.Pack("SLMM1-", body)).Problem);

    [Fact]
    public void ReadsTheCopiedModListAsAProfileWithoutSettings()
    {
        // After the heading, mod lines are read up to the first line that is not a mod line, so
        // com.d after "more text" is left out; the uninstalled mod is dropped, and "off from the
        // next start" makes a mod off.
        var list = "Survival Log 1.1.18902\nMods (3):\n- More FPS 0.8.0 (com.a.more, MoreFPS.dll): running, off from the next start\n" +
                   "- Big Map 1.2 (com.b.map, Map.dll): failed to load\n- Gone 1.0 (com.c, C.dll): off, uninstalled from the next start\nmore text\n- Later 1.0 (com.d, D.dll): running\n";
        var (profile, problem) = ShareCode.Read(list);
        Assert.Null(problem);
        Assert.Equal("Mod list (Survival Log 1.1.18902)", profile!.Name);
        Assert.Equal([new ProfileMod("com.a.more", "More FPS", "0.8.0", false), new ProfileMod("com.b.map", "Big Map", "1.2", true)], profile.Mods);
        Assert.False(profile.CarriesSettings);
    }

    [Fact]
    public void ShelfKeepsOneProfilePerName()
    {
        // Names match without regard to case: "B" replaces "b", the shelf is kept sorted by name,
        // and Remove("a") removes "A".
        var shelf = ProfileShelf.Put([Sample with { Name = "b" }, Sample with { Name = "A" }], Sample with { Name = "B", Settings = [] });
        Assert.Equal(["A", "B"], shelf.Select(p => p.Name));
        Assert.Empty(shelf[1].Settings);
        Assert.Equal(["B"], ProfileShelf.Remove(shelf, "a").Select(p => p.Name));
    }

    [Fact]
    public void MakesAProfileOfTheLibraryAndPlansItsUse()
    {
        var speed = Make.Setting("com.a", "Speed", "1", "1");
        var size = Make.Setting("com.a", "Size", "3", "4");
        var mods = new[]
        {
            Make.Mod("com.a", Make.Loaded(speed, size, Make.Setting("com.a", "Fixed", "0", "9", readOnly: true))),
            Make.Mod("com.b", on: new ModSwitch.Allowed(true, [])),
            Make.Mod("com.lock", on: new ModSwitch.Locked(false, ["com.x"])),
            Make.Mod("com.c", new ModState.Off(), new ModSwitch.Allowed(false, []), "2.0"),
            Make.Mod("com.gone", on: new ModSwitch.Uninstalled("t1")),
        };
        // The uninstalled mod is left out. Only changed, writable settings are kept: Speed equals
        // its default, Fixed is read-only, and Size, changed from 3 to 4, stays.
        var mine = Profile.Of("Mine", mods);
        Assert.Equal(["com.a", "com.b", "com.lock", "com.c"], mine.Mods.Select(m => m.Guid));
        Assert.Equal([new ProfileSetting("com.a", "General", "Size", "4")], mine.Settings);

        var wanted = new Profile("P", [new("com.a", "A", "1.0", true), new("com.b", "B", "", false), new("com.lock", "L", "", false),
            new("com.c", "C", "2.1", true), new("com.gone", "G", "", true), new("com.new", "N", "", true), new("com.off", "O", "", false),
            new("com.wait", "W", "", true)], [new("com.a", "General", "Speed", "5"), new("com.wait", "General", "X", "1")], true);
        // The first function tells whether a GUID can be restored from trash, and the second gives
        // its Nexus id. com.a is already on and com.off is absent and wanted off, so neither gets
        // a step. Size is not in the profile, so it goes back to its default of 3. com.wait is
        // missing, so its one setting waits. The switch steps come first, then the installs and
        // missing mods, then the setting writes and the waits.
        var steps = ProfilePlan.For(wanted, mods, guid => guid == "com.gone", guid => guid == "com.new" ? 7 : null);
        Assert.Equal(new ProfileStep[]
        {
            new ProfileStep.TurnOff("com.b", "com.b"), new ProfileStep.StaysOn("com.lock", "com.lock"),
            new ProfileStep.TurnOn("com.c", "com.c"), new ProfileStep.OtherVersion("com.c", "com.c", "2.0", "2.1"),
            new ProfileStep.Install("com.gone", "G"), new ProfileStep.Missing("com.new", "N", 7), new ProfileStep.Missing("com.wait", "W", null),
            new ProfileStep.Set(speed.Id, "com.a", "Speed", "1", "5"), new ProfileStep.Set(size.Id, "com.a", "Size", "4", "3"),
            new ProfileStep.SettingsWait("com.wait", "W", 1),
        }, steps);
    }
}
