/*
 * Integration tests that start an example game in a fresh temporary folder, enable mods through
 * the mod loader, and check each job of the menu mod and the kit. The covered jobs are options
 * read, saved and published, stat hooks on prefabs and live copies, lobby sync of host values, and
 * the kit's texture, bundle, model, animation, sound, light and perk helpers with their cleanup
 * when the mod stops. WithGame owns the game folder and every plugin it enabled, and stops them
 * all before deleting the folder. The tests share static game and option state, so the assembly
 * turns off parallel test runs.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AGD.Modding;
using AGDKit;
using FishNet.Managing;
using MenuModExample;
using ModManager;
using UnityEngine;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MenuMod.Tests
{
    // A fresh game folder as the example lays it out; mods are enabled by the loader, as the example does.
    public abstract class WithGame : IDisposable
    {
        /// <summary>
        /// The example game, rooted in a folder that Dispose deletes recursively.
        /// </summary>
        protected readonly ExampleGame Game;
        /// <summary>
        /// Kept so a test can disable the menu mod and enable it again.
        /// </summary>
        protected LoadedModPlugin Menu;
        /// <summary>
        /// Plugins this fixture enabled and has not yet disabled, which Dispose stops.
        /// </summary>
        readonly List<LoadedModPlugin> _on = new List<LoadedModPlugin>();

        protected WithGame()
        {
            // A new guid per test keeps the folders apart, so no saved options carry over between
            // tests.
            var root = Path.Combine(Path.GetTempPath(), "menumod-tests", Guid.NewGuid().ToString("N"));
            Game = ExampleGame.Start(root);
        }
        protected LoadedModPlugin Enable(string id = "modmanager", object plugin = null)
        {
            // A null result means loading failed, and the loader's last error becomes the
            // exception message.
            var p = Game.Enable(id, plugin) ?? throw new Exception(ModAssemblyLoader.LastLoadError);
            _on.Add(p);
            // One tick lets the newly enabled plugin run before the test inspects its effects.
            StandIn.Tick();
            return p;
        }
        /// <summary>
        /// Removing the plugin from the list first means Dispose will not disable it a second time.
        /// </summary>
        protected void Disable(LoadedModPlugin p) { _on.Remove(p); ModAssemblyLoader.Disable(p); StandIn.Tick(); }
        /// <summary>
        /// The list is copied because Disable removes from it during the loop, and the folder is
        /// deleted only after every plugin has stopped.
        /// </summary>
        public void Dispose() { foreach (var p in _on.ToList()) Disable(p); Directory.Delete(Game.Root, true); }
        /// <summary>
        /// Single throws on a missing or repeated key, so a mistyped key fails the test.
        /// </summary>
        internal static OptionDef Def(string key) => Options.Defs.Single(d => d.Key == key);
    }

    // Each job from the entry's start.
    public class JobTests : WithGame
    {
        [Fact]
        public void OptionsAreReadSavedReadBackAndPublished()
        {
            Menu = Enable();
            // Ids are sorted so the check does not depend on definition order.
            Assert.Equal(new[] { "carrySpeed", "crateHealth", "sparks", "style" }, Options.For("crates").Select(d => d.Id).OrderBy(x => x));
            Options.SetOwn(Def("crates.style"), "metal");
            StandIn.Frames(60);     // saved shortly after the change
            // Saved options live under the game's data path by mod id, not in the mod's own
            // folder.
            var saved = Path.Combine(StandIn.DataPath, "ModData", "modmanager", "options.json");
            Assert.Contains("\"crates.style\": \"metal\"", File.ReadAllText(saved));
            // Re-enabling drops in-memory state, so "metal" must come back from the saved file.
            Disable(Menu);
            Menu = Enable();
            Assert.Equal("metal", Options.Own(Def("crates.style")));
            // The published map also holds values never changed, such as sparks at its default of
            // true.
            var published = (Dictionary<string, string>)AppDomain.CurrentDomain.GetData("agd.options");
            Assert.Equal("metal", published["crates.style"]);
            Assert.Equal("true", published["crates.sparks"]);
        }

        [Fact]
        public void StatHooksChangePrefabAndLiveCopiesAndUnloadRestores()
        {
            Menu = Enable();
            // Effects apply as soon as values are set, with no frames in between.
            Options.SetOwn(Def("crates.crateHealth"), "120");
            Options.SetOwn(Def("crates.carrySpeed"), "1.5");
            Assert.Equal(120f, Game.Health(Game.Crate.prefab));
            Assert.Equal(120f, Game.Health(Game.LiveCrate));      // the Breakable sits on a child of the copy
            Assert.Equal(1.5f, Game.Crate.speedModifier);
            // Stopping the menu mod restores the original health of 50 and speed of 1 on the
            // prefab and the live copy alike.
            Disable(Menu);
            Assert.Equal(50f, Game.Health(Game.Crate.prefab));
            Assert.Equal(50f, Game.Health(Game.LiveCrate));
            Assert.Equal(1f, Game.Crate.speedModifier);
        }

        [Fact]
        public void LobbySyncBroadcastsAsHostAppliesAsClientDropsOnLeaving()
        {
            Menu = Enable();
            // Starting both client and server makes this game the host, and the added remote
            // client records what it is sent.
            var nm = new GameObject("NetworkManager").AddComponent<NetworkManager>();
            nm.ClientManager.StartConnection();
            nm.ServerManager.StartConnection();
            var friend = nm.ServerManager.AddRemoteClient();
            Options.SetOwn(Def("crates.crateHealth"), "80");
            Options.SetOwn(Def("crates.sparks"), "false");      // local: never sent
            // Forty frames give the host time to broadcast, and the last packet is its latest set
            // of values.
            StandIn.Frames(40);
            var packet = friend.Received.Last();

            nm.ServerManager.StopConnection();                   // now in someone else's lobby
            StandIn.Tick();
            // The own value changes to 30 after the packet was captured, so the host's 80 must win
            // while it is delivered.
            Options.SetOwn(Def("crates.crateHealth"), "30");
            nm.ClientManager.Deliver(packet);
            Assert.True(Options.FromHost);
            Assert.Equal("80", Options.Effective(Def("crates.crateHealth")));
            Assert.Equal(80f, Game.Health(Game.LiveCrate));
            // Sparks is local and never sent, so the own false still applies.
            Assert.Equal("false", Options.Effective(Def("crates.sparks")));

            // Leaving the lobby drops the host's values, and the own 30 is in effect again.
            nm.ClientManager.StopConnection();
            StandIn.Tick();
            Assert.False(Options.FromHost);
            Assert.Equal("30", Options.Effective(Def("crates.crateHealth")));
        }

        [Fact]
        public void KitCallsReachTheirResultsAndCleanUpOnShutdown()
        {
            // Enabling crates makes it the kit's current mod id.
            var crates = Enable("crates");
            Assert.Equal("crates", Kit.ModId);
            var tex = Art.Texture("crate.png");
            Assert.Equal((4, 2), (tex.width, tex.height));
            Assert.Equal(Color.red, tex.GetPixel(0, 1));                       // PNG's top row is the texture's top
            Assert.Equal(Color.blue, tex.GetPixel(0, 0));
            Assert.Equal(4f, Art.Sprite("crate.png", 2f).rect.width);
            Assert.False(Art.Texture("crate.png", linear: true) != tex);       // cached by path

            var bundle = Bundles.Load("crate.bundle");
            var prefab = bundle.Prefab("Crate");
            var mats = prefab.GetComponentsInChildren<Renderer>(true).Select(r => r.sharedMaterial).ToList();
            // Both renderers end on the URP Lit shader, and the first keeps the bundle's base
            // colour.
            Assert.Equal(new[] { "Universal Render Pipeline/Lit", "Universal Render Pipeline/Lit" }, mats.Select(m => m.shader.name));
            Assert.Equal(new Color(0.6f, 0.4f, 0.2f), mats[0].GetColor("_BaseColor"));
            Assert.Equal(0.8f, bundle.Clip("Lift").length);

            var obj = Models.LoadObj("crate.obj");
            var mesh = obj.GetComponent<MeshFilter>().sharedMesh;
            Assert.Equal((2, 36), (mesh.subMeshCount, mesh.triangles.Length));   // six quads, two materials
            var wood = obj.GetComponent<MeshRenderer>().sharedMaterials[0];
            // The base map width of 4 is crate.png's, and a smoothness of 0.2 means the material
            // file gave 0.8.
            Assert.Equal((new Color(0.6f, 0.4f, 0.2f), 0.2, 4), (wood.GetColor("_BaseColor"), Math.Round(wood.GetFloat("_Smoothness"), 3), wood.GetTexture("_BaseMap").width));   // smoothness = 1 - Pr
            // The built box gets a renderer but no collider, and its bounds equal the given size
            // of 2 × 2 × 2.
            var box = new ModelBuilder("Stack").Box(Models.Material(Color.white), Vector3.up, Vector3.one * 2);
            Assert.Null(box.GetComponent<Collider>());
            Assert.Equal(new Vector3(2, 2, 2), box.GetComponent<Renderer>().bounds.size);

            var idle = new AnimationClip { name = Anim.Slots.Idle };
            // The crate's controller holds the idle clip in a state called Held, which gives the
            // override a slot to replace.
            Game.Crate.OverrideController = new AnimatorOverrideController(StandIn.Controller("Held", idle));
            var mine = new AnimationClip { name = "Cradle" };
            // The Idle slot maps to the new clip, so indexing with the original idle clip returns
            // the replacement. Anim.Clip still finds the original under the prefixed weapon name
            // crates_Crate.
            var oc = Anim.Override(Game.Crate.OverrideController, new Dictionary<string, AnimationClip> { [Anim.Slots.Idle] = mine }, "Mine");
            Assert.Equal(mine, oc[idle]);
            Assert.Equal(idle, Anim.Clip("crates_Crate", Anim.Slots.Idle));

            var ch = Sfx.Play2D("thud.wav", 0.5f);
            ch.getChannelGroup(out var group);
            group.getName(out var bus, 64);
            ch.getVolume(out var vol);
            // The sound plays at half volume on the SFX_UI group and reports that it is playing.
            Assert.Equal(("SFX_UI", 0.5f, true), (bus, vol, Sfx.IsPlaying(ch)));
            Assert.Equal(LightType.Point, Lights.Point(prefab.transform, Color.cyan).type);

            // A registered perk gets the mod-id prefix, joins the game's perk list, and is
            // recorded with its title in the mod's context.
            var perk = ModPerks.New<Game.Perk>("Sturdy").Title("Sturdy crates").Chance(2f).Register();
            Assert.Equal("crates_Sturdy", perk.name);
            Assert.Contains(perk, Game.Design.perks);
            Assert.Equal("Sturdy crates", crates.Context.Perks.Single().Metadata.Title);
            // A double is given for a float field and read back as 3.
            Reflect.Set(perk, "chanceModifier", 3.0);
            Assert.Equal(3f, Reflect.Get<float>(perk, "chanceModifier"));

            // Stopping the mod unloads its bundles, stops its sounds and removes its AGDKit_crates
            // object.
            Disable(crates);
            Assert.Empty(AssetBundle.GetAllLoadedAssetBundles());
            Assert.False(Sfx.IsPlaying(ch));
            Assert.Null(GameObject.Find("AGDKit_crates"));

            // A bundle another mod loaded is reused, and stays loaded when this mod stops.
            crates = Enable("crates");
            // A bundle loaded straight from the mod's asset path stands for one loaded by another
            // mod. Unloading it at the end leaves no bundle for the next test.
            var other = AssetBundle.LoadFromFile(Kit.Asset("crate.bundle"));
            Assert.Same(other, Bundles.Load("crate.bundle").Bundle);
            Disable(crates);
            Assert.Equal(new[] { other }, AssetBundle.GetAllLoadedAssetBundles());
            other.Unload(false);
        }
    }
}
