/*
 * Tests for the update checks: reading a list of mod versions and game builds, matching builds to
 * the running game, finding the latest GitHub release by following redirects, choosing the release
 * zip, collecting release notes, judging the powers a new DLL gains, and ordering release
 * versions. Each test hands a made-up HttpAnswer, DllScan or fetcher straight to a static entry
 * point, so no network or file is touched. The two helpers build those inputs.
 */
namespace Core.Tests;

public class UpdateTests
{
    /// <summary>
    /// A 200 answer with no redirect location that wraps only the body text.
    /// </summary>
    static HttpAnswer Ok(string body) => new HttpAnswer.Answered(200, null!, body);

    /// <summary>
    /// A scan that read one plugin guid. Facts that are left out default to empty, and carries is
    /// the flag the "loads other code" rejection below turns on.
    /// </summary>
    static DllScan Dll(string guid, string[]? types = null, string[]? members = null, string[]? imports = null, bool carries = false) =>
        new DllScan.Read([guid], new DllFacts(types ?? [], members ?? [], imports ?? [], carries));

    [Fact]
    public void ReadsAGameVersionsList()
    {
        var answer = GameVersionLists.From(Ok("# mod = game\r\n0.4.0 = 1.1.18902, 1.1.19131\nv0.4 = 1.2\n0.5.0 = beta\n0.6.0\n"));
        var read = Assert.IsType<GameVersionListAnswer.Found>(answer).Read;
        Assert.Equal(["1.1.18902", "1.1.19131", "1.2"], read.List.For("0.4.0"));
        // A version whose only line was ignored gives an empty list, not an error.
        Assert.Empty(read.List.For("0.5.0"));
        Assert.Equal(2, read.Ignored.Count);
        Assert.StartsWith("line 4 \"0.5.0 = beta\"", read.Ignored[0]);
        // A 404 means no list exists, while other failing statuses become Failed with the status
        // quoted.
        Assert.IsType<GameVersionListAnswer.Missing>(GameVersionLists.From(new HttpAnswer.Answered(404, null!, "")));
        Assert.Equal(new GameVersionListAnswer.Failed("the server answered 500"), GameVersionLists.From(new HttpAnswer.Answered(500, null!, "")));
    }

    /// <summary>
    /// Matching works on whole dotted parts, so 1.1 covers 1.1.18902 but not 1.10. An empty list
    /// matches any build, and an unknown running build (null) counts as a match.
    /// </summary>
    [Theory]
    [InlineData(new[] { "1.1" }, "1.1.18902", true)]
    [InlineData(new[] { "1.1" }, "1.10", false)]
    [InlineData(new string[0], "1.2", true)]
    [InlineData(new[] { "1.1.18902" }, null, true)]
    public void TellsWhetherAModIsMadeForTheRunningGame(string[] madeFor, string? running, bool expected) =>
        Assert.Equal(expected, GameVersion.IsMadeFor(madeFor, running));

    [Fact]
    public void ListedBuildsWidenWhatAModIsKnownToWorkOn()
    {
        // An empty first list works anywhere. Otherwise the running build must match one of the
        // two lists: 1.0 is covered by the second list, and 1.2 is in neither.
        Assert.True(GameVersion.IsKnownToWork([], ["1.0"], "1.2"));
        Assert.True(GameVersion.IsKnownToWork(["0.9"], ["1.0"], "1.0"));
        Assert.False(GameVersion.IsKnownToWork(["0.9"], ["1.0"], "1.2"));
    }

    [Fact]
    public async Task FollowsTheLatestReleaseRedirects()
    {
        var asked = new List<Uri>();
        // Each fetch pops the next Location: first a relative path in lower case, then the tag
        // address, whose %2B is decoded to + in the tag while the URL keeps it encoded.
        var answers = new Queue<string>(["/owner/repo/releases/latest", "https://github.com/owner/repo/releases/tag/v1.2%2B3"]);
        var latest = await LatestReleaseFinder.Find("Owner/Repo", uri => { asked.Add(uri); return Task.FromResult<HttpAnswer>(new HttpAnswer.Answered(302, answers.Dequeue(), "")); });
        Assert.Equal(new LatestRelease.Found("owner", "repo", "v1.2+3", "https://github.com/owner/repo/releases/tag/v1.2%2B3"), latest);
        // The first ask keeps the case it was given. The relative redirect is then resolved
        // against github.com.
        Assert.Equal(["https://github.com/Owner/Repo/releases/latest", "https://github.com/owner/repo/releases/latest"], asked.Select(uri => uri.ToString()));
    }

