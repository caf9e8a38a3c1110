// Small working replacement for the ExiledToolkit sibling plug-in: a job cut into steps that runs a
// slice at a time, so long work spreads over frames.
namespace ExiledToolkit.Kit;

public sealed class SlicedJob
{
    private readonly IEnumerator<bool> _steps;
    private bool _isDone;

    public SlicedJob(IEnumerable<bool> steps) => _steps = steps.GetEnumerator();

    /// <summary>Runs steps until the job ends (true) or the slice is spent (false); at least one step a call.</summary>
    public bool Advance(Func<bool> isSliceSpent)
    {
        while (!_isDone)
        {
            if (!_steps.MoveNext()) { _isDone = true; _steps.Dispose(); break; }
            if (isSliceSpent()) return false;
        }
        return true;
    }
}
