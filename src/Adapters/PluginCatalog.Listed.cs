/*
 * Supplies the range check that Listing hands to RelationResolver.Resolve: it parses the range
 * with the SemanticVersioning library's loose mode, and a range that will not parse counts as
 * satisfied.
 */
namespace ModManager.Adapters;

internal sealed partial class PluginCatalog
{
    // Whether a version is inside a declared range. Range parsing lives outside Core,
    // which carries no SemVer library, so Core keeps an injected check (ADR 0012).
    private static bool IsInRange(string version, string range)
    {
        try
        {
            return new SemanticVersioning.Range(range, true)
                .IsSatisfied(version, true, false);
        }
        catch (Exception)
        {
            // A declared range that would not parse gives no verdict, so it never
            // shows a wrong mismatch (ADR 0012).
            return true;
        }
    }
}
