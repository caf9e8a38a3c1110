/*
 * Keeps the start plan that lasts across restarts and carries it out by switching mods through the
 * catalog. The constructor reads the session mark and the plan file and lets CulpritSearch decide
 * what they mean. It then overwrites the mark as running, and Start must be called at the first
 * frame to act on that decision. The player's commands (SafeStart, FindCulprit, Answer, Stop,
 * Dismiss) change the plan, and each change is written to the plan file so the next start can pick
 * it up. Quitting writes the closed mark, and NoteErrors keeps the mark's error list current while
 * the session runs.
 */
using System.Globalization;
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>
/// The start plan in memory, and the two files that make it survive a restart.
///
/// The session mark is written as running the moment a start begins and as
/// closed on a clean quit, so the next start can tell whether the last one
/// ended normally. The plan is acted on at the first frame, before any mod
/// has started.
/// </summary>
internal sealed class StartPlans
{
    /// <summary>
    /// Written as running while a session runs, and as closed only on a clean
    /// quit.
    /// </summary>
    private readonly SavedFile _markFile;

    private readonly SavedFile _planFile;
    private readonly PluginCatalog _catalog;
    private readonly Action<string> _log;

    /// <summary>
    /// What this session runs, as recorded in the session mark.
    /// </summary>
    private readonly string? _loaded;

    /// <summary>
    /// What the plan read at load asks for once the first frame comes.
    /// </summary>
    private readonly AtFirstFrame _atFirstFrame;

    /// <summary>
    /// The plan for this session, carried on to the next.
    /// </summary>
    private StartPlan? _plan;

    /// <summary>
    /// The search round whose answer this session may give.
    /// </summary>
    private string? _answers;

    /// <summary>
    /// Passed to CulpritSearch.ViewOf. It is set only after the first-frame step has moved on from
    /// a crashed round, and GoOn, Begin and End clear it.
    /// </summary>
    private bool _hasRoundCrashed;

    /// <summary>
    /// The page kept up after the plan itself is gone.
    /// </summary>
    private PlanView? _shown;

    /// <summary>
    /// The error mods last written into the mark. A new list is compared against it so that an
    /// unchanged list does not rewrite the file.
    /// </summary>
    private IReadOnlyList<string> _errorMods = [];
    /// <summary>
    /// The last ProblemBook version handled. It starts at -1, so the first call is not skipped
    /// unless the book itself reports -1.
    /// </summary>
    private int _errorsNoted = -1;

    public StartPlans(SavedFile markFile, SavedFile planFile, PluginCatalog catalog, Action<string> log)
    {
        _markFile = markFile;
        _planFile = planFile;
        _catalog = catalog;
        _log = log;

        // The old mark must be read before the running mark is written below, or the last
        // session's ending would be lost.
        var mark = SessionMark.Parse(markFile.Read());
        var read = CulpritSearch.AtLoad(mark, PlanText.Read(planFile.Read()));
        _plan = read.Plan;
        _loaded = read.Loaded;
        _answers = read.Answers;
        _hasRoundCrashed = read.HasRoundCrashed;
        _atFirstFrame = read.Then;
        LastCrash = read.LastCrash;
        // The file is rewritten only when AtLoad changed the plan, so the next start reads the
        // plan as this session will act on it.
        if (read.IsPlanChanged)
        {
            Save();
        }

        // The mark is written as running before any mod moves, so a crash anywhere in this session
        // leaves a mark that the next start reads as not closed.
        markFile.Save(SessionMark.Running(_loaded).ToText());
        log("last session "
            + (mark == null ? "unknown" : mark.IsClosed ? "closed normally" : "did not close normally")
            + "; start plan: " + Describe(_plan)
            + (_loaded != null ? ", running " + _loaded : ""));
    }

    /// <summary>
    /// The mods the last switch could not move.
    /// </summary>
    public IReadOnlyList<string> Failed { get; private set; } = [];

    public IReadOnlyList<string> LastCrash { get; }

    /// <summary>
    /// A kept page such as SafeNow or Stopped wins over the plan's own view until Dismiss clears
    /// it.
    /// </summary>
    public PlanView View => _shown ?? CulpritSearch.ViewOf(_plan, _answers, _hasRoundCrashed);

