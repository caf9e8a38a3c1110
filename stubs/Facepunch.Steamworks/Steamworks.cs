// Stand-in for Facepunch.Steamworks 2.x (the Steam client API): a plain Steam on this machine. It is running when the
// environment variable STEAM_STANDIN_RUNNING is "1" (a test or the user sets it); Init fails otherwise, as the real one
// does when Steam is not running. The user's workshop items live in the folder $STEAM_STANDIN_FOLDER (default: the
// folder SteamStandIn beside the program), one folder per item id: <id>/item.json (title, description, visibility,
// tags, preview, owner, subscribed, created, updated), <id>/content/ (the item's files) and <id>/preview.<ext>.
// Queries read that folder; a submit writes it. A new item is subscribed by its publisher.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Json;
using System.Threading.Tasks;
using Steamworks.Data;
using Steamworks.Ugc;

namespace Steamworks
{
    public enum Result { None = 0, OK = 1, Fail = 2, FileNotFound = 9 }

    public struct SteamId
    {
        public ulong Value;
    }

    public static class SteamClient
    {
        public static bool IsValid { get; private set; }

        /// <summary>
        /// A fixed id while IsValid, and 0 otherwise; the real SteamClient.SteamId is the id of the
        /// user logged in to Steam.
        /// </summary>
        public static SteamId SteamId { get { return new SteamId { Value = IsValid ? 76561197960265729UL : 0 }; } }

        public static void Init(uint appid, bool asyncCallbacks = true)
        {
            IsValid = Environment.GetEnvironmentVariable("STEAM_STANDIN_RUNNING") == "1";
            if (!IsValid) throw new Exception("Steam is not running");
        }

        public static void Shutdown() { IsValid = false; }
    }

    public static class SteamRemoteStorage
    {
        /// <summary>
        /// The quota here is a fixed 2^30 bytes, while the real one is the user's Steam Cloud quota
        /// as Steam reports it.
        /// </summary>
        public static ulong QuotaBytes { get { return 1UL << 30; } }

        // The size of the files of the items the user published.
        public static ulong QuotaUsedBytes
        {
            // Counts the files in the workshop folders of the items owned by the fixed user id,
            // while in Steam these quota figures describe the user's Steam Cloud storage.
            get
            {
                ulong owner = SteamClient.SteamId.Value;
                return (ulong)Store.Items().Where(i => i.Owner == owner)
                    .SelectMany(i => Directory.GetFiles(Store.ItemFolder(i.Id), "*", SearchOption.AllDirectories))
                    .Sum(f => new FileInfo(f).Length);
            }
        }

        public static ulong QuotaRemainingBytes { get { return QuotaBytes - QuotaUsedBytes; } }
    }

    // The folder of workshop items and the record of each.
    static class Store
    {
        public static string Folder
        {
            get
            {
                string folder = Environment.GetEnvironmentVariable("STEAM_STANDIN_FOLDER");
                return string.IsNullOrEmpty(folder) ? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SteamStandIn") : folder;
            }
        }

        public static string ItemFolder(ulong id) { return Path.Combine(Folder, id.ToString()); }

        static readonly DataContractJsonSerializer json = new DataContractJsonSerializer(typeof(ItemRecord));

        public static IEnumerable<ItemRecord> Items()
        {
            if (!Directory.Exists(Folder)) return new ItemRecord[0];
            return Directory.GetDirectories(Folder).Select(d => Path.Combine(d, "item.json")).Where(File.Exists)
                .Select(Read).OrderBy(i => i.Id).ToList();
        }

        public static ItemRecord Read(string file)
        {
            using (var stream = File.OpenRead(file)) return (ItemRecord)json.ReadObject(stream);
        }

        public static void Write(ItemRecord item)
        {
            Directory.CreateDirectory(ItemFolder(item.Id));
            using (var stream = File.Create(Path.Combine(ItemFolder(item.Id), "item.json"))) json.WriteObject(stream, item);
        }
    }

    [DataContract]
    class ItemRecord
    {
        [DataMember(Name = "id", Order = 0)] public ulong Id;
        [DataMember(Name = "title", Order = 1)] public string Title;
        [DataMember(Name = "description", Order = 2)] public string Description;
        [DataMember(Name = "visibility", Order = 3)] public string Visibility;
        [DataMember(Name = "tags", Order = 4)] public string[] Tags;
        [DataMember(Name = "preview", Order = 5)] public string Preview;
        [DataMember(Name = "owner", Order = 6)] public ulong Owner;
        [DataMember(Name = "subscribed", Order = 7)] public bool Subscribed;
        [DataMember(Name = "created", Order = 8)] public string Created;
        [DataMember(Name = "updated", Order = 9)] public string Updated;

