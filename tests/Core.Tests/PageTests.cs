/*
 * Tests what goes to and comes from the in-game page. ModReport.Text writes a plain-text report of
 * a ModsView, PageScript turns the view into a script call that opens the page with the view as
 * JSON, and PageCommand.Parse reads the pipe-separated messages the page sends back. View builds
 * one mod with every setting kind and one of each conflict, error and state, so a single report
 * and a single script cover them all.
 */
using System.Text.Json;

namespace Core.Tests;

public class PageTests
{
    static readonly string[] Keys = ["A", "LeftControl"];

    static ModsView View()
    {
        // The name holds a quote, "</script>" and a newline: the script must escape them, and the
        // report must turn the newline into a space.
        var a = Make.Mod("com.a", Make.Loaded(
                Make.Setting("com.a", "On", "true", "false", new SettingKind.Toggle()),
                Make.Setting("com.a", "Speed", "1", "2.5", new SettingKind.Number(false, 0, 5)),
                Make.Setting("com.a", "Mode", "Easy", "Hard", new SettingKind.Choice(["Easy", "Hard"])),
                Make.Setting("com.a", "Key", "A", "A + LeftControl", new SettingKind.Hotkey(Keys, true)),
                Make.Setting("com.a", "Items", "", "5,3", new SettingKind.ItemList(2)),
                Make.Setting("com.a", "Weights", "", "x:1", new SettingKind.EntryList(Min: 0, Max: 2))),
            name: "More \"FPS\"</script>\nfast") with
        {
            Relations = [new Relation(RelationKind.Needs, "com.b", "Big Map", RelationStatus.Off, true, ">=1.0")],
            PatchOverlaps = [new PatchOverlap("com.b", PatchRisk.LikelyClash,
                [new SharedMethod("Game.Update(int)", PatchRisk.LikelyClash, [PatchEffect.SetsResult], [PatchEffect.SetsResult], ClashReason.BothSetResult, "com.b"),
                 new SharedMethod("Game.Draw", PatchRisk.Harmless, [PatchEffect.RunsAfter], [PatchEffect.RunsAfter])])],
            ClaimClashes = [new ClaimOverlap("com.b", PatchRisk.LikelyClash, [new ClaimClash(ClaimKind.SameValue, PatchRisk.LikelyClash, "Items 5 Price", "10", "20", "com.b")])],
            Errors = [new ModProblem(new Problem(ProblemLevel.Error, "com.a", "Boom\nagain", ["at A.B()", "at C.D()"], ["A.B"], 2, 1), [new ClashHint("A.B", ["com.b"])])],
            Install = new InstallState.NeedsApproval("v2", [Power.Network]),
            Update = new UpdateState.Available("v2", new NotesState.NotAsked()),
        };
        // com.b failed to load and is allowed but set off; com.c is uninstalled into trash entry
        // t1.
        var b = Make.Mod("com.b", new ModState.NotLoaded(), new ModSwitch.Allowed(false, []), "1.2", "Big Map");
        var c = Make.Mod("com.c", new ModState.Off(), new ModSwitch.Uninstalled("t1"));
        // ErrorsNotKept counts further errors that are not listed; the report shows it as "and 4
        // more".
        return new ModsView([a, b, c], ["bad\nline"], false, "F1")
        {
            GameVersion = "1.1.18902",
            LastCrash = ["com.a"],
            StartPlan = new PlanView.Round(2, ["com.b"], 2, false, true, false),
            DataCheck = new DataCheck.Done(3, 100, 1, [new TableChanges("Items", 1, 0, 2, [new TableChange.ValueChanged("Items", "5", "Price", "10", "30")], ["com.a"])]),
            Trash = [new TrashEntry("t1", "C", "1.0", "2025-01-01 10:00", true, true)],
            Health = [new HealthFinding.SameGuid("com.a", ["a/A.dll", "A.dll"])],
            Browse = [new BrowseMod("nexus:9", "Nine", "sum", "me", "1", "2025", 3, 4, null, 9, null, BrowseSupport.Manual)],
            OtherErrors = [new ModProblem(new Problem(ProblemLevel.Warning, "Unity", "Careful", [], [], 1, 1), [])],
            ErrorsNotKept = 4,
        };
    }

