// One test per job of the Mods screen, from the plug-in's BepInEx start, played as the page plays it.
using System.Text.Json;
using ExiledToolkit;
using HostExample;
using ExiledToolkit.Game;
using UnityEngine;
using Xunit;

/// <summary>
/// Each test runs one job of the Mods screen as the page would. It sends pipe-separated commands
/// such as "switch|guid|0" and checks the results in the plug-in and config folders, the .cfg text,
/// the view JSON, and the scripts sent to the page. Start() comes before the next Open wherever a
/// job takes effect only at the next start.
/// </summary>
public class JobTests : World
{
    /// <summary>
    /// GUIDs of the two test mods; the view lists fishing as campfire's first relation.
    /// </summary>
    const string Fishing = "com.example.fishing", Campfire = "com.example.campfire";

    [Fact]
    public void OpensAndClosesByHotkeyAndEscape()
    {
        Open();
        Assert.Contains("window.__modmanager =", GameFolder.Page.Html);
        Assert.Contains(".open(", Last);
        Assert.True(InputGate.IsHeld);
        // F8 closes the open page and releases the input gate that Open took.
        Press(KeyCode.F8);
        Assert.Contains(".close(", Last);
        Assert.False(InputGate.IsHeld);
        Open();
        // Escape does not close the page: it only forwards ".escape(". The page's "close" command
        // then closes it and frees input.
        Press(KeyCode.Escape);
        Assert.Contains(".escape(", Last);
        Send("close");
        Assert.Contains(".close(", Last);
        Assert.False(InputGate.IsHeld);
    }

    [Fact]
    public void ListsModsWithStateRelationsAndErrors()
    {
        Open();
        var campfire = Mod(Campfire);
        Assert.Equal("loaded", campfire.GetProperty("state").GetString());
        Assert.Equal(Fishing, campfire.GetProperty("relations")[0].GetProperty("guid").GetString());
        // Campfire counts as loaded even though it logged an error about its fuel table.
        Assert.Contains("fuel table", campfire.GetProperty("errors")[0].GetProperty("message").GetString());
        Assert.Contains("lanternlib", View().GetProperty("problems")[0].GetString());
    }

    [Fact]
    public void TurnsAModOffAndOnForTheNextStart()
    {
        Open();
        // A trailing 0 moves Campfire.dll from Plugins to Off, and a trailing 1 moves it back.
        Send($"switch|{Campfire}|0");
        Assert.True(File.Exists(Path.Combine(Off, "Campfire.dll")));
        Assert.False(File.Exists(Path.Combine(Plugins, "Campfire.dll")));
        Send($"switch|{Campfire}|1");
        Assert.True(File.Exists(Path.Combine(Plugins, "Campfire.dll")));
        Send($"switch|{Campfire}|0");
        Start();
        Open();
        // The view shows "off" after the switch-off and a restart.
        Assert.Equal("off", Mod(Campfire).GetProperty("state").GetString());
    }

    [Fact]
    public void TurnsOnTheModsAModNeeds()
    {
        Open();
        Send($"switch|{Campfire}|0");
        Send($"switch|{Fishing}|0");
        Start();
        Open();
        Send($"switch|{Campfire}|1");
        // With both mods off, turning campfire on and sending "needs" also brings Fishing.dll back
        // into Plugins.
        Send($"needs|{Campfire}");
        Assert.True(File.Exists(Path.Combine(Plugins, "Fishing.dll")));
        Assert.True(File.Exists(Path.Combine(Plugins, "Campfire.dll")));
    }

