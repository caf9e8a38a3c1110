/*
 * Tests for ModInfoReader, which turns a mod's key/value metadata pairs into a ModInfo and a list
 * of messages, one for each pair it refused. Each test builds pairs through the Read helper, which
 * also passes the key names a hotkey chord may use, then checks the parsed fields and the Ignored
 * messages. A bad or overlong value is dropped on its own, and the other fields are still read.
 */
namespace Core.Tests;

public class ModInfoTests
{
    /// <summary>
    /// Key names a hotkey chord may use here; "Q" is not among them, so the "Q=Quit" row below is
    /// refused.
    /// </summary>
    static readonly string[] Keys = ["F11", "LeftControl", "LeftAlt", "End", "A", "LeftShift", "Escape", "Mouse0"];

    /// <summary>
    /// Takes tuples instead of a dictionary so a test can repeat a key, such as the two Author
    /// pairs, and keep their order.
    /// </summary>
    static ModInfoRead Read(params (string Key, string Value)[] pairs) =>
        ModInfoReader.Read(pairs.Select(p => new KeyValuePair<string, string>(p.Key, p.Value)).ToList(), Keys);

    [Fact]
    public void ReadsAModsSelfDescription()
    {
        // The first Author wins and is trimmed, "0042" reads as 42, ';' splits hotkeys, '=' splits
        // a chord from its label and '|' in a label becomes a newline; "Other" has no ModManager
        // prefix and draws no message, while ModManager.Colour does.
        var read = Read(
            ("ModManager.Author", " Ann "), ("ModManager.Author", "Bob"),
            ("ModManager.Name", "More FPS\n更多帧数"),
            ("ModManager.NexusId", "0042"), ("ModManager.GitHub", "owner/repo"),
            ("ModManager.Website", "https://example.org/x"),
            ("ModManager.Hotkeys", "F11 + LeftControl=Open the console;leftalt + end=Go|home"),
            ("ModManager.Category", "quality-of life"), ("ModManager.Library", "TRUE"),
            ("ModManager.GameVersion", "1.1.18902, 1.2"), ("ModManager.CheckForUpdates", "false"),
            ("ModManager.Settings", "Live"), ("ModManager.Colour", "red"), ("Other", "x"));

        var info = read.Info;
        Assert.Equal("Ann", info.Author);
        Assert.Equal(new Description("More FPS", "更多帧数"), info.Name);
        Assert.Equal(42, info.NexusId);
        Assert.Equal("https://www.nexusmods.com/survivallog/mods/42", info.Link(LinkKind.Nexus).Url);
        Assert.Equal("owner/repo", info.GitHubRepository);
        // UpdateRepository stays null even though a GitHub repository is given; these pairs also
        // set CheckForUpdates to false.
        Assert.Null(info.UpdateRepository);
        Assert.Equal("https://example.org/x", info.Link(LinkKind.Website).Url);
        // Chord keys are matched without regard to case and written in a fixed order, so "leftalt
        // + end" comes back as "End + LeftAlt".
        Assert.Equal(["F11 + LeftControl", "End + LeftAlt"], info.Hotkeys.Select(h => h.Keys));
        Assert.Equal("Go\nhome", info.Hotkeys[1].Label.English);
        Assert.Equal(ModCategory.QualityOfLife, info.Category);
        Assert.True(info.IsLibrary);
        Assert.Equal(["1.1.18902", "1.2"], info.GameVersions);
        Assert.Equal(ApplyMode.Live, info.SettingsApply);
        Assert.Equal(["ModManager.Colour is not a key the Mod Manager knows"], read.Ignored);
    }

    /// <summary>
    /// Each row pairs a good Author with one bad value: the bad pair must give exactly one message
    /// that starts with its key, the author must survive, and no link or hotkey may come from the
    /// refused value.
    /// </summary>
    [Theory]
    [InlineData("ModManager.NexusId", "000")]
    [InlineData("ModManager.NexusId", "1234567890")]
    [InlineData("ModManager.GitHub", "owner/../x")]
    [InlineData("ModManager.GitHub", "owner")]
    [InlineData("ModManager.Website", "ftp://example.org")]
    [InlineData("ModManager.Issues", "https://user@example.org")]
    [InlineData("ModManager.Category", "Graphics")]
    [InlineData("ModManager.Library", "yes")]
    [InlineData("ModManager.GameVersion", "1.a")]
    [InlineData("ModManager.Settings", "Later")]
    [InlineData("ModManager.Hotkeys", "Q=Quit")]
    [InlineData("ModManager.Hotkeys", "A + Mouse0=Click")]
    [InlineData("ModManager.Hotkeys", "A=")]
    public void RefusesABadValueWithAMessageAndKeepsTheRest(string key, string value)
    {
        var read = Read(("ModManager.Author", "Ann"), (key, value));
        Assert.Single(read.Ignored);
        Assert.StartsWith(key, read.Ignored[0]);
        Assert.Equal("Ann", read.Info.Author);
        Assert.Empty(read.Info.Links);
        Assert.Empty(read.Info.Hotkeys);
    }

    [Fact]
    public void DropsATooLongTextWhole()
    {
        // 81 characters is one over the limit, and the author is dropped whole rather than cut;
        // the empty Description is also left null, but it draws no message.
        var read = Read(("ModManager.Author", new string('a', 81)), ("ModManager.Description", ""));
        Assert.Null(read.Info.Author);
        Assert.Null(read.Info.Description);
        Assert.Equal(["ModManager.Author is longer than 80 characters"], read.Ignored);
    }

    [Theory]
    [InlineData("https://github.com/owner/repo.git", "owner/repo")]
    [InlineData("https://www.github.com/owner/repo", "owner/repo")]
    [InlineData("http://github.com/owner/repo", null)]
    [InlineData("https://gitlab.com/owner/repo", null)]
    [InlineData("https://github.com/owner/repo/tree", null)]
    public void FallsBackOnRepositoryUrl(string url, string? repository)
    {
        var read = Read(("RepositoryUrl", url));
        Assert.Equal(repository, read.Info.GitHubRepository);
        Assert.Empty(read.Ignored);
        // An explicit ModManager.GitHub value wins over RepositoryUrl, whatever the URL is.
        Assert.Equal("mine/own", Read(("ModManager.GitHub", "mine/own"), ("RepositoryUrl", url)).Info.GitHubRepository);
    }

    [Fact]
    public void KeepsOnlyThirtyHotkeys()
    {
        // 31 entries of "A=x": the reader keeps the first thirty, even though they repeat, and
        // reports the extra one in a single message.
        var read = Read(("ModManager.Hotkeys", string.Join(";", Enumerable.Repeat("A=x", 31))));
        Assert.Equal(30, read.Info.Hotkeys.Count);
        Assert.Contains("more than 30", Assert.Single(read.Ignored));
    }
}
