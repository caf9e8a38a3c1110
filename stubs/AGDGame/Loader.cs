// Stand-in for the game's mod loader: AGD.Modding finds the mods in a mods folder (each folder's mod.json: "id",
// "name", "version", "enabled") and enables their plug-ins, calling OnEnable(IModContext) and later OnDisable();
// ModPaths names the Mods folder; AGD.ModAPI is what a mod sees of it. Scan, Enable and Disable are what the game does at start and on unload.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using AGD.ModAPI;
using Newtonsoft.Json.Linq;

namespace AGD.ModAPI
{
    public interface IModContext
    {
        string ModId { get; }
        string InstallPath { get; }
        void RegisterPerk(string id, Game.Perk perk, ModPerkMetadata metadata);
    }

    public class ModPerkMetadata
    {
        public string Title;
        public string Description;
    }
}

namespace AGD.Modding
{
    public class DiscoveredMod
    {
        public string ModId { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        public string RootPath { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsValid { get; set; }
        public string ValidationError { get; set; }
        public string ContentHash { get; set; }
    }

    public static class ModPaths
    {
        /// <summary>The game's Mods folder, where mods are installed (the one last scanned).</summary>
        public static string InstallModsPath { get; internal set; }
    }

    public static class LocalModProvider
    {
        public static IReadOnlyList<DiscoveredMod> Mods { get; private set; } = new List<DiscoveredMod>();

        /// <summary>Reads every folder of the mods folder that has a mod.json.</summary>
        public static IReadOnlyList<DiscoveredMod> Scan(string modsFolder)
        {
            var list = new List<DiscoveredMod>();
            ModPaths.InstallModsPath = modsFolder;
            foreach (var dir in Directory.Exists(modsFolder) ? Directory.GetDirectories(modsFolder).OrderBy(d => d, StringComparer.Ordinal) : Enumerable.Empty<string>())
            {
                var file = Path.Combine(dir, "mod.json");
                if (!File.Exists(file)) continue;
                var m = new DiscoveredMod { RootPath = dir, ModId = Path.GetFileName(dir), ContentHash = Hash(dir) };
                try
                {
                    var j = JObject.Parse(File.ReadAllText(file));
                    m.ModId = (string)j["id"];
                    m.Name = (string)j["name"] ?? m.ModId;
                    m.Version = (string)j["version"] ?? "0.0.0";
                    m.IsEnabled = (bool?)j["enabled"] ?? true;
                    m.IsValid = !string.IsNullOrEmpty(m.ModId);
                    if (!m.IsValid) m.ValidationError = "mod.json has no \"id\"";
                }
                catch (Exception e) { m.ValidationError = "mod.json unreadable: " + e.Message; }
                list.Add(m);
            }
            return Mods = list;
        }

        static string Hash(string dir)
        {
            using (var sha = SHA256.Create())
            {
                foreach (var f in Directory.GetFiles(dir, "*", SearchOption.AllDirectories).OrderBy(f => f, StringComparer.Ordinal))
                {
                    var name = System.Text.Encoding.UTF8.GetBytes(f.Substring(dir.Length).Replace('\\', '/'));
                    sha.TransformBlock(name, 0, name.Length, null, 0);
                    var data = File.ReadAllBytes(f);
                    sha.TransformBlock(data, 0, data.Length, null, 0);
                }
                sha.TransformFinalBlock(new byte[0], 0, 0);
                return BitConverter.ToString(sha.Hash).Replace("-", "").ToLowerInvariant();
            }
        }
    }

    public class LoadedModPlugin
    {
        public DiscoveredMod Mod { get; internal set; }
        public object Plugin { get; internal set; }
        public ModContext Context { get; internal set; }
    }

    public class ModContext : IModContext
    {
        readonly DiscoveredMod _mod;
        public ModContext(DiscoveredMod mod) { _mod = mod; }
        public string ModId => _mod.ModId;
        public string InstallPath => _mod.RootPath;
        /// <summary>The perks this mod registered, in order.</summary>
        public List<(string Id, Game.Perk Perk, ModPerkMetadata Metadata)> Perks { get; } = new List<(string, Game.Perk, ModPerkMetadata)>();
        public void RegisterPerk(string id, Game.Perk perk, ModPerkMetadata metadata)
        {
            if (perk == null) throw new ArgumentNullException(nameof(perk));
            Perks.Add((id, perk, metadata));
            var design = DisputeLib.GameSingleton.GameDesignData;
            if (design != null && !design.perks.Contains(perk)) design.perks.Add(perk);
        }
    }

    public static class ModAssemblyLoader
    {
        static readonly List<LoadedModPlugin> Loaded = new List<LoadedModPlugin>();
        public static IReadOnlyList<LoadedModPlugin> LoadedPlugins => Loaded;
        public static string LastLoadError { get; private set; }

        /// <summary>Enables a mod's plug-in: OnEnable(IModContext) with the mod's context. Null if it refused or failed.</summary>
        public static LoadedModPlugin Enable(DiscoveredMod mod, object plugin)
        {
            if (!mod.IsValid || !mod.IsEnabled) { LastLoadError = mod.ModId + ": " + (mod.ValidationError ?? "disabled"); return null; }
            var p = new LoadedModPlugin { Mod = mod, Plugin = plugin, Context = new ModContext(mod) };
            try { Call(plugin, "OnEnable", p.Context); }
            catch (Exception e) { LastLoadError = mod.ModId + ": " + (e.InnerException ?? e).Message; return null; }
            Loaded.Add(p);
            return p;
        }

        public static void Disable(LoadedModPlugin p)
        {
            if (!Loaded.Remove(p)) return;
            try { Call(p.Plugin, "OnDisable"); }
            catch (Exception e) { LastLoadError = p.Mod.ModId + ": " + (e.InnerException ?? e).Message; }
        }

        static void Call(object plugin, string name, params object[] args)
        {
            var m = plugin.GetType().GetMethod(name, args.Select(a => a is IModContext ? typeof(IModContext) : a.GetType()).ToArray())
                    ?? throw new MissingMethodException(plugin.GetType().Name, name);
            m.Invoke(plugin, args);
        }
    }
}
