/*
 * Tests the health checks and log reading. HealthCheck turns an InstallScan and the mod list into
 * findings, and LogFile cuts a log into events up to a marker line. ProblemBook groups the events
 * and caps their number, and ProblemOwners assigns each problem to the mod it points at, or to
 * none. SessionMark.ErrorModsOf then lists the mods behind the errors.
 */
namespace Core.Tests;

public class LogHealthTests
{
    [Fact]
    public void FindsInstallHealthProblems()
    {
        var toolkit = Make.Mod("com.kit", version: "1.0");
        var user = Make.Mod("com.user") with { Relations = [new Relation(RelationKind.Needs, "com.kit", "Kit", RelationStatus.WrongVersion, false, ">=2.0")] };
        var offUser = Make.Mod("com.off", new ModState.Off()) with { Relations = user.Relations };
        // The scan has a loader build other than be.788, two DLL names that differ only in case,
        // two files with the hash h3, a GUID in two files, a nested loader folder, and settings
        // files with varied owners.
        var scan = new InstallScan("6.0.0-be.700+abc",
            [new("plugins/A.dll", "h1", ["com.a"]), new("plugins/sub/a.dll", "h2", ["com.a"]), new("plugins/B.dll", "h3", ["com.b"]),
             new("plugins/C.dll", "h3", ["com.c"]), new("plugins/D.dll", null!, ["com.b"])],
            ["plugins/x/BepInEx", "plugins/x/BepInEx/plugins", "plugins/y"],
            ["BepInEx.cfg", "com.a.extra.cfg", "com.gone.cfg", "open.cfg", "com.other.cfg"], ["open.cfg"], ["com.other"]);

        static string Show(HealthFinding finding) => finding switch
        {
            HealthFinding.SameGuid g => "SameGuid " + g.Guid + ": " + string.Join(", ", g.Files),
            HealthFinding.SameDll d => "SameDll " + string.Join(", ", d.Files),
            HealthFinding.UnusedSettings u => "Unused " + string.Join(", ", u.Files),
            _ => finding.ToString(),
        };
        // OldToolkit is reported only for the switched-on user. The build suffix after + is
        // dropped. com.a.extra.cfg belongs to com.a, and open.cfg and com.other.cfg are covered by
        // the scan's last two lists, so only com.gone.cfg is unused.
        Assert.Equal([
            "OtherBepInEx { Found = 6.0.0-be.700 }",
            "OldToolkit { Mod = com.user, Range = >=2.0, Installed = 1.0 }",
            "SameGuid com.b: plugins/B.dll, plugins/D.dll",
            "SameDll plugins/A.dll, plugins/sub/a.dll",
            "SameDll plugins/B.dll, plugins/C.dll",
            "NestedFolder { Folder = plugins/x/BepInEx }",
            "Unused com.gone.cfg",
        ], HealthCheck.Find(scan, [toolkit, user, offUser], "com.kit").Select(Show));
        // The be.788 build with nothing else gives no findings.
        Assert.Empty(HealthCheck.Find(new InstallScan("6.0.0-be.788+x", [], [], [], [], []), [], "com.kit"));
    }

