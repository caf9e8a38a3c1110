/*
 * Resolves the relations a mod declares against the mods found on disk, and works out what a needs
 * section asks of the user. Resolve works forward from one mod's own declarations. Dependents
 * works backward to the mods that declare Needs or Hoster on a given guid. Needed reduces resolved
 * relations to lists of mods to turn on, install or replace. Mods are matched by exact guid, and
 * version checks go through the caller's isInRange.
 */
namespace ModManager.Core;

using System;
using System.Collections.Generic;
using System.Linq;

/// <summary>A relation as a mod declares it.</summary>
public sealed record DeclaredRelation(RelationKind Kind, string Guid, string? Range = null);

/// <summary>One declared relation, resolved against the mods on disk.</summary>
public sealed record Relation(
    RelationKind Kind,
    string Guid,
    string Name,
    RelationStatus Status,
    bool CanTurnOn,
    string? Range = null);

/// <summary>
/// The mods a needs section points at, worked out so a caller can act on them.
/// </summary>
public sealed record NeededMods(
    IReadOnlyList<string> TurnOn,
    IReadOnlyList<string> Missing,
    IReadOnlyList<string> WrongVersion);

/// <summary>
/// Pure resolution of declared relations. No IO: the caller hands the discovered mods
/// and a way to compare versions in.
/// </summary>
public static class RelationResolver
{
    /// <summary>
    /// The relations a mod declares, against the mods that are on disk. A target that is
    /// not there at all is Missing, one outside its range is WrongVersion, and one that
    /// is there but switched off is Off.
    /// </summary>
    public static IReadOnlyList<Relation> Resolve(
        IEnumerable<DeclaredRelation> declared,
        IReadOnlyList<ModEntry> mods,
        Func<string, string, bool> isInRange) =>
        declared
            .GroupBy(relation => (relation.Kind, relation.Guid))
            .Select(group => group.First())
            .Select(relation => Resolve(relation, mods.FirstOrDefault(mod => mod.Guid == relation.Guid), isInRange))
            .ToList();

    /// <summary>
    /// The other mods that need <paramref name="guid"/>, read off their own
    /// declarations. <paramref name="declaredBy"/> is keyed by the declaring mod's guid.
    /// </summary>
    public static IReadOnlyList<Relation> Dependents(
        string guid,
        IReadOnlyDictionary<string, IReadOnlyList<DeclaredRelation>> declaredBy,
        IReadOnlyList<ModEntry> mods) =>
        mods
            .Where(mod => mod.Guid != guid && declaredBy.ContainsKey(mod.Guid))
            .SelectMany(mod => declaredBy[mod.Guid]
                .Where(relation => relation.Guid == guid
                    && relation.Kind is RelationKind.Needs)
                .Select(relation => relation.Kind)
                .Distinct()
                .Select(kind => new Relation(
                    kind, mod.Guid, mod.DisplayName,
                    mod.IsOnNextStart
                        ? RelationStatus.On
                        : RelationStatus.Off,
                    CanTurnOn: false)))
            .OrderBy(relation => relation.Kind)
            .ThenBy(relation => relation.Name, StringComparer.OrdinalIgnoreCase)
            .ToList();

    /// <summary>What a needs section asks of the user, from the mods it points at.</summary>
    public static NeededMods Needed(IReadOnlyList<Relation> relations)
    {
        // Only Needs relations count here, so other kinds and any relation already On add
        // nothing to the three lists.
        List<Relation> required = relations.Where(relation => relation.Kind == RelationKind.Needs).ToList();
        // WrongVersion entries always have a range, because Resolve gives that status only when
        // Range is set: a target named Foo with range 1.2 shows as "Foo 1.2". Missing entries show
        // the guid, since that is the only name a missing mod has.
        return new NeededMods(
            TurnOn: required
                .Where(relation => relation.Status == RelationStatus.Off && relation.CanTurnOn)
                .Select(relation => relation.Guid)
                .ToList(),
            Missing: required
                .Where(relation => relation.Status == RelationStatus.Missing)
                .Select(relation => relation.Name)
                .ToList(),
            WrongVersion: required
                .Where(relation => relation.Status == RelationStatus.WrongVersion)
                .Select(relation => relation.Name + " " + relation.Range)
                .ToList());
    }

    /// <summary>
    /// The checks run in a fixed order, so missing wins over version, and a wrong version is
    /// reported even when the target is switched off.
    /// </summary>
    private static Relation Resolve(DeclaredRelation relation, ModEntry? other, Func<string, string, bool> isInRange)
    {
        if (other is null)
        {
            // With no mod on disk there is no display name, so Name is set to the guid.
            return new Relation(relation.Kind, relation.Guid, relation.Guid, RelationStatus.Missing, CanTurnOn: false, relation.Range);
        }

        // A null range means any version fits and isInRange is not called. Otherwise isInRange
        // gets the installed version first and the range second.
        if (relation.Range is not null && !isInRange(other.Version, relation.Range))
        {
            // CanTurnOn is false, so Needed never offers to switch on a mod of the wrong version.
            return new Relation(relation.Kind, relation.Guid, other.DisplayName, RelationStatus.WrongVersion, CanTurnOn: false, relation.Range);
        }

        // Only a mod that is present and in range gets On or Off from IsOnNextStart, and it can be
        // turned on only when its Switch is Allowed.
        return new Relation(
            relation.Kind, relation.Guid, other.DisplayName,
            other.IsOnNextStart ? RelationStatus.On : RelationStatus.Off,
            CanTurnOn: other.Switch is ModSwitch.Allowed,
            relation.Range);
    }
}
