/*
 * Tests the Nexus Mods pieces. NexusApi builds GraphQL request bodies and reads the answers into
 * records or a problem message. NexusPlan decides which mods' file lists and which archive
 * manifests to fetch, then merges them into a NexusCache. NexusMatch ties an installed mod to its
 * cached Nexus mod, and Browse builds browse cards from the cache and the mod index. The planning
 * test chains these steps: plan against a saved cache, merge, a JSON round trip, then lookups on
 * the result.
 */
using System.Text.Json;

namespace Core.Tests;

public class NexusTests
{
    /// <summary>
    /// 64 lowercase hex characters, the only form IsSha256 accepts, used as the DLL hash inside
    /// manifests.
    /// </summary>
    static readonly string Dll = new('d', 64);
    /// <summary>
    /// A fixed clock, so IsDue and CheckedAt can be compared exactly.
    /// </summary>
    static readonly DateTimeOffset Now = new(2025, 1, 2, 3, 4, 5, TimeSpan.Zero);

    /// <summary>
    /// Appends the id to the name, thumbnail and date, so Mod(2, "2.0", "Better HUD") is named
    /// "Better HUD2" and dated "2025-01-02".
    /// </summary>
    static NexusMod Mod(int id, string version, string name = "Mod", string uploader = "someone") => new(id, name + id, version, "2025-01-0" + id, uploader) { Thumbnail = "t" + id };

    [Fact]
    public void AsksNexusAndReadsItsAnswers()
    {
        // ModsRequest(160) asks for the page that starts at offset 160, with a page size of 80.
        using (var request = JsonDocument.Parse(NexusApi.ModsRequest(160)))
        {
            Assert.Contains("gameDomainName:{value:\"survivallog\"", request.RootElement.GetProperty("query").GetString());
            Assert.Equal((160, 80), (request.RootElement.GetProperty("variables").GetProperty("offset").GetInt32(), request.RootElement.GetProperty("variables").GetProperty("count").GetInt32()));
        }
        // modId is read as a number or as a string ("6"); the node with no modId is skipped;
        // missing fields become empty text or 0; and the string "90" is read as the download
        // count.
        var (mods, count, problem) = NexusApi.ReadMods("""
            {"data":{"mods":{"totalCount":130,"nodes":[
              {"modId":5,"name":"More FPS","version":"1.2","updatedAt":"2025-01-01","uploader":{"name":"Ann"},"summary":"fast","thumbnailUrl":"https://x/t.png","endorsements":7,"downloads":"90"},
              {"modId":"6","name":"Map"},{"name":"no id"}]}}}
            """);
        Assert.Null(problem);
        Assert.Equal(130, count);
        Assert.Equal(["5 More FPS 1.2 Ann fast https://x/t.png 7 90", "6 Map     0 0"], mods!.Select(m => $"{m.ModId} {m.Name} {m.Version} {m.Uploader} {m.Summary} {m.Thumbnail} {m.Endorsements} {m.Downloads}"));

        // The repeated 5 gives no second query: each distinct id gets one aliased modFiles field,
        // m5 and m6.
        var files = NexusApi.FilesRequest([5, 6, 5]);
        Assert.Contains("m5:modFiles(modId:5,", files);
        Assert.Contains("m6:modFiles(modId:6,", files);
        // Only requested ids that appear in the answer are kept: m7 was not asked for, 6 has no
        // entry, and file 12, which has only an id, is dropped from mod 5's list.
        var (read, failed) = NexusApi.ReadFiles("""{"data":{"m5":[{"fileId":11,"version":"1.2","category":"MAIN","uri":"MoreFPS-5-1-2.zip"},{"fileId":12}],"m7":[{"fileId":1,"uri":"x"}]}}""", [5, 6]);
        Assert.Null(failed);
        Assert.Equal([5], read!.Keys);
        Assert.Equal([new NexusFile(11, "1.2", "MAIN", "MoreFPS-5-1-2.zip")], read[5]);

        // The manifest URL is built from the archive name, with the space percent-encoded as %20.
        Assert.Equal("https://file-metadata.nexusmods.com/file/nexus-files-s3-meta/My%20Mod.zip.json", NexusApi.ManifestUri("My Mod.zip").AbsoluteUri);
        // The reader walks nested children. Of the entries named like DLLs, only one hash comes
        // back, the lowercase one from D.dll; the uppercase hash, "xyz", the hashless C.dll and
        // readme.txt add nothing.
        var (dlls, none) = NexusApi.ReadManifest("""
            {"name":"x.zip","children":[{"name":"BepInEx","children":[{"name":"A.DLL","sha256":"DDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDD"},
              {"name":"readme.txt","sha256":"ee"},{"name":"B.dll","sha256":"xyz"},{"name":"C.dll"}]},{"name":"D.dll","sha256":"dddddddddddddddddddddddddddddddddddddddddddddddddddddddddddddddd"}]}
            """);
        Assert.Null(none);
        Assert.Equal([Dll], dlls);
        Assert.Equal("https://www.nexusmods.com/survivallog/mods/5?tab=posts", NexusApi.PostsUrl(5));
    }

