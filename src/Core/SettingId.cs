namespace ModManager.Core;

/// <summary>
///  What a setting is one with in this manager: the guid of the mod that owns it, and the section
///  and key it lives under in its <c>.cfg</c>. Bare section and key names appear in many mods at
///  once, so the mod has to be in the identity. One record rather than three strings handed around
///  together, so that an identity always travels whole.
/// </summary>
public sealed record SettingId(string Guid, string Section, string Key)
{
    /// <summary>The one spelling a setting is written under: guid, section and key separated by slashes.</summary>
    public override string ToString() =>
        $"{Guid}/{Section}/{Key}";
}
