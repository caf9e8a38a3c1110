// The plug-in's web jobs from its BepInEx start, with update checks on and its web base address set
// to the stand-in server (stubs/WebStandIn) on loopback, which serves the hand-made data below:
// GitHub releases whose assets are zips of the example's mods changed with Cecil, game-versions
// lists, a changelog, the wiki's index and copies, and Nexus Mods' lists, files and a manifest.
using System.IO.Compression;
using System.Security.Cryptography;
using System.Text;
using System.Text.Json;
using ExiledToolkit.Web;
using HostExample;
using Mono.Cecil;
using UnityEngine;
using WebStandIn;
using Xunit;

/// <summary>
/// Class fixture shared by every test in WebJobTests. It writes the served data into a temporary
/// folder before the server starts, and both are removed in Dispose. Each file's path begins with
/// the host whose answers it imitates, followed by that host's path.
/// </summary>
public sealed class StandIn : IDisposable
{
    /// <summary>
    /// Eight hex characters of a new Guid keep the folders of separate runs apart. Dispose deletes
    /// the folder with everything in it.
    /// </summary>
    public readonly string Data = Path.Combine(Path.GetTempPath(), "mm-web-" + Guid.NewGuid().ToString("N")[..8]);
    public readonly StandInServer Server;
    /// <summary>
    /// Kept as fields so the tests can compare an installed plugin byte for byte with what was
    /// served. Campfire gets network use, which is why installing its update stops at needsApproval
    /// with the power "network".
    /// </summary>
    public readonly byte[] Fishing = Dll("Fishing", "com.example.fishing", "1.3.0"),
        Campfire = Dll("Campfire", "com.example.campfire", "0.4.0", network: true);

