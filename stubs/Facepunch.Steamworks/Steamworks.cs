// Stand-in for Facepunch.Steamworks 2.x (the Steam client API): a plain Steam. It is running when the
// environment variable STEAM_STANDIN_RUNNING is "1" (a test or the user sets it); Init fails otherwise,
// as the real one does when Steam is not running. It holds no workshop items: queries find none.
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using Steamworks.Data;

namespace Steamworks
{
    public enum Result { None = 0, OK = 1, Fail = 2 }

    public struct SteamId
    {
        public ulong Value;
    }

    public static class SteamClient
    {
        public static bool IsValid { get; private set; }

        public static SteamId SteamId { get { return new SteamId { Value = IsValid ? 76561197960265729UL : 0 }; } }

        public static void Init(uint appid, bool asyncCallbacks = true)
        {
            if (Environment.GetEnvironmentVariable("STEAM_STANDIN_RUNNING") != "1")
                throw new Exception("Steam is not running");
            IsValid = true;
        }

        public static void Shutdown() { IsValid = false; }
    }

    public static class SteamRemoteStorage
    {
        public static ulong QuotaBytes { get { return 1UL << 30; } }
        public static ulong QuotaUsedBytes { get { return 0; } }
        public static ulong QuotaRemainingBytes { get { return QuotaBytes - QuotaUsedBytes; } }
    }
}

namespace Steamworks.Data
{
    public struct PublishedFileId
    {
        public ulong Value;
    }
}

namespace Steamworks.Ugc
{
    public struct Item
    {
        public PublishedFileId Id { get; set; }
        public string Title { get; set; }
        public string Directory { get; set; }
        public bool IsInstalled { get; set; }
        public DateTime Created { get; set; }
        public DateTime Updated { get; set; }
    }

    public struct ResultPage
    {
        public int TotalCount { get; set; }
        public IEnumerable<Item> Entries { get; set; }
    }

    public struct Query
    {
        public static Query All { get { return new Query(); } }
        public Query WhereUserPublished(SteamId user) { return this; }
        public Query WhereUserSubscribed() { return this; }
        public Query WhereSearchText(string text) { return this; }

        // A page of the matching items: none are kept; no page when Steam is not running.
        public Task<ResultPage?> GetPageAsync(int page)
        {
            ResultPage? result = null;
            if (SteamClient.IsValid) result = new ResultPage { TotalCount = 0, Entries = new Item[0] };
            return Task.FromResult(result);
        }
    }

    public struct PublishResult
    {
        public Result Result { get; set; }
        public bool Success { get { return Result == Result.OK; } }
    }

    public struct Editor
    {
        PublishedFileId id;
        string title, description, preview;
        DirectoryInfo content;
        List<string> tags;
        int visibility;

        public Editor(PublishedFileId fileId) : this() { id = fileId; }

        public static Editor NewCommunityFile { get { return new Editor(); } }

        public Editor WithTitle(string t) { title = t; return this; }
        public Editor WithDescription(string t) { description = t; return this; }
        public Editor WithPublicVisibility() { visibility = 0; return this; }
        public Editor WithFriendsOnlyVisibility() { visibility = 1; return this; }
        public Editor WithPrivateVisibility() { visibility = 2; return this; }
        public Editor WithPreviewFile(string t) { preview = t; return this; }
        public Editor WithContent(DirectoryInfo t) { content = t; return this; }
        public Editor WithTag(string t) { (tags = tags ?? new List<string>()).Add(t); return this; }

        // Submits the item: it succeeds when Steam is running; nothing is kept.
        public Task<PublishResult> SubmitAsync(IProgress<float> progress = null)
        {
            if (progress != null) progress.Report(1f);
            return Task.FromResult(new PublishResult { Result = SteamClient.IsValid ? Result.OK : Result.Fail });
        }
    }
}
