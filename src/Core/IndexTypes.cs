/*
 * Declares the immutable records the index is read into: a mod with its releases, and a mod listed
 * by name and DLL.
 */
using System.Collections.Generic;

namespace ModManager.Core
{
    /// <summary>
    /// One release of a mod in the index: its version, the games it is for, its file with
    /// size and hash, and the hash of its DLL when known.
    /// </summary>
    public sealed record IndexRelease(string Version, IReadOnlyList<string> Games,
                                      string File, long Size, string Sha256, string? DllSha256);

    /// <summary>
    /// One mod in the index, keyed by GUID, with an optional Nexus id and GitHub, and its releases.
    /// </summary>
    public sealed record IndexMod(string Guid, string Name, string Slug, int? NexusId,
                                  string? GitHub, IReadOnlyList<IndexRelease> Releases);

    /// A mod the index lists by name and DLL, with where it can be found.
    public sealed record IndexListed(string Guid, string Name, int? NexusId,
                                     string? GitHub, string Dll);
}