    public StandIn()
    {
        // Lanterns is Fishing.dll with its guid changed and a dependency on
        // com.example.lanternlib. That library appears only under "listed" in the index, so
        // installing Lanterns from browse also has to fetch LanternLib from its GitHub repository.
        var lanterns = Zip("Lanterns.dll", Dll("Fishing", "com.example.lanterns", "1.0.0", needs: "com.example.lanternlib"));
        var fishing = Zip("Fishing.dll", Fishing);
        // Fishing's 1.3.0 zip and the Lanterns zip are served from the index's own host.
        // OpenWithUpdates waits for the browse feed, so Fishing's update comes from here and not
        // from GitHub.
        Put("sldb.core-directive.com/downloads/mods/Fishing-1.3.0.zip", fishing);
        Put("sldb.core-directive.com/downloads/mods/Lanterns-1.0.0.zip", lanterns);
        // Release records the size and SHA-256 of each zip. Fishing also gets the hash of its DLL;
        // Lanterns gets null for it. Lanterns carries Nexus id 78, which the browse test reads
        // back from its card.
        Put("sldb.core-directive.com/downloads/index.json", JsonSerializer.Serialize(new
        {
            schema = 1,
            mods = new object[]
            {
                new { guid = "com.example.fishing", name = "Better Fishing", github = "example/fishing", releases = new[] { Release("1.3.0", "Fishing-1.3.0.zip", fishing, Fishing) } },
                new { guid = "com.example.lanterns", name = "Lanterns", nexus = 78, releases = new[] { Release("1.0.0", "Lanterns-1.0.0.zip", lanterns, null) } },
            },
            listed = new[] { new { guid = "com.example.lanternlib", name = "Lantern Library", github = "example/lanternlib", dll = "LanternLib.dll" } },
        }));
        // Releases are listed newest first. The tests expect v1.3.0 as Fishing's update tag and as
        // the first entry of its release notes.
        Put("github.com/example/fishing/releases.json", """[{"tag_name":"v1.3.0","body":"Bigger fish."},{"tag_name":"v1.2.0","body":"First."}]""");
        // Maps each release to the game version it fits, so the update test finds "1.0.0" as the
        // first entry of listedFor.
        Put("raw.githubusercontent.com/example/fishing/HEAD/game-versions.txt", "1.2.0 = 1.0.0\n1.3.0 = 1.0.0\n");
        Put("raw.githubusercontent.com/example/fishing/HEAD/CHANGELOG.md", "# 1.3.0\nBigger fish.\n");
        Repository("campfire", 102, "v0.4.0", "Campfire-0.4.0.zip", Zip("Campfire.dll", Campfire));
        // LanternLib is also built from Fishing.dll, with its own guid and network use. That is
        // why, after Lanterns installs, LanternLib waits for approval instead of being placed.
        Repository("lanternlib", 103, "v1.0.0", "LanternLib-1.0.0.zip", Zip("LanternLib.dll", Dll("Fishing", "com.example.lanternlib", "1.0.0", network: true)));
        // Three Nexus entries. Id 77 names Campfire at 0.4.0, which the lookup test expects to be
        // reported as newer. Id 79 has no entry in the index, so its browse card has support
        // "manual".
        Put("api.nexusmods.com/mods.json", JsonSerializer.Serialize(new[] { (77, "Campfire Cooking", "0.4.0"), (78, "Lanterns", "1.0.0"), (79, "Night Sky", "2.0.0") }
            .Select(mod => new { modId = mod.Item1, name = mod.Item2, version = mod.Item3, updatedAt = "2025-05-01T00:00:00Z", summary = "", uploader = new { name = "Ember" } })));
        // Mod 77 has an old 0.3.0 file and a main 0.4.0 file. Only the 0.3.0 file gets the
        // metadata written next.
        Put("api.nexusmods.com/files/77.json", """[{"fileId":7701,"version":"0.3.0","category":"OLD_VERSION","uri":"Campfire-0-3-0.zip"},{"fileId":7702,"version":"0.4.0","category":"MAIN","uri":"Campfire-0-4-0.zip"}]""");
        // The listed hash is that of the unchanged Campfire.dll from the build output. The lookup
        // test expects the installed copy to be tied to mod 77 through it.
        Put("file-metadata.nexusmods.com/file/nexus-files-s3-meta/Campfire-0-3-0.zip.json",
            JsonSerializer.Serialize(new { name = "Campfire-0-3-0.zip", children = new[] { new { name = "Campfire.dll", sha256 = Sha(File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, "Campfire.dll"))) } } }));
        // Created only after every file is written, so no request can arrive while the folder is
        // half filled.
        Server = new StandInServer(Data, 0);
    }

    /// <summary>The server's address, with the failures an earlier test asked for taken away.</summary>
    public Uri Fresh()
    {
        // The WebJobTests constructor calls this through World(web.Fresh()). Each test therefore
        // starts with no failure markers, even though the fixture and its folder are shared across
        // tests.
        foreach (var error in Directory.GetFiles(Data, "*.error", SearchOption.AllDirectories)) File.Delete(error);
        return Server.BaseAddress;
    }

    /// <summary>
    /// Writes a marker file named after the path plus ".error"; its text names the failure. The
    /// tests use "500" and "drop", and Fresh deletes the markers before the next test.
    /// </summary>
    public void Fail(string path, string how) => Put(path + ".error", how);

    public void Dispose()
    {
        // The server goes first, so it never answers from a folder that is being deleted.
        Server.Dispose();
        Directory.Delete(Data, true);
    }

    void Put(string path, string text) => Put(path, Encoding.UTF8.GetBytes(text));

    void Put(string path, byte[] bytes)
    {
        // Paths nest several folders deep (host, then path), so every parent folder must exist
        // before the write.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Data, path))!);
        File.WriteAllBytes(Path.Combine(Data, path), bytes);
    }

    void Repository(string name, int id, string tag, string file, byte[] zip)
    {
        Put($"github.com/example/{name}/repo.json", $$"""{"id":{{id}},"full_name":"example/{{name}}"}""");
        Put($"github.com/example/{name}/releases.json", $$"""[{"tag_name":"{{tag}}","body":"New."}]""");
        Put($"github.com/example/{name}/releases/download/{tag}/{file}", zip);
    }

    /// <summary>
    /// dll_sha256 stays null when no DLL is passed, as for Lanterns.
    /// </summary>
    static object Release(string version, string file, byte[] zip, byte[]? dll) =>
        new { version, file, size = zip.Length, sha256 = Sha(zip), dll_sha256 = dll == null ? null : Sha(dll) };

    /// <summary>
    /// Lowercase hex of the SHA-256, 64 characters for any input.
    /// </summary>
    static string Sha(byte[] bytes) => Convert.ToHexStringLower(SHA256.HashData(bytes));

    static byte[] Zip(string name, byte[] dll)
    {
        using var stream = new MemoryStream();
        // The archive is disposed before ToArray. Only then does ZipArchive write its central
        // directory, without which the bytes would not be a complete zip.
        using (var zip = new ZipArchive(stream, ZipArchiveMode.Create))
        using (var entry = zip.CreateEntry(name).Open()) entry.Write(dll);
        return stream.ToArray();
    }

    /// <summary>One of the example's mods as another plug-in or release: its guid, version and need changed, and with network use.</summary>
    static byte[] Dll(string mod, string guid, string version, string? needs = null, bool network = false)
    {
        // Reading from an in-memory copy leaves the DLL in the build output unchanged. Cecil's
        // Write then goes to a separate stream.
        using var assembly = AssemblyDefinition.ReadAssembly(new MemoryStream(File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, mod + ".dll"))));
        // The first type carrying a BepInPlugin attribute. First throws if the DLL has none.
        var plugin = assembly.MainModule.Types.First(type => type.CustomAttributes.Any(each => each.AttributeType.Name == "BepInPlugin"));
        void Set(string attribute, int at, string value)
        {
            var arguments = plugin.CustomAttributes.First(each => each.AttributeType.Name == attribute).ConstructorArguments;
            // Replaces one constructor argument and keeps its declared type, so the attribute
            // still matches its constructor.
            arguments[at] = new CustomAttributeArgument(arguments[at].Type, value);
        }
        // Argument 0 of BepInPlugin is the guid and argument 2 the version. Argument 1 is left as
        // it was.
        Set("BepInPlugin", 0, guid);
        Set("BepInPlugin", 2, version);
        // Changes only the first BepInDependency attribute, so the source DLL must already have
        // one. Lanterns relies on this.
        if (needs != null) Set("BepInDependency", 0, needs);
        // A static HttpClient field named "web" on the plugin type. This is what the tests later
        // see reported as the "network" power.
        if (network) plugin.Fields.Add(new FieldDefinition("web", Mono.Cecil.FieldAttributes.Static, assembly.MainModule.ImportReference(typeof(HttpClient))));
        using var stream = new MemoryStream();
        assembly.Write(stream);
        return stream.ToArray();
    }
}

