/*
 * Holds one table's leftover change counts, a few sample changes and the GUIDs of the mods whose
 * writes touch it, as built by DataCheck.Group.
 */
namespace ModManager.Core;

/// <summary>What changed in one table of a round's copies.</summary>
/// <param name="Added">Slots that exist in the candidate but not the baseline.</param>
/// <param name="Removed">Slots that existed in the baseline but not the candidate.</param>
/// <param name="Changed">Slots both share, with a value that differs.</param>
/// <param name="Shown">A few concrete changes from this table.</param>
/// <param name="Writers">The mods whose declared writes touch this table or its changed fields.</param>
public sealed record TableChanges(string Table, int Added, int Removed, int Changed, IReadOnlyList<TableChange> Shown, IReadOnlyList<string> Writers) {
	/// <summary>
	/// DataCheck.Sort orders tables by this total, largest first.
	/// </summary>
	public int Count => Added + Removed + Changed;
}
