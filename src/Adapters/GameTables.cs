/*
 * Keeps a copy of the game's data tables and later compares the live tables against it a slice at
 * a time. Hook stores this instance where the static AfterLoad can reach it and patches the game's
 * table load; AfterLoad then calls TakeCopy, which records a CopyState: Kept, or Missing with a
 * reason. Start turns a Kept copy and the mods' field claims into a Compare. Each Continue call
 * then advances that Compare for about two milliseconds, until it finishes and yields the
 * TableReading. _copy is volatile and is shared between the load hook and Start.
 */
using System.Buffers;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text.Json;
using Il2CppInterop.Common;
using Il2CppInterop.Runtime;
using Il2CppInterop.Runtime.Runtime;
using ModManager.Core;
using ExiledToolkit;
using ExiledToolkit.Game;
using ExiledToolkit.Kit;
using GameCore.HotUpdate;

namespace ModManager.Adapters;

/// <remarks>Keeps a copy of the game's data tables when the game loads them, and compares the
/// tables against that copy later, to find changes no mod reported.</remarks>
internal sealed class GameTables
{
  /// <summary>
  /// The patched method is static, so AfterLoad reaches the instance through this field; the most
  /// recent Hook call wins.
  /// </summary>
  private static GameTables? _hooked;

  private readonly Action<string> _log;

  /// <summary>
  /// Built once, but it reads _sliceEndsAt on every call, so the same delegate sees each new
  /// deadline that Continue sets.
  /// </summary>
  private readonly Func<bool> _isSliceSpent;

  /// <summary>
  /// Moves from Waiting to Kept or Missing; a later load can replace a Kept copy.
  /// </summary>
  private volatile CopyState _copy = new CopyState.Waiting();

  /// <summary>
  /// The comparison in progress, advanced a slice at a time by <see cref="Continue"/>.
  /// </summary>
  private Compare? _compare;

  /// <summary>
  /// Stopwatch timestamp at which the current slice ends.
  /// </summary>
  private long _sliceEndsAt;
  public GameTables(Action<string> log)
  {
    _log = log;

    _isSliceSpent = () => Stopwatch.GetTimestamp() >= _sliceEndsAt;
  }

  public void Hook(PatchKit patches)
  {
    _hooked = this;

    // If the reward tiers are already filled, the load the patch watches has already run, so the
    // hook would never fire for it.
    var config = GameSingleton.Existing<ConfigManager>();
    if (config is not null && config._towerWaveRewardTiers is not null)
    {
      _copy = new CopyState.Missing(NoCopyReason.LoadedFirst);
      _log("the game loaded its tables before the Mod Manager started, so they are not checked for changes no mod reported");
      return;
    }

    // Registers AfterLoad on ConfigManager.InitTowerWaveRewardTiers. If that fails, the state
    // becomes Missing, so Start reports NoCopy instead of Waiting for the rest of the session.
    if (!patches.Patch(
      typeof(GameTables),
      typeof(ConfigManager),
      nameof(ConfigManager.InitTowerWaveRewardTiers),
      Array.Empty<Type>(),
      HarmonyLib.Priority.First,
      null,
      nameof(AfterLoad),
      null,
      "hooked the game's table load, to keep a copy of the tables",
      "the HEALTH tab cannot check the game's tables for changes no mod reported"))
    {
      _copy = new CopyState.Missing(NoCopyReason.Unreadable);
    }
  }

  private static void AfterLoad(ConfigManager __instance) =>
    _hooked?.TakeCopy(__instance.Pointer);

  /// <remarks>Starts a comparison against the kept copy, or reports why there is none or that
  /// the copy is not taken yet.</remarks>
  public DataCheck Start(IReadOnlyList<FieldClaim> claimed)
  {
    // Missing drops any comparison in flight; Kept replaces one in flight with a fresh Compare;
    // Waiting leaves _compare as it is.
    switch (_copy)
    {
      case CopyState.Missing m:
        _compare = null;
        return new DataCheck.NoCopy(m.Reason);
      case CopyState.Kept k:
        _compare = new Compare(k, claimed, _log);
        return new DataCheck.Checking();
      default:
        return new DataCheck.Waiting();
    }
  }

  /// <remarks>The reading once the comparison has finished, or null while it is still in
  /// flight or none was started.</remarks>
  public TableReading? Continue()
  {
    if (_compare is not {} compare) return null;

    // SliceTicks is two milliseconds in timestamp units; with a Frequency of 10,000,000 that is
    // 20,000 ticks.
    _sliceEndsAt = Stopwatch.GetTimestamp() + SliceTicks;

    // While Advance returns false, steps remain and the caller must call Continue again later.
    if (!compare.Job.Advance(_isSliceSpent)) return null;

    // Cleared before the reading is returned, so later calls return null until Start is called
    // again.
    _compare = null;

    return compare.Reading();
  }