        public Item ToItem()
        {
            string content = Path.Combine(Store.ItemFolder(Id), "content");
            return new Item
            {
                Id = new PublishedFileId { Value = Id },
                Title = Title,
                Directory = content,
                IsInstalled = System.IO.Directory.Exists(content),
                Created = DateTime.Parse(Created ?? Updated ?? "2000-01-01"),
                Updated = DateTime.Parse(Updated ?? Created ?? "2000-01-01"),
            };
        }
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
        const int PageSize = 50;
        SteamId? publishedBy;
        bool subscribed;
        string searchText;

        public static Query All { get { return new Query(); } }
        public Query WhereUserPublished(SteamId user) { publishedBy = user; return this; }
        public Query WhereUserSubscribed() { subscribed = true; return this; }
        public Query WhereSearchText(string text) { searchText = text; return this; }

        // Page (from 1) of the matching items of the store; no page when Steam is not running.
        public Task<ResultPage?> GetPageAsync(int page)
        {
            ResultPage? result = null;
            if (SteamClient.IsValid)
            {
                var query = this;
                var found = Store.Items().Where(i => (query.publishedBy == null || i.Owner == query.publishedBy.Value.Value)
                    && (!query.subscribed || i.Subscribed)
                    && (query.searchText == null || (i.Title ?? "").IndexOf(query.searchText, StringComparison.OrdinalIgnoreCase) >= 0)).ToList();
                result = new ResultPage { TotalCount = found.Count, Entries = found.Skip((page - 1) * PageSize).Take(PageSize).Select(i => i.ToItem()).ToList() };
            }
            // The task is already complete when returned, while the real query waits for Steam's
            // reply.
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
        string title, description, preview, visibility;
        DirectoryInfo content;
        List<string> tags;

        public Editor(PublishedFileId fileId) : this() { id = fileId; }

        public static Editor NewCommunityFile { get { return new Editor(); } }

        public Editor WithTitle(string t) { title = t; return this; }
        public Editor WithDescription(string t) { description = t; return this; }
        public Editor WithPublicVisibility() { visibility = "public"; return this; }
        public Editor WithFriendsOnlyVisibility() { visibility = "friends"; return this; }
        public Editor WithPrivateVisibility() { visibility = "private"; return this; }
        public Editor WithPreviewFile(string t) { preview = t; return this; }
        public Editor WithContent(DirectoryInfo t) { content = t; return this; }
        public Editor WithTag(string t) { (tags = tags ?? new List<string>()).Add(t); return this; }

        // Creates the item (no id yet) or updates it: what was set replaces what it had, the content folder's
        // files replace its files. Progress goes from 0 to 1.
        public Task<PublishResult> SubmitAsync(IProgress<float> progress = null)
        {
            if (!SteamClient.IsValid) return Task.FromResult(new PublishResult { Result = Result.Fail });
            ItemRecord item;
            string now = DateTime.Now.ToString("o");
            if (id.Value == 0)
                item = new ItemRecord { Id = Store.Items().Select(i => i.Id).DefaultIfEmpty(0UL).Max() + 1, Owner = SteamClient.SteamId.Value, Subscribed = true, Visibility = "private", Created = now };
            else if (File.Exists(Path.Combine(Store.ItemFolder(id.Value), "item.json")))
                item = Store.Read(Path.Combine(Store.ItemFolder(id.Value), "item.json"));
            else
                return Task.FromResult(new PublishResult { Result = Result.FileNotFound });
            if (progress != null) progress.Report(0.1f);

            string folder = Store.ItemFolder(item.Id);
            Directory.CreateDirectory(folder);
            if (content != null)
            {
                string target = Path.Combine(folder, "content");
                if (Directory.Exists(target)) Directory.Delete(target, true);
                foreach (var file in content.GetFiles("*", SearchOption.AllDirectories))
                {
                    string to = Path.Combine(target, file.FullName.Substring(content.FullName.TrimEnd('/', '\\').Length).TrimStart('/', '\\'));
                    Directory.CreateDirectory(Path.GetDirectoryName(to));
                    file.CopyTo(to);
                }
            }
            if (progress != null) progress.Report(0.8f);
            if (preview != null)
            {
                item.Preview = "preview" + Path.GetExtension(preview);
                File.Copy(preview, Path.Combine(folder, item.Preview), true);
            }
            item.Title = title ?? item.Title;
            item.Description = description ?? item.Description;
            item.Visibility = visibility ?? item.Visibility;
            item.Tags = tags != null ? tags.ToArray() : item.Tags;
            item.Updated = now;
            Store.Write(item);
            if (progress != null) progress.Report(1f);
            // Returned complete, with the files copied on the caller's thread, while the real
            // submit uploads to Steam and completes later.
            return Task.FromResult(new PublishResult { Result = Result.OK });
        }
    }
}
