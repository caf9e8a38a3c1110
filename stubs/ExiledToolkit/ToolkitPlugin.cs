// Small working replacement for the ExiledToolkit sibling plug-in: the plug-in itself, so BepInEx
// loads it before the mods that depend on it.
using BepInEx;
using BepInEx.Unity.IL2CPP;

namespace ExiledToolkit;

[BepInPlugin("com.dev.survivallog.exiledtoolkit", "ExiledToolkit", "1.0.0")]
public sealed class ToolkitPlugin : BasePlugin
{
    public override void Load() => Log.LogInfo("ready: claims, world rules, live settings, pages and toasts");
}