/// <summary>
/// Every test gets a new game folder from World, started with its web base address pointed at the
/// shared server.
/// </summary>
public class WebJobTests(StandIn web) : World(web.Fresh()), IClassFixture<StandIn>
{
    /// <summary>
    /// Self is the manager's own guid. "set" commands use it to change the manager's settings.
    /// </summary>
    const string Fishing = "com.example.fishing", Campfire = "com.example.campfire", Self = "com.dev.survivallog.modmanager";

    /// <summary>
    /// Reads "kind" from one part of a mod, such as "update", "install", "rollback" or "changelog",
    /// in the view shown now.
    /// </summary>
    static string Kind(string guid, string part) => Mod(guid).GetProperty(part).GetProperty("kind").GetString()!;
    /// <summary>
    /// Browse cards are keyed by guid, or by "nexus:&lt;id&gt;" for mods known only from Nexus.
    /// </summary>
    static JsonElement Card(string guid) => View().GetProperty("browse").EnumerateArray().First(card => card.GetProperty("key").GetString() == guid);
    /// <summary>
    /// Dll reads the plugin as installed in the game folder; Original reads the unchanged copy from
    /// the build output.
    /// </summary>
    byte[] Dll(string name) => File.ReadAllBytes(Path.Combine(Plugins, name));
    static byte[] Original(string name) => File.ReadAllBytes(Path.Combine(AppContext.BaseDirectory, name));

    void OpenWithUpdates()
    {
        Open();
        // The wiki's index too: an install started before it is in goes to GitHub, not to the wiki's copy.
        Until(() => Kind(Fishing, "update") == "available" && Kind(Campfire, "update") == "available" && View().GetProperty("browseFeed").GetString() == "ready");
    }

    [Fact]
    public void ChecksForUpdatesAtTheStartAndWhenTurnedOnAndItsToastOpensTheUpdates()
    {
        OpenWithUpdates();
        Assert.Equal("v1.3.0", Mod(Fishing).GetProperty("update").GetProperty("tag").GetString());
        Until(() => Mod(Fishing).GetProperty("listedFor").GetArrayLength() > 0);
        Assert.Equal("1.0.0", Mod(Fishing).GetProperty("listedFor")[0].GetString());
        // Exactly one toast is expected. Clicking it must produce a script ending in ,"updates"),
        // the call that shows the updates.
        Toasts.Click(Assert.Single(Toasts.Shown));
        Assert.EndsWith(",\"updates\")", Last);
        // Command format: set|<guid>|<section>|<key>|<value>.
        Send($"set|{Self}|Updates|Check for updates|false");
        // Turning the check off clears update results at once; the assertion runs without waiting.
        Assert.Equal("none", Kind(Campfire, "update"));
        // Turning it back on runs a new check, so Campfire becomes "available" again.
        Send($"set|{Self}|Updates|Check for updates|true");
        Until(() => Kind(Campfire, "update") == "available");
        Assert.Equal("v0.4.0", Mod(Campfire).GetProperty("update").GetProperty("tag").GetString());
    }

