using System.IO;
using AGD.Modding;
using AGD.ModAPI;
using UnityEngine;

namespace MenuModExample
{
    // A crate's own script in the game: the stat hooks reach its health.
    public class Breakable : MonoBehaviour { public float health = 50; }

    // The Crates mod's own plug-in: its crate is in the design data already, its perk it adds through the loader.
    public class CratesPlugin
    {
        public void OnEnable(IModContext context)
        {
            var perk = ScriptableObject.CreateInstance<Game.Perk>();
            perk.name = context.ModId + "_Sturdy";
            context.RegisterPerk("Sturdy", perk, new ModPerkMetadata { Title = "Sturdy crates" });
        }
        public void OnDisable() { }
    }

    // What the game has when its loader starts mods: a game folder with Mods/ (copied from this example), Steam, the
    // main menu scene, the design database (a Sword, the Crates mod's crate, one perk) with a crate already in the
    // scene, and the scan.
    public class ExampleGame
    {
        public string Root, ModsFolder;
        public GameDesignData Design;
        public Items.Item Crate;
        public GameObject LiveCrate;

        public static ExampleGame Start(string root)
        {
            StandIn.Reset();
            StandIn.DataPath = Path.Combine(root, "persistent");
            Steamworks.SteamAPI.Init();
            Menus.MainMenuScene.Load();
            var g = new ExampleGame { Root = root, ModsFolder = Path.Combine(root, "Mods") };
            if (Directory.Exists(g.ModsFolder)) Directory.Delete(g.ModsFolder, true);
            Copy(Path.Combine(System.AppContext.BaseDirectory, "Mods"), g.ModsFolder);

            var sword = new GameObject("Sword");
            sword.AddComponent<MeshFilter>().sharedMesh = new Mesh { name = "Blade" };
            sword.AddComponent<MeshRenderer>().sharedMaterial = new Material(Shader.Find("Universal Render Pipeline/Lit")) { name = "Steel" };
            var crate = new GameObject("crates_Crate");
            new GameObject("Body").transform.SetParent(crate.transform, false);
            crate.transform.Find("Body").gameObject.AddComponent<Breakable>();
            g.Crate = Item("crates_Crate", StandIn.Asset(crate));
            g.Design = ScriptableObject.CreateInstance<GameDesignData>();
            g.Design.itemList.Add(Item("Sword", StandIn.Asset(sword)));
            g.Design.itemList.Add(g.Crate);
            var perk = ScriptableObject.CreateInstance<Game.Perk>();
            perk.name = "Extra Health";
            g.Design.perks.Add(perk);
            DisputeLib.GameSingleton.GameDesignData = g.Design;
            g.LiveCrate = Object.Instantiate(crate);
            LocalModProvider.Scan(g.ModsFolder);
            return g;
        }

        static Items.Item Item(string name, GameObject prefab)
        {
            var i = ScriptableObject.CreateInstance<Items.Item>();
            i.name = name;
            i.prefab = prefab;
            return i;
        }

        static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            foreach (var f in Directory.GetFiles(from)) File.Copy(f, Path.Combine(to, Path.GetFileName(f)));
            foreach (var d in Directory.GetDirectories(from)) Copy(d, Path.Combine(to, Path.GetFileName(d)));
        }

        public DiscoveredMod Mod(string id) => System.Linq.Enumerable.First(LocalModProvider.Mods, m => m.ModId == id);

        /// <summary>The loader enables a mod's plug-in: the one given, else the menu mod's entry.</summary>
        public LoadedModPlugin Enable(string id, object plugin = null) => ModAssemblyLoader.Enable(Mod(id), plugin ?? new ModManager.ModEntry());

        public float Health(GameObject crate) => crate.transform.Find("Body").GetComponent<Breakable>().health;
    }
}
