/*
 * Covers facts gathered about mods: the per-build cache of how each DLL fits the game, and reading
 * dependency declarations from raw bytes. Also covers resolving relations and what else stops when
 * a mod is switched off, recycle bin notes, and finding an uninstall step in a config file.
 */
namespace Core.Tests;

public class ModFactsTests
{
    /// <summary>
    /// A 64-character lowercase key, the form the fit cache accepts for a DLL hash.
    /// </summary>
    static readonly string Dll = new('a', 64);

    [Fact]
    public void KeepsGameFitsPerAssemblySet()
    {
        // The stamp ignores the order of the files and the case of their paths.
        var stamp = GameFitCache.StampOf([("Game/B.dll", 2, 20), ("Game/a.DLL", 1, 10)]);
        Assert.Equal(stamp, GameFitCache.StampOf([("game/A.dll", 1, 10), ("Game/B.dll", 2, 20)]));
        // 61 type names with T1 twice give 60 distinct missing names, of which only 50 are kept;
        // the writes are deduplicated and sorted.
        var fit = GameFit.Of(12, Enumerable.Range(0, 60).Select(i => "T" + i).Append("T1"), ["W2", "W1", "W2"], changesCode: true);
        Assert.Equal((60, 50), (fit.MissingCount, fit.Missing.Count));
        Assert.Equal(["W1", "W2"], fit.Writes);

        var other = new string('b', 64);
        // With keeps fits only for the DLLs in its last list.
        var cache = GameFitCache.Empty.With(stamp, new Dictionary<string, GameFit> { [Dll] = fit, [other] = GameFit.Of(1, []) }, [Dll, other]);
        var read = GameFitCache.FromJson(cache.ToJson())!;
        Assert.Equal(stamp, read.Stamp);
        Assert.Equal((12, 60, true), (read.ByDll[Dll].Checked, read.ByDll[Dll].MissingCount, read.ByDll[Dll].ChangesCode));
        Assert.Equal(fit.Missing, read.ByDll[Dll].Missing);
        // ToCheck returns each DLL with no fit under the same stamp, once; a new stamp makes every
        // DLL due again.
        Assert.Equal(["c"], read.ToCheck(stamp, [Dll, "c", "c"]));
        Assert.Equal([Dll], read.ToCheck("new", [Dll]));
        // A new With keeps the cached fit of other and drops Dll, which is not in its list.
        Assert.Equal([other], read.With(stamp, new Dictionary<string, GameFit>(), [other]).ByDll.Keys);
    }

    /// <summary>
    /// Schema 2, cut-off JSON and an array all read as no cache.
    /// </summary>
    [Theory]
    [InlineData("{\"schema\":2,\"dlls\":{}}")]
    [InlineData("{\"schema\":")]
    [InlineData("[]")]
    public void ReadsNoFitCacheFromOtherText(string text) => Assert.Null(GameFitCache.FromJson(text));

    [Fact]
    public void SkipsFitEntriesItCannotTrust()
    {
        // An uppercase key and an entry with no missingCount are skipped. A missingCount below the
        // number of names listed is raised to that number.
        var read = GameFitCache.FromJson("{\"schema\":3,\"interop\":\"s\",\"dlls\":{\"" + Dll.ToUpperInvariant() + "\":{\"checked\":1,\"missingCount\":0}," +
            "\"" + Dll + "\":{\"checked\":1,\"missingCount\":2,\"missing\":[\"x\",\"y\",\"z\"]},\"" + new string('c', 64) + "\":{\"checked\":1}}}")!;
        Assert.Equal([Dll], read.ByDll.Keys);
        Assert.Equal(3, read.ByDll[Dll].MissingCount);
    }