  private static readonly long SliceTicks = Stopwatch.Frequency * 2 / 1000;

  /*
   * Tables
   */

  /// <remarks>A read failure in any table drops that table out of the copy rather than failing
  /// the whole copy.</remarks>
  private void TakeCopy(nint config)
  {
    try
    {
      var started = Stopwatch.StartNew();

      // A copy already kept is taken again from the tables it found; otherwise the tables are
      // learned from the config's class.
      var found = _copy is CopyState.Kept kept
        ? kept.Tables.Select(table => table.Shape).ToList()
        : TableMemory.Learn(IL2CPP.il2cpp_object_get_class(config), _log);

      var tables = new List<KeptTable>();
      var rows = 0;

      foreach (var shape in found)
      {
        var copy = CopyOf(shape, config);
        // CopyOf has already logged why this table was left out.
        if (copy is null) continue;

        tables.Add(new KeptTable(shape, copy));
        rows += copy.Count;
      }

      if (tables.Count == 0)
      {
        _copy = new CopyState.Missing(NoCopyReason.Unreadable);
        _log(
          "found none of the game's tables where they should be, so they are not checked for " +
          "changes no mod reported");
        return;
      }

      // A Compare already in flight keeps the tables of the earlier Kept copy, not this one.
      _copy = new CopyState.Kept(tables);
      _log($"kept a copy of {tables.Count} of the game's tables, {rows} rows, in {started.ElapsedMilliseconds} ms");
    }
    catch (Exception e)
    {
      // Any failure outside the per-table copying replaces even a previously kept copy with
      // Missing.
      _copy = new CopyState.Missing(NoCopyReason.Unreadable);
      _log($"could not copy the game's tables, so they are not checked for changes no mod reported: {e}");
    }
  }

  /// <remarks>Copies one table's rows, or logs why the table is left out and returns
  /// null.</remarks>
  private TableCopy? CopyOf(TableShape shape, nint config)
  {
    try
    {
      var copy = new TableCopy(shape.Table, shape.Fields);

      // Read hands each row to the callback and returns null when the layout does not match; the
      // partly filled copy is then dropped.
      return TableMemory.Read(shape, config, (key, _, cells) => copy.Add(key, cells)) is null
        ? Left(shape.Table, "it is not laid out as expected")
        : copy;

      TableCopy? Left(string table, string reason)
      {
        _log($"left out the game's table {table}: {reason}");

        return null;
      }
    }
    catch (Exception e)
    {
      _log($"left out the game's table {shape.Table}: {e.Message}");

      return null;
    }
  }

  /// <remarks>Compares the kept copy against the tables as they are now, one table per step,
  /// and reads what each claimed field holds now.</remarks>
  private sealed class Compare
  {
    private readonly IReadOnlyList<KeptTable> _tables;
    private readonly Action<string> _log;
    /// <summary>
    /// One dictionary per table, in the same order as _tables, mapping a row key to the claims on
    /// that row.
    /// </summary>
    private readonly Dictionary<RowKey, List<(string Row, string Field, int Column)>>[] _claimed;
    /// <summary>
    /// Counts only the tables that were read to the end; _rows sums their rows.
    /// </summary>
    private int _compared;
    private int _rows;
    private readonly List<TableChange> _changes = new();
    /// <summary>
    /// Keyed by the claim's own row text, so two claims on one row each get their own entry.
    /// </summary>
    private readonly Dictionary<(string Table, string Row, string Field), string> _current = new();

    public Compare(CopyState.Kept kept, IReadOnlyList<FieldClaim> claimed, Action<string> log)
    {
      _tables = kept.Tables;

      _log = log;

      _claimed = ClaimedByTable(kept.Tables, claimed);

      // Steps is lazy, so no table is read until the job is first advanced.
      Job = new SlicedJob(Steps());
    }

    public SlicedJob Job { get; }

    /// <summary>
    /// The comparison's outcome: what changed, and what each checked field holds now.
    /// </summary>
    public TableReading Reading() => new(_compared, _rows, _changes, _current);

    /// <summary>
    /// Each step compares a whole table, so a slice can only end between tables.
    /// </summary>
    private IEnumerable<bool> Steps()
    {
      for (var index = 0; index < _tables.Count; index++)
      {
        CompareTable(index);

        yield return true;
      }
    }

