/*
 * Builds the fixed data the page test feeds to PageScript: settings, mods, three ModsView states,
 * item, category and pet catalogs, and the ordered script calls. Settings sits inside Alpha's
 * Loaded state, and Mods goes into First, Second and Third. Each view is turned into script calls
 * by Phases. Phases returns one string array per phase. PageRun wraps each array in a function,
 * and the harness runs them in order, so the second phase's Refresh and the third's Open act on
 * whatever page state the earlier phases left. Each call to Settings, Mods, First or Second builds
 * new objects.
 */
namespace Page.Tests;

/// <summary>
/// Hand-made views for the page: the first holds every kind of mod, setting, update, plan and
/// check the page has controls for; the second and third hold the other states.
/// </summary>
internal static class PageViews
{
    /// <summary>
    /// Alpha and Beta are the guids reused across mods, relations, profiles and picture maps;
    /// PageRoundTripTests asserts on them, so both sides must change together.
    /// </summary>
    public const string Alpha = "com.test.alpha";
    public const string Beta = "com.test.beta";
    /// <summary>
    /// Greeting and MaxCount are shared so the tests can build the exact SettingId they expect the
    /// page to send back.
    /// </summary>
    public static readonly SettingId Greeting = new(Alpha, "General", "Greeting");
    public static readonly SettingId MaxCount = new(Alpha, "General", "Max Count");

    /// <summary>
    /// D and B both take the English text first and the Chinese text second; D builds a
    /// Description, B a BilingualText.
    /// </summary>
    private static Description D(string en, string zh) => new(en, zh);
    private static BilingualText B(string en, string zh) => new(en, zh);

    /// <summary>
    /// All the settings belong to Alpha and cover Toggle, Number, Choice, Hotkey, Text, Item,
    /// ItemList, ItemCounts, Category and EntryList kinds. Some values carry characters the page
    /// must pass through unchanged: a bar in the "Fancy|Gold" choice and an ampersand in "Hello
    /// &amp; welcome".
    /// </summary>
    public static IReadOnlyList<Setting> Settings() =>
    [
        new(new(Alpha, "General", "Enabled"), "Enabled", D("Turns the tools on.", "开启工具。"), new SettingKind.Toggle(), "true", "true", "true", false)
            { Apply = ApplyMode.Live, World = new WorldState(false, "true") },
        new(MaxCount, "Max count", D("How many at most.", "最多几个。"), new SettingKind.Number(true, 0, 100), "10", "12", "10", false)
            { Apply = ApplyMode.Restart, World = new WorldState(true, "10") },
        new(new(Alpha, "Look", "Style"), "Style", D("How it looks.", "外观。"), new SettingKind.Choice(["Plain", "Fancy|Gold"]), "Plain", "Plain", "Plain", false)
            { ChoiceZh = new Dictionary<string, string> { ["Plain"] = "朴素" }, ChoicePreview = new Dictionary<string, string> { ["Plain"] = "Plain grey frames" } },
        new(new(Alpha, "Keys", "Open Menu"), "Open menu", D("Opens the menu.", "打开菜单。"), new SettingKind.Hotkey(["F5", "F6"], true), "F6", "F5", "F5", false),
        new(Greeting, "Greeting", D("Said at start.", "开始时说。"), new SettingKind.Text(), "Hello", "Hello & welcome", "Hello", false),
        new(new(Alpha, "Loot", "Start Item"), "Start item", D("Given at start.", "开始时给。"), new SettingKind.Item(), "5", "5", "5", false),
        new(new(Alpha, "Loot", "Extra"), "Extra loot", D("Extra items.", "额外物品。"), new SettingKind.ItemList(3, true), "none", "5,7", "none", false)
            { Makes = 7, Answer = new ModAnswer(true, D("Stone is rare.", "石头稀有。"), "none", D("The mod picks.", "由模组选择。")) },
        new(new(Alpha, "Loot", "Kit"), "Kit", D("Start kit.", "初始套装。"), new SettingKind.ItemCounts(4, 99, false), "", "5:2,7:1", "", false),
        new(new(Alpha, "Loot", "Category"), "Shop category", D("Sold in the shop.", "商店出售。"), new SettingKind.Category(), "1", "2", "2", false),
        new(new(Alpha, "Pets", "Allowed"), "Allowed pets", D("Pets and their size.", "宠物和大小。"), new SettingKind.EntryList(null, false, null, 0, 5), "", "cage:1.5", "", false),
        new(new(Alpha, "Debug", "Trace"), "Trace calls", D("For bug reports.", "用于报告问题。"), new SettingKind.Text(), "", "", "", true) { IsAdvanced = true },
    ];

