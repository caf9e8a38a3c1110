using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AGD.Modding;
using MenuModExample;
using TMPro;
using UnityEngine;
using UnityEngine.UI;

// The loader's part: the mods folder is scanned, the Crates mod and the menu mod are enabled with their contexts, the
// game runs a few frames, the MODS button of the main menu is clicked, the mod is disabled. The player's saved choice
// (crate health 120) sits in the menu mod's data folder; Steam's friends are read from $STEAMWORKS_FRIENDS.
var root = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "menumod-example");
if (Environment.GetEnvironmentVariable("STEAMWORKS_FRIENDS") == null)
{
    Directory.CreateDirectory(root);
    File.WriteAllText(Path.Combine(root, "steam-friends.txt"), "76561198000000001\tAda\n76561198000000002\tBea\n");
    Environment.SetEnvironmentVariable("STEAMWORKS_FRIENDS", Path.Combine(root, "steam-friends.txt"));
}
var game = ExampleGame.Start(root);
var saved = Path.Combine(StandIn.DataPath, "ModData", "modmanager", "options.json");
if (!File.Exists(saved))
{
    Directory.CreateDirectory(Path.GetDirectoryName(saved));
    File.WriteAllText(saved, "{ \"crates.crateHealth\": \"120\" }");
}
foreach (var m in LocalModProvider.Mods) Console.WriteLine($"found {m.ModId} v{m.Version} in {m.RootPath} (enabled: {m.IsEnabled})");

game.Enable("crates", new CratesPlugin());
var menu = game.Enable("modmanager") ?? throw new Exception(ModAssemblyLoader.LastLoadError);
StandIn.Frames(3);
var published = (Dictionary<string, string>)AppDomain.CurrentDomain.GetData("agd.options");
Console.WriteLine("options published for other mods (agd.options):");
foreach (var kv in published.OrderBy(k => k.Key)) Console.WriteLine($"  {kv.Key} = {kv.Value}");
Console.WriteLine($"crate health: prefab {game.Health(game.Crate.prefab)}, live crate {game.Health(game.LiveCrate)}");

var layout = GameObject.Find("Canvases").transform.Find("Main/VerticalLayoutGroup");
Console.WriteLine("main menu: " + string.Join(" | ", layout.Cast<Transform>().Select(t => t.GetComponentInChildren<TMP_Text>().text)));
layout.Find("Mods Main Menu Button").GetComponent<Button>().onClick.Invoke();
StandIn.Tick();
var page = GameObject.Find("Canvases").transform.Find("Mods");
Console.WriteLine("MODS page (its texts, top to bottom):");
foreach (var t in page.GetComponentsInChildren<TMP_Text>()) if (t.text != "") Console.WriteLine("  " + t.text);

ModAssemblyLoader.Disable(menu);
StandIn.Tick();
Console.WriteLine($"after disable: crate health prefab {game.Health(game.Crate.prefab)}, live crate {game.Health(game.LiveCrate)}; "
                  + $"agd.options {(AppDomain.CurrentDomain.GetData("agd.options") == null ? "withdrawn" : "still set")}");
Console.WriteLine("saved options: " + saved);
