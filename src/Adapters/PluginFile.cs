/*
 * Holds one declared plugin read from an assembly, with its assembly metadata and relations.
 */
using ModManager.Core;

namespace ModManager.Adapters;

internal sealed record PluginFile(
    string Guid,
    string Name,
    string Version,
    IReadOnlyList<KeyValuePair<string, string>> Metadata,
    IReadOnlyList<DeclaredRelation> Relations);