    [Theory]
    [InlineData("{\"errors\":[{\"message\":\"rate limited\"}]}", "Nexus Mods answered rate limited")]
    [InlineData("{\"data\":null}", "Nexus Mods answered without data")]
    [InlineData("<html>", "Nexus Mods sent an answer that is not JSON")]
    [InlineData("{\"data\":{}}", "Nexus Mods sent no mod list")]
    public void ReportsAnAnswerItCannotUse(string body, string problem)
    {
        // Every unusable body gives a null list, a count of 0 and the message. ReadFiles is
        // checked only on the bodies without a data object.
        Assert.Equal((null, 0, problem), NexusApi.ReadMods(body));
        if (!body.Contains("data\":{")) Assert.Equal((null, problem), NexusApi.ReadFiles(body, [1]));
        Assert.Equal("Nexus Mods sent a manifest that is not JSON", NexusApi.ReadManifest("<html>").Problem);
    }

    /// <summary>
    /// A missing last check is always due; 25 hours ago is due and 23 hours ago is not, so the
    /// limit lies between them.
    /// </summary>
    [Theory]
    [InlineData(null, true)]
    [InlineData(-25, true)]
    [InlineData(-23, false)]
    public void AsksAgainAfterADay(int? hoursAgo, bool due) =>
        Assert.Equal(due, NexusApi.IsDue(hoursAgo is { } h ? Now.AddHours(h) : null, Now));

    /// <summary>
    /// Only exactly 64 lowercase hex characters pass; the uppercase and the short forms fail.
    /// </summary>
    [Theory]
    [InlineData("dddddddddddddddddddddddddddddddddddddddddddddddddddddddddddddddd", true)]
    [InlineData("DDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDDD", false)]
    [InlineData("ddd", false)]
    public void KnowsASha256(string text, bool isSha256) => Assert.Equal(isSha256, NexusApi.IsSha256(text));