    [Theory]
    [InlineData(302, "https://github.com/owner/repo/releases", "NoReleases")]
    [InlineData(302, "https://evil.example/owner/repo/releases/tag/v1", "GitHub sent an unexpected address: https://evil.example/owner/repo/releases/tag/v1")]
    [InlineData(302, "https://github.com/owner/repo/releases/latest", "GitHub redirected too many times")]
    [InlineData(404, null, "GitHub has no repository owner/repo")]
    [InlineData(200, null, "GitHub answered 200")]
    public async Task ReportsWhatTheLatestReleaseAskFound(int status, string? location, string expected)
    {
        var latest = await LatestReleaseFinder.Find("owner/repo", _ => Task.FromResult<HttpAnswer>(new HttpAnswer.Answered(status, location!, "")));
        // Failed cases are compared by their reason and the others by type name.
        Assert.Equal(expected, latest is LatestRelease.Failed failed ? failed.Reason : latest.GetType().Name);
    }

    [Theory]
    [InlineData("[{\"name\":\"MoreFPS-1.0.zip\",\"size\":10,\"browser_download_url\":\"https://github.com/o/r/releases/download/v1/MoreFPS-1.0.zip\"},{\"name\":\"Other.zip\",\"browser_download_url\":\"https://github.com/o/r/Other.zip\"},{\"name\":\"x.txt\"}]", "MoreFPS-1.0.zip")]
    [InlineData("[]", "the release has no .zip file to install")]
    [InlineData("[{\"name\":\"a.zip\",\"browser_download_url\":\"https://github.com/a.zip\"},{\"name\":\"b.zip\",\"browser_download_url\":\"https://github.com/b.zip\"}]", "the release has several .zip files and none is named after MoreFPS")]
    [InlineData("[{\"name\":\"a.zip\",\"size\":52428801,\"browser_download_url\":\"https://github.com/a.zip\"}]", "a.zip is larger than 50 MB")]
    [InlineData("[{\"name\":\"a.zip\",\"browser_download_url\":\"https://example.org/a.zip\"}]", "the release's file is not on GitHub: https://example.org/a.zip")]
    public void ChoosesTheReleaseZip(string assets, string expected)
    {
        // The array is wrapped as the assets field of a release object. The result holds either an
        // asset or a refusal, which the assert folds into one string.
        var (asset, refusal) = ReleaseAssets.Choose("{\"assets\":" + assets + "}", "MoreFPS.dll");
        Assert.Equal(expected, asset?.Name ?? refusal);
    }

    [Fact]
    public void ReadsTheNotesBetweenInstalledAndLatest()
    {
        // Releases come newest first. Between installed 1.1 and latest v1.2, only v1.2 is kept,
        // with its trailing CRLF trimmed. v1.3 and the prerelease v1.2.5 lie past latest, and
        // v1.1.5 lies in range but has an empty body.
        var json = "[{\"tag_name\":\"v1.3\",\"body\":\"three\"},{\"tag_name\":\"v1.2\",\"body\":\"two\\r\\n\"},{\"tag_name\":\"v1.1\",\"body\":\"one\"}," +
                   "{\"tag_name\":\"v1.2.5\",\"body\":\"pre\",\"prerelease\":true},{\"tag_name\":\"v1.1.5\",\"body\":\"\"}]";
        var notes = Assert.IsType<NotesState.Ready>(ReleaseNotes.From(Ok(json), "1.1", "v1.2"));
        Assert.Equal([new ReleaseNote("v1.2", "two")], notes.Releases);
        // With installed equal to latest nothing lies between, which gives Empty. A 429 reads as
        // Busy, and a JSON object in place of an array fails with a reason.
        Assert.IsType<NotesState.Empty>(ReleaseNotes.From(Ok(json), "1.2", "v1.2"));
        Assert.IsType<NotesState.Busy>(ReleaseNotes.From(new HttpAnswer.Answered(429, null!, ""), "1.1", "v1.2"));
        Assert.StartsWith("GitHub sent notes that could not be read", Assert.IsType<NotesState.Failed>(ReleaseNotes.From(Ok("{}"), "1.1", "v1.2")).Reason);
    }

