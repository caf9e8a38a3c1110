/*
 * Defines a closed set of health findings, each a sealed record holding the paths or identifiers
 * that describe one problem.
 */
using System.Collections.Generic;

namespace ModManager.Core;
public abstract record HealthFinding
{
	/// <summary>
	/// Private, so only the records nested here can derive and no other kind of finding can exist.
	/// </summary>
	private HealthFinding()
	{
	}

	/// <summary>
	/// There is another BepInEx in this server. There should only be BepInEx at the server root.
	/// </summary>
	/// <param name="Found">The path of the other BepInEx assembly.</param>
	public sealed record OtherBepInEx(string Found) : HealthFinding;

	/// <summary>
	/// The version of the Exiled toolkit does not fall in the available range.
	/// </summary>
	public sealed record OldToolkit(string Mod, string Range, string Installed) : HealthFinding;
	/// <summary>
	/// Pairs one Guid with all the files that share it.
	/// </summary>
	public sealed record SameGuid(string Guid, IReadOnlyList<string> Files) : HealthFinding;
	public sealed record SameDll(IReadOnlyList<string> Files) : HealthFinding;
	public sealed record NestedFolder(string Folder) : HealthFinding;
	public sealed record UnusedSettings(IReadOnlyList<string> Files) : HealthFinding;
}
