/*
 * Gives the shape that KnownFactsOf.For fills: four independent parts, each left null or empty
 * when nothing applies. Conflicts defaults to a shared empty array, so readers can enumerate it
 * without a null check.
 */
using System.Collections.Generic;
using System.Linq;

namespace ModManager.Core
{
    /// What's already known about one installed mod, answered from data the player already has,
    /// as plain shape rather than text. Built by <see cref="KnownFactsOf"/>.
    /// Nothing here goes back to the network.
    ///
    /// Every part is optional on its own.
    public sealed record KnownFacts
    {
        /// <summary>
        /// A shared instance with every part absent, for a mod nothing is known about; its
        /// init-only parts can't be reassigned through this reference.
        /// </summary>
        public static readonly KnownFacts None = new();

        /// <summary>Why the index still calls this version broken. Absent when it doesn't.</summary>
        public BilingualText? Broken { get; init; }

        /// <summary>Why the index calls the newer release on update.ini broken, when that is the thing held back.</summary>
        public BilingualText? UpdateHeld { get; init; }

        /// <summary>The index's known clashes with mods also installed. Empty almost everywhere.</summary>
        public IReadOnlyList<KnownConflict> Conflicts { get; init; } = System.Array.Empty<KnownConflict>();

        /// <summary>A file on Nexus matching this mod, from the Nexus cache.</summary>
        public NexusNewest? Nexus { get; init; }
    }
}