    /// <summary>
    /// Builds a ModEntry with version "1.2.0" and a file name made from the display name plus
    /// ".dll"; a null info becomes ModInfo.None.
    /// </summary>
    private static ModEntry Mod(string guid, string name, ModState state, ModSwitch turn, UpdateState update, ModInfo info = null) =>
        new(guid, name, "1.2.0", name + ".dll", state, info ?? ModInfo.None, turn, update);

    /// <summary>
    /// Six mods. Between them they hold Allowed, Locked, Uninstalled and Held switches and
    /// Available, Failed, UpToDate, Checking and NoReleases update states.
    /// </summary>
    public static IReadOnlyList<ModEntry> Mods() =>
    [
        Mod(Alpha, "AlphaTools", new ModState.Loaded(Settings()), new ModSwitch.Allowed(true, [Beta]),
            new UpdateState.Available("v1.3.0", new NotesState.Ready([new ReleaseNote("v1.3.0", "Faster crafting.")])),
            new ModInfo
            {
                Name = D("Alpha Tools", "阿尔法工具"), Author = "Ann", Description = D("Tools for the camp.", "营地工具。"),
                Category = ModCategory.Tools, GameVersions = ["0.9"],
                Links = [.. Enum.GetValues<LinkKind>().Select(kind => new ModLink(kind, "https://example.invalid/" + kind))],
                Hotkeys = [new FixedHotkey("Tab", D("Tool wheel", "工具轮"))],
            })
        with
        {
            // The with expression layers relations, overlaps, errors, install, rollback and known
            // facts on top of what Mod sets for Alpha. Its Needs relation to Beta is Off with
            // ">=1.0", and the mods row expects that as "needs Beta Pack (>=1.0): off".
            Relations = [new Relation(RelationKind.Needs, Beta, "Beta Pack", RelationStatus.Off, true, ">=1.0")],
            Dependents = [new Relation(RelationKind.WorksWith, "com.test.gamma", "Gamma", RelationStatus.On, false)],
            PatchOverlaps = [new PatchOverlap(Beta, PatchRisk.LikelyClash, [new SharedMethod("Player.Eat(int)", PatchRisk.LikelyClash, [PatchEffect.SetsResult], [PatchEffect.SetsResult], ClashReason.BothSetResult)])],
            ClaimClashes = [new ClaimOverlap(Beta, PatchRisk.MayClash, [new ClaimClash(ClaimKind.SameValue, PatchRisk.MayClash, "Config_Item.Price", "12", "15")])],
            Errors = [new ModProblem(new Problem(ProblemLevel.Error, "AlphaTools", "Bad wheel index", ["at Wheel.Spin()"], [], 2, 0), [new ClashHint("Wheel.Spin", [Beta])])],
            ListedGameVersions = ["0.8"], IsUntestedOnGame = true,
            Install = new InstallState.NeedsApproval("v1.3.0", [Power.Network]),
            Rollback = new RollbackState.Available("1.1.0"), Changelog = new ChangelogState.NotAsked(),
            Known = new KnownFacts { Conflicts = [new KnownConflict("com.test.gamma", B("Both change the map.", "都改地图。"))], Nexus = new NexusNewest(31, "Alpha Tools", "1.3.0", true) },
            Fit = new GameFit(40, 1, ["Player.OldMethod"]), OffersUninstallPrep = true,
        },
        Mod(Beta, "Beta Pack", new ModState.Off(), new ModSwitch.Allowed(false, []), new UpdateState.Available("v2.0.0", new NotesState.NotAsked()))
            with
            {
                // Beta carries finished states (Rollback Done, Changelog Ready, Install Installed)
                // against Alpha's Available, NotAsked and NeedsApproval, plus a Broken fact
                // expected as "Known broken: Crashes on load.".
                Rollback = new RollbackState.Done("1.1.0"), Changelog = new ChangelogState.Ready("2.0: new pack"),
                Install = new InstallState.Installed("v2.0.0"), Known = new KnownFacts { Broken = B("Crashes on load.", "加载时崩溃。") },
            },
        Mod("com.test.gamma", "Gamma", new ModState.NotLoaded(), new ModSwitch.Locked(false, [Alpha]), new UpdateState.Failed("the server answered 500"))
            with { Install = new InstallState.Failed("no zip in the release") },
        Mod("com.test.delta", "Delta", new ModState.Loaded([]), new ModSwitch.Uninstalled("trash-1"), new UpdateState.UpToDate("v1.2.0")),
        Mod("com.test.epsilon", "Epsilon", new ModState.Loaded([]), new ModSwitch.Held(true), new UpdateState.Checking()),
        Mod("com.dev.survivallog.modmanager", "Mod Manager", new ModState.Loaded([]), new ModSwitch.Locked(true, []), new UpdateState.NoReleases()),
    ];

