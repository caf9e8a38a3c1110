// Small working replacement for the ExiledToolkit sibling plug-in: its in-game web page support.
// The in-game browser is a plain stand-in: a WebPage keeps what it was installed with and every
// script it was told to run. A page sends a message by console.log(message); the browser hands each
// such line to PageInbox.Post, which gives it to each mailbox whose prefix it starts with. Also the page keyboard claim,
// the game's item icons and toasts.
using System.Collections.Concurrent;
using BepInEx;

namespace ExiledToolkit.Web;

public sealed class WebPage
{
    public WebPage(string name, string html = "")
    {
        (Name, Html) = (name, html);
        lock (Pages) Pages.Add(this);
    }

    /// <summary>Every page made this run, oldest first: what the browser was handed.</summary>
    public static List<WebPage> Pages { get; } = new();

    public string Name { get; }
    public string Html { get; }
    /// <summary>Whether the browser shows the page now.</summary>
    public bool IsInstalled { get; private set; }
    public int Installs { get; private set; }
    /// <summary>Every script run in the page, oldest first.</summary>
    public List<string> Scripts { get; } = new();
    /// <summary>When KeepInstalled last looked.</summary>
    public float CheckedAt { get; private set; }

    public void Install() { IsInstalled = true; Installs++; }

    /// <summary>The browser lost the page (a scene change, say); KeepInstalled puts it back.</summary>
    public void Drop() => IsInstalled = false;

    public void KeepInstalled(float now)
    {
        CheckedAt = now;
        if (!IsInstalled) Install();
    }

    /// <summary>False while the page is not there to run it.</summary>
    public bool Run(string script)
    {
        if (!IsInstalled) return false;
        Scripts.Add(script);
        return true;
    }
}

public sealed class PageMailbox
{
    internal PageMailbox(string prefix) => Prefix = prefix;
    internal string Prefix { get; }
    internal ConcurrentQueue<string> Waiting { get; } = new();

    /// <summary>The oldest message, prefix and all.</summary>
    public bool TryTake(ref string message)
    {
        if (!Waiting.TryDequeue(out var taken)) return false;
        message = taken;
        return true;
    }
}

public static class PageInbox
{
    private static readonly List<PageMailbox> Mailboxes = new();

    public static PageMailbox Listen(string prefix)
    {
        var mailbox = new PageMailbox(prefix);
        lock (Mailboxes) Mailboxes.Add(mailbox);
        return mailbox;
    }

    /// <summary>What the page sends; a message no mailbox listens for is dropped.</summary>
    public static void Post(string message)
    {
        lock (Mailboxes)
            foreach (var mailbox in Mailboxes.Where(mailbox => message.StartsWith(mailbox.Prefix, StringComparison.Ordinal)))
                mailbox.Waiting.Enqueue(message);
    }

    internal static void Reset() { lock (Mailboxes) Mailboxes.Clear(); }
}

public sealed class WebKeyboard
{
    private static int _claims;
    private bool _isClaimed;
    /// <summary>Whether any page holds the keyboard, so the game's keys stay off.</summary>
    public static bool IsAnyClaimed => _claims > 0;
    public bool IsClaimed => _isClaimed;
    public void Claim() { if (!_isClaimed) { _isClaimed = true; _claims++; } }
    public void Release() { if (_isClaimed) { _isClaimed = false; _claims--; } }
    internal static void Reset() => _claims = 0;
}

/// <summary>The game's item icons by name, each as an address the page can show.</summary>
public sealed class IconIndex
{
    private readonly IReadOnlyDictionary<string, string> _icons;
    public IconIndex(IReadOnlyDictionary<string, string> icons) => _icons = icons;
    public int Count => _icons.Count;
    /// <summary>The icon's address, or empty for no name or an icon not in the index.</summary>
    public string Resolve(string? name) => name != null && _icons.TryGetValue(name, out var address) ? address : "";
}

public static class WebIcons
{
    /// <summary>Where the game's item icons are exported to as image files.</summary>
    public static string Folder => Path.Combine(Paths.CachePath, "webicons");

    public static Task<(IconIndex Index, string Folder)> StartScan() => Task.Run(() =>
    {
        var folder = Folder;
        var icons = Directory.Exists(folder)
            ? Directory.EnumerateFiles(folder, "*.png").ToDictionary(path => Path.GetFileNameWithoutExtension(path)!, path => new Uri(path).AbsoluteUri, StringComparer.OrdinalIgnoreCase)
            : new Dictionary<string, string>();
        return (new IconIndex(icons), folder);
    });
}

public sealed record ToastRequest(string Source, string Title)
{
    public string? Body { get; init; }
    public Action? OnClick { get; init; }
    public string? Key { get; init; }
}

public static class Toasts
{
    /// <summary>The toasts on screen; a new one with the same key replaces the old.</summary>
    public static List<ToastRequest> Shown { get; } = new();

    public static void Show(ToastRequest toast)
    {
        if (toast.Key != null) Shown.RemoveAll(each => each.Key == toast.Key);
        Shown.Add(toast);
    }

    /// <summary>The player clicks the toast: it goes away and its action runs.</summary>
    public static void Click(ToastRequest toast)
    {
        Shown.Remove(toast);
        toast.OnClick?.Invoke();
    }

    internal static void Reset() => Shown.Clear();
}
