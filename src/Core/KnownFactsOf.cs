/*
 * Resolves one mod's version through the index, then checks both that version and any pending
 * update tag against the index's broken list. It also keeps only the clashes that matter on this
 * install.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core
{
    /// Gathers one mod's <see cref="KnownFacts"/> out of three sources: the index,
    /// the Nexus cache, and which GUIDs are installed here.
    ///
    /// Takes the DLL hash from the caller rather than asking the disk again,
    /// and never calls out.
    public static class KnownFactsOf
    {
        public static KnownFacts For(ModEntry mod, ModIndex index, NexusCache nexus,
                                     IReadOnlySet<string> installed, string? dllSha256)
        {
            // Prefers the version Identify finds from GUID, claimed version and DLL hash; when
            // Identify returns null, the mod's own claimed version is used.
            var version = index.Identify(mod.Guid, mod.Version, dllSha256)?.Version ?? mod.Version;
            var listed  = index.ModOf(mod.Guid) is not null;

            // Only clashes whose other GUID is in installed survive. The Nexus lookup gets the
            // claimed version, not the resolved one.
            return new KnownFacts
            {
                Broken     = index.BrokenWhy(mod.Guid, version),
                UpdateHeld = mod.Update is UpdateState.Available available
                               ? index.BrokenWhy(mod.Guid, available.Tag) : null,
                Conflicts  = index.ConflictsOf(mod.Guid)
                                  .Where(conflict => installed.Contains(conflict.OtherGuid))
                                  .ToList(),
                // Only for the mods the index doesn't list.
                Nexus      = listed ? null : NexusMatch.Find(nexus, index.NexusIdOf(mod.Guid),
                                                             mod.Version, dllSha256),
            };
        }
    }
}
