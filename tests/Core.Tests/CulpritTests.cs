/*
 * Exercises the search that finds which mod causes a crash by turning off half of the suspects at
 * each start. CulpritSearch starts and advances rounds, and PlanText writes and reads a plan as
 * line-based text. SessionMark records whether the last start ended. The tests check how each
 * round is laid out, that a plan survives a trip through text, what the first frame does given the
 * session mark, and when a search is refused.
 */
namespace Core.Tests;

public class CulpritTests
{
    /// <summary>
    /// x is not loaded and y is switched off, so only a, b, c and d can be suspects; c needs d.
    /// </summary>
    static readonly ModEntry[] Mods =
    [
        Make.Mod("a", name: "Alpha"), Make.Mod("b", name: "Beta"), Make.Mod("c", name: "Gamma") with { Relations = [new Relation(RelationKind.Needs, "d", "Delta", RelationStatus.On, false)] },
        Make.Mod("d", name: "Delta"), Make.Mod("x", new ModState.NotLoaded()), Make.Mod("y", on: new ModSwitch.Allowed(false, [])),
    ];

    [Fact]
    public void SearchRoundsNarrowToTheCulpritAndReadBack()
    {
        // Round 1 suspects the four loaded, switched-on mods and turns off the first half, a and
        // b.
        var round = CulpritSearch.Begin("s1", Mods);
        Assert.Equal(["a", "b", "c", "d"], round.Suspects);
        Assert.Equal(["a", "b"], round.Off);
        Assert.Equal(1, round.Round);

        // Writing the armed round and reading it back must give the same text again, including
        // each node's name, file and hard dependencies.
        var again = Assert.IsType<StartPlan.Search>(PlanText.Read(PlanText.Write(round with { IsArmed = true })));
        Assert.Equal(PlanText.Write(round with { IsArmed = true }), PlanText.Write(again));
        Assert.True(again.IsArmed);
        Assert.Equal(("c", "Gamma", "c.dll"), (again.Nodes[2].Guid, again.Nodes[2].Name, again.Nodes[2].File));
        Assert.Equal(["d"], again.Nodes[2].HardDependencies);

        // Still crashing with a and b off: the culprit is among c and d; a and b stay off.
        var second = Assert.IsType<StartPlan.Search>(CulpritSearch.After(again, hasCrashed: true));
        Assert.Equal(2, second.Round);
        Assert.Equal(["c", "d"], second.Suspects);
        Assert.Equal(["c"], second.Off);
        // Layout combines both rounds into a full switch map: a and b stay off from round one, c
        // is the new half off, and d stays on.
        Assert.Equal(new Dictionary<string, bool> { ["a"] = false, ["b"] = false, ["c"] = false, ["d"] = true }, CulpritSearch.Layout(again, second));

        // A clean start with c off means c was the cause; the text form lists the culprit and an
        // empty alsoOff line.
        var found = Assert.IsType<StartPlan.Found>(CulpritSearch.After(second, hasCrashed: false));
        Assert.Equal(["c"], found.Culprit);
        Assert.Empty(found.AlsoOff);
        Assert.Equal("found\nculprit c\nalsoOff\n", PlanText.Write(found));
        Assert.Equal(["c"], Assert.IsType<StartPlan.Found>(PlanText.Read(PlanText.Write(found))).Culprit);
    }

    [Fact]
    public void ATestRoundEndsTheSearch()
    {
        // A round whose single suspect is already off decides the search: a crash clears that
        // suspect, so nothing is found, while a clean start names it.
        var test = new StartPlan.Search("s", 3, ["a"], [], ["a"], ["a"], true, []);
        Assert.IsType<StartPlan.NotFound>(CulpritSearch.After(test, hasCrashed: true));
        Assert.Equal(["a"], Assert.IsType<StartPlan.Found>(CulpritSearch.After(test, hasCrashed: false)).Culprit);
    }

    /// <summary>
    /// Each text lacks a field its kind needs, has an unreadable number or node line, starts with
    /// an unknown word or is empty, so nothing is read.
    /// </summary>
    [Theory]
    [InlineData("search\nround 1\n")]
    [InlineData("search\nid s\nround one\n")]
    [InlineData("search\nid s\nround 1\nnode g only\n")]
    [InlineData("safe\n")]
    [InlineData("found\nalsoOff a\n")]
    [InlineData("other\n")]
    [InlineData("")]
    public void ReadsNoPlanFromBrokenText(string text) => Assert.Null(PlanText.Read(text));