    [Fact]
    public void WritesTheReportText() => Assert.Equal("""
        Survival Log 1.1.18902
        Mods (3):
        - More "FPS"</script> fast 1.0 (com.a, com.a.dll): running
        - Big Map 1.2 (com.b, com.b.dll): failed to load, off from the next start
        - com.c 1.0 (com.c, com.c.dll): off, uninstalled from the next start
        Load problems:
        - bad line
        The last session did not close normally. The newest errors before it came from More "FPS"</script> fast.
        FIND THE PROBLEM MOD is running round 2. These mods are off for it: Big Map.
        Conflicts:
        - More "FPS"</script> fast and Big Map patch the same methods and are likely to clash: Game.Update (both set the result, and Big Map runs last)
        - More "FPS"</script> fast and Big Map are likely to clash: both set Items 5 Price (More "FPS"</script> fast to 10, Big Map to 20, and Big Map wrote last)
        Game data changes no mod reported:
        - Items: 2 values changed, 1 row added; mods whose code writes this table: More "FPS"</script> fast
        Errors this session:
        - More "FPS"</script> fast: error x2: Boom again
            at A.B()
            at C.D()
            went through A.B, which Big Map also patches
        - BepInEx or the game: warning: Careful
        - and 4 more

        """.Replace("\r", ""), ModReport.Text(View()));

    [Fact]
    public void ReportsAQuietSessionBriefly() => Assert.Equal("Survival Log (version unknown)\nMods (0):\n", ModReport.Text(new ModsView([], [], false, "F1") { LastCrash = null }));

    [Fact]
    public void OpensThePageWithTheWholeViewAsJson()
    {
        // The script is the open call with two arguments, the view and the page name; cutting off
        // the call prefix and the closing ')' and wrapping the rest in brackets lets both be
        // parsed as one JSON array.
        var script = PageScript.Open(View(), "fps");
        const string call = "window.__modmanager&&window.__modmanager.open(";
        Assert.StartsWith(call, script);
        Assert.DoesNotContain("</script>", script);
        using var json = JsonDocument.Parse("[" + script[call.Length..^1] + "]");
        var view = json.RootElement[0];
        Assert.Equal("fps", json.RootElement[1].GetString());
        var mod = view.GetProperty("mods")[0];
        // The name comes back unchanged once the JSON is parsed, so the escaping only hides
        // "</script>" in the script text.
        Assert.Equal("More \"FPS\"</script>\nfast", mod.GetProperty("name").GetString());
        Assert.Equal(6, mod.GetProperty("settings").GetArrayLength());
        Assert.Equal("manual", view.GetProperty("browse")[0].GetProperty("support").GetString());
        // The last crash shows up inside startPlan in the JSON, not as a field of its own.
        Assert.Equal("com.a", view.GetProperty("startPlan").GetProperty("lastCrash")[0].GetString());
        Assert.Equal(JsonValueKind.Object, view.GetProperty("dataCheck").ValueKind);
        // A NoCopy check is written as a state with a reason, each in camel case.
        Assert.Equal("{\"state\":\"noCopy\",\"reason\":\"loadedFirst\"}", PageScript.DataCheckJson(new DataCheck.NoCopy(NoCopyReason.LoadedFirst)));
    }

    [Theory]
    [InlineData("a\u2028<b\t\u0001", "\"a\\u2028\\u003cb\\t\\u0001\"")]
    [InlineData("q\"\\", "\"q\\\"\\\\\"")]
    public void QuotesTextForTheScript(string text, string quoted) => Assert.Equal(quoted, PageScript.Str(text));

    /// <summary>
    /// Fields after "slmod|modmanager|" are split on '|' and then percent-decoded, so %7C and %2C
    /// give back '|' and ','. A wrong field count, a switch value other than 0 or 1, an askAuthor
    /// id of 0, or another prefix gives Unknown, which carries the raw text.
    /// </summary>
    [Theory]
    [InlineData("slmod|modmanager|set|com.a|Gen%7Ceral|Speed|2%2C5", "Set { Id = com.a/Gen|eral/Speed, Value = 2,5 }")]
    [InlineData("slmod|modmanager|switch|com.a|0", "Switch { Guid = com.a, IsOn = False }")]
    [InlineData("slmod|modmanager|world|com.a|s|k|keep", "WorldScope { Id = com.a/s/k, KeepForWorld = True }")]
    [InlineData("slmod|modmanager|link|com.a|github", "OpenLink { Guid = com.a, Kind = GitHub }")]
    [InlineData("slmod|modmanager|askAuthor|42", "AskAuthor { NexusId = 42 }")]
    [InlineData("slmod|modmanager|profilePaste|SLMM1-x%7Cy", "ProfilePaste { Text = SLMM1-x|y }")]
    [InlineData("slmod|modmanager|ready", "Ready { }")]
    [InlineData("slmod|modmanager|askAuthor|0", "Unknown { Text = slmod|modmanager|askAuthor|0 }")]
    [InlineData("slmod|modmanager|switch|com.a|yes", "Unknown { Text = slmod|modmanager|switch|com.a|yes }")]
    [InlineData("slmod|modmanager|ready|x", "Unknown { Text = slmod|modmanager|ready|x }")]
    [InlineData("other|ready", "Unknown { Text = other|ready }")]
    public void ParsesPageCommands(string message, string command) => Assert.Equal(command, PageCommand.Parse(message).ToString());
}