    [Fact]
    public void PlansAndMergesARefreshIntoTheSavedCache()
    {
        // Id 2 appears twice, as 2.0 and 9.9. Mod 3, the only one built with a different uploader,
        // is returned in none of the three Candidates calls.
        var mods = new[] { Mod(1, "1.0"), Mod(2, "2.0", "Better HUD"), Mod(3, "1.0", uploader: "BradaRen"), Mod(4, "1.0"), Mod(2, "9.9") };
        Assert.Empty(NexusPlan.Candidates(mods, new HashSet<int>(), []));
        Assert.Equal([2, 4], NexusPlan.Candidates(mods, new HashSet<int> { 1 }, [5, null]));
        Assert.Equal([4], NexusPlan.Candidates(mods, new HashSet<int>(), [4]));

        // A two-day-old cache with file lists for 2, 4 and 9, a manifest for hud-2.zip and an
        // empty one for gone.zip.
        var saved = new NexusCache(Now.AddDays(-2), mods, new Dictionary<int, NexusFiles>
        {
            [2] = new("2025-01-02", [new(20, "2.0", "MAIN", "hud-2.zip")]), [4] = new("old", [new(40, "1.0", "MAIN", "x-4.zip")]), [9] = new("x", [new(90, "1", "MAIN", "gone.zip")]),
        }, new Dictionary<string, IReadOnlyList<string>> { ["hud-2.zip"] = [Dll], ["gone.zip"] = [] });
        // Mod 2's saved list carries "2025-01-02", the same as its updatedAt, so it is reused; mod
        // 4's list carries "old", not "2025-01-04", so mod 4 is fetched again.
        Assert.Equal([4], NexusPlan.NeedFiles([2, 4], mods, saved));

        var fresh = new Dictionary<int, NexusFiles> { [4] = new("2025-01-04", [new(41, "1.1", "OLD_VERSION", "x-41.zip"), new(42, "1.2", "MAIN", "x-42.zip")]) };
        // The merge takes mod 4 from the fresh lists, keeps mod 2 from the saved cache and drops
        // 9, which is not in the mod list.
        var merged = NexusPlan.MergeFiles(mods, saved, fresh);
        Assert.Equal([2, 4], merged.Keys.Order());
        // hud-2.zip already has a manifest, so only mod 4's archives are asked for, and the MAIN
        // file comes before the OLD_VERSION file even though the fresh list has them the other way
        // round; a limit of 1 keeps just x-42.zip.
        Assert.Equal(["x-42.zip", "x-41.zip"], NexusPlan.NeedManifests([4, 2], merged, saved.Manifests, 5, mods, ["HUD better"]));
        Assert.Equal(["x-42.zip"], NexusPlan.NeedManifests([4, 2], merged, saved.Manifests, 1));

        // Manifests are kept only for archives still in the merged files, so gone.zip, from the
        // dropped mod 9, goes, and x-42.zip is added.
        var cache = NexusPlan.Merge(Now, mods, saved, fresh, new Dictionary<string, IReadOnlyList<string>> { ["x-42.zip"] = [] });
        Assert.Equal(["hud-2.zip", "x-42.zip"], cache.Manifests.Keys.Order());
        // The cache goes through ToJson and back, and the time, the mods, the files and the
        // manifests must all come back unchanged.
        var again = NexusCache.FromJson(cache.ToJson()!)!;
        Assert.Equal(Now, again.CheckedAt);
        Assert.Equal(cache.Mods, again.Mods);
        Assert.Equal(cache.Files[4].Files, again.Files[4].Files);
        Assert.Equal([Dll], again.Manifests["hud-2.zip"]);
        // FilesWithDll lists each (mod id, file) pair whose manifest holds the hash; here that is
        // only hud-2.zip.
        Assert.Equal([(2, new NexusFile(20, "2.0", "MAIN", "hud-2.zip"))], again.FilesWithDll(Dll));
        Assert.Equal("Better HUD2", again.ModById(2)!.Name);
        // An empty cache writes no JSON and has never been checked.
        Assert.Null(NexusCache.Empty.ToJson());
        Assert.Null(NexusCache.Empty.CheckedAt);
    }

    /// <summary>
    /// FromJson gives null for another schema number, for schema 1 with none of the other fields,
    /// and for truncated JSON.
    /// </summary>
    [Theory]
    [InlineData("{\"schema\":2,\"checked\":\"2025-01-01T00:00:00+00:00\"}")]
    [InlineData("{\"schema\":1}")]
    [InlineData("{\"schema\":1,")]
    public void ReadsNoCacheFromOtherText(string text) => Assert.Null(NexusCache.FromJson(text));

    /// <summary>
    /// Mod 10's files are OLD_VERSION, OPTIONAL and MAIN, one hash for each; mod 20 has two MAIN
    /// files; h-both is in c.zip and d.zip; mod 40 has files but no mod entry.
    /// </summary>
    static readonly NexusCache Cache = new(Now, [Mod(10, "1.2"), Mod(20, "2.0"), Mod(30, "3.0")], new Dictionary<int, NexusFiles>
    {
        [10] = new("", [new(100, "1.0", "OLD_VERSION", "a.zip"), new(101, "1.1", "OPTIONAL", "b.zip"), new(102, "1.2", "MAIN", "c.zip")]),
        [20] = new("", [new(200, "1.0", "MAIN", "d.zip"), new(201, "2.0", "MAIN", "e.zip")]),
        [40] = new("", [new(400, "1", "MAIN", "f.zip")]),
    }, new Dictionary<string, IReadOnlyList<string>> { ["a.zip"] = ["h-old"], ["b.zip"] = ["h-opt"], ["c.zip"] = ["h-new", "h-both"], ["d.zip"] = ["h-both"], ["f.zip"] = ["h-lost"] });