    [Fact]
    public void ShowsReleaseNotesAndTheChangelog()
    {
        OpenWithUpdates();
        Send($"notes|{Fishing}");
        Send($"changelog|{Fishing}");
        // Both requests run in the background, so the test waits until both results are in.
        Until(() => Mod(Fishing).GetProperty("update").GetProperty("notes").GetProperty("kind").GetString() == "releases" && Kind(Fishing, "changelog") == "ready");
        var notes = Mod(Fishing).GetProperty("update").GetProperty("notes").GetProperty("releases");
        Assert.Equal(("v1.3.0", "Bigger fish."), (notes[0].GetProperty("tag").GetString(), notes[0].GetProperty("text").GetString()));
        Assert.Equal("# 1.3.0\nBigger fish.\n", Mod(Fishing).GetProperty("changelog").GetProperty("text").GetString());
    }

    [Fact]
    public void InstallsAnUpdateOneThatWaitsForApprovalAndAll()
    {
        OpenWithUpdates();
        Send($"install|{Fishing}");
        Until(() => Kind(Fishing, "install") == "installed");
        // The installed file must be exactly the served 1.3.0 copy.
        Assert.Equal(web.Fishing, Dll("Fishing.dll"));
        // The replaced file is kept under backups/<guid>/<previous version>. RollsBackAndForward
        // later relies on that copy.
        Assert.Equal(Original("Fishing.dll"), File.ReadAllBytes(Path.Combine(Game, "BepInEx", "ModManager", "backups", Fishing, "1.2.0", "Fishing.dll")));
        // Fishing is already current, so only Campfire remains. Its new copy uses the network, so
        // the install stops for approval and the old file stays in place until approve is sent.
        Send("installAll");
        Until(() => Kind(Campfire, "install") == "needsApproval");
        Assert.Equal("network", Mod(Campfire).GetProperty("install").GetProperty("powers")[0].GetString());
        Assert.Equal(Original("Campfire.dll"), Dll("Campfire.dll"));
        Send($"approve|{Campfire}");
        Until(() => Kind(Campfire, "install") == "installed");
        Assert.Equal(web.Campfire, Dll("Campfire.dll"));
    }

    [Fact]
    public void RollsBackAndForward()
    {
        OpenWithUpdates();
        Send($"install|{Fishing}");
        Until(() => Kind(Fishing, "install") == "installed");
        // The game is ended and started again, so rollback must work from what is on disk, not
        // from memory.
        GameFolder.Quit();
        Start();
        Open();
        Assert.Equal(("1.3.0", "available"), (Mod(Fishing).GetProperty("version").GetString(), Kind(Fishing, "rollback")));
        // Rollback and roll forward are checked right after Send, with no waiting.
        Send($"rollback|{Fishing}");
        Assert.Equal(Original("Fishing.dll"), Dll("Fishing.dll"));
        Send($"rollForward|{Fishing}");
        Assert.Equal(web.Fishing, Dll("Fishing.dll"));
    }

