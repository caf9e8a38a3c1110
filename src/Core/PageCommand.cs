/*
 * Parses a bar-separated text message from the in-game page into one of a closed set of immutable
 * command records. Parse checks the fixed prefix, splits the rest on bars and percent-decodes each
 * piece. It then hands the pieces to Read, which matches the first piece as the command name and
 * requires an exact piece count and, for flags, ids and link kinds, a valid value. Any message
 * that fails a check comes back as Unknown carrying the whole original text, so callers never get
 * null or an exception for malformed input. LinkName maps link kinds to their wire tokens, and
 * parsing compares against those same tokens.
 */
using System.Globalization;

namespace ModManager.Core;

/// <summary>
/// Every command is a nested sealed record, so two commands are equal when their type and fields
/// match; parameterless ones such as Ready are all equal to one another.
/// </summary>
public abstract record PageCommand
{
    /// <summary>
    /// Matched ordinally, so case matters; the trailing bar means the command name starts right
    /// after it, as in slmod|modmanager|ready.
    /// </summary>
    public const string Prefix = "slmod|modmanager|";

    public static PageCommand Parse(string message)
    {
        // A message without the prefix is never split or decoded.
        if (!message.StartsWith(Prefix, StringComparison.Ordinal))
        {
            return new Unknown(message);
        }
        // Splitting happens before decoding, so a bar inside a value must arrive as %7C and then
        // stays part of that value. Split always yields at least one element, so parts[0] exists
        // even for a bare prefix; that gives a single empty name, which Read rejects.
        string[] parts = message.Substring(Prefix.Length).Split('|');
        for (int i = 0; i < parts.Length; i++)
        {
            // Each piece is decoded on its own, so "My%20Mod" becomes "My Mod".
            parts[i] = Uri.UnescapeDataString(parts[i]);
        }
        PageCommand? command = Read(parts);
        // A null from Read means the name, the count or a value did not match; Unknown then keeps
        // the raw message, not the decoded pieces.
        return command ?? new Unknown(message);
    }

    /// <summary>
    /// Returns null rather than throwing for any unmatched case. Flags accept only "0" or "1" and
    /// the world scope only "keep" or "global", so "true" fails. An extra trailing bar also fails,
    /// because it adds an empty piece and breaks the count: "ready|" gives two pieces.
    /// </summary>
    private static PageCommand? Read(string[] parts)
    {
        // Each branch checks the exact part count, so indexing is safe.
        return parts[0] switch
        {
            "ready" when parts.Length == 1 => new Ready(),
            "noscript" when parts.Length == 1 => new NoScript(),
            "open" when parts.Length == 1 => new Open(),
            "close" when parts.Length == 1 => new Close(),
            "set" when parts.Length == 5 => new Set(
                new SettingId(parts[1], parts[2], parts[3]), parts[4]),
            "reset" when parts.Length == 4 => new Reset(
                new SettingId(parts[1], parts[2], parts[3])),
            "world" when parts.Length == 5 && (parts[4] is "keep" or "global") => new WorldScope(
                new SettingId(parts[1], parts[2], parts[3]), parts[4] == "keep"),
            "resetMod" when parts.Length == 2 => new ResetMod(parts[1]),
            "bind" when parts.Length == 4 => new Bind(new SettingId(parts[1], parts[2], parts[3])),
            "bindCancel" when parts.Length == 1 => new BindCancel(),
            "focus" when parts.Length == 2 && (parts[1] is "0" or "1") => new Focus(parts[1] == "1"),
            "showCfg" when parts.Length == 2 => new ShowConfigFile(parts[1]),
            "switch" when parts.Length == 3 && (parts[2] is "0" or "1") => new Switch(
                parts[1], parts[2] == "1"),
            "link" when parts.Length == 3 && LinkKindOf(parts[2]) is LinkKind kind =>
                new OpenLink(parts[1], kind),
            "notes" when parts.Length == 2 => new Notes(parts[1]),
            "changelog" when parts.Length == 2 => new Changelog(parts[1]),
            "update" when parts.Length == 2 => new OpenUpdate(parts[1]),
            "nexus" when parts.Length == 2 => new OpenNexus(parts[1]),
            "install" when parts.Length == 2 => new Install(parts[1]),
            "approve" when parts.Length == 2 => new ApproveInstall(parts[1]),
            "installAll" when parts.Length == 1 => new InstallAll(),
            "rollback" when parts.Length == 2 => new RollBack(parts[1]),
            "rollForward" when parts.Length == 2 => new RollForward(parts[1]),
            "quitGame" when parts.Length == 1 => new QuitGame(),
            "discord" when parts.Length == 1 => new OpenDiscord(),
            "needs" when parts.Length == 2 => new TurnOnNeeds(parts[1]),
            "copyList" when parts.Length == 1 => new CopyList(),
            "checkData" when parts.Length == 1 => new CheckData(),
            "safeStart" when parts.Length == 1 => new SafeStart(),
            "findProblem" when parts.Length == 1 => new FindProblemMod(),
            "planAnswer" when parts.Length == 2 && (parts[1] is "0" or "1") => new AnswerRound(
                parts[1] == "1"),
            "planStop" when parts.Length == 1 => new StopPlan(),
            "planOk" when parts.Length == 1 => new DismissPlan(),
            "uninstall" when parts.Length == 3 && (parts[2] is "0" or "1") => new Uninstall(
                parts[1], parts[2] == "1"),
            "restore" when parts.Length == 2 => new Restore(parts[1]),
            "emptyTrash" when parts.Length == 1 => new EmptyTrash(),
            "browseInstall" when parts.Length == 2 => new BrowseInstall(parts[1]),
            "browseApprove" when parts.Length == 2 => new BrowseApprove(parts[1]),
            "browseUndo" when parts.Length == 2 => new BrowseUndo(parts[1]),
            "askAuthor" when parts.Length == 2 && NexusIdOf(parts[1]) is int id => new AskAuthor(id),
            "nexusPage" when parts.Length == 2 && NexusIdOf(parts[1]) is int pageId =>
                new OpenNexusPage(pageId),
            "profileSave" when parts.Length == 2 => new ProfileSave(parts[1]),
            "profileDelete" when parts.Length == 2 => new ProfileDelete(parts[1]),
            "profileCopy" when parts.Length == 2 => new ProfileCopy(parts[1]),
            "profileShow" when parts.Length == 2 => new ProfileShow(parts[1]),
            "profilePaste" when parts.Length == 2 => new ProfilePaste(parts[1]),
            "profileUse" when parts.Length == 1 => new ProfileUse(),
            "profileKeep" when parts.Length == 1 => new ProfileKeep(),
            "profileClose" when parts.Length == 1 => new ProfileClose(),
            _ => null,
        };
    }