    /// <summary>
    /// Each row gives a listed id, the installed version and the DLL hash, and expects "id version
    /// IsNewer". A hash found in mod 10's MAIN file means the install is current even though it
    /// says 1.0. A hash from the OLD_VERSION or OPTIONAL file shows a newer version. A listed id
    /// wins over the h-both match. An unreadable version "x" is not called older. h-lost points
    /// only to mod 40, which has no mod entry, so nothing is found.
    /// </summary>
    [Theory]
    [InlineData(null, "1.0", "h-new", "10 1.2 False")]
    [InlineData(null, "1.0", "h-old", "10 1.2 True")]
    [InlineData(null, "1.0", "h-opt", "10 1.2 True")]
    [InlineData(20, "1.0", "h-both", "20 2.0 True")]
    [InlineData(30, "1.0", "h-both", "30 3.0 True")]
    [InlineData(10, "1.2", "h-none", "10 1.2 False")]
    [InlineData(10, "x", null, "10 1.2 False")]
    [InlineData(null, "1.0", "h-lost", null)]
    [InlineData(50, "1.0", null, null)]
    public void MatchesAnInstallToItsNexusMod(int? listed, string installed, string? dll, string? newest)
    {
        var found = NexusMatch.Find(Cache, listed, installed, dll);
        Assert.Equal(newest, found is null ? null : $"{found.ModId} {found.Version} {found.IsNewer}");
    }

    [Fact]
    public void ListsBrowseCardsFromNexusAndTheIndex()
    {
        // The index has com.wiki on Nexus id 10, com.gh on GitHub only, and com.own on Nexus id 20
        // in the listed part; Nexus id 30 counts as installed.
        var sha = new string('a', 64);
        var (read, _) = ModIndexReader.Parse("{\"schema\":1,\"mods\":[" +
            "{\"guid\":\"com.wiki\",\"name\":\"Wiki\",\"nexus\":10,\"releases\":[{\"version\":\"1.0.0\",\"file\":\"Wiki-1.0.0.zip\",\"size\":1,\"sha256\":\"" + sha + "\"}]}," +
            "{\"guid\":\"com.gh\",\"name\":\"Hub\",\"github\":\"o/hub\",\"releases\":[{\"version\":\"1.0.0\",\"file\":\"Hub-1.0.0.zip\",\"size\":1,\"sha256\":\"" + sha + "\"}]}]," +
            "\"listed\":[{\"guid\":\"com.own\",\"name\":\"Own\",\"github\":\"o/own\",\"dll\":\"Own.dll\",\"nexus\":20}]}");
        var index = read!.Index;
        var cards = Browse.List(Cache, index, new HashSet<string>(), new HashSet<int> { 30 }, guid => new InstallState.None(),
            guid => guid == "com.own" ? new FreshInstall([], ["com.gh", "com.need"]) : null, wikiDownloads: false);
        // Nexus mods 10 and 20 join the index cards for com.wiki and com.own; 30 keeps a "nexus:"
        // key and shows as Installed.
        Assert.Equal(["com.wiki WikiOnly", "com.own Installable", "nexus:30 Installed", "com.gh Installable"], cards.Select(card => card.Key + " " + card.Support));
        // com.own needs com.gh and com.need, but only com.need is reported, with no id; com.gh has
        // an entry in the index.
        Assert.Equal([new BrowseNeed("com.need", null)], cards[1].Needs);
        // Nexus mod 50 is not in any index entry: with the parsed index its card is Manual, and
        // with an empty index it is Unknown.
        Assert.Equal(BrowseSupport.Manual, Browse.List(Cache with { Mods = [Mod(50, "1")] }, index, new HashSet<string>(), new HashSet<int>(), _ => new InstallState.None(), _ => null, true)[0].Support);
        Assert.Equal(BrowseSupport.Unknown, Browse.List(Cache with { Mods = [Mod(50, "1")] }, ModIndex.Empty, new HashSet<string>(), new HashSet<int>(), _ => new InstallState.None(), _ => null, true)[0].Support);
        // Id 20 comes from com.own's index entry and id 7 from the Nexus link on mod x.
        Assert.Equal(new HashSet<int> { 7, 20 }, Browse.InstalledNexusIds([Make.Mod("com.own"), Make.Mod("x") with { Info = new ModInfo { Links = [new(LinkKind.Nexus, "https://www.nexusmods.com/survivallog/mods/7")] } }], index));
    }
}