    /// <remarks>One table's rows, read with <see cref="TableMemory.Read"/> and compared against
    /// the kept copy. A table that can no longer be read is left out of the check.</remarks>
    private void CompareTable(int index)
    {
      var (shape, kept) = _tables[index];

      var claimed = _claimed[index];

      try
      {
        var config = GameSingleton.Pointer<ConfigManager>();
        // A missing config skips the table without logging it or counting it as compared.
        if (config == nint.Zero) return;

        var diff = new TableDiff(kept);

        if (TableMemory.Read(shape, config, (key, row, cells) =>
        {
          diff.Row(key, cells);

          // A numeric table can have several claims on one key: "7" and "07" both parse to 7, and
          // each is recorded under its own row text.
          if (!claimed.TryGetValue(key, out var fields)) return;

          foreach (var (claimedRow, field, column) in fields)
          {
            _current[(shape.Table, claimedRow, field)] = TableMemory.ReportedValue(row, shape.Columns[column], cells[column]);
          }
        }) is not { } rows)
        {
          // The diff is not finished, so no changes are added for this table, but _current may
          // already hold values from rows read before the failure.
          _log($"left the game's table {shape.Table} out of the check: it is no longer laid out as it was");
          return;
        }

        _changes.AddRange(diff.Finish());

        _compared++;
        _rows += rows;
      }
      catch (Exception e)
      {
        _log($"left the game's table {shape.Table} out of the check: {e.Message}");
      }
    }

    /*
     * Internals
     */

    /// <remarks>Each table's claimed fields, by the key of the row they are on. A claim naming a
    /// table that was not found, a field the table does not have or a row whose key cannot be
    /// read is left out.</remarks>
    private static Dictionary<RowKey, List<(string Row, string Field, int Column)>>[] ClaimedByTable(
      IReadOnlyList<KeptTable> tables, IReadOnlyList<FieldClaim> claimed)
    {
      var result = tables.Select(_ => new Dictionary<RowKey, List<(string Row, string Field, int Column)>>()).ToArray();

      // ToDictionary throws if two kept tables share a name, which makes the Compare constructor,
      // and so Start, throw.
      var index = tables.Select((table, index) => (table.Shape.Table, index))
        .ToDictionary(pair => pair.Table, pair => pair.index, StringComparer.Ordinal);

      foreach (var claim in claimed)
      {
        if (!index.TryGetValue(claim.Table, out var tableIndex)) continue;

        var (shape, _) = tables[tableIndex];

        // Ordinal, case-sensitive match; the first field with the name wins.
        var column = FieldIndex(shape.Fields, claim.Field);
        if (column < 0) continue;

        var key = KeyOf(shape, claim.Row);
        if (key is null) continue;

        if (!result[tableIndex].TryGetValue(key.Value, out var fields))
        {
          // The first claim on a key creates the list; later claims on the same key append to it.
          result[tableIndex][key.Value] = fields = new();
        }

        fields.Add((claim.Row, claim.Field, column));
      }

      return result;
    }

    private static int FieldIndex(IReadOnlyList<TableField> fields, string name)
    {
      for (var index = 0; index < fields.Count; index++)
      {
        if (fields[index].Name == name) return index;
      }

      return -1;
    }

    /// <remarks>A text-keyed table's row key is the row's name; a numerically keyed table's is
    /// the name read as a number, or none if it is not one.</remarks>
    private static RowKey? KeyOf(TableShape shape, string row)
    {
      if (shape.IsTextKey) return RowKey.Of(row);

      // NumberStyles.Integer allows surrounding spaces and a leading sign, so " -42 " gives -42;
      // "4.2" or "abc" gives null and the claim is dropped.
      return long.TryParse(row, NumberStyles.Integer, CultureInfo.InvariantCulture, out var key)
        ? RowKey.Of(key)
        : null;
    }
  }

  /*
   * State
   */

  /// <remarks>Waiting until the copy is taken, then either the kept copy the rest of the session
  /// checks against or the reason there is nothing to check against.</remarks>
  private abstract record CopyState
  {
    /// <summary>
    /// The private constructor keeps every state among the three nested records below.
    /// </summary>
    private CopyState()
    {
    }

    public sealed record Waiting : CopyState;

    public sealed record Missing(NoCopyReason Reason) : CopyState;

    public sealed record Kept(IReadOnlyList<KeptTable> Tables) : CopyState;
  }

  /// <remarks>A table's shape and the copy of its rows taken when the tables were
  /// loaded.</remarks>
  private sealed record KeptTable(TableShape Shape, TableCopy Copy);
}