    [Fact]
    public void ReadsLogLinesIntoProblemsAndTheirOwners()
    {
        var log = "[Info   :BepInEx] Loading\nnot joined\n[Error  :More FPS] Boom\r\nat MoreFps.Patches.Draw.Run ()\n  at Game.Map.Update (System.Single dt)\n" +
                  "[Message:X] hi\nlost line\n[Warning:Unity] Careful\n[Error  :Game] Failed\nat Il2CppInterop.Runtime.Il2CppException.RaiseExceptionIfNecessary ()\nat Game.Map.Draw ()\n" +
                  "[Error  :Game] Oops in Lib.Tools.Helper\n[Error  :More FPS] Boom\nat MoreFps.Patches.Draw.Run ()\n[Fatal  :Game] Bad\nat Lib.Tools.X.Y ()\nat BigMap.Core.Z ()\n" +
                  "[Warning:Il2CppInterop] Method X has unsupported parameter y\nChainloader startup complete\n[Error:Late] never";
        // Info and Message lines are not kept, and at-lines join the event above them. A carriage
        // return is dropped, and nothing after the marker line is read, so 7 events come out of 9
        // headed lines.
        var events = LogFile.Before(log, "Chainloader startup complete");
        Assert.Equal(7, events.Count);
        Assert.Equal(new LoggedEvent(ProblemLevel.Error, "More FPS", "Boom\nat MoreFps.Patches.Draw.Run ()\n  at Game.Map.Update (System.Single dt)"), events[0]);
        // A missing marker gives null.
        Assert.Null(LogFile.Before(log, "never written"));

        var book = new ProblemBook();
        foreach (var logged in events) book.Add(logged);
        var all = book.All();
        // The unsupported-parameter warning is not booked, the two Boom errors merge into one
        // entry, and the Fatal comes first.
        Assert.Equal(["Bad", "Boom", "Oops in Lib.Tools.Helper", "Failed", "Careful"], all.Select(p => p.Message));
        // Methods keep the last two parts of each stack frame, without arguments.
        Assert.Equal(["Draw.Run", "Map.Update"], all[1].Methods);
        Assert.Equal(2, all[1].Count);

        // Lib is the only owner with the last flag set, and its prefixes include System.
        ProblemOwner[] owners = [new("com.more", "More FPS", ["MoreFps"], false), new("com.lib", "Lib", ["Lib", "System"], true), new("com.map", "Big Map", ["BigMap"], false)];
        var overlaps = new Dictionary<string, IReadOnlyList<PatchOverlap>>
        {
            ["com.map"] = [new PatchOverlap("com.more", PatchRisk.MayClash, [new SharedMethod("Map.Draw(int)", PatchRisk.MayClash, [], [])])],
            ["com.more"] = [new PatchOverlap("com.map", PatchRisk.MayClash, [new SharedMethod("Map.Draw", PatchRisk.MayClash, [], [])])],
        };
        // Boom goes to More FPS by its source, Bad goes to Big Map even though its first frame is
        // in Lib, and the message naming Lib.Tools goes to Lib.
        var (byGuid, unowned) = ProblemOwners.Assign(all, owners, overlaps);
        Assert.Equal(["Boom"], byGuid["com.more"].Select(p => p.Problem.Message));
        Assert.Equal(["Bad"], byGuid["com.map"].Select(p => p.Problem.Message));
        Assert.Equal(["Oops in Lib.Tools.Helper"], byGuid["com.lib"].Select(p => p.Problem.Message));
        Assert.Equal(["Failed", "Careful"], unowned.Select(p => p.Problem.Message));
        // Failed has no owner, but its frame Game.Map.Draw matches the shared method Map.Draw with
        // its parameter list ignored, so both patching mods are named as a possible clash.
        Assert.Equal(("Map.Draw", "com.map,com.more"), (unowned[0].Clashes[0].Method, string.Join(",", unowned[0].Clashes[0].Guids)));
        Assert.Equal(["com.map", "com.more", "com.lib"], SessionMark.ErrorModsOf(all, owners));
    }

    [Fact]
    public void CapsTheProblemBook()
    {
        var book = new ProblemBook();
        // 201 different errors, each with a message longer than the cap.
        for (var i = 0; i < 201; i++) book.Add(new LoggedEvent(ProblemLevel.Error, "s", "e" + i + "\n---\n" + new string('x', 1600)));
        // Repeating e0 raises its count instead of adding a new entry.
        book.Add(new LoggedEvent(ProblemLevel.Error, "s", "e0\n---\n" + new string('x', 1600)));
        book.AddLost(3);
        // The book keeps 200 entries; Dropped counts the one over the cap plus the 3 lost lines.
        Assert.Equal((200, 4, 2), (book.All().Count, book.Dropped, book.All()[0].Count));
        // Each 1607-character message is cut to 1503 characters.
        Assert.Equal(1503, book.All()[0].Message.Length);
    }
}
