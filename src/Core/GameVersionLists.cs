/*
 * Builds the raw address of a repository's game version list, turns an HTTP answer into a
 * GameVersionListAnswer, and parses the body line by line into a GameVersionList plus messages for
 * refused lines. From calls Parse only on status 200, and Parse hands each non-comment line to
 * Entry.
 */
namespace ModManager.Core;

/// <summary>
/// <c>game-versions.txt</c>, the file a mod source keeps in its own repository. Each mod
/// version is read out together with the game versions it was promised to work with.
/// </summary>
/// <remarks>
/// The body is made of <c>version = version, version</c> lines; lines starting with
/// <c>#</c> are comments.
/// </remarks>
public static class GameVersionLists
{
    public const string FileName = "game-versions.txt";

    /// <summary>
    /// Caps stored entries; refused lines do not count toward it.
    /// </summary>
    private const int MaxEntries = 500;

    private const int MaxGameVersionsPerEntry = 50;

    /// <param name="repository">The source's repository, an <c>owner/name</c> pair.</param>
    public static Uri Address(string repository) =>
        new("https://raw.githubusercontent.com/" + repository + "/HEAD/" + FileName);

    /// <summary>
    /// A 404 means the list is absent rather than an error; any other non-200 status becomes Failed
    /// with the code in its reason.
    /// </summary>
    public static GameVersionListAnswer From(HttpAnswer answer) => answer switch
    {
        HttpAnswer.Unreachable unreachable => new GameVersionListAnswer.Failed(unreachable.Reason),
        HttpAnswer.Answered { Status: 200 } answered => new GameVersionListAnswer.Found(answered.Body, Parse(answered.Body)),
        HttpAnswer.Answered { Status: 404 } => new GameVersionListAnswer.Missing(),
        HttpAnswer.Answered answered => new GameVersionListAnswer.Failed("the server answered " + answered.Status),
        _ => throw new ArgumentOutOfRangeException(nameof(answer), answer, null),
    };

    public static GameVersionListRead Parse(string text)
    {
        var entries = new List<(ReleaseVersion Mod, IReadOnlyList<string> GameVersions)>();
        var ignored = new List<string>();
        // Dropping carriage returns lets files with Windows line endings split on newlines alone.
        var lines = text.Replace("\r", "").Split('\n');
        for (var i = 0; i < lines.Length; i++)
        {
            var line = lines[i].Trim();
            if (line.Length == 0 || line.StartsWith("#", StringComparison.Ordinal)) continue;
            // Checked before a line is parsed, so 500 good entries followed by any further
            // non-comment line give one message and stop, while exactly 500 entries end without
            // one.
            if (entries.Count == MaxEntries)
            {
                ignored.Add("more than " + MaxEntries + " mod versions are listed; the rest are passed over");
                break;
            }
            // Reported line numbers are 1-based and count blank and comment lines, so they match
            // the file as written.
            if (Entry(line) is { } entry) entries.Add(entry);
            else ignored.Add("line " + (i + 1) + " \"" + line + "\" must be a mod version, \"=\", then up to " +
                             MaxGameVersionsPerEntry + " game versions separated by commas, such as 0.4.0 = 1.1.18902, 1.1.19131");
        }
        return new GameVersionListRead(new GameVersionList(entries), ignored);
    }

    /// <summary>
    /// Splits at the first '=' and drops empty parts, so "0.4.0 = 1.1.18902, , 1.1.19131" yields
    /// mod 0.4.0 with two game versions. Returns null when there is no '=', the mod version does
    /// not parse, none or more than 50 game versions remain, or any fails GameVersion.IsVersion.
    /// </summary>
    private static (ReleaseVersion Mod, IReadOnlyList<string> GameVersions)? Entry(string line)
    {
        var equals = line.IndexOf('=');
        if (equals < 0) return null;
        var mod = ReleaseVersion.Parse(line[..equals].Trim());
        var list = line[(equals + 1)..].Split(',').Select(part => part.Trim()).Where(part => part.Length > 0).ToList();
        if (mod is null || list.Count == 0 || list.Count > MaxGameVersionsPerEntry || !list.All(GameVersion.IsVersion))
            return null;
        return (mod, list);
    }
}
