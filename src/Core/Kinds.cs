/*
 * Holds the plain enums the core code shares to label apply modes, browse state, clashes, patch
 * effects, relations and problems. No member is given an explicit number, so each enum
 * counts up from zero in the order written.
 */
namespace ModManager.Core;

public enum ApplyMode
{
    /// <summary>
    /// Unknown is zero, so an unset ApplyMode reads as Unknown.
    /// </summary>
    Unknown, Live, Restart
}

public enum AtFirstFrame
{
    /// <summary>
    /// Nothing is zero, so a default AtFirstFrame reads as Nothing.
    /// </summary>
    Nothing, Arm, SetRoundAgain, GoOnAfterCrash, EndSafeStart
}

public enum BrowseFeed
{
    /// <summary>
    /// Off is zero, so a default BrowseFeed reads as Off.
    /// </summary>
    Off, Asking, Ready
}

public enum BrowseSupport
{
    Installed, Installable, Manual, WikiOnly, Unknown
}

public enum ClaimKind
{
    SameRow, SameValue, BothHook, HookAndPatch, SameBytes, BytesUnderHook, BothAdd, SetAfterAdded, AddedAfterSet,
    WrittenOver
}

public enum ClashReason
{
    None, BothSetResult, BothRewrite, SkipDropsRewrite, BothChangeArgs, Skips, Rewrites
}

public enum CodeSource
{
    Harmony, Claim
}

public enum LinkKind
{
    Nexus, GitHub, Website, Issues, Changelog
}

public enum ModCategory
{
    Gameplay, Balance, QualityOfLife, Interface, Visuals, Audio, Cheats, Tools
}

public enum NoCopyReason
{
    LoadedFirst, Unreadable
}

public enum NoScanReason
{
    Unreadable, FileChanged, TooMany
}

public enum PatchEffect
{
    RunsBefore, RunsAfter, ChangesArgs, SetsResult, CanSkip, Rewrites
}

public enum PatchRisk
{
    /// <summary>
    /// Harmless is zero and LikelyClash is the highest value, so comparing values ranks the risks.
    /// </summary>
    Harmless, MayClash, LikelyClash
}

public enum ProblemLevel
{
    /// <summary>
    /// Warning is zero and below Error, so an unset ProblemLevel is a warning.
    /// </summary>
    Warning, Error
}

public enum RelationKind
{
    Needs, WorksWith, DoesNotWorkWith
}

public enum RelationStatus
{
    Missing, On, Off, WrongVersion
}

public enum SettingControl
{
    Item, ItemList, ItemCounts, Category, List
}

public enum StartRefusal
{
    NothingToTurnOff, FilesWaiting
}