    [Fact]
    public void ReadsEscapedValuesBack()
    {
        // A space and a percent sign in a value are escaped on write and restored on read.
        var safe = Assert.IsType<StartPlan.Safe>(PlanText.Read(PlanText.Write(new StartPlan.Safe(["a b", "c%d"]))));
        Assert.Equal(["a b", "c%d"], safe.Off);
        Assert.IsType<StartPlan.NotFound>(PlanText.Read("notfound"));
    }

    /// <summary>
    /// Rows give the running round in the session mark, whether the plan was armed, and the
    /// expected loaded round, answered round, crash flag, plan change and first-frame action. For
    /// example, a running mark s/1 with an armed round 1 counts as a crash, moves the plan on to
    /// s/2 and arms it again.
    /// </summary>
    [Theory]
    [InlineData(null, false, "s/1", "s/1", false, false, AtFirstFrame.Arm)]
    [InlineData("s/1", false, "s/1", null, true, false, AtFirstFrame.GoOnAfterCrash)]
    [InlineData("s/1", true, "s/2", "s/2", true, true, AtFirstFrame.Arm)]
    [InlineData(null, true, null, null, false, false, AtFirstFrame.SetRoundAgain)]
    [InlineData("s/9", true, null, null, false, false, AtFirstFrame.SetRoundAgain)]
    public void ChoosesTheFirstFrameFromTheSessionMark(string? running, bool armed, string? loaded, string? answers, bool crashed, bool changed, AtFirstFrame then)
    {
        var round = new StartPlan.Search("s", 1, ["a", "b"], [], ["a", "b"], ["a"], false, []) { IsArmed = armed };
        // The mark is written and parsed again, so the test also covers its text form.
        var read = CulpritSearch.AtLoad(running is null ? null : SessionMark.Parse(SessionMark.Running(running).ToText()), round);
        Assert.Equal((loaded, answers, crashed, changed, then), (read.Loaded, read.Answers, read.HasRoundCrashed, read.IsPlanChanged, read.Then));
    }

    [Fact]
    public void PassesOnTheErrorModsOfAnOpenSession()
    {
        // The error lines of a mark that is still running are passed on as the mods of the last
        // crash; a closed mark has none.
        var mark = SessionMark.Parse("running\nround s/1\nerror com.a\nerror com.b\n")!;
        Assert.Equal(["com.a", "com.b"], CulpritSearch.AtLoad(mark, new StartPlan.NotFound()).LastCrash);
        Assert.Null(CulpritSearch.AtLoad(SessionMark.Parse("closed"), new StartPlan.NotFound()).LastCrash);
        Assert.Equal(AtFirstFrame.EndSafeStart, CulpritSearch.AtLoad(null, new StartPlan.Safe(["a"])).Then);
        // Extra text after closed makes the mark unreadable.
        Assert.Null(SessionMark.Parse("closed x\n"));
        var test = new StartPlan.Search("s", 1, ["a"], [], ["a"], ["a"], false, []) { IsArmed = true };
        // An armed single-suspect round whose mark is still running needs no action at the first
        // frame.
        Assert.Equal(AtFirstFrame.Nothing, CulpritSearch.AtLoad(SessionMark.Running("s/1"), test).Then);
    }

    [Fact]
    public void ViewsTheRoundAndRefusesAnEmptySearch()
    {
        var round = new StartPlan.Search("s", 2, ["a", "b", "c"], ["c"], ["a", "b"], ["a"], false, []);
        // The round shows as running because the mark s/2 matches its id and number; Suspects is a
        // count.
        var view = Assert.IsType<PlanView.Round>(CulpritSearch.ViewOf(round, "s/2", hasRoundCrashed: true));
        Assert.Equal((2, 2, true, true), (view.Number, view.Suspects, view.IsRunning, view.HasCrashed));
        Assert.Equal(["a"], view.Off);
        // A search is refused when no mod can be turned off, or when any mod is held while its
        // files wait to change.
        Assert.Equal(StartRefusal.NothingToTurnOff, CulpritSearch.WhyNot([Make.Mod("x", new ModState.NotLoaded())]));
        Assert.Equal(StartRefusal.FilesWaiting, CulpritSearch.WhyNot([.. Mods, Make.Mod("h", on: new ModSwitch.Held(true))]));
        // A safe start turns off every loaded, switched-on mod.
        Assert.Equal(["a", "b", "c", "d"], CulpritSearch.SafeStart(Mods).Off);
    }
}
