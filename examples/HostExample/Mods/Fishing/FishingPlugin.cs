// A hand-made mod: settings of every kind (a range, a flag, a list of choices applied live, a key,
// a world rule), an icon and a banner, a GitHub repository and changelog for updates, and a patch on
// the game's table load.
using System.Reflection;
using BepInEx;
using BepInEx.Configuration;
using BepInEx.Unity.IL2CPP;
using ExiledToolkit;
using GameCore.HotUpdate;
using HarmonyLib;
using UnityEngine;

[assembly: AssemblyMetadata("ModManager.Description", "Bigger catches and golden fish.")]
[assembly: AssemblyMetadata("ModManager.Icon", "icon.png")]
[assembly: AssemblyMetadata("ModManager.Banner", "banner.png")]
[assembly: AssemblyMetadata("ModManager.Website", "https://example.com/fishing")]
[assembly: AssemblyMetadata("ModManager.GitHub", "example/fishing")]
[assembly: AssemblyMetadata("ModManager.Changelog", "https://github.com/example/fishing/blob/HEAD/CHANGELOG.md")]

namespace Fishing;

[BepInPlugin("com.example.fishing", "Better Fishing", "1.2.0")]
[BepInDependency("com.dev.survivallog.exiledtoolkit")]
public sealed class FishingPlugin : BasePlugin
{
    public override void Load()
    {
        Config.Bind("Catch", "Size", 5, new ConfigDescription("How big the fish are.", new AcceptableValueRange<int>(1, 10)));
        Config.Bind("Catch", "Golden fish", false, "Whether golden fish bite.");
        LiveSettings.Watch(Config.Bind("Catch", "Bait", "worm", new ConfigDescription("What the hook carries.", new AcceptableValueList<string>("worm", "fly", "bread"))), bait => Log.LogInfo("bait is now " + bait));
        Config.Bind("Keys", "Cast", KeyCode.C, "The key that casts the line.");
        WorldRules.Register(Config.Bind("World", "Fish per day", 20, new ConfigDescription("How many fish a day may bite.", null, "ModManager.WorldRule")));
        new Harmony("com.example.fishing").Patch(typeof(ConfigManager).GetMethod(nameof(ConfigManager.InitTowerWaveRewardTiers))!,
            postfix: new HarmonyMethod(typeof(FishingPlugin).GetMethod(nameof(AfterTables))!));
    }

    public static void AfterTables(ConfigManager __instance) { }
}
