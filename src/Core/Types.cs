namespace ModManager.Core;

/// <summary>A link of a mod, and which kind of place it points at.</summary>
public sealed record ModLink(LinkKind Kind, string Url);

/// <summary>A hotkey that belongs to the game rather than to any mod.</summary>
public sealed record FixedHotkey(string Keys, Description Label);
