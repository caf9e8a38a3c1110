/*
 * Builds the session's account of installed plugins from the BepInEx IL2CPP chainloader and the
 * off folders, and carries out file moves on them. Listing is the hub. It turns loaded plugins
 * (Entry) and off-folder dlls (OffEntry) into rows, then adds relations, patch overlaps, claim
 * clashes, owned problems, known facts and fit to each one. Switch, Uninstall and Restore move dll
 * files and record, in _moves and _trashed keyed by each dll's start path, where it sits now.
 * Every later read goes through CurrentPath, so a rebuilt row reflects a move without a restart.
 * File reads, hashes, pictures and the off-folder scan are cached for the session, and recurring
 * failures are logged once per key through ReportOnce.
 */
using BepInEx;
using BepInEx.Configuration;
using BepInEx.Unity.IL2CPP;
using ModManager.Core;
using System.Reflection;

namespace ModManager.Adapters;

// Who is loaded this session, and the folders the catalogue is read from.
//
// Both belong to BepInEx, so they stay here behind a seam (ADR 0116) and
// the rules about them live in Core (ADR 0015). Listing turns those plugins
// into ready ModEntry rows for the Mods screen (ADR 0083). Switch moves a dll
// between the plugins folder and an off folder (ADR 0114). The owner names
// for an error (ADR 0035) come from the same plugin info.
internal sealed partial class PluginCatalog(
    PluginFolders folders, UpdateBook updates, Func<string, IReadOnlyList<string>> backupVersions,
    ProblemBook errors, string selfGuid, string gameVersion, GameItemTable items, Func<string, GameFit> fitOf,
    TrashCan trash, string configFolder, InstallScanner scanner, Action<string> log)
{
    /// <summary>
    /// One instance for the whole catalog, handed to ModList.Arrange for every loaded mod on every
    /// Listing, so whatever it holds carries over from one rebuild to the next.
    /// </summary>
    private readonly StartValues _startValues = new();
    /// <summary>
    /// Shared by every call to Found; its For is asked once per list-kind setting each time a
    /// loaded mod's row is built.
    /// </summary>
    private readonly ModAnswers _answers = new(log);
    /// <summary>
    /// Keys already logged by ReportOnce. Nothing is ever removed, so a key logs at most once for
    /// the life of this catalog.
    /// </summary>
    private readonly HashSet<string> _reportedFailures = [];
    // What each mod dll was read as, keyed by the path it started at, read once per session.
    private readonly Dictionary<string, IReadOnlyList<PluginFile>> _files =
        new(StringComparer.OrdinalIgnoreCase);
    // The hash of each mod dll, keyed by the path it started at, read once per session;
    // null where the file could not be read.
    private readonly Dictionary<string, string?> _hashes = new(StringComparer.OrdinalIgnoreCase);
    // Cached: built once per session. Null means not built yet.
    private IReadOnlyList<(string Path, PluginFile Plugin)>? _offAtStart;
    /// <summary>
    /// Filled only by ErrorOwners. Listing builds its owners fresh from its own rows and never
    /// reads this cache.
    /// </summary>
    private IReadOnlyList<ProblemOwner>? _owners;
    /// <summary>
    /// Built on the first call to Icons. A mod that only has a readable icon after that point is
    /// not picked up while this catalog lives.
    /// </summary>
    private IReadOnlyDictionary<string, string>? _icons;
    /// <summary>
    /// Built on the first call to Banners, under the same once-only rule as _icons.
    /// </summary>
    private IReadOnlyDictionary<string, string>? _banners;
    // Whether a mod's config file asks for the uninstall prep, read once per mod per session.
    private readonly Dictionary<string, bool> _prepInConfig =
        new(StringComparer.OrdinalIgnoreCase);
    // The trash item each dll uninstalled this session became, keyed by the path it
    // started at.
    private readonly Dictionary<string, string> _trashed =
        new(StringComparer.OrdinalIgnoreCase);
    // Where the dll that is running is now, for each one a move made away from where it
    // started: what a later move is measured against (ADR 0121).
    private readonly Dictionary<string, string> _moves =
        new(StringComparer.OrdinalIgnoreCase);
    // The config saving that the uninstall put a stop on, to put back if the uninstall
    // is undone. Keyed by the plugin's Guid.
    private readonly Dictionary<string, bool> _savingStopped = new(StringComparer.Ordinal);

    // Clashes over shared places reported from elsewhere, merged into the ones Listing finds.
    public IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> WrittenOver { get; set; } =
        new Dictionary<string, IReadOnlyList<ClaimOverlap>>();

    // The game version this session was loaded from; half of what a known result has to match.
    public string GameVersion { get; } = gameVersion;

    // What the Mods screen shows: one row per mod, loaded or waiting for a restart.
    public IReadOnlyList<ModEntry> Mods() => Listing().Mods;

    // The one account of the installed mods this session, taken in a single pass over
    // the loaded plugins and the off folders (ADR 0133): the rows sorted by name, the
    // problems no mod owns, and how many problems were dropped.
    public (IReadOnlyList<ModEntry> Mods, IReadOnlyList<ModProblem> Unowned, int Dropped) Listing()
    {
        // Built once and passed to every Entry, so each loaded row's switch plan is made against
        // the same dependency graph.
        IReadOnlyList<PluginNode> nodes = Nodes();
        // Loaded rows come first, then off rows. OffAtStart already drops guids that are loaded
        // and keeps one row per guid, so a guid normally appears only once here.
        List<ModEntry> mods = [.. Plugins().Select(plugin => Entry(plugin, nodes)),
            .. OffAtStart().Select(OffEntry)];
        // A single walk feeds both PatchOverlaps.Find and ClaimClashes.Find, so patch overlaps and
        // claim clashes are judged from the same set of patched methods.
        IReadOnlyList<PatchedMethod> patched = PatchedMethods();
        IReadOnlyDictionary<string, IReadOnlyList<PatchOverlap>> overlaps = PatchOverlaps.Find(patched);
        // Who reads a shared place is only known now the game is up (ADR 0135).
        IReadOnlyDictionary<string, IReadOnlyList<ClaimOverlap>> claimClashes =
            ClaimClashes.Merge(ClaimClashes.Find(ExiledToolkit.Claims.All(), patched), WrittenOver);
        // Distinct comes before ToDictionary, because ToDictionary throws on a repeated key.
        // DeclaredOf reads each guid's dll through the FilesOf cache.
        Dictionary<string, IReadOnlyList<DeclaredRelation>> declaredBy =
            mods.Select(mod => mod.Guid).Distinct()
                .ToDictionary(guid => guid, DeclaredOf);
        (IReadOnlyDictionary<string, IReadOnlyList<ModProblem>> assigned, IReadOnlyList<ModProblem> notAssigned) =
            ProblemOwners.Assign(errors.All(), Owners(mods), overlaps);
        // The guids of every row, loaded or off, so that KnownFactsOf can tell which other mods
        // are present.
        HashSet<string> installed = mods.Select(mod => mod.Guid).ToHashSet(StringComparer.Ordinal);
        // A declared version range is checked by the injected IsInRange (ADR 0096).
        return (ModList.SortByName(mods.Select(mod => mod with
            {
                Relations = RelationResolver.Resolve(declaredBy[mod.Guid], mods, IsInRange),
                Dependents = RelationResolver.Dependents(mod.Guid, declaredBy, mods),
                PatchOverlaps = overlaps.TryGetValue(mod.Guid, out IReadOnlyList<PatchOverlap>? harmony)
                    ? harmony : [],
                ClaimClashes = claimClashes.TryGetValue(mod.Guid,
                    out IReadOnlyList<ClaimOverlap>? refereed) ? refereed : [],
                Errors = assigned.TryGetValue(mod.Guid, out IReadOnlyList<ModProblem>? carried) ? carried : [],
                Known = KnownFactsOf.For(mod, updates.Index, updates.Nexus, installed,
                    HashOf(mod.Guid)),
                Fit = fitOf(HashOf(mod.Guid))
            })),
            notAssigned, errors.Dropped);
    }

    // Which problem belongs to which mod row (ADR 0035), built at most once per session.
    public IReadOnlyList<ProblemOwner> ErrorOwners() => _owners ??= Owners(Mods());

    /// <summary>
    /// Gives one owner per plugin the chainloader knows, named by up to two roots: the root
    /// namespace of its plugin type and its dll's file name without extension. For example,
    /// TypeName "Foo.Bar.Plugin" at ".../Foo.dll" gives the roots ["Foo"] after Distinct. Off rows
    /// never become owners.
    /// </summary>
    private static IReadOnlyList<ProblemOwner> Owners(IReadOnlyList<ModEntry> mods)
    {
        // GroupBy keeps a repeated guid from throwing; the first row's IsLibrary wins.
        Dictionary<string, bool> isLibrary = mods.GroupBy(mod => mod.Guid)
            .ToDictionary(group => group.Key, group => group.First().Info.IsLibrary);
        // A plugin with no matching row, or one whose IsLibrary is false, is not a library. Empty
        // roots are removed, so a plugin with neither root has an empty list.
        return [.. Plugins().Select(plugin => new ProblemOwner(plugin.Metadata.GUID, plugin.Metadata.Name,
            new[] { RootOf(plugin.TypeName), Path.GetFileNameWithoutExtension(plugin.Location ?? "") }
                .Where(root => root.Length > 0).Distinct().ToList(),
            isLibrary.TryGetValue(plugin.Metadata.GUID, out bool announced) && announced))];
    }

    // The part of a type name before its first dot, its root namespace: where BepInEx has
    // announced nothing about a mod, its root namespace is how a problem gets named anyway.
    private static string RootOf(string typeName)
    {
        // A null type name becomes empty instead of throwing.
        string name = typeName ?? "";
        int dot = name.IndexOf('.');
        // Gives "Foo" for "Foo.Bar", and "" for a name with no dot, which Owners then drops.
        return dot < 0 ? "" : name[..dot];
    }

    // One walk over every mod that is loaded, shared with the game check (ADR 0129):
    // a second walk over the same Harmony instances could disagree with the first.
    private IReadOnlyList<PatchedMethod> PatchedMethods()
    {
        // Only plugins that have an instance can give an assembly to attribute patches to.
        List<PluginInfo> loaded = [.. Plugins().Where(plugin => plugin.Instance is not null)];
        Dictionary<Assembly, string> owners = [];
        foreach (PluginInfo plugin in loaded)
        {
            // TryAdd means that when one assembly holds several plugins, the first one listed owns
            // its patches.
            owners.TryAdd(plugin.Instance!.GetType().Assembly, plugin.Metadata.GUID);
        }
        // Every message from reading patches shares the key "patches", so only the first of them
        // is logged in a session.
        return HarmonyPatches.Patched(owners, loaded.Select(plugin => plugin.Metadata.GUID).ToHashSet(),
            message => ReportOnce("patches", message));
    }

    // The images a mod's info names, read out of its own file once per mod this
    // session (ADR 0105). A mod with no such image shows its fallback instead.
    public IReadOnlyDictionary<string, string> Icons() => _icons ??=
        Pictures("icon", info => info.Icon, IconImage.MaxBytes);

    // The wide top picture (ADR 0106): the same reading as the icon, under its own
    // cap, so a picture too big to show is not shown at all (ADR 0105).
    public IReadOnlyDictionary<string, string> Banners() => _banners ??=
        Pictures("banner", info => info.Banner, IconImage.MaxBannerBytes);

    /// <summary>
    /// For each row that names a picture and has a start path, reads that embedded resource from
    /// the dll where it is now and turns it into a data URI no larger than maxBytes. Only successes
    /// go into the result, keyed by guid.
    /// </summary>
    private Dictionary<string, string> Pictures(
        string what, Func<ModInfo, string?> nameOf, int maxBytes)
    {
        Dictionary<string, string> pictures = new(StringComparer.Ordinal);
        // Runs the full Listing. Because of the caches in Icons and Banners, this happens once per
        // kind of picture.
        foreach (ModEntry mod in Mods())
        {
            string? name = nameOf(mod.Info);
            // Rows with no picture named, or with no start path, are skipped without a log.
            if (name is null || StartPathOf(mod.Guid) is not { } path)
            {
                continue;
            }
            try
            {
                // CurrentPath, so that a dll moved this session is read at its new place.
                byte[]? bytes = PluginFileReader.Resource(CurrentPath(path), name, maxBytes);
                (string? uri, string why) = bytes is null
                    ? (null, "is not embedded in " + Path.GetFileName(path))
                    : IconImage.DataUri(bytes, maxBytes);
                // The key combines guid and kind, so an icon failure and a banner failure for the
                // same mod are each logged once.
                if (uri is not null) { pictures[mod.Guid] = uri; }
                else { ReportOnce(mod.Guid + "/" + what, "the " + what + " " + name + " of " + mod.Guid + " is not shown: it " + why); }
            }
            catch (Exception ex)
            {
                // A picture is decoration: a file that cannot be read only costs the mod
                // its picture (ADR 0103); it shows its fallback.
                ReportOnce(mod.Guid + "/" + what,
                    "could not read the " + what + " of " + mod.Guid + ": " + ex.Message);
            }
        }
        return pictures;
    }

    // The path the installer writes a mod's new release to. Null, with the reason, if its
    // plugin is not running from the plugins folder, where an update cannot be put in place.
    public (string? Path, string? Reason) InstallPathOf(string guid)
    {
        // Only a plugin the chainloader knows has a location. An off row finds nothing here and is
        // refused.
        string? path = Find(guid)?.Location;
        if (path is null || !folders.IsOn(path))
        {
            return (null, "only a mod that is running from the plugins folder can be updated here");
        }
        // This test comes before the _moves test because Uninstall writes both maps. A trashed mod
        // therefore gets the uninstall reason, not the turned-off one.
        if (_trashed.ContainsKey(path))
        {
            return (null, "it was uninstalled this session; restore it and restart the game first");
        }
        if (_moves.ContainsKey(path))
        {
            return (null, "it was turned off this session; turn it on and restart the game first");
        }
        // With no move recorded, the start location is also where the dll is now.
        return (path, null);
    }

    // Where BepInEx scanned a running dll from (ADR 0101). Case-blind, trailing separator ignored.
    public bool IsStraightInPlugins(string dllPath)
        => string.Equals(
            Path.GetFullPath(Path.GetDirectoryName(dllPath) ?? ""),
            Path.GetFullPath(folders.Plugins).TrimEnd(Path.DirectorySeparatorChar),
            StringComparison.OrdinalIgnoreCase);

    // Everything that stopped at least one plugin from loading - the launcher's
    // own error screen only shows a couple of lines of it (ADR 0032). Empty when
    // there is no error.
    public IReadOnlyList<string> Problems() =>
        [.. BepInEx.Unity.IL2CPP.IL2CPPChainloader.Instance.DependencyErrors];

    // Where the mod manager reads plugins from, whatever bootstrap started it.
    public string PluginsFolder => folders.Plugins;
    /// <summary>
    /// Looks only at the top of each off folder, since the name is joined straight onto it.
    /// OffAtStart, by contrast, searches every subfolder.
    /// </summary>
    public bool IsOffThere(string dllName) =>
        folders.OffFolders.Any(folder => File.Exists(Path.Combine(folder, dllName)));

    // Acting on a mod is a guid and a click later: a mod may have been removed
    // from the source between the list being drawn and the click (ADR 0116).
    public ModEntry? Mod(string guid) => Mods().FirstOrDefault(mod => mod.Guid == guid);

    // A link a mod's info lists at all: the catalogue keeps no URLs of its own,
    // so the one a list row offers is always one the mod's author wrote (ADR 0150).
    public ModLink? Link(string guid, LinkKind kind) => Mod(guid)?.Info.Link(kind);

    // Moving a mod is remembered until the next start (ADR 0113); a move that
    // could not be made comes back as a warning note.
    public ModNote Switch(string guid, bool isOn) => Switch(Mod(guid), guid, isOn);

    // Several mods at once (ADR 0150). Each answers for itself and the names it
    // could not move come back in the order asked: one mod refusing is that mod's
    // judgement, not the rest's.
    public IReadOnlyList<string> SwitchAll(IReadOnlyDictionary<string, bool> isOnByGuid)
    {
        // One snapshot for the whole batch. Every switch is judged by the Switch value its row had
        // before any of these moves, while the paths are still read live through _moves.
        IReadOnlyList<ModEntry> mods = Mods();
        List<string> refused = [];
        foreach ((string guid, bool isOn) in isOnByGuid)
        {
            // A guid with no row gives null, which Switch turns into a CannotSwitch warning, so it
            // counts as refused.
            if (Switch(mods.FirstOrDefault(mod => mod.Guid == guid), guid, isOn).IsWarning)
            {
                refused.Add(guid);
            }
        }
        return refused;
    }

    /// <summary>
    /// Requires an Allowed switch and a start path. The target is null when the wanted state
    /// already matches whether the current path is on; then nothing moves and the note reports
    /// success. Example: a dll that started in the plugins folder is turned off (moved to OffPath),
    /// then on again (moved back to OnPath); both times _moves[startPath] records the new place.
    /// </summary>
    private ModNote Switch(ModEntry? mod, string guid, bool isOn)
    {
        if (mod?.Switch is not ModSwitch.Allowed allowed
            || StartPathOf(guid) is not { } startPath)
        {
            // A missing row, a switch that is not Allowed, and a missing start path all give the
            // same warning.
            return new ModNote(guid, true, SwitchNotes.CannotSwitch());
        }
        string path = CurrentPath(startPath);
        string? target = isOn == folders.IsOn(path)
            ? null
            : isOn ? folders.OnPath(path) : folders.OffPath(path);
        if (target is not null)
        {
            // An occupied target is refused rather than overwritten, and nothing is moved.
            if (File.Exists(target))
            {
                return new ModNote(guid, true, SwitchNotes.TargetTaken(target));
            }
            try
            {
                // The target's folder may not exist yet, for example a subfolder inside an off
                // folder.
                Directory.CreateDirectory(Path.GetDirectoryName(target) ?? ".");
                File.Move(path, target);
                // Recorded only after File.Move succeeds. It is keyed by the start path, so
                // CurrentPath and the next move start from the new place.
                _moves[startPath] = target;
                log((isOn ? "turned on " : "turned off ") + guid + " from the next start: moved " + path + " to " + target);
            }
            catch (Exception ex)
            {
                log("could not move " + path + " to " + target + ": " + ex.Message);
                // The failure goes into the log and into the warning note; _moves keeps its
                // previous value.
                return new ModNote(guid, true, SwitchNotes.MoveFailed(ex.Message));
            }
        }
        // The note is told whether the mod was running this session (any state but Off), the state
        // asked for, and the allowed plan's AlsoStops.
        return new ModNote(guid, false,
            SwitchNotes.Moved(mod.State is not ModState.Off, isOn, allowed.AlsoStops));
    }

    // Moving a mod out of its place into the launcher's trash (ADR 0124), the plugin's
    // own settings file too when the mod's screen uninstalls them as well (ADR 0125).
    // The move is remembered the same way a switch is - the dll it starts from is still
    // loaded, so it is the next restart that lists the trashed copy.
    public ModNote Uninstall(string guid, bool withSettings)
    {
        // The same gate as Switch: an Allowed switch and a known start path.
        ModEntry? mod = Mod(guid);
        if (mod?.Switch is not ModSwitch.Allowed allowed
            || StartPathOf(guid) is not { } startPath)
        {
            return new ModNote(guid, true, TrashNotes.CannotUninstall());
        }
        // The current path, so that a dll turned off earlier this session is taken from the off
        // folder.
        string path = CurrentPath(startPath);
        // Read before the move, so that config saving can be stopped on this same object
        // afterwards.
        BepInEx.Configuration.ConfigFile? config = ConfigOf(guid);
        // Without a loaded config, the mod's own file is looked for in the config
        // folder, under its guid.
        string settings = config?.ConfigFilePath ?? Path.Combine(configFolder, guid + ".cfg");
        // Tells the note whether a settings file existed, even when it is not being moved, so the
        // message can say that one stays behind.
        bool hadSettings = File.Exists(settings);
        bool alsoSettings = withSettings && hadSettings;
        TrashItem item;
        try
        {
            item = trash.Put(guid, mod.DisplayName, mod.Version, path, alsoSettings ? settings : null);
        }
        // The settings file could not be moved, but the dll was already; that move is
        // remembered below exactly as an uninstall that finished would be, because
        // repeating it would collide with the copy that is in the trash already.
        catch (TrashPartial partial) when (partial.Item is { } stranded)
        {
            // The dll is gone from its place, so the mod is marked trashed and its current path is
            // pointed at the trash copy, just as after a full uninstall.
            _trashed[startPath] = stranded.Id;
            _moves[startPath] = trash.StoredPath(stranded, stranded.Dll);
            log("uninstalled " + guid + " from the next start, but its settings file stayed in the config folder: " + partial.Message);
            return new ModNote(guid, true, TrashNotes.UninstallPartial(allowed.AlsoStops));
        }
        catch (Exception ex)
        {
            log("could not move " + guid + " to the trash: " + ex.Message);
            return new ModNote(guid, true, TrashNotes.UninstallFailed(ex.Message));
        }
        // _trashed makes the next rows show Uninstalled. _moves points CurrentPath at the stored
        // dll, so hashes and reads find the trash copy.
        _trashed[startPath] = item.Id;
        _moves[startPath] = trash.StoredPath(item, item.Dll);
        if (alsoSettings && config is not null)
        {
            // A loaded config writes itself again whenever a value is set: a settings
            // file moved away now would be written back unless that is stopped for as
            // long as this mod is gone.
            _savingStopped[guid] = config.SaveOnConfigSet;
            // Done only when the settings file was moved and a config is loaded. The previous flag
            // is kept in _savingStopped for Restore to put back.
            config.SaveOnConfigSet = false;
        }
        log("uninstalled " + guid + " from the next start: moved " + path
            + (alsoSettings ? " and " + settings : "") + " to the trash as " + item.Id);
        return new ModNote(guid, false, TrashNotes.Uninstalled(hadSettings, alsoSettings, allowed.AlsoStops));
    }

    // Putting a trashed mod back where it was taken from (ADR 0124): its dll under
    // the folder it started in, its settings file (if any) with it. A move this
    // session made becomes what was asked for again; a dll restored while its mod is
    // loaded comes back on the next start, as an uninstall's does.
    public ModNote Restore(string trashId)
    {
        // An id that is not in the trash gives a warning with an empty guid.
        if (trash.Items().FirstOrDefault(each => each.Id == trashId) is not { } item)
        {
            return new ModNote("", true, TrashNotes.Gone());
        }
        try
        {
            // Any throw leaves _trashed and _moves untouched, so the mod still reads as
            // uninstalled.
            trash.Restore(item);
        }
        catch (TrashTaken clash)
        {
            // Filling a restored dll and its settings file in over whatever is there
            // now would replace the copy that is there: the taken copy stays, and the
            // dialog offers Restore again (ADR 0124).
            return new ModNote(item.Guid, true, TrashNotes.RestoreTaken(clash.Path));
        }
        catch (TrashPartial partial)
        {
            log("restored part of " + item.Id + " from the trash: " + partial.Message);
            return new ModNote(item.Guid, true, TrashNotes.RestorePartial(partial.Message));
        }
        catch (Exception ex)
        {
            log("could not restore " + item.Id + " from the trash: " + ex.Message);
            return new ModNote(item.Guid, true, TrashNotes.RestoreFailed(ex.Message));
        }
        // Only an item trashed this session has a start path here. An item left from an earlier
        // session gets trashedThisSession false and no map changes.
        string? startPath = _trashed.Where(pair => pair.Value == item.Id).Select(pair => pair.Key).FirstOrDefault();
        bool trashedThisSession = startPath is not null;
        if (startPath is not null)
        {
            _trashed.Remove(startPath);
            // When the item's original place is the start path, the dll is home again and the move
            // entry is dropped. Otherwise, for example when a dll that started in the plugins
            // folder was turned off and then uninstalled from the off folder, CurrentPath must
            // point to where it came back to.
            if (string.Equals(Path.GetFullPath(startPath), Path.GetFullPath(item.Dll.From),
                       StringComparison.OrdinalIgnoreCase))
            {
                _moves.Remove(startPath);
            }
            else
            {
                // Back where the copy being restored started: what is loaded is again
                // the dll at the path the restart lists, not one it was moved away from.
                _moves[startPath] = item.Dll.From;
            }
        }
        // Remove gives back the flag saved at uninstall. The entry is cleared even when no config
        // is loaded now, in which case nothing is restored.
        if (_savingStopped.Remove(item.Guid, out bool wasSaving)
            && ConfigOf(item.Guid) is { } config)
        {
            config.SaveOnConfigSet = wasSaving;
        }
        log("restored " + item.Id + " from the trash to " + string.Join(" and ", item.Files.Select(file => file.From)));
        // The note says whether the restored dll sits where IsOn holds, and whether it was trashed
        // this session.
        return new ModNote(item.Guid, false,
            TrashNotes.Restored(item.Name, folders.IsOn(item.Dll.From), trashedThisSession));
    }

    // Emptying the trash for good (ADR 0125). What could not be deleted is named
    // in the note.
    public ModNote EmptyTrash()
    {
        (int emptied, int kept, IReadOnlyList<string> refused) = trash.Empty();
        // A warning whenever at least one trash item could not be deleted.
        return new ModNote("", refused.Count > 0, TrashNotes.Emptied(emptied, kept, refused));
    }

    // What was moved away by the launcher (ADR 0125).
    public IReadOnlyList<TrashEntry> Trash()
        => [.. trash.Items().Select(item => TrashEntry.Of(item, trash.IsThisSession(item.Id)))];

    // Read-only checks over the finished install and each mod's own files (ADR 0127).
    public IReadOnlyList<HealthFinding> Health(IReadOnlyList<ModEntry> mods)
    {
        // The whole check sits in one try, so any failure gives an empty list and a single log
        // line per session.
        try
        {
            // The config file paths of running plugins, taken from instances that are BasePlugin
            // with a config. Others are dropped by OfType.
            List<string> running = [.. Plugins()
                .Select(plugin => (plugin.Instance as BepInEx.Unity.IL2CPP.BasePlugin)?.Config?.ConfigFilePath).OfType<string>()];
            // Guids of everything in the trash, not only items trashed this session.
            List<string> trashed = [.. trash.Items().Select(item => item.Guid)];
            // An empty string stands for a BepInEx version that is not known.
            InstallScan snapshot = scanner.Scan(BepInEx.Paths.BepInExVersion?.ToString() ?? "", running, trashed);
            return HealthCheck.Find(snapshot, mods, "com.dev.survivallog.exiledtoolkit");
        }
        catch (Exception ex)
        {
            // Logged under one key, so a check that keeps failing on every frame writes this only
            // once.
            ReportOnce("health", "could not run the health check: " + ex.Message);
            return [];
        }
    }

    // The configuration file a managed mod wrote, or null when the plugin is not
    // loaded, not IL2CPP-based, or not a managed one (ADR 0116's two live kinds).
    public ConfigFile? ConfigOf(string guid)
        => (Find(guid)?.Instance as BepInEx.Unity.IL2CPP.BasePlugin)?.Config;

    /// <summary>
    /// Looks the entry up by section and key through the ConfigFile's dictionary interface. It
    /// gives null when the plugin has no loaded config or no entry under that definition.
    /// </summary>
    public ConfigEntryBase? EntryOf(SettingId id)
    {
        ConfigFile? config = ConfigOf(id.Guid);
        return config is not null
               && ((IDictionary<ConfigDefinition, ConfigEntryBase>)config).TryGetValue(
                   new ConfigDefinition(id.Section, id.Key), out ConfigEntryBase? entry)
            ? entry : null;
    }

    // What the config screens act on, kept bound to the entry it was drawn from (ADR 0128).
    public Setting? Setting(SettingId id) => Mod(id.Guid)?.State is ModState.Loaded { Settings: var settings }
        ? settings.FirstOrDefault(setting => setting.Id == id)
        : null;

    // A loaded plugin's own assembly, or null.
    public Assembly? AssemblyOf(string guid) => Find(guid)?.Instance?.GetType().Assembly;

    /// <summary>
    /// A live view of the chainloader on every call, so the private helpers always see who is
    /// loaded now.
    /// </summary>
    private static IEnumerable<PluginInfo> Plugins() => IL2CPPChainloader.Instance.Plugins.Values;

    /// <summary>
    /// Only plugins the chainloader knows by guid. An off dll always gives null here.
    /// </summary>
    private static PluginInfo? Find(string guid)
        => IL2CPPChainloader.Instance.Plugins.TryGetValue(guid, out PluginInfo plugin) ? plugin : null;

    // One row per loaded plugin with the guids of its hard dependencies (ADR 0137).
    private static IReadOnlyList<PluginNode> Nodes() =>
        Plugins().Select(plugin => new PluginNode(plugin.Metadata.GUID, plugin.Metadata.Name,
            plugin.Location ?? "",
            [.. plugin.Dependencies
                .Where(dependency => (dependency.Flags & BepInDependency.DependencyFlags.HardDependency) != 0)
                .Select(dependency => dependency.DependencyGUID)])).ToList();

    /// <summary>
    /// Builds the row for a plugin the chainloader knows. It is Loaded, with arranged settings,
    /// only when the instance is a BasePlugin; otherwise NotLoaded. The switch is Uninstalled when
    /// its location was trashed this session, planned by SwitchPlanner when its location is on, and
    /// Unavailable in every other case.
    /// </summary>
    private ModEntry Entry(PluginInfo plugin, IReadOnlyList<PluginNode> nodes)
    {
        string guid = plugin.Metadata.GUID;
        string? path = plugin.Location;
        // Info is read from the dll at the plugin's location, through the session caches.
        ModInfo info = InfoOf(guid, path);
        ModState state = plugin.Instance is BepInEx.Unity.IL2CPP.BasePlugin running
            ? new ModState.Loaded(ModList.Arrange(guid,
                Found(guid, running.Config, running.GetType().Assembly), _startValues,
                info.SettingsApply))
            : new ModState.NotLoaded();
        // A trashed mod can only be restored; one running from the plugins folder is
        // planned against the others (ADR 0113), from where its dll is now (ADR 0120).
        ModSwitch toggle = path is not null && _trashed.TryGetValue(path, out string? trashId)
            ? new ModSwitch.Uninstalled(trashId)
            : path is not null && folders.IsOn(path)
                && nodes.FirstOrDefault(node => node.Guid == guid) is { } node
                    ? SwitchPlanner.ForLoaded(node, nodes, selfGuid, folders.IsOn(CurrentPath(path)))
                    : new ModSwitch.Unavailable();
        // Taken from the loaded metadata, so a dll replaced on disk still shows the running
        // version until a restart.
        string version = plugin.Metadata.Version.ToString();
        // A loaded mod's own settings say whether it offers the uninstall prep (ADR 0115);
        // for any other its config file is read instead.
        bool offered = state is ModState.Loaded loaded
            ? UninstallPrep.IsIn(loaded.Settings)
            : PrepInConfig(guid);
        // Finish adds the fields that loaded and off rows both take from the update book.
        return Finish(new ModEntry(guid, plugin.Metadata.Name, version, Path.GetFileName(path ?? ""), state,
            info, toggle, updates.StateOf(info.UpdateRepository, version))
        {
            OffersUninstallPrep = offered
        });
    }

    /// <summary>
    /// Builds the row for a dll found off at start. It stays Off even after being turned on this
    /// session, because it only loads on the next start. The switch is Allowed with an empty list,
    /// unless the dll was trashed this session.
    /// </summary>
    private ModEntry OffEntry((string Path, PluginFile Plugin) off)
    {
        (string path, PluginFile plugin) = off;
        ModSwitch toggle = _trashed.TryGetValue(path, out string? trashId)
            ? new ModSwitch.Uninstalled(trashId)
            : new ModSwitch.Allowed(folders.IsOn(CurrentPath(path)), []);
        // Info comes from the PluginFile already read during the off-folder scan.
        ModInfo info = Info(plugin);
        return Finish(new ModEntry(plugin.Guid, plugin.Name, plugin.Version,
                Path.GetFileName(path), new ModState.Off(), info, toggle,
                updates.StateOf(info.UpdateRepository, plugin.Version))
        {
            OffersUninstallPrep = PrepInConfig(plugin.Guid)
        });
    }

    // What a row needs from the update book once it exists: the game versions listed
    // for its release (ADR 0122), its install and rollback state (ADR 0124), and its
    // changelog.
    private ModEntry Finish(ModEntry mod)
    {
        // The mod's hash is passed along with its repository, guid and version.
        IReadOnlyList<string> gameVersions = updates.GameVersionsListed(
            mod.Info.UpdateRepository, mod.Guid, mod.Version, HashOf(mod.Guid));
        InstallState installState = updates.InstallOf(mod.Guid);
        // Only loaded rows are checked for a rollback; every other row gets None.
        RollbackState rollback = mod.State is ModState.Loaded
            ? updates.RollbackOf(mod.Guid, backupVersions(mod.Guid), mod.Version)
            : new RollbackState.None();
        // Switch is passed through HoldWhileFilesChange after Entry or OffEntry has chosen it, so
        // an install or rollback in progress has the last word.
        return mod with
        {
            // A mod cannot be moved while its files are changing (ADR 0136).
            Switch = SwitchPlanner.HoldWhileFilesChange(mod.Switch, installState, rollback),
            Install = installState,
            Rollback = rollback,
            Changelog = updates.ChangelogOf(Changelogs.TextUri(mod.Info.Link(LinkKind.Changelog)?.Url)),
            ListedGameVersions = gameVersions,
            IsUntestedOnGame = !ModManager.Core.GameVersion.IsKnownToWork(mod.Info.GameVersions, gameVersions, GameVersion)
        };
    }

    // Whether a mod's config file asks for the uninstall prep (ADR 0115), read once per
    // mod per session.
    private bool PrepInConfig(string guid)
    {
        // Any cached answer, false included, is returned without touching the disk again.
        if (_prepInConfig.TryGetValue(guid, out bool known))
        {
            return known;
        }
        // Always the guid-named file in the config folder, whatever path a loaded config uses.
        string configFile = Path.Combine(configFolder, guid + ".cfg");
        bool read;
        try
        {
            // A missing file means false, without a log.
            read = File.Exists(configFile)
                   && UninstallPrep.IsInConfig(File.ReadAllText(configFile));
        }
        catch (Exception ex)
        {
            ReportOnce(configFile + "/prep", "could not read " + configFile + ": " + ex.Message);
            read = false;
        }
        // A failed read is cached as false too, so it is not retried this session.
        _prepInConfig[guid] = read;
        return read;
    }
}
