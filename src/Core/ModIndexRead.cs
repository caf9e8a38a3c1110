using System.Collections.Generic;

namespace ModManager.Core;

/// <summary>One on-disk copy of the index and what reading it ignored.</summary>
public sealed record ModIndexRead(ModIndex Index, IReadOnlyList<string> Ignored);