    /// <summary>
    /// Evening saves Alpha on and Beta off with one setting, Max Count at 12, which the profiles
    /// row expects as "1 of 2 mods on, 1 settings".
    /// </summary>
    private static Profile Evening => new("Evening", [new ProfileMod(Alpha, "Alpha Tools", "1.2.0", true), new ProfileMod(Beta, "Beta Pack", "1.2.0", false)],
        [new ProfileSetting(Alpha, "General", "Max Count", "12")], true);

    /// <summary>
    /// The first view sets the optional parts one Open needs to show most texts of EveryViewShows.
    /// Worked examples: the code reading of 50L * 1024 * 1024 bytes is expected as "50 MB
    /// compared". The unreported code with Method Player.Update and 16 gives "Player.Update +16".
    /// The profile Set step from 12 to 20 gives "Alpha Tools: Max count 12 → 20". The table change
    /// on row 1203 gives "row 1203, Price: 12 → 15". The trash entry id matches Delta's Uninstalled
    /// switch.
    /// </summary>
    public static ModsView First() => new(Mods(), ["Two copies of BepInEx were found."], false, "F8")
    {
        GameVersion = "0.9.1",
        OtherErrors = [new ModProblem(new Problem(ProblemLevel.Warning, "Unity", "Missing texture", [], [], 1, 0), [])],
        Trash = [new TrashEntry("trash-1", "Delta", "1.2.0", "2024-05-01 10:00", true, true)],
        Health = [new HealthFinding.OtherBepInEx("6.0.0-be.700"), new HealthFinding.NestedFolder("plugins/Alpha/Alpha")],
        BrowseFeed = BrowseFeed.Ready,
        Browse =
        [
            new BrowseMod("n1", "Fresh Fish", "More fish in rivers.", "Finn", "1.0", "2024-04-02", 12, 340, null, 11, "com.test.fish", BrowseSupport.Installable),
            new BrowseMod("n2", "Big Bags", "Bigger bags.", "Bo", "2.1", "2024-03-01", 5, 99, null, 12, "com.test.bags", BrowseSupport.Installable)
                { Install = new InstallState.NeedsApproval("v2.1", [Power.StartsPrograms]) },
            new BrowseMod("n3", "Night Sky", "Stars.", "Nia", "0.3", "2024-02-01", 1, 7, null, null, "com.test.sky", BrowseSupport.Installed)
                { Install = new InstallState.Installed("v0.3"), IsFresh = true },
            new BrowseMod("n4", "Old Maps", "Hand-drawn maps.", "Oli", "1.1", "2023-12-24", 30, 1200, null, 4242, null, BrowseSupport.Manual)
                { Needs = [new BrowseNeed("Map Lib", 77)] },
        ],
        Profiles = new ProfilesView([Evening],
            new ProfileCheck(new Profile("Shared|One", [new ProfileMod(Alpha, "Alpha Tools", "1.2.0", true)], [], true), true,
            [
                new ProfileStep.TurnOn(Beta, "Beta Pack"), new ProfileStep.TurnOff("com.test.gamma", "Gamma"),
                new ProfileStep.Install("com.test.fish", "Fresh Fish"), new ProfileStep.Missing("com.test.maps", "Old Maps", 4242),
                new ProfileStep.Set(MaxCount, "Alpha Tools", "Max count", "12", "20"), new ProfileStep.SettingsWait(Beta, "Beta Pack", 3),
                new ProfileStep.OtherVersion(Alpha, "Alpha Tools", "1.2.0", "1.0.0"), new ProfileStep.StaysOn("com.test.epsilon", "Epsilon"),
            ]), null, B("Saved Evening.", "已保存 Evening。")),
        GameKeys = [new GameKeyBinding("Inventory", "Tab", "Inventory")],
        DataCheck = new DataCheck.Done(12, 3400, 5,
            [new TableChanges("Config_Item", 1, 0, 1, [new TableChange.ValueChanged("Config_Item", "1203", "Price", "12", "15"), new TableChange.RowAdded("Config_Item", "9001")], [Beta])]),
        CodeCheck = new CodeCheck.Done(new CodeReading(50L * 1024 * 1024, 4, 2, 1, [new UnreportedCode(0x1000, 16, 4, 1) { Method = "Player.Update" }]), [Alpha]),
        StartPlan = new PlanView.Round(2, [Beta], 3, false, true, true),
        PlanHolds = ["com.test.gamma"], PlanFailed = ["com.test.epsilon"], LastCrash = [Alpha],
    };