    /// <summary>
    /// The mods the current plan keeps in its hands.
    /// </summary>
    public IReadOnlyList<string> Holds => _plan switch
    {
        StartPlan.Search round => round.Original,
        StartPlan.Safe safe => safe.Off,
        _ => [],
    };

    public bool IsHolding(string guid) => Holds.Contains(guid);

    public StartRefusal? WhyNot(IReadOnlyList<ModEntry> mods) => CulpritSearch.WhyNot(mods);

    /// <summary>
    /// Does what the plan read at load asks for at the first frame.
    /// </summary>
    public void Start()
    {
        // A pair that matches no case, such as a request whose plan is of another kind or null,
        // does nothing.
        switch (_atFirstFrame, _plan)
        {
            case (AtFirstFrame.Arm, StartPlan.Search round):
                Arm(round);
                break;

            // Lays out the round's own layout again and drops IsArmed, then saves so the next
            // start sees the round disarmed.
            case (AtFirstFrame.SetRoundAgain, StartPlan.Search round):
                Failed = Lay(CulpritSearch.Layout(round, round));
                _plan = round with { IsArmed = false };
                Save();
                break;

            case (AtFirstFrame.GoOnAfterCrash, StartPlan.Search round):
                GoOn(round, CulpritSearch.After(round, true));
                // This is set after GoOn, because GoOn clears it.
                _hasRoundCrashed = true;
                break;

            case (AtFirstFrame.EndSafeStart, StartPlan.Safe safe):
                // Every mod the Safe plan turned off maps to true here, the opposite of the false
                // it got when the plan began.
                Failed = Lay(safe.Off.ToDictionary(guid => guid, _ => true));
                // The plan is cleared, so this page is what View returns until it is dismissed.
                _shown = new PlanView.SafeNow(safe.Off);
                _plan = null;
                Save();
                break;
        }
    }

    public void SafeStart()
    {
        var mods = _catalog.Mods();
        // A start is refused while a search or Safe plan runs, or when WhyNot gives a reason, and
        // then nothing moves.
        if (IsRunning || WhyNot(mods).HasValue)
        {
            return;
        }

        var plan = CulpritSearch.SafeStart(mods);
        // Mods move only after Begin has saved the plan, so a switched mod always has a saved plan
        // on disk that records it.
        if (Begin(plan))
        {
            Failed = Lay(plan.Off.ToDictionary(guid => guid, _ => false));
        }
    }

    public void FindCulprit()
    {
        var mods = _catalog.Mods();
        if (IsRunning || WhyNot(mods).HasValue)
        {
            return;
        }

        // The round token is the current UTC tick count written as invariant digits. Answer checks
        // against this token later.
        var plan = CulpritSearch.Begin(
            DateTime.UtcNow.Ticks.ToString(CultureInfo.InvariantCulture),
            mods);
        if (Begin(plan))
        {
            Failed = Lay(CulpritSearch.Layout(plan, plan));
        }
    }

    public void Answer(bool hasCrashed)
    {
        // Only the round this session may answer is accepted. GoOn clears _answers, so a second
        // answer to the same round is ignored.
        if (_plan is not StartPlan.Search round || _answers != round.Token)
        {
            return;
        }

        _log("round " + round.Token + (hasCrashed ? ": still broken" : ": no crash"));
        GoOn(round, CulpritSearch.After(round, hasCrashed));
    }

    public void Stop()
    {
        // Found and NotFound give no layout, so Stop leaves them alone and Dismiss ends them
        // instead.
        IReadOnlyDictionary<string, bool>? layout = _plan switch
        {
            StartPlan.Search round => CulpritSearch.Layout(round, null),
            StartPlan.Safe safe => safe.Off.ToDictionary(guid => guid, _ => true),
            _ => null,
        };
        if (layout == null)
        {
            return;
        }

        _log("stopped " + Describe(_plan));
        Failed = Lay(layout);
        // Records whether a search or a Safe plan was stopped, since End clears the plan itself.
        _shown = new PlanView.Stopped(_plan is StartPlan.Search);
        End();
    }

