/*
 * Checks ModIndexReader, which parses the JSON mod index into a ModIndex plus notes on the entries
 * it skipped. Also checks the queries the index answers: naming a build by DLL hash or version,
 * the newest release and its download, broken builds, conflicts, Nexus ids, and whether a
 * downloaded zip matches a listed release. The helpers build the JSON by joining strings, so each
 * test can change one field.
 */
namespace Core.Tests;

public class IndexTests
{
    static readonly byte[] Zip = [1, 2, 3];
    /// <summary>
    /// The index lists releases by this hash of Zip, so IsWikiRelease can match the bytes.
    /// </summary>
    static readonly string ZipSha = Sha256Text.Of(Zip);
    /// <summary>
    /// Sixty-four lowercase hex characters, the form the index needs for a DLL hash.
    /// </summary>
    static readonly string Dll = new('d', 64);

    static string Json(string mods = "", string rest = "") => "{\"schema\":1,\"generated\":\"2025-01-01\",\"mods\":[" + mods + "]" + rest + "}";

    static string Mod(string guid, string releases, string extra = "") =>
        "{\"guid\":\"" + guid + "\",\"name\":\"More FPS\",\"slug\":\"more-fps\",\"github\":\"owner/repo\",\"nexus\":42" + extra + ",\"releases\":[" + releases + "]}";

    /// <summary>
    /// The dll_sha256 field is written only when a DLL hash is given.
    /// </summary>
    static string Release(string version, string sha, string dll = "", long size = 12345, string file = "MoreFPS-0.8.0.zip") =>
        "{\"version\":\"" + version + "\",\"file\":\"" + file + "\",\"size\":" + size + ",\"sha256\":\"" + sha + "\"" +
        (dll.Length > 0 ? ",\"dll_sha256\":\"" + dll + "\"" : "") + ",\"games\":[\"1.1.18902\"]}";

    /// <summary>
    /// Fails the test if the reader reports a failure, so callers can use the result directly.
    /// </summary>
    static ModIndexRead Parse(string json)
    {
        var (read, failure) = ModIndexReader.Parse(json);
        Assert.Null(failure);
        return read!;
    }

    [Fact]
    public void ReadsTheWikiIndexAndAnswersItsQueries()
    {
        var read = Parse(Json(
            Mod("com.a.more", Release("0.8.0", ZipSha, size: 3) + "," + Release("0.7.0", ZipSha, Dll)),
            ",\"conflicts\":[{\"a\":\"com.a.more\",\"b\":\"com.b.x\",\"why\":\"Both draw\",\"zh\":\"都画\"}]" +
            ",\"broken\":[{\"guid\":\"com.a.more\",\"versions\":[\"0.7.0\"],\"why\":\"Crashes\"}]" +
            ",\"nexus_ids\":{\"com.other.mod\":77}" +
            ",\"listed\":[{\"guid\":\"com.b.x\",\"name\":\"X\",\"github\":\"owner/x\",\"dll\":\"X.dll\",\"nexus\":8}]"));
        var index = read.Index;

        Assert.Empty(read.Ignored);
        // The DLL hash wins over the version, and it is matched regardless of case.
        Assert.Equal("0.7.0", index.Identify("com.a.more", "9.9", Dll.ToUpperInvariant())!.Version);
        // Without a hash, the version 0.8 is matched to the release 0.8.0.
        Assert.Equal("0.8.0", index.Identify("com.a.more", "0.8", null)!.Version);
        Assert.Equal("0.8.0", ModIndex.Newest(index.ModOf("com.a.more")!)!.Version);
        // The repository is matched regardless of case, and the tag is the version with a v in
        // front.
        var latest = index.LatestOf("OWNER/repo")!;
        Assert.Equal(("owner", "repo", "v0.8.0", "https://sldb.core-directive.com/en/mods/more-fps/"), (latest.Owner, latest.Repository, latest.Tag, latest.PageUrl));
        // 0.7 matches the broken 0.7.0, while 0.8.0 is not listed as broken.
        Assert.Equal("Crashes", index.BrokenWhy("com.a.more", "0.7")!.English);
        Assert.Null(index.BrokenWhy("com.a.more", "0.8.0"));
        // A conflict is listed under both mods it names, each seeing the other.
        Assert.Equal("com.b.x", Assert.Single(index.ConflictsOf("com.a.more")).OtherGuid);
        Assert.Equal("都画", index.ConflictsOf("com.b.x")[0].Why.Chinese);
        // Nexus ids come from a mod entry, the nexus_ids map or a listed entry, and are null for
        // an unknown GUID.
        Assert.Equal((42, 77, 8, (int?)null), (index.NexusIdOf("com.a.more"), index.NexusIdOf("com.other.mod"), index.NexusIdOf("com.b.x"), index.NexusIdOf("none")));
        // A zip counts as the release only when the repository, the tag and the hash of its bytes
        // all match.
        Assert.True(index.IsWikiRelease("com.a.more", "owner/repo", "v0.8.0", Zip));
        Assert.False(index.IsWikiRelease("com.a.more", "owner/repo", "v0.8.0", [9]));
        Assert.False(index.IsWikiRelease("com.a.more", "other/repo", "v0.8.0", Zip));
        // No mirror is offered unless downloads from the wiki are allowed.
        Assert.Null(index.MirrorFor("com.a.more", "owner/repo", "v0.8.0", wikiDownloads: false));
        Assert.NotNull(index.MirrorFor("com.a.more", "owner/repo", "v0.8.0", wikiDownloads: true));
    }