    [Fact]
    public void BrowsesModsNotInstalledInstallsOneWithItsNeedsApprovesAndUndoes()
    {
        // Plain Open without waiting for updates, since only the browse feed matters here.
        Open();
        // Five cards in all: the index's entries plus the Nexus mods.
        Until(() => View().GetProperty("browseFeed").GetString() == "ready" && View().GetProperty("browse").GetArrayLength() == 5);
        Assert.Equal(("installable", 78), (Card("com.example.lanterns").GetProperty("support").GetString(), Card("com.example.lanterns").GetProperty("nexus").GetInt32()));
        Assert.Equal("manual", Card("nexus:79").GetProperty("support").GetString());
        // Lanterns is placed at once. Its dependency LanternLib stops at needsApproval because its
        // copy has network use, so LanternLib.dll is not there yet.
        Send("browseInstall|com.example.lanterns");
        Until(() => Card("com.example.lanternlib").GetProperty("install").GetProperty("kind").GetString() == "needsApproval");
        Assert.Equal("installed", Card("com.example.lanterns").GetProperty("install").GetProperty("kind").GetString());
        Assert.True(File.Exists(Path.Combine(Plugins, "Lanterns.dll")));
        Assert.False(File.Exists(Path.Combine(Plugins, "LanternLib.dll")));
        Send("browseApprove|com.example.lanternlib");
        Until(() => Card("com.example.lanternlib").GetProperty("install").GetProperty("kind").GetString() == "installed");
        Assert.True(File.Exists(Path.Combine(Plugins, "LanternLib.dll")));
        // Undo takes the approved library out again, and its card goes back to "none" without
        // waiting.
        Send("browseUndo|com.example.lanternlib");
        Assert.False(File.Exists(Path.Combine(Plugins, "LanternLib.dll")));
        Assert.Equal("none", Card("com.example.lanternlib").GetProperty("install").GetProperty("kind").GetString());
    }

    [Fact]
    public void LooksUpInstalledModsOnNexusAsksTheAuthorAndOpensTheirPages()
    {
        Open();
        // The Nexus lookup runs in the background, so the test waits until "known.nexus" becomes
        // an object.
        Until(() => Mod(Campfire).GetProperty("known").GetProperty("nexus").ValueKind == JsonValueKind.Object);
        var nexus = Mod(Campfire).GetProperty("known").GetProperty("nexus");
        Assert.Equal((77, true), (nexus.GetProperty("id").GetInt32(), nexus.GetProperty("newer").GetBoolean()));
        Send($"nexus|{Campfire}");
        // Page addresses are built from the Nexus id.
        Assert.Equal("https://www.nexusmods.com/survivallog/mods/77", Application.Opened.Last());
        // Asking the author copies a message naming the mod to the clipboard and opens the mod's
        // posts tab.
        Send("askAuthor|77");
        Assert.Contains("Campfire Cooking", GUIUtility.systemCopyBuffer);
        Assert.Equal("https://www.nexusmods.com/survivallog/mods/77?tab=posts", Application.Opened.Last());
        Send("nexusPage|79");
        Assert.Equal("https://www.nexusmods.com/survivallog/mods/79", Application.Opened.Last());
        // The Nexus list is also stored in nexus.json under the manager's folder.
        Assert.Contains("Campfire Cooking", File.ReadAllText(Path.Combine(Game, "BepInEx", "ModManager", "nexus.json")));
    }

    [Fact]
    public void ShowsWhatAFailingOrSilentServerDidAndPlacesNothing()
    {
        OpenWithUpdates();
        // The index's Fishing zip answers with 500, and Campfire's GitHub asset is set to "drop".
        web.Fail("sldb.core-directive.com/downloads/mods/Fishing-1.3.0.zip", "500");
        web.Fail("github.com/example/campfire/releases/download/v0.4.0/Campfire-0.4.0.zip", "drop");
        Send($"install|{Fishing}");
        Send($"install|{Campfire}");
        // Both installs must fail, and no file may be replaced.
        Until(() => Kind(Fishing, "install") == "failed" && Kind(Campfire, "install") == "failed");
        Assert.Contains("could not download", Mod(Campfire).GetProperty("install").GetProperty("reason").GetString());
        Assert.Equal(Original("Fishing.dll"), Dll("Fishing.dll"));
        Assert.Equal(Original("Campfire.dll"), Dll("Campfire.dll"));
        // A failed install leaves no *.mmnew file anywhere in the game folder and creates no
        // backups folder.
        Assert.Empty(Directory.GetFiles(Game, "*.mmnew", SearchOption.AllDirectories));
        Assert.False(Directory.Exists(Path.Combine(Game, "BepInEx", "ModManager", "backups")));
        // The release check itself now fails for Campfire. Turning the check off and on again
        // makes it run anew.
        web.Fail("github.com/example/campfire/releases/latest", "drop");
        Send($"set|{Self}|Updates|Check for updates|false");
        Send($"set|{Self}|Updates|Check for updates|true");
        Until(() => Kind(Campfire, "update") == "failed");
        Assert.Contains("could not reach github.com", Mod(Campfire).GetProperty("update").GetProperty("reason").GetString());
    }
}
