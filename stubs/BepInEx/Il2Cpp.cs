// Stand-in for BepInEx.Unity.IL2CPP: BasePlugin and the IL2CPP chainloader. Initialize lays out
// BepInEx's folders and its disk log; Execute finds the plug-ins in the plugins folder with Cecil
// (as BepInEx does, without loading them), orders them by their dependencies, refuses those with
// missing dependencies or incompatibilities (DependencyErrors), and loads, creates and Loads the rest.
using System.Reflection;
using System.Runtime.Loader;
using BepInEx.Configuration;
using BepInEx.Logging;
using Il2CppInterop.Runtime.InteropTypes;
using Il2CppInterop.Runtime.Injection;
using Mono.Cecil;

namespace BepInEx.Unity.IL2CPP;

public abstract class BasePlugin
{
    protected BasePlugin()
    {
        var metadata = GetType().GetCustomAttribute<BepInPlugin>()!;
        Log = Logger.CreateLogSource(metadata.Name);
        Config = new ConfigFile(Path.Combine(Paths.ConfigPath, metadata.GUID + ".cfg"), false, metadata);
    }

    public ManualLogSource Log { get; }
    public ConfigFile Config { get; }
    public abstract void Load();
    public virtual bool Unload() => false;
    public T AddComponent<T>() where T : Il2CppObjectBase => IL2CPPChainloader.AddUnityComponent<T>();
}

public class IL2CPPChainloader
{
    private readonly Dictionary<string, Assembly> _assemblies = new(StringComparer.OrdinalIgnoreCase);

    public static IL2CPPChainloader Instance { get; set; } = new();
    public Dictionary<string, PluginInfo> Plugins { get; } = new();
    public List<string> DependencyErrors { get; } = new();
    public event Action<PluginInfo>? PluginLoaded;

    public void Initialize(string? gameExePath = null)
    {
        if (gameExePath != null) Paths.SetExecutablePath(gameExePath);
        foreach (var folder in new[] { Paths.BepInExRootPath, Paths.ConfigPath, Paths.PluginPath, Paths.PatcherPluginPath, Paths.CachePath, Paths.BepInExAssemblyDirectory })
            Directory.CreateDirectory(folder);
        Logger.Listeners.Add(new DiskLogListener("LogOutput.log"));
        Logger.Log(LogLevel.Message, $"BepInEx {Paths.BepInExVersion} - {Path.GetFileNameWithoutExtension(Paths.ExecutablePath)}");
    }

    public static T AddUnityComponent<T>() where T : Il2CppObjectBase
    {
        if (!ClassInjector.IsTypeRegisteredInIl2Cpp<T>()) ClassInjector.RegisterTypeInIl2Cpp<T>();
        var holder = new UnityEngine.GameObject(typeof(T).FullName!);
        UnityEngine.Object.DontDestroyOnLoad(holder);
        return (T)(object)holder.AddComponent(typeof(T));
    }

    public void Execute()
    {
        // When several plug-ins share a GUID, this stub silently keeps the first one the file
        // search returns, whereas BepInEx keeps the highest version and logs a warning for each
        // one it skips.
        var found = Directory.EnumerateFiles(Paths.PluginPath, "*.dll", SearchOption.AllDirectories).SelectMany(Discover)
            .GroupBy(plugin => plugin.Metadata.GUID).Select(group => group.First()).ToDictionary(plugin => plugin.Metadata.GUID);
        Logger.Log(LogLevel.Info, $"{found.Count} plugins to load");
        var failed = new HashSet<string>();
        foreach (var plugin in Ordered(found))
        {
            var missing = plugin.Dependencies.Where(need => (need.Flags & BepInDependency.DependencyFlags.HardDependency) != 0
                && (!found.TryGetValue(need.DependencyGUID, out var other) || need.VersionRange?.IsSatisfied(other.Metadata.Version) == false)).ToList();
            var clashes = plugin.Incompatibilities.Where(no => found.ContainsKey(no.IncompatibilityGUID)).Select(no => no.IncompatibilityGUID).ToList();
            string? refusal = plugin.Dependencies.Any(need => failed.Contains(need.DependencyGUID))
                ? $"Skipping [{plugin}] because it has a dependency that was not loaded. See previous errors for details."
                : missing.Count > 0
                    ? $"Could not load [{plugin}] because it has missing dependencies: {string.Join(", ", missing.Select(need => need.VersionRange == null ? need.DependencyGUID : $"{need.DependencyGUID} ({need.VersionRange})"))}"
                    : clashes.Count > 0 ? $"Could not load [{plugin}] because it is incompatible with: {string.Join(", ", clashes)}" : null;
            if (refusal != null)
            {
                DependencyErrors.Add(refusal);
                Logger.Log(LogLevel.Error, refusal);
                failed.Add(plugin.Metadata.GUID);
                continue;
            }
            try
            {
                Logger.Log(LogLevel.Info, $"Loading [{plugin}]");
                var assembly = AssemblyAt(plugin.Location);
                Plugins[plugin.Metadata.GUID] = plugin;
                plugin.Instance = LoadPlugin(plugin, assembly);
                PluginLoaded?.Invoke(plugin);
            }
            catch (Exception ex)
            {
                failed.Add(plugin.Metadata.GUID);
                Plugins.Remove(plugin.Metadata.GUID);
                Logger.Log(LogLevel.Error, $"Error loading [{plugin}]: {(ex as TargetInvocationException)?.InnerException ?? ex}");
            }
        }
        Logger.Log(LogLevel.Message, "Chainloader startup complete");
    }