    /// <summary>
    /// The second view has no load problems, a browse feed still asking, a failed profile paste,
    /// and data and code checks that could not run, plus the NothingToTurnOff refusal.
    /// </summary>
    public static ModsView Second() => new(Mods(), [], true, "F8")
    {
        BrowseFeed = BrowseFeed.Asking,
        Profiles = ProfilesView.Empty with { Problem = B("That is no share code.", "这不是分享码。") },
        DataCheck = new DataCheck.NoCopy(NoCopyReason.LoadedFirst),
        CodeCheck = new CodeCheck.NoScan(NoScanReason.FileChanged),
        PlanRefusal = StartRefusal.NothingToTurnOff,
    };

    /// <summary>Safe start running with files waiting; Alpha has one warning and what it needs is on.</summary>
    public static ModsView Third() => new([Mods()[0] with
    {
        Relations = [new Relation(RelationKind.Needs, Beta, "Beta Pack", RelationStatus.On, true)],
        Errors = [new ModProblem(new Problem(ProblemLevel.Warning, "AlphaTools", "Slow wheel", [], [], 1, 0), [])],
    }], [], false, "F8") { StartPlan = new PlanView.SafeNow([Beta]), PlanRefusal = StartRefusal.FilesWaiting };

    /// <summary>
    /// Item 5 is Wood and item 7 is Stone. So the Extra loot value "5,7" reads as "Wood, Stone",
    /// the Kit value "5:2,7:1" as "Wood ×2, Stone ×1", and Makes = 7 as "Makes: Stone".
    /// </summary>
    public static IReadOnlyList<CatalogItem> Items => [new(5, D("Wood", "木头"), null, 1), new(7, D("Stone", "石头"), null, 1)];
    /// <summary>
    /// Categories 1 and 2 cover every value the Shop category setting holds.
    /// </summary>
    public static IReadOnlyList<CategoryName> Categories => [new(1, D("Materials", "材料")), new(2, D("Tools", "工具"))];
    /// <summary>
    /// The cage entry turns the Allowed pets value "cage:1.5" into "Bird cage: 1.5"; the dog entry
    /// leaves its last three parts null.
    /// </summary>
    public static IReadOnlyList<ListEntry> Pets => [new("cage", D("Bird cage", "鸟笼"), null, D("Birds", "鸟"), null), new("dog", D("Dog", "狗"), null, null, null)];

    /// <summary>The calls a session makes: first open with every part, then a refresh to the second view.</summary>
    public static IReadOnlyList<string[]> Phases()
    {
        // First is built once, so the alpha passed to Update is the entry of the same view that
        // Open shows.
        var first = First();
        // Mods[0] is Alpha; the Update call below pairs it with a note marking Max Count's value
        // as not a whole number.
        var alpha = first.Mods[0];
        // The id that PageScript gives the Allowed pets list; the Entries call registering Pets
        // under it comes before Open in the array.
        var pets = PageScript.EntriesId(new SettingId(Alpha, "Pets", "Allowed"));
        // Phase one sends pictures and catalogs before Open, then Update, Replace and the Copied,
        // Asked and ProfileCopied calls. Phase two refreshes to Second, ends a key bind and opens
        // Second again with "updates". Phase three opens Third, whose text becomes Shots[2].
        return
        [
            [
                PageScript.Icons(new Dictionary<string, string> { [Alpha] = "data:image/gif;base64,R0lGODlhAQABAAAAACw=" }),
                PageScript.Banners(new Dictionary<string, string> { [Alpha] = "data:image/gif;base64,R0lGODlhAQABAAAAACwB" }),
                PageScript.Items(Items, Categories), PageScript.Entries(pets, Pets), PageScript.Open(first),
                PageScript.Update(alpha, new SettingNote(MaxCount, true, B("Must be a whole number.", "必须是整数。"))),
                PageScript.Replace(first, new ModNote(Beta, false, B("Turned on Beta Pack.", "已开启 Beta Pack。"))),
                PageScript.Copied(true), PageScript.Asked(false), PageScript.ProfileCopied("Evening", true),
            ],
            [PageScript.Refresh(Second()), PageScript.BindEnded(), PageScript.Open(Second(), "updates")],
            [PageScript.Open(Third())],
        ];
    }
}
