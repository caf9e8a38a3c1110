using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AGD.Modding;
using MenuModExample;
using UnityEngine;

// The loader's part: the mods folder is scanned, the menu mod is enabled with its context, the game runs a few
// frames, the mod is disabled. The player's saved choice (crate health 120) sits in the menu mod's data folder.
var root = args.Length > 0 ? args[0] : Path.Combine(Path.GetTempPath(), "menumod-example");
var game = ExampleGame.Start(root);
var saved = Path.Combine(StandIn.DataPath, "ModData", "modmanager", "options.json");
if (!File.Exists(saved))
{
    Directory.CreateDirectory(Path.GetDirectoryName(saved));
    File.WriteAllText(saved, "{ \"crates.crateHealth\": \"120\" }");
}
foreach (var m in LocalModProvider.Mods) Console.WriteLine($"found {m.ModId} v{m.Version} in {m.RootPath} (enabled: {m.IsEnabled})");

var menu = game.Enable("modmanager") ?? throw new Exception(ModAssemblyLoader.LastLoadError);
StandIn.Frames(3);
var published = (Dictionary<string, string>)AppDomain.CurrentDomain.GetData("agd.options");
Console.WriteLine("options published for other mods (agd.options):");
foreach (var kv in published.OrderBy(k => k.Key)) Console.WriteLine($"  {kv.Key} = {kv.Value}");
Console.WriteLine($"crate health: prefab {game.Health(game.Crate.prefab)}, live crate {game.Health(game.LiveCrate)}");

ModAssemblyLoader.Disable(menu);
StandIn.Tick();
Console.WriteLine($"after disable: crate health prefab {game.Health(game.Crate.prefab)}, live crate {game.Health(game.LiveCrate)}; "
                  + $"agd.options {(AppDomain.CurrentDomain.GetData("agd.options") == null ? "withdrawn" : "still set")}");
Console.WriteLine("saved options: " + saved);