    public BasePlugin LoadPlugin(PluginInfo pluginInfo, Assembly pluginAssembly)
    {
        var instance = (BasePlugin)Activator.CreateInstance(pluginAssembly.GetType(pluginInfo.TypeName, true)!)!;
        instance.Load();
        return instance;
    }

    /// <summary>An assembly the host already knows by name is taken from it; any other is loaded from the file's bytes, so the file stays free to move.</summary>
    private Assembly AssemblyAt(string path)
    {
        if (_assemblies.TryGetValue(path, out var known)) return known;
        Assembly assembly;
        try { assembly = AssemblyLoadContext.Default.LoadFromAssemblyName(AssemblyName.GetAssemblyName(path)); }
        catch (FileNotFoundException) { assembly = Assembly.Load(File.ReadAllBytes(path)); }
        return _assemblies[path] = assembly;
    }

    private static IEnumerable<PluginInfo> Discover(string path)
    {
        try
        {
            using var module = ModuleDefinition.ReadModule(path, new ReaderParameters { InMemory = true });
            // This stub takes any non-abstract type that has the attribute, whereas BepInEx also
            // skips a type that does not derive from the chainloader's plug-in base class,
            // BasePlugin here.
            return module.GetTypes().Where(type => !type.IsAbstract).SelectMany(type => type.CustomAttributes
                .Where(attribute => attribute.AttributeType.FullName == typeof(BepInPlugin).FullName && attribute.ConstructorArguments.Count == 3)
                .Select(attribute => new PluginInfo
                {
                    Metadata = new BepInPlugin((string)attribute.ConstructorArguments[0].Value, (string)attribute.ConstructorArguments[1].Value, (string)attribute.ConstructorArguments[2].Value),
                    Dependencies = type.CustomAttributes.Where(each => each.AttributeType.FullName == typeof(BepInDependency).FullName).Select(each =>
                        each.ConstructorArguments[1].Value is string range
                            ? new BepInDependency((string)each.ConstructorArguments[0].Value, range)
                            : new BepInDependency((string)each.ConstructorArguments[0].Value, (BepInDependency.DependencyFlags)(int)each.ConstructorArguments[1].Value)).ToList(),
                    Incompatibilities = type.CustomAttributes.Where(each => each.AttributeType.FullName == typeof(BepInIncompatibility).FullName)
                        .Select(each => new BepInIncompatibility((string)each.ConstructorArguments[0].Value)).ToList(),
                    TypeName = type.FullName.Replace('/', '+'),
                    Location = Path.GetFullPath(path),
                })).Where(plugin => plugin.Metadata.Version != null).ToList();
        }
        catch (Exception ex)
        {
            Logger.Log(LogLevel.Warning, $"Skipping {path}: {ex.Message}");
            return [];
        }
    }

    /// <summary>Every plug-in after the ones it depends on; a cycle is broken where it is met.</summary>
    private static IEnumerable<PluginInfo> Ordered(Dictionary<string, PluginInfo> found)
    {
        var done = new List<PluginInfo>();
        var seen = new HashSet<string>();
        void Visit(PluginInfo plugin)
        {
            if (!seen.Add(plugin.Metadata.GUID)) return;
            foreach (var need in plugin.Dependencies)
                if (found.TryGetValue(need.DependencyGUID, out var other)) Visit(other);
            done.Add(plugin);
        }
        foreach (var plugin in found.Values.OrderBy(plugin => plugin.Metadata.GUID, StringComparer.Ordinal)) Visit(plugin);
        return done;
    }
}