    [Fact]
    public void AsksApprovalForPowersAnUpdateAdds()
    {
        // The installed DLL already has a network type. The new version adds an OpenURL member,
        // and a second incoming DLL gives AddsDll.
        var installed = Dll("com.a", types: ["System.Net.WebClient"]);
        var next = Dll("com.a", types: ["Il2CppSystem.Net.Http.HttpClient"], members: ["UnityEngine.Application::OpenURL"]);
        var verdict = UpdateReview.Judge("com.a", next, [installed], [new IncomingDll(next, false), new IncomingDll(Dll("com.a"), true)], isWikiRelease: false);
        Assert.Equal([Power.OpensFiles, Power.AddsDll], Assert.IsType<UpdateVerdict.NeedsApproval>(verdict).NewPowers);
        // The same DLL as the only incoming one, on a wiki release, needs no approval.
        Assert.IsType<UpdateVerdict.Clear>(UpdateReview.Judge("com.a", next, [installed], [new IncomingDll(next, true)], isWikiRelease: true));
    }

    [Theory]
    [InlineData("unreadable", "its DLL could not be read (bad)")]
    [InlineData("", "its DLL holds no BepInEx plugin")]
    [InlineData("com.b", "its DLL is a different mod (com.b)")]
    [InlineData("spawn", "it newly starts programs and uses the Windows registry, which no update is allowed to start doing")]
    [InlineData("carry", "it newly loads other code, which no update is allowed to start doing")]
    public void RejectsAnUpdateItMayNotTake(string kind, string reason)
    {
        // Each kind builds one bad scan: unreadable, no plugin guid, another mod's guid, imports
        // that start programs and write the registry, or a DLL that carries code. The default arm
        // uses the kind itself as the guid.
        DllScan scan = kind switch
        {
            "unreadable" => new DllScan.Unreadable("bad"),
            "" => new DllScan.Read([], new DllFacts([], [], [], false)),
            "spawn" => Dll("com.a", imports: ["CreateProcessW", "RegSetValueExW"]),
            "carry" => Dll("com.a", carries: true),
            _ => Dll(kind),
        };
        // These cases are rejected outright even on a wiki release, rather than sent for approval.
        var verdict = UpdateReview.Judge("com.a", scan, [Dll("com.a")], [new IncomingDll(scan, false)], isWikiRelease: true);
        Assert.Equal(reason, Assert.IsType<UpdateVerdict.Rejected>(verdict).Reason);
    }

    /// <summary>
    /// Program starts are matched on the exact import name. SystemTimeToFileTime, which only begins
    /// like system, does not count, and neither does the registry call NtSetValueKey.
    /// </summary>
    [Theory]
    [InlineData("system", true)]
    [InlineData("_wspawnvp", true)]
    [InlineData("SystemTimeToFileTime", false)]
    [InlineData("NtSetValueKey", false)]
    public void TellsProgramStartsFromNativeImports(string import, bool starts) =>
        Assert.Equal(starts, Powers.Of(new DllFacts([], [], [import], false)).Contains(Power.StartsPrograms));

    /// <summary>
    /// The result is the second set minus the first, except that Unreadable is kept even though
    /// both sets hold it, and it comes first.
    /// </summary>
    [Fact]
    public void KeepsUnreadableFirstAmongAddedPowers() =>
        Assert.Equal([Power.Unreadable, Power.Registry], Powers.Added([Power.Network, Power.Unreadable], [Power.Registry, Power.Network, Power.Unreadable]));

    /// <summary>
    /// Numeric parts compare as numbers, a leading v and +build metadata are ignored, and missing
    /// parts count as zero. A prerelease ranks below its release, and beta.2 is below beta.10.
    /// </summary>
    [Theory]
    [InlineData("1.2", "1.2.0", 0)]
    [InlineData("v1.2.0-beta.2", "1.2.0-beta.10", -1)]
    [InlineData("1.2.0-rc", "1.2.0", -1)]
    [InlineData("1.10", "1.9+build", 1)]
    public void ComparesReleaseVersions(string a, string b, int sign) =>
        Assert.Equal(sign, Math.Sign(ReleaseVersion.Parse(a).CompareTo(ReleaseVersion.Parse(b))));
}