    /// <summary>
    /// Each array is a raw declaration, and the second value is passed as isVersionRange. The
    /// expected text is kind, GUID and range, or null when the bytes are refused.
    /// </summary>
    [Theory]
    [InlineData(new byte[] { 1, 0, 3, (byte)'a', (byte)'.', (byte)'b', 1, 0, 0, 0 }, false, "Needs a.b ")]
    [InlineData(new byte[] { 1, 0, 3, (byte)'a', (byte)'.', (byte)'b', 3, 0, 0, 0 }, false, "WorksWith a.b ")]
    [InlineData(new byte[] { 1, 0, 1, (byte)'a', 4, (byte)'1', (byte)'.', (byte)'2', (byte)'+' }, true, "Needs a 1.2+")]
    [InlineData(new byte[] { 1, 0, 1, (byte)'a', 0xFF }, true, "Needs a ")]
    [InlineData(new byte[] { 1, 0, 0x80, 1, (byte)'a', 0, 0, 0, 0 }, false, "Needs a ")]
    [InlineData(new byte[] { 1, 0, 1, (byte)'a', 0, 0 }, false, null)]
    [InlineData(new byte[] { 1, 0, 0xFF, 0, 0, 0, 0 }, false, null)]
    [InlineData(new byte[] { 1, 0, 9, (byte)'a' }, false, null)]
    [InlineData(new byte[] { 0, 1, 1, (byte)'a', 0, 0, 0, 0 }, false, null)]
    public void ReadsDependencyDeclarations(byte[] blob, bool isVersionRange, string? relation)
    {
        var read = DependencyBlob.Parse(blob, isVersionRange);
        Assert.Equal(relation, read is null ? null : $"{read.Kind} {read.Guid} {read.Range}");
    }

    [Fact]
    public void ResolvesRelationsAndSwitches()
    {
        var mods = new[]
        {
            Make.Mod("com.lib", version: "1.0", name: "Lib"), Make.Mod("com.off", new ModState.Off(), new ModSwitch.Allowed(false, []), name: "Off"),
            Make.Mod("com.held", on: new ModSwitch.Held(false), name: "Held"), Make.Mod("com.user", name: "User"),
        };
        // The version check accepts only the range >=1, so both com.lib needs fail and give one
        // WrongVersion. com.off can be turned on but the held com.held cannot, com.gone is
        // missing, and the works-with relation on com.user is On.
        var relations = RelationResolver.Resolve([new(RelationKind.Needs, "com.lib", ">=2"), new(RelationKind.Needs, "com.lib", "x"), new(RelationKind.Needs, "com.off"),
            new(RelationKind.Needs, "com.held"), new(RelationKind.Needs, "com.gone"), new(RelationKind.WorksWith, "com.user")], mods, (version, range) => range == ">=1");
        Assert.Equal(["WrongVersion", "Off True", "Off False", "Missing", "On"], relations.Select(r => r.Status + (r.Status == RelationStatus.Off ? " " + r.CanTurnOn : "")));
        var needed = RelationResolver.Needed(relations);
        // TurnOn, Missing and WrongVersion are joined in that order; a wrong version shows the
        // mod's name and the first range.
        Assert.Equal(["com.off", "com.gone", "Lib >=2"], needed.TurnOn.Concat(needed.Missing).Concat(needed.WrongVersion));

        // com.user's two needs count once, while the works-with relation and the mod's own need
        // are left out; each dependent carries its switch state.
        var dependents = RelationResolver.Dependents("com.lib", new Dictionary<string, IReadOnlyList<DeclaredRelation>>
        {
            ["com.user"] = [new(RelationKind.Needs, "com.lib"), new(RelationKind.Needs, "com.lib", "1")], ["com.off"] = [new(RelationKind.Needs, "com.lib")],
            ["com.held"] = [new(RelationKind.WorksWith, "com.lib")], ["com.lib"] = [new(RelationKind.Needs, "com.lib")],
        }, mods);
        Assert.Equal(["Off Off", "User On"], dependents.Select(r => r.Name + " " + r.Status));

        PluginNode[] plugins = [new("com.mm", "Manager", "MM.dll", ["com.kit"]), new("com.kit", "Kit", "Kit.dll", []), new("com.x", "x", "Kit.dll", []),
            new("com.y", "Y", "Y.dll", ["com.x"]), new("com.z", "Z", "Z.dll", [])];
        // Stopping Kit also stops the Manager that needs it, x which shares Kit.dll, and Y which
        // needs x; Z is untouched.
        Assert.Equal(["Manager", "x", "Y"], SwitchPlanner.StopsWith(plugins[1], plugins).Select(p => p.Name));
        // The loaded Kit is locked and names the same mods.
        Assert.Equal(["Manager", "x", "Y"], Assert.IsType<ModSwitch.Locked>(SwitchPlanner.ForLoaded(plugins[1], plugins, "com.mm", true)).NeededBy);
        // The Mod Manager, found by its own GUID, is locked as such.
        Assert.True(SwitchPlanner.ForLoaded(plugins[0], plugins, "com.mm", true) is ModSwitch.Locked { IsModManager: true });
        // Y stops nothing else, so it is allowed, and the last argument becomes IsOnNextStart.
        Assert.True(SwitchPlanner.ForLoaded(plugins[3], plugins, "com.mm", false) is ModSwitch.Allowed { IsOnNextStart: false, AlsoStops.Count: 0 });
        // A finished rollback turns an allowed switch into a hold that keeps its on state; a
        // locked switch is returned as the same object, even during an install.
        Assert.Equal(new ModSwitch.Held(true), SwitchPlanner.HoldWhileFilesChange(new ModSwitch.Allowed(true, []), new InstallState.None(), new RollbackState.Done("1")));
        var locked = new ModSwitch.Locked(true, []);
        Assert.Same(locked, SwitchPlanner.HoldWhileFilesChange(locked, new InstallState.Installing(), new RollbackState.None()));
    }