    /// <summary>
    /// Each failure message only has to start with the expected text.
    /// </summary>
    [Theory]
    [InlineData("[]", "the index is not a JSON object")]
    [InlineData("{}", "the index does not say its schema")]
    [InlineData("{\"schema\":\"1\"}", "the index does not say its schema")]
    [InlineData("{\"schema\":2}", "the index is schema 2, and this Mod Manager reads schema 1")]
    [InlineData("{\"schema\":", "the index could not be read")]
    public void RefusesAnIndexItCannotRead(string json, string failure)
    {
        var (read, problem) = ModIndexReader.Parse(json);
        Assert.Null(read);
        Assert.StartsWith(failure, problem);
    }

    /// <summary>
    /// Each row breaks one field of the only release, which is dropped with a single note. 52428801
    /// is one byte over 50 MiB. A hash in upper case is refused, even though Identify accepts any
    /// case.
    /// </summary>
    [Theory]
    [InlineData("x", "A", 10, "MoreFPS-0.8.0.zip", "its version cannot be read")]
    [InlineData("0.8.0", "A", 10, "../x.zip", "names no usable file")]
    [InlineData("0.8.0", "A", 10, "x.exe", "names no usable file")]
    [InlineData("0.8.0", "A", 0, "MoreFPS-0.8.0.zip", "has a size of 0")]
    [InlineData("0.8.0", "A", 52428801, "MoreFPS-0.8.0.zip", "has a size of")]
    [InlineData("0.8.0", "UPPER", 10, "MoreFPS-0.8.0.zip", "has no usable SHA-256")]
    public void SkipsABadReleaseWithANote(string version, string sha, long size, string file, string note)
    {
        var hash = sha == "UPPER" ? ZipSha.ToUpperInvariant() : ZipSha;
        var read = Parse(Json(Mod("com.a.more", Release(version, hash, size: size, file: file))));
        Assert.Empty(read.Index.ModOf("com.a.more")!.Releases);
        Assert.Contains(note, Assert.Single(read.Ignored));
    }

    [Fact]
    public void SkipsBadEntriesAndKeepsTheFirstOfAGuid()
    {
        // The second com.a entry, the entry without a GUID, the conflict of com.a with itself and
        // the broken build with the unreadable version x are each skipped.
        var read = Parse(Json(
            Mod("com.a", "", ",\"x\":1") + "," + Mod("com.a", "") + ",{\"name\":\"no guid\"}",
            ",\"conflicts\":[{\"a\":\"com.a\",\"b\":\"com.a\",\"why\":\"self\"}],\"broken\":[{\"guid\":\"com.a\",\"versions\":[\"x\"],\"why\":\"w\"}]"));
        Assert.Single(read.Index.Mods);
        // The notes come in that same order: mods, then conflicts, then broken builds.
        Assert.Equal(["a second entry for com.a", "a mod without a GUID", "a conflict that does not name two mods and why",
            "a broken build that does not name a mod, its versions and why"], read.Ignored);
    }
}
