/*
 * The plug-in's entry, which BepInEx creates and calls Load on. Load logs the start line that
 * LogWatch reads the earlier log up to, binds the four settings the session reads and the web base
 * address its web clients are sent to (empty: the real hosts), builds the session's parts over
 * BepInEx's folders (its own files under BepInEx/ModManager, mods turned off in its off folder,
 * outside plugins), hands the page (Page/modmanager.html, embedded) to the toolkit's WebPage and
 * sets the session going through Ticker.
 */
using BepInEx;
using BepInEx.Unity.IL2CPP;
using ExiledToolkit.Kit;
using ExiledToolkit.Web;
using HarmonyLib;
using ModManager.Core;
using UnityEngine;

namespace ModManager.Adapters;

[BepInPlugin(Guid, "Mod Manager", Version)]
[BepInDependency("com.dev.survivallog.exiledtoolkit")]
public sealed class Plugin : BasePlugin
{
    public const string Guid = "com.dev.survivallog.modmanager";
    public const string Version = "1.0.0";

    public override void Load()
    {
        Action<string> log = text => Log.LogInfo(text);
        var startLine = $"Mod Manager {Version} starting, run {System.Guid.NewGuid():N}";
        log(startLine);
        var openKey = Config.Bind("General", "Open key", KeyCode.F8, "The key that opens and closes the Mods screen.");
        var checking = Config.Bind("Updates", "Check for updates", true, "Look for new releases of the installed mods.");
        var wikiCopies = Config.Bind("Updates", "Use wiki copies", true, "Download from the mods wiki's copies where it has them.");
        var toast = Config.Bind("Updates", "Show update toast", true, "Say when updates are found.");
        var server = Config.Bind("Updates", "Web base address", "", "Empty: GitHub, the mods wiki and Nexus Mods themselves. Else the address (ending in /) of a server that answers for them: https://host/path is asked at <address>host/path.");
        Uri? webBase = Uri.TryCreate(server.Value, UriKind.Absolute, out var address) ? address : null;

        var root = Path.Combine(Paths.BepInExRootPath, "ModManager");
        var off = Path.Combine(root, "off");
        string File(string name) => Path.Combine(root, name);
        var userAgent = "LorriNex-ModManager/" + Version;
        var book = new UpdateBook();
        var items = new GameItemTable(log);
        var watch = new LogWatch(Paths.BepInExRootPath, startLine, log);
        BepInEx.Logging.Logger.Listeners.Add(watch);
        var scanner = new InstallScanner(Paths.BepInExRootPath, Paths.PluginPath, Paths.PatcherPluginPath, Paths.ConfigPath, log);
        scanner.StartWarmUp();
        var fits = new GameFitChecks(Path.Combine(Paths.BepInExRootPath, "interop"), Paths.BepInExAssemblyDirectory, new SavedFile(File("fits.json"), "game fit checks", log), log);
        var shelf = new BackupShelf(File("backups"));
        var trash = new TrashCan(File("trash"), [Paths.PluginPath, off, Paths.ConfigPath], log);
        var catalog = new PluginCatalog(new PluginFolders(Paths.PluginPath, [off]), book, shelf.Versions, watch.Book, Guid,
            Application.version, items, fits.FitOf, trash, Paths.ConfigPath, scanner, log);
        var checks = new UpdateChecks(book, new SavedGameVersions(File("gameversions"), log), new SavedFile(File("index.json"), "mods index", log), userAgent, webBase, log);
        var nexus = new NexusLookups(book, new SavedFile(File("nexus.json"), "Nexus answers", log), Version, webBase, log);
        var installer = new UpdateInstaller(book, shelf, new RepositoryPins(File("pins"), log), userAgent, () => wikiCopies.Value, webBase, log);
        var tables = new GameTables(log);
        tables.Hook(new PatchKit(new Harmony(Guid), log));
        var starts = new StartPlans(new SavedFile(File("session.txt"), "session mark", log), new SavedFile(File("plan.txt"), "start plan", log), catalog, log);
        var session = new ModsSession(new WebPage("modmanager", new StreamReader(typeof(Plugin).Assembly.GetManifestResourceStream("modmanager.html")!).ReadToEnd()), catalog, items, book, checks, nexus, fits, installer, watch, tables,
            new CodeScan(log), starts, new SavedFile(File("profiles.txt"), "profiles", log),
            () => openKey.Value, () => checking.Value, () => wikiCopies.Value, () => toast.Value, log);
        checking.SettingChanged += (_, _) => session.CheckForUpdates(checking.Value);
        Ticker.Log = log;
        Ticker.Session = session;
        AddComponent<Ticker>();
    }
}