    [Fact]
    public void EditsResetsScopesAndBindsSettings()
    {
        Open();
        Send($"set|{Fishing}|Catch|Size|8");
        Assert.Contains("Size = 8", Cfg(Fishing));
        // reset puts back the setting's default, which is 5 here.
        Send($"reset|{Fishing}|Catch|Size");
        Assert.Contains("Size = 5", Cfg(Fishing));
        Send($"set|{Fishing}|Catch|Golden fish|true");
        Send($"set|{Fishing}|Catch|Size|9");
        // resetMod resets every setting of the mod, which the checks on Size and Golden fish
        // confirm.
        Send($"resetMod|{Fishing}");
        Assert.Contains("Size = 5", Cfg(Fishing));
        Assert.Contains("Golden fish = false", Cfg(Fishing));

        Send($"bind|{Fishing}|Keys|Cast");
        // After "bind", the next key press becomes the saved key.
        Press(KeyCode.V);
        Assert.Contains("Cast = V", Cfg(Fishing));

        // The live config entry from the loaded fishing plug-in, read below to see the value in
        // effect.
        var rule = ((BepInEx.Unity.IL2CPP.BasePlugin)BepInEx.Unity.IL2CPP.IL2CPPChainloader.Instance.Plugins[Fishing].Instance!).Config
            [new BepInEx.Configuration.ConfigDefinition("World", "Fish per day")];
        WorldRules.Open("island");
        Send($"world|{Fishing}|World|Fish per day|keep");
        Assert.Contains("\"world\":{", Script("update"));
        // An edit while the world keeps the setting is the world's value; the .cfg keeps the global.
        Send($"set|{Fishing}|World|Fish per day|30");
        Assert.Contains("Fish per day = 20", Cfg(Fishing));
        WorldRules.Close();
        // Closing and reopening the same world brings back 30, so the world stores its own value
        // apart from the .cfg.
        WorldRules.Open("island");
        Assert.Equal("30", rule.GetSerializedValue());
        Send($"world|{Fishing}|World|Fish per day|global");
        Assert.False(WorldRules.IsSetByWorld(rule));
        // Going back to "global" clears the world's hold, and the .cfg's 20 is the live value
        // again.
        Assert.Equal("20", rule.GetSerializedValue());
    }

    [Fact]
    public void UninstallsToTheTrashRestoresAndEmptiesIt()
    {
        Open();
        // A trailing 1 also removes the mod's .cfg, and restore brings both files back.
        Send($"uninstall|{Campfire}|1");
        Assert.False(File.Exists(Path.Combine(Plugins, "Campfire.dll")));
        Assert.False(File.Exists(Path.Combine(Game, "BepInEx", "config", Campfire + ".cfg")));
        Send("restore|" + View().GetProperty("trash")[0].GetProperty("id").GetString());
        Assert.True(File.Exists(Path.Combine(Plugins, "Campfire.dll")));
        Assert.Contains("Cooked items", Cfg(Campfire));
        Send($"uninstall|{Campfire}|0");
        Send("emptyTrash");
        // Emptying right after the second uninstall still leaves one entry; only after a restart
        // does emptyTrash remove it, and no .dll stays in the trash folder.
        Assert.Single(View().GetProperty("trash").EnumerateArray());
        Start();
        Open();
        Assert.DoesNotContain(View().GetProperty("mods").EnumerateArray(), mod => mod.GetProperty("guid").GetString() == Campfire);
        Send("emptyTrash");
        Assert.Empty(View().GetProperty("trash").EnumerateArray());
        Assert.Empty(Directory.GetFiles(Path.Combine(Game, "BepInEx", "ModManager", "trash"), "*.dll", SearchOption.AllDirectories));
    }

    [Fact]
    public void SavesUsesCopiesAndPastesProfiles()
    {
        Open();
        Settle();
        Send("profileSave|main");
        Send($"switch|{Campfire}|0");
        // profileShow followed by profileUse applies the saved profile, so Campfire returns to
        // Plugins.
        Send("profileShow|main");
        Send("profileUse");
        Assert.True(File.Exists(Path.Combine(Plugins, "Campfire.dll")));
        Send("profileCopy|main");
        var code = GUIUtility.systemCopyBuffer;
        Assert.Contains(".profileCopied(", Last);
        Send("profileDelete|main");
        Assert.Empty(View().GetProperty("profiles").GetProperty("saved").EnumerateArray());
        // The clipboard code is escaped before it joins the pipe-separated command. profileKeep
        // then saves the pasted profile under its name "main".
        Send("profilePaste|" + Uri.EscapeDataString(code));
        Send("profileKeep");
        Assert.Equal("main", View().GetProperty("profiles").GetProperty("saved")[0].GetProperty("name").GetString());
    }