    /// <summary>
    /// A Nexus mod id arrives as text. <c>int.TryParse</c> would count an
    /// embedded <c>+</c> ("+21370") as part of the number, which a page handing
    /// across identifiers deliberately never produces; digits only.
    /// </summary>
    private static int? NexusIdOf(string text)
    {
        // NumberStyles.None also rejects spaces, signs and separators but allows leading zeros, so
        // "0042" gives 42. "0" fails the positive check and anything past int.MaxValue fails
        // TryParse; both give null.
        return int.TryParse(text, NumberStyles.None, CultureInfo.InvariantCulture, out int id) && id > 0
            ? id : null;
    }

    /// <summary>
    /// The wire token for a link kind.
    /// </summary>
    public static string LinkName(LinkKind kind)
    {
        // Only the five listed kinds have tokens and any other value throws. Tokens are lowercase
        // and LinkKindOf compares them case-sensitively.
        return kind switch
        {
            LinkKind.Nexus => "nexus",
            LinkKind.GitHub => "github",
            LinkKind.Website => "website",
            LinkKind.Issues => "issues",
            LinkKind.Changelog => "changelog",
            _ => throw new ArgumentOutOfRangeException(nameof(kind), kind, null),
        };
    }

    private static LinkKind? LinkKindOf(string name)
    {
        // Scans the enum's values in order through LinkName, so a LinkKind member with no case
        // there makes the scan throw once it reaches that member. For example, "github" maps to
        // GitHub, while "GitHub" matches nothing.
        foreach (LinkKind kind in Enum.GetValues(typeof(LinkKind)))
        {
            if (LinkName(kind) == name)
            {
                return kind;
            }
        }
        // Null here fails the pattern guard in Read, so the link message becomes Unknown.
        return null;
    }

    /// <summary>
    /// Private, so only the records nested in this type can derive from it and no outside type can
    /// add a command.
    /// </summary>
    private PageCommand()
    {
    }

    public sealed record Ready() : PageCommand;

    public sealed record NoScript() : PageCommand;

    public sealed record Open() : PageCommand;

    public sealed record Close() : PageCommand;

