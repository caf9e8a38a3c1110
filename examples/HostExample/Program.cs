// Runs the Mods screen plug-in the way BepInEx and the game would, on the stand-ins, and prints
// what the page was told and what changed on disk. Usage: HostExample [game folder].
using HostExample;
using UnityEngine;

// Lays out a fresh game folder, starts BepInEx and the game's tables on it, then drives the Mods
// page through frames and posted page messages, printing what the page ran or what changed on disk
// after each step. Each Send posts one message and ticks one frame, so the file checks right after
// it see that message's effect.
var game = Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "modmanager-example"));
// Deleting the old folder keeps the off folder and trash counts below to this run's changes.
if (Directory.Exists(game)) Directory.Delete(game, true);
GameFolder.Lay(game);
GameFolder.Start(game);
var plugins = Path.Combine(game, "BepInEx", "plugins");
var loaded = BepInEx.Unity.IL2CPP.IL2CPPChainloader.Instance;
Console.WriteLine($"BepInEx loaded {string.Join(", ", loaded.Plugins.Values)}; refused: {string.Join(" / ", loaded.DependencyErrors)}");

void Show(string what)
{
    // With no script yet the empty string stands in, and at most 160 characters are printed.
    var script = GameFolder.Page.Scripts.LastOrDefault() ?? "";
    Console.WriteLine($"{what}: the page ran {GameFolder.Page.Scripts.Count} scripts; the last: {script[..Math.Min(160, script.Length)]}...");
}

GameFolder.Tick(3);
GameFolder.Send("ready");
// F8 is the default of the plug-in's Open key setting.
GameFolder.Tick(1, KeyCode.F8);
Show("F8 opens the Mods screen");
GameFolder.Send("set|com.example.fishing|Catch|Size|8");
Console.WriteLine("Size is now: " + File.ReadAllLines(Path.Combine(game, "BepInEx", "config", "com.example.fishing.cfg")).First(line => line.StartsWith("Size")));
GameFolder.Send("switch|com.example.campfire|0");
Console.WriteLine("Campfire.dll turned off: in plugins " + File.Exists(Path.Combine(plugins, "Campfire.dll")) + ", in the off folder " + File.Exists(Path.Combine(game, "BepInEx", "ModManager", "off", "Campfire.dll")));
GameFolder.Send("profileSave|fishing only");
GameFolder.Send("copyList");
Console.WriteLine("Copied mod list:\n" + GUIUtility.systemCopyBuffer);
GameFolder.Send("uninstall|com.example.fishing|1");
// Trash entries may sit in subfolders, so every depth is searched.
Console.WriteLine("Fishing.dll uninstalled to the trash: " + Directory.GetFiles(Path.Combine(game, "BepInEx", "ModManager", "trash"), "*.dll", SearchOption.AllDirectories).Length + " dll in the trash");
GameFolder.Tick(1, KeyCode.Escape);
GameFolder.Send("close");
Show("closed");
GameFolder.Quit();
Console.WriteLine("Game closed; the log is at " + Path.Combine(game, "BepInEx", "LogOutput.log"));