    [Fact]
    public void ChecksTheInstallsHealth()
    {
        Open();
        var finding = View().GetProperty("health")[0];
        Assert.Equal("bepinex", finding.GetProperty("kind").GetString());
        // The first health finding is about BepInEx and reports the running BepInEx version as
        // found.
        Assert.Equal(BepInEx.Paths.BepInExVersion.ToString(), finding.GetProperty("found").GetString());
    }

    [Fact]
    public void ChecksEachModsFitAgainstTheGamesInteropAssemblies()
    {
        Open();
        // The fit is filled in later, so the test polls until it is no longer null.
        Until(() => Mod(Fishing).GetProperty("fit").ValueKind != JsonValueKind.Null);
        var fit = Mod(Fishing).GetProperty("fit");
        Assert.True(fit.GetProperty("checked").GetInt32() > 0);
        Assert.Equal(0, fit.GetProperty("missingCount").GetInt32());
        // Fit results are also written to fits.json.
        Assert.True(File.Exists(Path.Combine(Game, "BepInEx", "ModManager", "fits.json")));
    }

    [Fact]
    public void SendsModIconsAndBanners()
    {
        // Icons and banners are sent as PNG data URLs without the page being opened.
        Assert.StartsWith("data:image/png;base64,", Json("icons").GetProperty(Fishing).GetString());
        Assert.StartsWith("data:image/png;base64,", Json("banners").GetProperty(Fishing).GetString());
    }

    [Fact]
    public void FeedsTheItemPickersFromTheGamesTables()
    {
        Open();
        var items = Json("items");
        var wood = items.GetProperty("items")[0];
        // Items come from the game's tables: Wood has English and Chinese names, one use, and a
        // webicons icon path.
        Assert.Equal(("Wood", "木头", 1), (wood.GetProperty("en").GetString(), wood.GetProperty("zh").GetString(), wood.GetProperty("uses").GetInt32()));
        Assert.EndsWith("webicons/wood.png", wood.GetProperty("icon").GetString());
        Assert.Equal("Material", items.GetProperty("categories")[0].GetProperty("en").GetString());
    }

    [Fact]
    public void CopiesTheModListWithItsErrors()
    {
        Open();
        Send("copyList");
        Assert.Contains(".copied(true)", Script("copied"));
        // The copied list includes each mod's errors and its missing dependencies.
        Assert.Contains("Campfire Cooking: error: could not find the fuel table", GUIUtility.systemCopyBuffer);
        Assert.Contains("missing dependencies: com.example.lanternlib", GUIUtility.systemCopyBuffer);
    }

    [Fact]
    public void RunsSafeStartAndTheCulpritSearchAndSeesACrash()
    {
        Open();
        Send("safeStart");
        // Safe start moves Fishing.dll to Off, and after a quit and restart it is back in Plugins,
        // so safe start lasts one start.
        Assert.True(File.Exists(Path.Combine(Off, "Fishing.dll")));
        GameFolder.Quit();
        Start();
        Assert.True(File.Exists(Path.Combine(Plugins, "Fishing.dll")));
        Open();
        Send("planOk");
        // A start without GameFolder.Quit() is taken as a crash, which shows up as a lastCrash
        // array.
        Start();   // the game crashed
        Open();
        Assert.Equal(JsonValueKind.Array, View().GetProperty("startPlan").GetProperty("lastCrash").ValueKind);
        Send("findProblem");
        // findProblem turns Campfire off for the next start; answering the plan afterwards moves
        // the search to round 2.
        Assert.True(File.Exists(Path.Combine(Off, "Campfire.dll")));
        GameFolder.Quit();
        Start();
        Open();
        Send("planAnswer|1");
        var round = View().GetProperty("startPlan");
        Assert.Equal(("round", 2), (round.GetProperty("kind").GetString(), round.GetProperty("number").GetInt32()));
    }

    [Fact]
    public void OpensLinksAndQuits()
    {
        Open();
        Send($"link|{Fishing}|website");
        // The website link comes from the mod and is opened through Application.
        Assert.Equal("https://example.com/fishing", Application.Opened.Last());
        Send("quitGame");
        Assert.True(Application.IsQuitting);
        Start();
        Open();
        // After quitGame, the next start records no crash, unlike the start without a quit in the
        // safe-start test.
        Assert.Equal(System.Text.Json.JsonValueKind.Null, View().GetProperty("startPlan").GetProperty("lastCrash").ValueKind);
    }
}
