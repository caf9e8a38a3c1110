// A hand-made mod that needs Better Fishing, lists items of the game (the item picker), logs an
// error while it loads and takes updates from GitHub; the same file holds a second plug-in whose
// library is not installed.
using BepInEx;
using BepInEx.Configuration;
using BepInEx.Unity.IL2CPP;

[assembly: System.Reflection.AssemblyMetadata("ModManager.GitHub", "example/campfire")]

namespace Campfire;

[BepInPlugin("com.example.campfire", "Campfire Cooking", "0.3.0")]
[BepInDependency("com.example.fishing")]
public sealed class CampfirePlugin : BasePlugin
{
    public override void Load()
    {
        Config.Bind("Cooking", "Cooked items", "101,102", new ConfigDescription("What the campfire can cook.", null, "ModManager.Control=ItemList"));
        Log.LogError("could not find the fuel table, so campfires burn forever");
    }
}

[BepInPlugin("com.example.campfire.lanterns", "Campfire Lanterns", "0.1.0")]
[BepInDependency("com.example.lanternlib")]
public sealed class LanternsPlugin : BasePlugin
{
    public override void Load() { }
}
