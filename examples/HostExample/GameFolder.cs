// BepInEx's part for the Mods screen plug-in, on the stand-ins: a game folder with BepInEx laid out
// in it (the plug-in, ExiledToolkit and two hand-made mods in plugins, the game's interop assemblies),
// a start of the game (the chainloader loads and Loads every plug-in, then the game loads its
// tables), frames, and the page's messages.
using BepInEx.Logging;
using BepInEx.Unity.IL2CPP;
using ExiledToolkit.Web;
using GameCore.HotUpdate;
using UnityEngine;
using Il2CppList = Il2CppSystem.Collections.Generic.List<int>;

namespace HostExample;

public static class GameFolder
{
    public const string Prefix = "slmod|modmanager|";

    /// <summary>A game folder; with <paramref name="web"/>, update checks start on and ask the server there.</summary>
    public static void Lay(string game, Uri? web = null)
    {
        var bepInEx = Path.Combine(game, "BepInEx");
        void Put(string folder, params string[] files)
        {
            Directory.CreateDirectory(folder);
            foreach (var file in files) File.Copy(Path.Combine(AppContext.BaseDirectory, file), Path.Combine(folder, file), true);
        }
        Put(game);
        File.WriteAllText(Path.Combine(game, "Game.exe"), "");
        Put(Path.Combine(bepInEx, "core"), "BepInEx.Core.dll", "0Harmony.dll", "Il2CppInterop.Runtime.dll", "Mono.Cecil.dll", "SemanticVersioning.dll");
        Put(Path.Combine(bepInEx, "interop"), "HotUpdate.dll", "UnityEngine.CoreModule.dll", "Il2Cppmscorlib.dll");
        Put(Path.Combine(bepInEx, "plugins", "ModManager"), "ModManager.Adapters.dll", "ModManager.Core.dll");
        Put(Path.Combine(bepInEx, "plugins", "ExiledToolkit"), "ExiledToolkit.dll");
        Put(Path.Combine(bepInEx, "plugins"), "Fishing.dll", "Campfire.dll");
        // No run here reaches the internet: update checks start off, or ask the stand-in server at web.
        Directory.CreateDirectory(Path.Combine(bepInEx, "config"));
        File.WriteAllText(Path.Combine(bepInEx, "config", "com.dev.survivallog.modmanager.cfg"),
            web == null ? "[Updates]\nCheck for updates = false\n" : $"[Updates]\nCheck for updates = true\nWeb base address = {web}\n");
        // The game's item icons, as ExiledToolkit exports them.
        Directory.CreateDirectory(Path.Combine(bepInEx, "cache", "webicons"));
        using var icon = typeof(Fishing.FishingPlugin).Assembly.GetManifestResourceStream("icon.png")!;
        using var wood = File.Create(Path.Combine(bepInEx, "cache", "webicons", "wood.png"));
        icon.CopyTo(wood);
    }

    /// <summary>A start of the game: BepInEx loads the plug-ins, then the game loads its tables.</summary>
    public static void Start(string game)
    {
        foreach (var listener in Logger.Listeners.ToList()) listener.Dispose();
        Logger.Listeners.Clear();
        Frames.Reset();
        ExiledToolkit.Host.Reset();
        new HarmonyLib.Harmony("host").UnpatchAll();
        ConfigManager.Instance = null;
        IL2CPPChainloader.Instance = new IL2CPPChainloader();
        IL2CPPChainloader.Instance.Initialize(Path.Combine(game, "Game.exe"));
        IL2CPPChainloader.Instance.Execute();

        // The game's tables live in IL2CPP memory, in the classes GameAssembly has for them.
        GameClasses.Register();
        var config = new ConfigManager
        {
            _Config_Item_Dict = new(), _Config_ProductionList_Dict = new(), _Config_Language_Dict = new(), _Config_Action_Dict = new(),
        };
        void Item(int id, string key, string english, string chinese, string icon, ItemCategory category)
        {
            config._Config_Item_Dict.Add(id, new Config_Item { ID = id, ItemName = key, WebIcon = icon, Category = (int)category, weight = 500, price = 3 });
            config._Config_Language_Dict.Add(key, new Config_Language { ID = key, English = english, Chinese = chinese });
        }
        Item(101, "Item_Wood", "Wood", "木头", "wood", ItemCategory.Material);
        Item(102, "Item_Fish", "Fish", "鱼", "fish", ItemCategory.Food);
        Item(103, "Item_GrilledFish", "Grilled fish", "烤鱼", "", ItemCategory.Food);
        var product = new Il2CppList();
        product.Add(103);
        var materials = new Il2CppList();
        materials.Add(101);
        materials.Add(102);
        config._Config_ProductionList_Dict.Add(1, new Config_ProductionList { ID = 1, ProductID = product, MaterialList = materials });
        config._Config_Action_Dict.Add(1, new Config_Action { ID = 1, ActionName = "Chop", WebIcon = "axe", Duration = 4, Kind = ActionKind.Gather });
        config._Config_Action_Dict.Add(2, new Config_Action { ID = 2, ActionName = "Grill", WebIcon = "fire", Duration = 10, Kind = ActionKind.Cook });
        ConfigManager.Instance = config;
        config.InitTowerWaveRewardTiers();
    }

    public static void Tick(int frames = 1, params KeyCode[] keys)
    {
        for (var i = 0; i < frames; i++) Frames.Tick(1 / 60f, i == 0 ? keys : []);
    }

    /// <summary>What the page's script posts, as the page posts it; a frame takes it in.</summary>
    public static void Send(string command)
    {
        PageInbox.Post(Prefix + command);
        Tick();
    }

    /// <summary>The Mods page in the stand-in browser, with every script it was told to run.</summary>
    public static WebPage Page => WebPage.Pages.Last(page => page.Name == "modmanager");

    /// <summary>The player closes the game the normal way.</summary>
    public static void Quit()
    {
        Application.Quit();
        Tick();
    }
}
