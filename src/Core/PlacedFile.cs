namespace ModManager.Core;

/// <summary>One file of a mod's zip and the full path it is unpacked to.</summary>
public sealed record PlacedFile(string EntryName, string Target);
