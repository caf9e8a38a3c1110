// Small working replacement for the ExiledToolkit sibling plug-in: the rule for a mod's hotkey.
namespace ExiledToolkit.Kit;

public static class Hotkey
{
    /// <summary>A bound key that went down while nobody is typing.</summary>
    public static bool Fires(bool isBound, Func<bool> isDown, Func<bool> isTyping) => isBound && !isTyping() && isDown();
}