    [Fact]
    public void KeepsARecycleBinItem()
    {
        var when = new DateTime(2025, 1, 1, 10, 0, 0, DateTimeKind.Utc);
        // The id joins the UTC time, to the second, with the GUID, whose slash becomes an
        // underscore.
        var item = new TrashItem(TrashItem.IdFor("com/a", when), "com/a", "A", "1.0", when, [new("/game/plugins/A.dll", "A.dll", false), new("/game/config/com.a.cfg", "com.a.cfg", true)]);
        Assert.Equal("20250101-100000-com_a", item.Id);
        // Reading the note back keeps every field. HasSettings is true because one file is marked
        // as settings, and Dll is the file that is not.
        var read = TrashItem.FromJson(item.Id, item.ToJson())!;
        Assert.Equal((item.Guid, item.Name, item.Version, item.TrashedUtc, true), (read.Guid, read.Name, read.Version, read.TrashedUtc, read.HasSettings));
        Assert.Equal(item.Files, read.Files);
        Assert.Equal(new TrashFile("/game/plugins/A.dll", "A.dll", false), read.Dll);
        // A note without a time shows an empty When.
        Assert.Equal("", TrashEntry.Of(TrashItem.FromJson("x", "{\"schema\":1,\"guid\":\"g\",\"files\":[{\"from\":\"/a\",\"stored\":\"a\"}]}")!, false).When);
    }

    /// <summary>
    /// Refused notes: another schema, no GUID, a stored name that leaves the folder or is
    /// item.json, a relative source path, only a settings file, and two stored names that differ
    /// only in case.
    /// </summary>
    [Theory]
    [InlineData("{\"schema\":2,\"guid\":\"g\",\"files\":[{\"from\":\"/a\",\"stored\":\"a\"}]}")]
    [InlineData("{\"schema\":1,\"files\":[{\"from\":\"/a\",\"stored\":\"a\"}]}")]
    [InlineData("{\"schema\":1,\"guid\":\"g\",\"files\":[{\"from\":\"/a\",\"stored\":\"../a\"}]}")]
    [InlineData("{\"schema\":1,\"guid\":\"g\",\"files\":[{\"from\":\"/a\",\"stored\":\"item.json\"}]}")]
    [InlineData("{\"schema\":1,\"guid\":\"g\",\"files\":[{\"from\":\"a\",\"stored\":\"a\"}]}")]
    [InlineData("{\"schema\":1,\"guid\":\"g\",\"files\":[{\"from\":\"/a\",\"stored\":\"a\",\"settings\":true}]}")]
    [InlineData("{\"schema\":1,\"guid\":\"g\",\"files\":[{\"from\":\"/a\",\"stored\":\"a\"},{\"from\":\"/b\",\"stored\":\"A\",\"settings\":true}]}")]
    [InlineData("{\"schema\":1,")]
    public void RefusesABrokenRecycleBinNote(string text) => Assert.Null(TrashItem.FromJson("x", text));

    /// <summary>
    /// The key counts only inside the Uninstall section, whose brackets may hold spaces, whatever
    /// its value; a commented-out key, or one in another section, does not.
    /// </summary>
    [Theory]
    [InlineData("[ Uninstall ]\r\nUninstallPrep = false\n", true)]
    [InlineData("UninstallPrep = true\n[Other]\nUninstallPrep = true", false)]
    [InlineData("[Uninstall]\n# UninstallPrep = true", false)]
    public void FindsTheUninstallPreparation(string cfg, bool found) => Assert.Equal(found, UninstallPrep.IsInConfig(cfg));
}
