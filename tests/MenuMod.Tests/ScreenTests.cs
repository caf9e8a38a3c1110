/*
 * UI tests that build the main menu with the Crates mod and the menu mod running, then drive the
 * MODS page with pointer clicks on its controls. They check the shown text, the mod files on disk,
 * and the option, tier and pending-change stores. WithMenu enables Crates with its own plug-in
 * before the menu mod, and gives helpers that find rows and buttons by name or label and collect
 * the text shown under them. ScreenTests walks each job of the page as a player would, and
 * ScreenRuleTests checks the rules behind it: the queue of mod changes, perk tiers across lobby
 * sync, and the rarity option each weapon gets.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using AGD.Modding;
using FishNet.Managing;
using MenuModExample;
using ModManager;
using Newtonsoft.Json.Linq;
using TMPro;
using UnityEngine;
using UnityEngine.EventSystems;
using UnityEngine.UI;
using Xunit;
using Perk = Game.Perk;
using PerkCategory = Game.PerkCategory;

namespace MenuMod.Tests
{
    // The Crates mod running with its own plug-in, the menu mod enabled, the main menu built.
    public abstract class WithMenu : WithGame
    {
        protected LoadedModPlugin Crates;
        /// <summary>
        /// Crates is enabled before the menu mod, with a CratesPlugin instance as its plug-in.
        /// </summary>
        protected WithMenu() { Crates = Enable("crates", new CratesPlugin()); Menu = Enable(); }

        /// <summary>
        /// Both are looked up anew on each use, so they follow a menu rebuilt by a scene reload.
        /// </summary>
        protected static Transform Layout => GameObject.Find("Canvases").transform.Find("Main/VerticalLayoutGroup");
        protected static Transform Page => GameObject.Find("Canvases").transform.Find("Mods");
        internal static ModsPage Mods => Page.GetComponent<ModsPage>();
        /// <summary>
        /// A press on the MODS button, then one tick for the page to react.
        /// </summary>
        protected static void Open() { Press(Layout.Find("Mods Main Menu Button").gameObject); StandIn.Tick(); }
        // A left click as the event system delivers it (a control that is not interactable ignores it).
        protected static void Press(GameObject go) => ExecuteEvents.Execute(go, new PointerEventData(EventSystem.current), ExecuteEvents.pointerClickHandler);
        /// <summary>
        /// The first button whose child text equals the label exactly. First throws when none
        /// matches, so a missing button fails the test.
        /// </summary>
        protected static void Click(string label) => Press(Page.GetComponentsInChildren<Button>().First(b => b.GetComponentInChildren<TMP_Text>()?.text == label).gameObject);
        protected static Transform Row(string name) => Page.GetComponentsInChildren<Transform>().First(t => t.name == name);
        /// <summary>
        /// Checkboxes are buttons named Checkbox, and the first one under the row is pressed.
        /// </summary>
        protected static void Tick(Transform row) => Press(row.GetComponentsInChildren<Button>().First(b => b.name == "Checkbox").gameObject);
        /// <summary>
        /// Every text under the page, or under a given row, joined by newlines in hierarchy order.
        /// This is the text the Contains checks match against.
        /// </summary>
        protected static string Shown(Transform under = null) => string.Join("\n", (under ?? Page).GetComponentsInChildren<TMP_Text>().Select(t => t.text));

        // Read-only for root too: file modes and, where root ignores them, the immutable flag.
        protected static void ReadOnly(string file, bool on)
        {
            // The write bit goes before the immutable flag is set and comes back only after the
            // flag is cleared, because the mode of an immutable file cannot be changed.
            if (on) File.SetUnixFileMode(file, UnixFileMode.UserRead);
            // A missing chattr or a failed start is swallowed, and the file mode alone then
            // applies.
            try { Process.Start("chattr", (on ? "+i " : "-i ") + file)?.WaitForExit(); } catch (Exception) { }
            if (!on) File.SetUnixFileMode(file, UnixFileMode.UserRead | UnixFileMode.UserWrite);
        }
    }

    // Each job of the MODS page, clicked through as a player does.
    public class ScreenTests : WithMenu
    {
        [Fact]
        public void ModsButtonSitsBetweenCreditsAndQuitOpensThePageAndIsNotDoubledOnReload()
        {
            // The five buttons in order, each named with the suffix " Main Menu Button".
            Assert.Equal(new[] { "Play", "Settings", "Credits", "Mods", "Quit" }.Select(n => n + " Main Menu Button"), Layout.Cast<Transform>().Select(t => t.name));
            var mods = Layout.Find("Mods Main Menu Button").GetComponent<Button>();
            // Moving down from Credits lands on MODS, and the button's label reads MODS.
            Assert.Equal((mods, "MODS"), (Layout.Find("Credits Main Menu Button").GetComponent<Button>().navigation.selectOnDown, mods.GetComponentInChildren<TMP_Text>().text));
            Open();
            // Opening shows the page and hides the main layout.
            Assert.Equal((true, false), (Page.gameObject.activeSelf, Layout.gameObject.activeInHierarchy));
            // Reloading the scene rebuilds the menu, and a few frames later there must still be
            // exactly one MODS button.
            Menus.MainMenuScene.Load();
            StandIn.Frames(3);
            Assert.Single(Layout.Cast<Transform>(), t => t.name == "Mods Main Menu Button");
        }

        [Fact]
        public void PageListsTheBaseGameAndTheModsWithTheirStatusAndShowsTheSelectedOnesAbout()
        {
            // A folder whose mod.json is not JSON still counts as installed: the menu mod, Crates
            // and this one make 3, of which 2 run.
            Directory.CreateDirectory(Path.Combine(Game.ModsFolder, "broken"));
            File.WriteAllText(Path.Combine(Game.ModsFolder, "broken", "mod.json"), "{ not json");
            LocalModProvider.Scan(Game.ModsFolder);
            Open();
            Assert.Contains("3 installed, 2 running\nBase Game", Shown());
            Assert.Contains("Crates\nv0.3.1    RUNNING", Shown());
            // Rows are selected by pressing their Face child.
            Press(Row("Mod broken").Find("Face").gameObject);
            Assert.Contains("BROKEN\nContent hash", Shown());
            Assert.Contains("Can't load: mod.json unreadable", Shown());
            Press(Row("Mod crates").Find("Face").gameObject);
            var crates = Game.Mod("crates");
            // The about panel shows the first 12 characters of the content hash, the mod's folder
            // and an OPEN FOLDER button, and it ends with the weapon and perk lists.
            Assert.Contains($"RUNNING\nContent hash  {crates.ContentHash.Substring(0, 12)}\n{crates.RootPath}\nOPEN FOLDER", Shown());
            Assert.EndsWith("WEAPONS (1)\nCrate\nPERKS (1)\nSturdy", Shown());
        }

        [Fact]
        public void PartyCodeIsTheSameForTheSameModsAndDiffersOtherwise()
        {
            // The code is the only text of two groups of four hex digits. BACK leaves the page so
            // the next Open rebuilds it.
            string Code() { Open(); var c = Page.GetComponentsInChildren<TMP_Text>().Single(t => Regex.IsMatch(t.text, "^[0-9A-F]{4}-[0-9A-F]{4}$")).text; Click("BACK"); return c; }
            var both = Code();
            Disable(Crates);
            var menuOnly = Code();
            Crates = Enable("crates", new CratesPlugin());
            // Enabling Crates again must give back the first code, while the menu-only code
            // differs.
            Assert.Equal(both, Code());
            Assert.NotEqual(both, menuOnly);
        }

        [Fact]
        public void ModsAreTickedOffAndOnUndoneAndAppliedAndAReadOnlyFolderIsReported()
        {
            Open();
            var file = Path.Combine(Game.Mod("crates").RootPath, "mod.json");
            var before = File.ReadAllText(file);
            // Ticking queues the change without touching mod.json.
            Tick(Row("Mod crates"));
            Assert.Contains("v0.3.1    OFF AFTER RESTART", Shown());
            Assert.Contains("1 change pending.", Shown());
            Click("UNDO");
            Assert.DoesNotContain("AFTER RESTART", Shown());
            Tick(Row("Mod crates"));
            ReadOnly(file, true);
            // With mod.json read-only, applying fails: the page names the mod, the file is
            // unchanged and the game does not quit.
            try { Click("APPLY & QUIT"); } finally { ReadOnly(file, false); }
            Assert.Contains("Couldn't save: Crates. The game's Mods folder may be read-only", Shown());
            Assert.Equal((before, 0), (File.ReadAllText(file), StandIn.Quits));
            Click("BACK");                                             // reported: the player comes back and ticks it anew
            Open();
            Tick(Row("Mod crates"));
            Click("APPLY & QUIT");
            // A working apply writes enabled as false and quits the game exactly once.
            Assert.Equal((false, 1), ((bool)JObject.Parse(File.ReadAllText(file))["enabled"], StandIn.Quits));
        }

        [Fact]
        public void OptionsTabChangesEachKindOfValueResetsThemAndIsLockedInAnothersLobby()
        {
            Open();
            // The tab label counts Crates' four options, and sparks is the only LOCAL one.
            Click("OPTIONS (4)");
            Assert.Equal("GAME GAME LOCAL GAME", string.Join(" ", Page.GetComponentsInChildren<TMP_Text>().Select(t => t.text).Where(t => t == "GAME" || t == "LOCAL")));
            Row("Opt crateHealth").GetComponentInChildren<Slider>().value = 117;      // snaps to a step of 10
            Tick(Row("Opt sparks"));
            // Pressing the button that shows wood switches the style to metal.
            Click("wood");
            Assert.Equal(("120", "false", "metal"), (Options.Own(Def("crates.crateHealth")), Options.Own(Def("crates.sparks")), Options.Own(Def("crates.style"))));
            Assert.Contains("Crate health\nGAME\n120", Shown(Row("Opt crateHealth")));
            // RESET ALL puts every Crates option back to its default.
            Click("RESET ALL");
            Assert.All(Options.For("crates"), d => Assert.True(Options.IsDefault(d)));

            Press(Row("Mod base-game").Find("Face").gameObject);
            Click("WEAPONS (1)");
            // A rarity of 0 is shown as "never" under the weapon's name.
            Row("Rarity rarity.Sword").GetComponentInChildren<Slider>().value = 0;
            Assert.Equal(("0", "Sword\nnever"), (Options.Own(Def("base-game.rarity.Sword")), Shown(Row("Rarity rarity.Sword"))));

            // A client with no server puts the game in someone else's lobby, and rarity sliders
            // then stop taking input.
            new GameObject("NetworkManager").AddComponent<NetworkManager>().ClientManager.StartConnection();
            StandIn.Tick();
            Assert.Contains("You are in someone else's lobby", Shown());
            Assert.False(Row("Rarity rarity.Sword").GetComponentInChildren<Slider>().interactable);
        }

        [Fact]
        public void TiersTabMovesPerksByDragAndByClickKeepsThemForTheNextStartAndResets()
        {
            Perk Perk() => Game.Design.perks.Single(p => p.name == "Extra Health");
            Open();
            Press(Row("Mod base-game").Find("Face").gameObject);
            Click("PERK RARITY");
            // Lane 0 is Common, whose header then counts one card.
            Assert.True(Mods.PerformDrag("Extra Health", 0));          // the drag handlers, from the card to the Common lane
            Assert.Contains("COMMON   <size=75%><color=#756F75>40% of deals  -  1 card", Shown(Row("Lane Common")));
            Press(Row("Card Extra Health").Find("Face").gameObject);   // pick the card, then the lane
            Press(Row("Lane Epic").Find("Face").gameObject);
            // The Epic lane stores tier 3 and sets the perk's category to Epic.
            Assert.Equal((3, PerkCategory.Epic), (PerkTiers.Of("Extra Health"), Perk().perkCategory));

            Click("BACK");
            // Stopping the menu mod puts the perk back to Common, and enabling it again reapplies
            // the saved tier 3.
            Disable(Menu);
            Assert.Equal(PerkCategory.Common, Perk().perkCategory);
            Menu = Enable();
            Assert.Equal((3, PerkCategory.Epic), (PerkTiers.Of("Extra Health"), Perk().perkCategory));
            Open();
            Press(Row("Mod base-game").Find("Face").gameObject);
            Click("PERK RARITY");
            // RESET clears the tier to -1, which puts the card back in the unsorted lane.
            Click("RESET");
            Assert.Equal(-1, PerkTiers.Of("Extra Health"));
            Assert.Contains("1 card", Shown(Row("Lane unsorted")));
        }

        [Fact]
        public void FriendPickerWritesThePickedSteamFriendAsTheModsTarget()
        {
            var friends = Path.Combine(Game.Root, "friends.txt");
            // A tab-separated list of ids and names, given through STEAMWORKS_FRIENDS before
            // SteamAPI.Init.
            File.WriteAllText(friends, "76561198000000001\tAda\n76561198000000002\tBea\n");
            Environment.SetEnvironmentVariable("STEAMWORKS_FRIENDS", friends);
            Steamworks.SteamAPI.Init();
            Open();                                                    // Crates ships assets/friend-picker.txt
            Click("REFRESH");
            // Picking the second friend writes its id and name to target.json under the mod's data
            // folder, and CLEAR deletes the file.
            Click("Bea");
            var target = Path.Combine(StandIn.DataPath, "ModData", "crates", "target.json");
            Assert.Equal("{\"steamId\":\"76561198000000002\",\"name\":\"Bea\"}", File.ReadAllText(target));
            Assert.Contains("Target: Bea", Shown());
            Click("CLEAR");
            Assert.False(File.Exists(target));
        }

        [Fact]
        public void FolderButtonsOpenTheModsFolderAndTheModsOwnInTheFileBrowser()
        {
            // Walks up from the test binaries to the folder holding stubs/explorer, whose stub
            // goes first on PATH and logs to EXPLORER_LOG.
            var dir = AppContext.BaseDirectory;
            while (!Directory.Exists(Path.Combine(dir, "stubs", "explorer"))) dir = Path.GetDirectoryName(dir);
            var log = Path.Combine(Game.Root, "explorer.log");
            Environment.SetEnvironmentVariable("EXPLORER_LOG", log);
            Environment.SetEnvironmentVariable("PATH", Path.Combine(dir, "stubs", "explorer") + Path.PathSeparator + Environment.GetEnvironmentVariable("PATH"));
            // Polls every 50 ms for up to 10 seconds until the log has n lines, then returns
            // whatever is there.
            string[] Logged(int n)
            {
                for (var sw = Stopwatch.StartNew(); sw.Elapsed.TotalSeconds < 10; System.Threading.Thread.Sleep(50))
                    if (File.Exists(log) && File.ReadAllLines(log).Length >= n) break;
                return File.ReadAllLines(log);
            }
            Open();
            Click("FOLDER");
            Assert.Equal(new[] { Game.ModsFolder }, Logged(1));
            Click("OPEN FOLDER");                                      // of Crates, the one selected
            // The second press logs the selected mod's own folder after the Mods folder.
            Assert.Equal(new[] { Game.ModsFolder, Game.Mod("crates").RootPath }, Logged(2));
        }
    }

    // The rules the screens rest on: the queue of mod changes, the tier store, the rarity options.
    public class ScreenRuleTests : WithMenu
    {
        [Fact]
        public void PendingQueuesOnlyChangesAndApplyWritesTheRestPastAFailure()
        {
            DiscoveredMod crates = Game.Mod("crates"), menu = Game.Mod("modmanager");
            Pending.Set(crates, true);                                 // as it is already: nothing to change
            Assert.Equal(0, Pending.Count);
            Pending.Set(crates, false);
            Pending.Set(menu, false);
            // Two changes are queued, and Desired reports the queued value false for crates.
            Assert.Equal((2, true, false), (Pending.Count, Pending.IsQueued(crates), Pending.Desired(crates)));
            // With crates' folder gone its write fails, yet Apply still writes the menu mod's file
            // and returns only the failed mod's name.
            Directory.Delete(crates.RootPath, true);
            Assert.Equal(new[] { "Crates." }, Pending.Apply());
            var j = JObject.Parse(File.ReadAllText(Path.Combine(menu.RootPath, "mod.json")));
            Assert.Equal(("modmanager", false), ((string)j["id"], (bool)j["enabled"]));
        }

        [Fact]
        public void TiersGoToTheLobbyAsTheHostsAndAreLockedThereUntilLeaving()
        {
            // The host's own tier for Extra Health is 4.
            PerkTiers.Set("Extra Health", 4);
            var nm = new GameObject("NetworkManager").AddComponent<NetworkManager>();
            nm.ClientManager.StartConnection();
            nm.ServerManager.StartConnection();
            var friend = nm.ServerManager.AddRemoteClient();
            StandIn.Frames(40);
            var packet = friend.Received.Last();                      // the host's tiers, sent with its GAME values
            // An own tier of 2 is set after the packet was captured.
            PerkTiers.Set("Extra Health", 2);
            nm.ServerManager.StopConnection();                        // now in someone else's lobby
            StandIn.Tick();
            Assert.Equal((true, -1), (PerkTiers.Locked, PerkTiers.Of("Extra Health")));   // unsorted until the host's come
            nm.ClientManager.Deliver(packet);
            StandIn.Tick();
            PerkTiers.Set("Extra Health", 1);                          // locked: no effect
            // The host's tier 4 wins and maps to Legendary.
            Assert.Equal((4, PerkCategory.Legendary), (PerkTiers.Of("Extra Health"), Game.Design.perks.Single(p => p.name == "Extra Health").perkCategory));
            nm.ClientManager.StopConnection();
            StandIn.Tick();
            // Leaving unlocks the tiers and brings back the own tier 2.
            Assert.Equal((false, 2), (PerkTiers.Locked, PerkTiers.Of("Extra Health")));
        }

        [Theory]
        [InlineData("true", "base-game.rarity.Sword:Sword crates.rarity.crates_Crate:Crate")]
        [InlineData("false", "base-game.rarity.Sword:Sword")]         // the mod's weapon is not the base game's either
        public void EachWeaponGetsOneRarityOptionUnderTheModThatOwnsIt(string rarity, string expected)
        {
            // The menu mod is stopped before options.json is rewritten, so the file is read again
            // on enable.
            Disable(Menu);
            File.WriteAllText(Path.Combine(Game.Mod("crates").RootPath, "options.json"), "{ \"rarity\": " + rarity + " }");
            Menu = Enable();
            // Keys run owner, then rarity, then weapon. Crates' weapon id carries the crates_
            // prefix, and its label is the plain name.
            var defs = Options.Defs.Where(d => d.Rarity == RarityKind.Item).OrderBy(d => d.Key).ToList();
            Assert.Equal(expected, string.Join(" ", defs.Select(d => d.Key + ":" + d.Label)));
            // Every rarity option sits in group Rarity, runs from 0 to 5 with a default of 1, and
            // has a group note.
            Assert.All(defs, d => Assert.Equal(("Rarity", 0.0, 5.0, 1.0, false), (d.Group, d.Min, d.Max, d.Default, string.IsNullOrEmpty(d.GroupNote))));
        }
    }
}
