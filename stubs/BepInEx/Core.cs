// Stand-in for BepInEx.Core's plug-in attributes, PluginInfo and Paths (BepInEx 6).
using Range = SemanticVersioning.Range;
using Version = SemanticVersioning.Version;

namespace BepInEx;

[AttributeUsage(AttributeTargets.Class)]
public class BepInPlugin : Attribute
{
    public BepInPlugin(string GUID, string Name, string Version)
    {
        this.GUID = GUID;
        this.Name = Name;
        try { this.Version = new Version(Version, true); } catch (Exception) { this.Version = null!; }
    }
    public string GUID { get; }
    public string Name { get; }
    public Version Version { get; }
}

[AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
public class BepInDependency : Attribute
{
    [Flags]
    public enum DependencyFlags { HardDependency = 1, SoftDependency = 2 }

    public BepInDependency(string DependencyGUID, DependencyFlags Flags = DependencyFlags.HardDependency)
        => (this.DependencyGUID, this.Flags) = (DependencyGUID, Flags);

    public BepInDependency(string guid, string version) : this(guid) => VersionRange = new Range(version, true);

    public string DependencyGUID { get; }
    public DependencyFlags Flags { get; }
    public Range? VersionRange { get; }
}

[AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
public class BepInIncompatibility : Attribute
{
    public BepInIncompatibility(string IncompatibilityGUID) => this.IncompatibilityGUID = IncompatibilityGUID;
    public string IncompatibilityGUID { get; }
}

public class PluginInfo
{
    public BepInPlugin Metadata { get; internal set; } = null!;
    public IEnumerable<BepInDependency> Dependencies { get; internal set; } = [];
    public IEnumerable<BepInIncompatibility> Incompatibilities { get; internal set; } = [];
    public string Location { get; internal set; } = "";
    public object? Instance { get; internal set; }
    public string TypeName { get; internal set; } = "";
    public override string ToString() => $"{Metadata.Name} {Metadata.Version}";
}

/// <summary>Where BepInEx and the game are; SetExecutablePath lays the folders out under the game's folder.</summary>
public static class Paths
{
    /// <summary>
    /// This stub fixes the version here, whereas BepInEx reads its own version from the
    /// informational version attribute of its assembly.
    /// </summary>
    public static Version BepInExVersion { get; } = new("6.0.0-be.733", true);
    public static string ExecutablePath { get; private set; } = "";
    public static string GameRootPath { get; private set; } = "";
    public static string BepInExRootPath { get; private set; } = "";
    public static string ConfigPath { get; private set; } = "";
    public static string BepInExConfigPath { get; private set; } = "";
    public static string PluginPath { get; private set; } = "";
    public static string PatcherPluginPath { get; private set; } = "";
    public static string CachePath { get; private set; } = "";
    public static string BepInExAssemblyDirectory { get; private set; } = "";

    /// <summary>
    /// This stub sets only the folders below, whereas BepInEx's SetExecutablePath also works out
    /// the game's data and managed folders.
    /// </summary>
    public static void SetExecutablePath(string executablePath, string? bepinRootPath = null)
    {
        ExecutablePath = executablePath;
        GameRootPath = Path.GetDirectoryName(Path.GetFullPath(executablePath))!;
        BepInExRootPath = bepinRootPath ?? Path.Combine(GameRootPath, "BepInEx");
        ConfigPath = Path.Combine(BepInExRootPath, "config");
        BepInExConfigPath = Path.Combine(ConfigPath, "BepInEx.cfg");
        PluginPath = Path.Combine(BepInExRootPath, "plugins");
        PatcherPluginPath = Path.Combine(BepInExRootPath, "patchers");
        CachePath = Path.Combine(BepInExRootPath, "cache");
        BepInExAssemblyDirectory = Path.Combine(BepInExRootPath, "core");
    }
}
