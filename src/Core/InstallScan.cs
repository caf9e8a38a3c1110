namespace ModManager.Core;

/// <summary>
/// One game directory as the scan saw it: BepInEx's version, the dlls found, the folders,
/// the configuration files, which of them are in use and the other plugin ids.
/// </summary>
public sealed record InstallScan(
    string BepInExVersion,
    IReadOnlyList<FoundDll> Dlls,
    IReadOnlyList<string> Folders,
    IReadOnlyList<string> SettingsFiles,
    IReadOnlyList<string> SettingsInUse,
    IReadOnlyList<string> OtherGuids);