    public void Dismiss()
    {
        if (_plan is StartPlan.Found or StartPlan.NotFound)
        {
            End();
        }

        // The kept page and the failed list are always cleared, whatever the plan was.
        _shown = null;
        Failed = [];
    }

    public void Quitting()
    {
        // While the plan is armed, the mods sit in the layout of the round after a crash. A clean
        // quit lays the current round out again, and only if every mod moves does the plan lose
        // IsArmed; otherwise it stays armed for the next start.
        if (_plan is StartPlan.Search round
            && round.IsArmed
            && Lay(CulpritSearch.Layout(round, round)).Count == 0)
        {
            _plan = round with { IsArmed = false };
            Save();
        }

        // The closed mark keeps what this session ran and the error mods seen so far.
        _markFile.Save(new SessionMark(true, _loaded, _errorMods).ToText());
    }

    public void NoteErrors(ProblemBook book)
    {
        if (book.Version == _errorsNoted)
        {
            return;
        }

        // The version is recorded before the error check, so a book with no errors is not checked
        // again until its version changes.
        _errorsNoted = book.Version;
        var problems = book.All();
        if (!problems.Any(problem => problem.Level == ProblemLevel.Error))
        {
            return;
        }

        var mods = SessionMark.ErrorModsOf(problems, _catalog.ErrorOwners());
        if (mods.SequenceEqual(_errorMods))
        {
            return;
        }

        _errorMods = mods;
        // The mark is written with closed false, so it still reads as running but now names these
        // mods.
        _markFile.Save(new SessionMark(false, _loaded, mods).ToText());
    }

    private bool IsRunning => _plan is StartPlan.Search or StartPlan.Safe;

    private void Arm(StartPlan.Search round)
    {
        // Mods are laid out as for the round that follows a crash. If any mod fails to move, the
        // current round's layout is laid back and the plan stays unarmed.
        var failed = Lay(CulpritSearch.Layout(round, CulpritSearch.After(round, true)));
        if (failed.Count > 0)
        {
            Failed = failed;
            Lay(CulpritSearch.Layout(round, round));
            return;
        }

        _plan = round with { IsArmed = true };
        Save();
    }

    private void GoOn(StartPlan.Search from, StartPlan next)
    {
        // Used both after a crash and after an answer. The per-round state is reset, so the new
        // round waits for its own answer.
        Failed = Lay(CulpritSearch.Layout(from, next));
        _plan = next;
        _answers = null;
        _hasRoundCrashed = false;
        Save();
        _log("start plan now " + Describe(next));
    }

    private bool Begin(StartPlan plan)
    {
        // Nothing is set in memory unless the plan file was written.
        if (!_planFile.Save(PlanText.Write(plan)))
        {
            _log("could not save the start plan, so no mod was moved: " + Describe(plan));
            return false;
        }

        _plan = plan;
        _answers = null;
        _hasRoundCrashed = false;
        _shown = null;
        _log("start plan set: " + Describe(plan));
        return true;
    }

    private void End()
    {
        _plan = null;
        _answers = null;
        _hasRoundCrashed = false;
        Save();
    }

    private IReadOnlyList<string> Lay(IReadOnlyDictionary<string, bool> layout)
        => _catalog.SwitchAll(layout);

    private void Save()
    {
        // An empty file stands for no plan.
        if (!_planFile.Save(_plan == null ? "" : PlanText.Write(_plan)))
        {
            _log("could not save the start plan, so the next start may not follow it");
        }
    }

    /// <summary>
    /// For example, an armed round with token "123", 5 suspects and 2 mods off reads "search round
    /// 123 (set up for a crash), 5 suspects, 2 off".
    /// </summary>
    private static string Describe(StartPlan? plan) => plan switch
    {
        null => "none",
        StartPlan.Safe safe => "safe start with " + safe.Off.Count + " mods off",
        StartPlan.Search round => "search round " + round.Token
            + (round.IsArmed ? " (set up for a crash)" : "")
            + ", " + round.Suspects.Count + " suspects, "
            + round.Off.Count + " off",
        StartPlan.Found found => "found " + string.Join(", ", found.Culprit),
        StartPlan.NotFound => "search ended with no mod to blame",
        _ => plan.GetType().Name,
    };
}
