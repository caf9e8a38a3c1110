using System.IO;
using System.Linq;
using ModManager;
using UnityEngine;
using Xunit;

namespace MenuMod.Tests
{
    // The rules an options.json is read by, and what a value is cleaned to.
    public class OptionRuleTests : WithGame
    {
        void OptionsFile(string options)
            => File.WriteAllText(Path.Combine(Game.Mod("crates").RootPath, "options.json"), "{ \"rarity\": false, \"options\": [" + options + "] }");

        [Theory]
        [InlineData("crates.crateHealth", "999", "200")]    // clamped to max
        [InlineData("crates.crateHealth", "-5", "10")]      // and to min
        [InlineData("crates.crateHealth", "33", "30")]      // to the nearest step from min
        [InlineData("crates.crateHealth", "lots", "50")]    // not a number: the default
        [InlineData("crates.carrySpeed", "1.4", "1.5")]
        [InlineData("crates.sparks", "yes", "false")]       // a toggle is "true" or not
        [InlineData("crates.style", "gold", "wood")]        // a choice not offered: the default
        [InlineData("crates.style", "metal", "metal")]
        public void ValuesAreCleaned(string key, string set, string own)
        {
            Menu = Enable();
            Options.SetOwn(Def(key), set);
            Assert.Equal(own, Options.Own(Def(key)));
        }

        [Theory]
        [InlineData("{\"id\":\"a\"}, {\"id\":\"b\",\"scope\":\"local\",\"type\":\"bool\"}", "a:game:number b:local:toggle")]
        [InlineData("{\"label\":\"no id\"}, {\"id\":\"a\"}, {\"id\":\"a\"}", "a:game:number")]               // no or a repeated id
        [InlineData("{\"id\":\"c\",\"type\":\"choice\"}, {\"id\":\"d\",\"type\":\"CHOICE\",\"choices\":[\"x\"]}", "d:game:choice")]
        [InlineData("{\"id\":\"a\"}, {\"id\":\"b\",\"min\":\"low\"}, {\"id\":\"c\"}", "a:game:number")]      // a bad type ends the file
        [InlineData("{\"id\":\"h\",\"set\":\"Breakable.health\"}, {\"id\":\"k\",\"type\":\"choice\",\"choices\":[\"x\"],\"item\":\"Crate\",\"set\":\"Breakable.health\"}", "h:game:number k:game:choice")]
        public void FilesAreRead(string options, string expected)
        {
            OptionsFile(options);
            Menu = Enable();
            var got = Options.For("crates").Select(d => d.Id + ":" + (d.Host ? "game" : "local") + ":" + d.Kind.ToString().ToLowerInvariant());
            Assert.Equal(expected, string.Join(" ", got));
            Assert.All(Options.For("crates"), d => Assert.Null(d.Item));          // a hook without item or on a choice is dropped
        }

        [Fact]
        public void OnlyChangedGameScopeValuesGoToTheLobby()
        {
            Menu = Enable();
            Options.SetOwn(Def("crates.sparks"), "false");
            Options.SetOwn(Def("crates.style"), "metal");
            Options.SetOwn(Def("crates.crateHealth"), "50");
            Assert.Equal(new[] { "crates.style" }, Options.HostValues().Keys);
        }

        [Fact]
        public void DisabledOrBrokenModsGiveNoOptions()
        {
            File.WriteAllText(Path.Combine(Game.Mod("crates").RootPath, "mod.json"), "{ \"id\": \"crates\", \"enabled\": false }");
            AGD.Modding.LocalModProvider.Scan(Game.ModsFolder);
            Menu = Enable();
            Assert.Empty(Options.For("crates"));
        }
    }
}