    /// <summary>
    /// Value is the decoded text as sent; nothing here checks it against the setting's type or
    /// range.
    /// </summary>
    public sealed record Set(SettingId Id, string Value) : PageCommand;

    public sealed record Reset(SettingId Id) : PageCommand;

    public sealed record ResetMod(string Guid) : PageCommand;

    public sealed record Bind(SettingId Id) : PageCommand;

    public sealed record BindCancel() : PageCommand;

    /// <summary>
    /// IsTyping is true only for "1"; any flag other than "0" or "1" already made the message
    /// Unknown.
    /// </summary>
    public sealed record Focus(bool IsTyping) : PageCommand;

    public sealed record ShowConfigFile(string Guid) : PageCommand;

    /// <summary>
    /// IsOn is true only when the flag piece is "1".
    /// </summary>
    public sealed record Switch(string Guid, bool IsOn) : PageCommand;

    public sealed record OpenLink(string Guid, LinkKind Kind) : PageCommand;

    public sealed record Notes(string Guid) : PageCommand;

    public sealed record Changelog(string Guid) : PageCommand;

    public sealed record OpenUpdate(string Guid) : PageCommand;

    public sealed record OpenNexus(string Guid) : PageCommand;

    public sealed record Install(string Guid) : PageCommand;

    /// <summary>The user's word, before it runs. Carries no version.</summary>
    public sealed record ApproveInstall(string Guid) : PageCommand;

    public sealed record InstallAll() : PageCommand;

    public sealed record RollBack(string Guid) : PageCommand;

    public sealed record RollForward(string Guid) : PageCommand;

    public sealed record QuitGame() : PageCommand;

    public sealed record OpenDiscord() : PageCommand;

    /// <summary>
    /// The safety verdict's "turn on" for one disabled prerequisite.
    /// </summary>
    public sealed record TurnOnNeeds(string Guid) : PageCommand;

    public sealed record CopyList() : PageCommand;

    public sealed record CheckData() : PageCommand;

    public sealed record SafeStart() : PageCommand;

    /// <summary>
    /// "Help me find the problem".
    /// </summary>
    public sealed record FindProblemMod() : PageCommand;

    /// <summary>Which half of the survivors held the suspect.</summary>
    public sealed record AnswerRound(bool IsStillBroken) : PageCommand;

    /// <summary>Stop searching and put everything back unchanged.</summary>
    public sealed record StopPlan() : PageCommand;

    /// <summary>"Turn everything back on and close."</summary>
    public sealed record DismissPlan() : PageCommand;

    /// <summary>KEEP FOR THIS WORLD / BACK TO GLOBAL.</summary>
    public sealed record WorldScope(SettingId Id, bool KeepForWorld) : PageCommand;

    /// <summary>
    /// WithSettings is true only for "1"; the second piece must be "0" or "1" or the whole message
    /// is Unknown.
    /// </summary>
    public sealed record Uninstall(string Guid, bool WithSettings) : PageCommand;

    /// <summary>
    /// TrashId is passed through as decoded text with no format check here.
    /// </summary>
    public sealed record Restore(string TrashId) : PageCommand;

    public sealed record EmptyTrash() : PageCommand;

    public sealed record BrowseInstall(string Guid) : PageCommand;

    public sealed record BrowseApprove(string Guid) : PageCommand;

    public sealed record BrowseUndo(string Guid) : PageCommand;

    /// <summary>
    /// The "Ask the author" button, for the mod with this Nexus id.
    /// </summary>
    public sealed record AskAuthor(int NexusId) : PageCommand;

    /// <summary>
    /// NexusId is always positive, because Read only builds this record after NexusIdOf succeeds.
    /// </summary>
    public sealed record OpenNexusPage(int NexusId) : PageCommand;

    public sealed record ProfileSave(string Name) : PageCommand;

    public sealed record ProfileDelete(string Name) : PageCommand;

    public sealed record ProfileCopy(string Name) : PageCommand;

    /// <summary>The named profile's JSON.</summary>
    public sealed record ProfileShow(string Name) : PageCommand;

    /// <summary>
    /// Pasted JSON.
    /// </summary>
    public sealed record ProfilePaste(string Text) : PageCommand;

    public sealed record ProfileUse() : PageCommand;

    public sealed record ProfileKeep() : PageCommand;

    public sealed record ProfileClose() : PageCommand;

    /// <summary>
    /// Text is the full raw message, still percent-encoded, with the prefix included whenever the
    /// message had it.
    /// </summary>
    public sealed record Unknown(string Text) : PageCommand;
}
