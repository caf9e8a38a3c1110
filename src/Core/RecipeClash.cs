/*
 * Finds item-count settings whose materials exactly match another recipe's materials. Materials
 * are parsed into a sorted list of ids with repeats. Each list is compared first with other
 * settings that make a different item, then with the game's recipes. Check marks every clashing
 * setting with a Problem naming the other item.
 */
using System.Globalization;

namespace ModManager.Core;

/// <summary>One recipe from the game itself, as its number and its materials.</summary>
public sealed record GameRecipe(
    IReadOnlyList<int> Products,
    IReadOnlyList<int> Materials);

/// <summary>
/// Makes sure a mod is not asked to make one item with two different recipes.
/// </summary>
/// <remarks>
/// A recipe is told by what it is made of, never by its id.
/// </remarks>
public static class RecipeClash
{
    /// <summary>Whether any of these settings needs checking against other recipes.</summary>
    public static bool IsNeeded(IEnumerable<FoundSetting> settings) =>
        settings.Any(NeedsCheck);

    public static IReadOnlyList<FoundSetting> Check(
        IReadOnlyList<FoundSetting> settings,
        IReadOnlyList<GameRecipe> recipes,
        Func<int, Description> nameOf)
    {
        // When nothing needs checking, the same list instance is returned, not a copy.
        if (!IsNeeded(settings))
            return settings;

        // Each setting is compared against the full list. So when two settings clash with each
        // other, both get a Problem.
        return settings.Select(setting =>
            Clash(setting, settings, recipes) is { } other
                ? setting with { Answer = setting.Answer with
                      { Problem = Problem(nameOf(other)) } }
                : setting).ToList();
    }

    /// <summary>The item whose recipe already uses exactly this setting's materials, if any.</summary>
    public static int? Clash(
        FoundSetting setting,
        IReadOnlyList<FoundSetting> settings,
        IReadOnlyList<GameRecipe> recipes)
    {
        // An empty material list never clashes, so a blank value is never reported.
        if (!NeedsCheck(setting)
            || setting.Hints.Makes is not { } wants
            || Pieces(setting) is not { Length: > 0 } wanted)
            return null;

        foreach (var other in settings)
        {
            if (ReferenceEquals(other, setting) || !NeedsCheck(other))
                continue;
            // Another setting that makes the same item is not a clash, whatever its materials.
            if (other.Hints.Makes is not { } makes || makes == wants)
                continue;
            if (Pieces(other) is { } material
                && material.SequenceEqual(wanted))
                return makes;
        }

        foreach (var recipe in recipes)
        {
            // A game recipe that already makes the wanted item is skipped, and a count mismatch
            // rules a recipe out before sorting. A match reports the recipe's first product, or
            // null if it lists none.
            if (recipe.Products.Contains(wants))
                continue;
            if (recipe.Materials.Count != wanted.Length)
                continue;
            if (recipe.Materials.OrderBy(id => id).SequenceEqual(wanted))
                return recipe.Products.Count > 0 ? recipe.Products[0] : null;
        }
        return null;
    }

    /// <summary>
    /// The words shown when another recipe already uses the same materials.
    /// </summary>
    public static Description Problem(Description other) => new(
        "The " + other.English + " recipe already uses exactly these materials. Two recipes "
            + "can't share the same materials, so this list isn't used.",
        "「" + other.Chinese + "」的配方已经用了完全相同的材料。两个配方不能用一样的材料，"
            + "所以这个清单不会被使用。");

    /// <summary>
    /// Only an item-count setting that makes something and whose answer is not already checked is
    /// examined. When the kind allows automatic values, a blank or "none" value is not examined
    /// either.
    /// </summary>
    private static bool NeedsCheck(FoundSetting setting) =>
        setting.Kind is SettingKind.ItemCounts { AutoWhenBlank: var auto }
        && setting.Hints.Makes is not null
        && !setting.Answer.IsChecked
        && !(auto && IsAutoValue(setting.Current));

    /// <summary>
    /// The test is case-insensitive, so "None" and "  NONE " both count as automatic.
    /// </summary>
    private static bool IsAutoValue(string value) =>
        value.Trim().Length == 0 || value.Trim().Equals("none", StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// An unreadable value returns <c>null</c>.
    /// </summary>
    private static int[]? Pieces(FoundSetting setting) => Pieces(setting.Current);

    /// <summary>
    /// The materials asked for, as a sorted list of item numbers with repeats, or
    /// <c>null</c> when the value cannot be read.
    /// </summary>
    public static int[]? Pieces(string value)
    {
        // Entries are split on commas or semicolons, and each entry is "id" or "id:count". For
        // example, "5:2; 3" gives [3, 5, 5]. An id of 0 or less, a count below 1, or an entry with
        // two colons makes the whole value unreadable.
        var parts = new List<int>();
        foreach (var part in value.Split([',', ';'], StringSplitOptions.RemoveEmptyEntries)
                     .Select(part => part.Trim()).Where(part => part.Length > 0))
        {
            var portion = part.Split(':');
            var piece = 1;
            if (portion.Length > 2
                || !int.TryParse(portion[0].Trim(), NumberStyles.Integer,
                    CultureInfo.InvariantCulture, out var id) || id <= 0)
                return null;
            if (portion.Length == 2
                && (!int.TryParse(portion[1].Trim(), NumberStyles.Integer,
                       CultureInfo.InvariantCulture, out piece) || piece < 1))
                return null;
            parts.AddRange(Enumerable.Repeat(id, piece));
        }
        // Sorting makes equal materials compare equal whatever order or grouping they were written
        // in.
        parts.Sort();
        return parts.ToArray();
    }
}
