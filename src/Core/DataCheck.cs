/*
 * Models the data check as a closed set of states and builds the finished state from a run's
 * differences. Sort first collects the row keys and value keys that claims interpret, and counts
 * each difference that matches one as reported. It then passes each remaining table's changes to
 * Group, which counts them by kind, keeps the first few and finds the mods whose declared writes
 * name the table or a changed field.
 */
namespace ModManager.Core;

/// <summary>
/// The state of the check that compares a run's generated data against the baseline.
/// </summary>
public abstract record DataCheck {
	/// <summary>How many concrete changes are kept per table.</summary>
	public const int ShownPerTable = 10;

	/// <summary>
	/// The private constructor keeps the state set closed, so only the nested records can derive
	/// from DataCheck.
	/// </summary>
	private DataCheck() {
	}

	/// <summary>No comparison has started yet.</summary>
	public sealed record Waiting : DataCheck;

	/// <summary>The comparison runs in the background.</summary>
	public sealed record Checking : DataCheck;

	/// <param name="Reason">Why no copy was made for this run.</param>
	public sealed record NoCopy(NoCopyReason Reason) : DataCheck;

	/// <summary>
	/// The finished comparison: how many differences a claim already interprets, and the
	/// remaining ones grouped per table.
	/// </summary>
	public sealed record Done(int Tables, int Rows, int Reported, IReadOnlyList<TableChanges> Unreported) : DataCheck;

	/// <summary>Splits the differences into those a claim interprets and the rest, grouped and sorted per table.</summary>
	/// <param name="changes">Every difference between the candidate and the baseline.</param>
	/// <param name="claims">The claims that interpret rows, fields and entries.</param>
	/// <param name="writes">Per mod GUID, every row, field and entry it declares it writes.</param>
	public static Done Sort(int tables, int rows, IEnumerable<TableChange> changes, ExiledToolkit.ClaimSet claims, IReadOnlyDictionary<string, IReadOnlyList<string>> writes) {
		// A row claim covers the whole row, so it explains an added row and every value change
		// inside that row.
		var interpreted = claims.Rows.Select(claim => (claim.Table, claim.Row)).ToHashSet();
		// Field claims and entry claims both reduce to the same table, row and field key, so
		// either one explains a value change in that field.
		var interpretedValues = claims.Fields
			.Select(claim => (claim.Table, claim.Row, claim.Field))
			.Concat(claims.Entries.Select(claim => (claim.Table, claim.Row, claim.Field)))
			.ToHashSet();

		var reportedCount = 0;
		var unreported = new List<TableChange>();
		foreach (var change in changes) {
			// A removed row, or any other change kind, is never counted as reported, and an added
			// row counts only under a row claim.
			var known = change switch {
				TableChange.ValueChanged value => interpretedValues.Contains((value.Table, value.Row, value.Field)) || interpreted.Contains((value.Table, value.Row)),
				TableChange.RowAdded added => interpreted.Contains((added.Table, added.Row)),
				_ => false,
			};
			if (known) reportedCount++;
			else unreported.Add(change);
		}

		// Tables with equal counts fall back to ordinal name order, so two tables with three
		// changes each always come out in the same order.
		var groups = unreported
			.GroupBy(change => change.Table, StringComparer.Ordinal)
			.Select(group => Group(group.Key, group.ToList(), writes))
			.OrderByDescending(group => group.Count)
			.ThenBy(group => group.Table, StringComparer.Ordinal)
			.ToList();
		return new Done(tables, rows, reportedCount, groups);
	}

	/// <summary>Summarises one table's leftover changes (<see cref="Sort"/> hands each table along).</summary>
	/// <remarks>
	/// The mods named with the table are those whose declared writes include the table itself
	/// or one of the changed fields in it.
	/// </remarks>
	private static TableChanges Group(string table, IReadOnlyList<TableChange> changes, IReadOnlyDictionary<string, IReadOnlyList<string>> writes) {
		// A changed field Cost in table Items gives the keys "Items.Cost" and "Items", and a mod
		// matches if any of its declared writes equals one of them.
		var touched = changes.OfType<TableChange.ValueChanged>()
			.Select(value => $"{table}.{value.Field}")
			.Append(table)
			.ToHashSet(StringComparer.Ordinal);
		// A mod with no matching write is left out, so the list can be empty, and GUIDs are sorted
		// ordinally.
		var explainedBy = writes.Where(mod => mod.Value.Any(touched.Contains)).Select(mod => mod.Key).OrderBy(guid => guid, StringComparer.Ordinal).ToList();
		// Shown keeps the first ShownPerTable changes in their incoming order, while the three
		// counts cover every change.
		return new TableChanges(
			table,
			changes.Count(change => change is TableChange.RowAdded),
			changes.Count(change => change is TableChange.RowRemoved),
			changes.Count(change => change is TableChange.ValueChanged),
			changes.Take(ShownPerTable).ToList(),
			explainedBy);
	}
}
