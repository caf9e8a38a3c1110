namespace ModManager.Core;

/// <summary>One entry of a .zip somebody is about to hand a computer.</summary>
public sealed record ZipItem(string FullName, long Length);
