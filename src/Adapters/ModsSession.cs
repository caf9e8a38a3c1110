/*
 * Runs the in-game Mods page from the game loop. Each Update call empties the page's mailbox into
 * Handle, moves the background update, install, Nexus, fit, table and code checks forward, and
 * pushes a new view when any of them finishes while the page is open. ModsSession owns all
 * page-side state: whether the page is open, which item tables and entry lists the current page
 * already has, the shown profile and its notes, and the latest data and code check results. Every
 * change the page asks for goes to the catalog, installer or start plans, and then either the
 * whole view or one mod is redrawn. OpenScreen must succeed before _isOpen turns true, and Forget
 * undoes it.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using ExiledToolkit;
using ExiledToolkit.Game;
using ExiledToolkit.Kit;
using ExiledToolkit.Web;
using ModManager;
using ModManager.Core;
using UnityEngine;

namespace ModManager.Adapters;

/// <summary>
/// Holds all state the page depends on, so a reloaded page can be rebuilt from one Shown call after
/// its Ready message.
/// </summary>
internal sealed class ModsSession
{
    /// <summary>
    /// Name passed to both InputGate.Opened and InputGate.Closed, so the two calls pair up.
    /// </summary>
    private const string Holder = "modmanager";
    /// <summary>
    /// Filter handed to OpenScreen when the update toast is clicked, so the page opens on the mods
    /// that have updates.
    /// </summary>
    private const string UpdatesFilter = "updates";
    /// <summary>
    /// Caps how many guids TurnOnNeeds visits, counting the starting mod, so a long or circular
    /// chain of needs stops after 50.
    /// </summary>
    private const int MaxNeeded = 50;
    /// <summary>
    /// Frames after the page reports typing has ended during which hotkeys stay ignored; if typing
    /// ended at frame 10, keys are read again from frame 13.
    /// </summary>
    private const int FramesAfterTyping = 2;
    /// <summary>
    /// The error logs are collected at most once per this many seconds.
    /// </summary>
    private const float ErrorLookSeconds = 1f;
    /// <summary>
    /// A redraw caused only by new errors happens at most once per this many seconds.
    /// </summary>
    private const float ErrorRedrawSeconds = 2f;
    /// <summary>
    /// Guid whose assembly is searched for the backup hook that AskForBackup calls before installs.
    /// </summary>
    private const string SaveBackupsGuid = "com.dev.survivallog.savebackups";
    private readonly WebPage _page;
    private readonly PluginCatalog _catalog;
    private readonly UpdateBook _updates;
    private readonly UpdateChecks _checks;
    private readonly NexusLookups _nexus;
    private readonly GameFitChecks _fits;
    private readonly UpdateInstaller _installer;
    private const string ModdingDiscord = "https://discord.gg/example";
    private readonly LogWatch _watch;
    private readonly GameTables _tables;
    private readonly CodeScan _code;
    private readonly StartPlans _starts;
    private readonly SavedFile _profileFile;
    private readonly PageMailbox _mailbox;
    /// <summary>
    /// True only after the open script ran; Forget clears it whenever the page closes or reloads.
    /// </summary>
    private bool _isOpen;
    private bool _hasStarted;
    /// <summary>
    /// Claimed while a text field on the page has focus, so typed keys never fire the open hotkey.
    /// </summary>
    private readonly WebKeyboard _keyboard = new();
    private readonly KeyCapture _capture = new();
    /// <summary>
    /// Starts at -100 so the typing grace check in Update passes from the first frame.
    /// </summary>
    private int _typingEndedAtFrame = -100;
    /// <summary>
    /// float.MinValue so the first time comparison in RedrawForNewErrors always passes.
    /// </summary>
    private float _errorsLookedAt = float.MinValue;
    private float _errorsDrawnAt = float.MinValue;
    /// <summary>
    /// The item tables are sent once per loaded page; Ready and NoScript reset this because a new
    /// page starts with none.
    /// </summary>
    private bool _itemsSent;
    /// <summary>
    /// Maps each entry list id to the last script sent for it, so an unchanged list is not sent
    /// again.
    /// </summary>
    private readonly Dictionary<string, string> _entriesSent = new();
    /// <summary>
    /// Makes the update toast a once-per-session event.
    /// </summary>
    private bool _hasToldUpdates;
    /// <summary>
    /// Version of the error book that the last built view showed; RedrawForNewErrors compares it
    /// with the current version.
    /// </summary>
    private int _errorsShown;
    private readonly SaveBackupAsk _backupAsk = new();
    /// <summary>
    /// Stays Waiting until CheckData first starts the table check.
    /// </summary>
    private DataCheck _dataCheck = new DataCheck.Waiting();
    /// <summary>
    /// The parts of the profile file that ProfileShelf.Read did not understand, written back with
    /// every save so they are kept.
    /// </summary>
    private IReadOnlyList<string> _profilesUnread = Array.Empty<string>();
    private CodeCheck _codeCheck = new CodeCheck.Checking();
    private TableReading _reading;
    /// <summary>
    /// Null until the profile file has been read successfully; IsProfilesRead fills it.
    /// </summary>
    private IReadOnlyList<Profile> _profiles;
    /// <summary>
    /// Pasted is true for a profile read from a share code that is not yet on the shelf.
    /// </summary>
    private (Profile Saved, bool Pasted)? _profileShown;
    private BilingualText _profileProblem;
    private BilingualText _profileNote;
    private readonly Func<KeyCode> _openKey;
    private readonly Func<bool> _isOpenKeyDown;
    private readonly Func<bool> _isCheckingForUpdates;
    private readonly Func<bool> _isUsingWikiCopies;
    private readonly Func<bool> _isShowingUpdateToast;
    private readonly Action<string> _log;
    private readonly GameItemTable _items;
    /// <summary>
    /// Reads Typing.IsActive each time, so text input anywhere in the game blocks the open hotkey.
    /// </summary>
    private static readonly Func<bool> IsTypingAnywhere = () => Typing.IsActive;

    /// <summary>
    /// Only stores its arguments and opens the mailbox; all starting work waits for the first
    /// Update.
    /// </summary>
    public ModsSession(WebPage page, PluginCatalog catalog, GameItemTable items, UpdateBook updates, UpdateChecks checks, NexusLookups nexus, GameFitChecks fits, UpdateInstaller installer,
        LogWatch watch, GameTables tables, CodeScan code, StartPlans starts,
        SavedFile profileFile, Func<KeyCode> openKey, Func<bool> isCheckingForUpdates, Func<bool> isUsingWikiCopies, Func<bool> isShowingUpdateToast, Action<string> log)
    {
        _page = page;
        _catalog = catalog;
        _updates = updates;
        _checks = checks;
        _nexus = nexus;
        _fits = fits;
        _installer = installer;
        _watch = watch;
        _tables = tables;
        _code = code;
        _starts = starts;
        // Only page messages with this prefix reach the mailbox.
        _mailbox = PageInbox.Listen("slmod|modmanager|");
        _openKey = openKey;
        // Reads the bound key on every call, so a changed binding takes effect without rebuilding
        // the session.
        _isOpenKeyDown = () => Input.GetKeyDown(_openKey());
        _isCheckingForUpdates = isCheckingForUpdates;
        _isUsingWikiCopies = isUsingWikiCopies;
        _isShowingUpdateToast = isShowingUpdateToast;
        _log = log;
        _items = items;
        _profileFile = profileFile;
    }

    public void Update(float now, int frame)
    {
        // First frame only: starts the start plans, loads saved update and Nexus data, and starts
        // the fit checks on the catalog's dlls before any update check is asked for.
        if (!_hasStarted)
        {
            _hasStarted = true;
            _starts.Start();
            _checks.LoadSaved(UpdateRepositories());
            _nexus.LoadSaved();
            _fits.Start(_catalog.Dlls());
            if (_isCheckingForUpdates()) CheckForUpdates(true);
        }
        _page.KeepInstalled(now);
        string message = null;
        while (_mailbox.TryTake(ref message)) Handle(PageCommand.Parse(message), frame);
        var checkFinished = _checks.TakeFinished();
        var installFinished = _installer.TakeFinished();
        var nexusFinished = _nexus.TakeFinished();
        var fitChecked = _fits.TakeFinished();
        // Continue returns null while there is nothing new, so a non-null state means a step of
        // the table check just finished.
        var dataState = _tables.Continue();
        var dataChecked = dataState != null;
        var codeState = _code.Continue(Claims.All);
        var codeChecked = codeState != null;
        if (dataChecked) _reading = dataState;
        // Fit results give each mod's written fields, so a finished fit check sorts the last
        // reading again even when no new table data came.
        if (dataChecked || fitChecked && _reading is not null) SortReading();
        // When only the fit check finished, codeState is null and the existing Done result gets a
        // fresh list of changers.
        if (codeChecked || fitChecked && _codeCheck is CodeCheck.Done) _codeCheck = WithChangers(codeState ?? _codeCheck);
        if (checkFinished) TellUpdatesOnce();
        if (installFinished) InstallFreshNeeds();
        // Nexus lookups begin only when they are waiting, the update index has settled and update
        // checks are on.
        if (_nexus.IsWaiting && _checks.IsIndexSettled && _isCheckingForUpdates()) AskNexus();
        // Any finished background step redraws the open page in full; the slower redraw for errors
        // alone runs only on frames without one.
        if ((checkFinished || installFinished || nexusFinished || fitChecked || dataChecked || codeChecked) && _isOpen) _page.Run(PageScript.Refresh(Shown()));
        else RedrawForNewErrors(now);
        // While a key is being captured for a setting, that key must not also toggle or close the
        // page.
        if (_capture.Target != null) { Capture(); return; }
        // Hotkeys are ignored while the page keyboard is claimed and for two frames after typing
        // ends, so the key that ended typing does not also toggle the page.
        if (_keyboard.IsClaimed || frame <= _typingEndedAtFrame + FramesAfterTyping) return;
        // KeyCode.None means no key is bound, which Hotkey.Fires receives as false.
        if (Hotkey.Fires(_openKey() != KeyCode.None, _isOpenKeyDown, IsTypingAnywhere))
            { Toggle(); return; }
        // Escape goes to the page script first; the session closes the page itself only when Run
        // returns false.
        if (_isOpen && Input.GetKeyDown(KeyCode.Escape) && !_page.Run(PageScript.Escape())) Close();
    }

    /// <summary>
    /// Routes one parsed page command. Most branches end by redrawing the whole view, or one mod
    /// through ShowAfter or Refresh.
    /// </summary>
    private void Handle(PageCommand command, int frame)
    {
        switch (command)
        {
            // The page has loaded again, so the state of the old page is dropped and the icons and
            // banners are sent again.
            case PageCommand.Ready:
                Forget();
                _itemsSent = false;
                _entriesSent.Clear();
                SendPictures();
                break;
            // The page has no script, so the same state is dropped and the page is installed
            // again.
            case PageCommand.NoScript:
                Forget();
                _itemsSent = false;
                _entriesSent.Clear();
                _page.Install();
                break;
            case PageCommand.Open:
                Open();
                break;
            case PageCommand.Close:
                Close();
                break;
            case PageCommand.Set set:
                Write(set.Id, _ => set.Value);
                break;
            case PageCommand.Reset reset:
                // A reset writes the setting's default through the same Write path as a normal
                // change.
                Write(reset.Id, setting => setting.Default);
                break;
            case PageCommand.WorldScope scope:
                SetScope(scope.Id, scope.KeepForWorld);
                break;
            case PageCommand.ResetMod resetMod:
                ResetMod(resetMod.Guid);
                break;
            case PageCommand.Bind bind:
                StartCapture(bind.Id);
                break;
            case PageCommand.BindCancel:
                _capture.Stop();
                break;
            case PageCommand.Focus focus:
                Focus(focus.IsTyping, frame);
                break;
            case PageCommand.ShowConfigFile configFile:
                ShowConfigFile(configFile.Guid);
                break;
            case PageCommand.Switch turn:
                // A mod held by a running start plan gets a note instead of being switched; the
                // same check guards uninstall, install, approve and both rollbacks.
                ShowAfter(_starts.IsHolding(turn.Guid) ? HeldNote(turn.Guid) : _catalog.Switch(turn.Guid, turn.IsOn));
                break;
            case PageCommand.Uninstall uninstall:
                ShowAfter(_starts.IsHolding(uninstall.Guid) ? HeldNote(uninstall.Guid) : _catalog.Uninstall(uninstall.Guid, uninstall.WithSettings));
                break;
            case PageCommand.Restore restore:
                ShowAfter(_catalog.Restore(restore.TrashId));
                break;
            case PageCommand.EmptyTrash:
                ShowAfter(_catalog.EmptyTrash());
                break;
            case PageCommand.OpenLink link:
                OpenLink(link.Guid, link.Kind);
                break;
            case PageCommand.Notes notes:
                FetchNotes(notes.Guid);
                break;
            case PageCommand.Changelog changelog:
                FetchChangelog(changelog.Guid);
                break;
            case PageCommand.OpenUpdate openUpdate:
                var pageUrl = UpdateFor(openUpdate.Guid)?.PageUrl;
                // A null page address passes to Open, which then does nothing.
                Open(pageUrl != null ? MirrorAddress.ForLanguage(pageUrl, GameLanguage.IsChinese()) : null);
                break;
            case PageCommand.OpenNexus openNexus:
                var nexus = _catalog.Mod(openNexus.Guid)?.Known.Nexus;
                Open(nexus != null ? NexusApi.PageUrl(nexus.ModId) : null);
                break;
            case PageCommand.Install install:
                // The held check comes first because a held mod's install must not start at all.
                if (_starts.IsHolding(install.Guid)) { ShowAfter(HeldNote(install.Guid)); break; }
                StartInstall(install.Guid);
                RefreshOpen();
                break;
            case PageCommand.ApproveInstall approve:
                if (_starts.IsHolding(approve.Guid)) { ShowAfter(HeldNote(approve.Guid)); break; }
                ApproveInstall(approve.Guid);
                RefreshOpen();
                break;
            case PageCommand.InstallAll:
                InstallAll();
                break;
            case PageCommand.RollBack rollBack:
                if (_starts.IsHolding(rollBack.Guid)) { ShowAfter(HeldNote(rollBack.Guid)); break; }
                RollBack(rollBack.Guid);
                // RollBack draws its own refresh, so no ShowAfter is needed here.
                break;
            case PageCommand.RollForward rollForward:
                ShowAfter(_starts.IsHolding(rollForward.Guid) ? HeldNote(rollForward.Guid) : RollForward(rollForward.Guid));
                break;
            case PageCommand.OpenDiscord:
                Open(ModdingDiscord);
                break;
            case PageCommand.QuitGame:
                _log("quitting the game, as the player asked");
                Application.Quit();
                break;
            case PageCommand.TurnOnNeeds turnOnNeeds:
                TurnOnNeeds(turnOnNeeds.Guid);
                break;
            case PageCommand.CopyList:
                CopyList();
                break;
            case PageCommand.CheckData:
                CheckData(true);
                RefreshOpen();
                break;
            case PageCommand.SafeStart:
                _starts.SafeStart();
                RefreshOpen();
                break;
            case PageCommand.FindProblemMod:
                _starts.FindCulprit();
                RefreshOpen();
                break;
            case PageCommand.AnswerRound answer:
                _starts.Answer(answer.IsStillBroken);
                RefreshOpen();
                break;
            case PageCommand.StopPlan:
                _starts.Stop();
                RefreshOpen();
                break;
            case PageCommand.DismissPlan:
                _starts.Dismiss();
                RefreshOpen();
                break;
            case PageCommand.BrowseInstall browseInstall:
                StartFresh(browseInstall.Guid);
                RefreshOpen();
                break;
            case PageCommand.BrowseApprove browseApprove:
                // A backup is asked for before the approved new mod goes into the plugins folder.
                AskForBackup();
                _installer.ApproveNew(browseApprove.Guid, _catalog.PluginsFolder);
                RefreshOpen();
                break;
            case PageCommand.BrowseUndo browseUndo:
                var trouble = _installer.UndoNew(browseUndo.Guid);
                // UndoNew returns a reason on failure, shown as a warning note in both languages;
                // null means it worked and only a redraw follows.
                ShowAfter(trouble != null ? new ModNote(browseUndo.Guid, true, new BilingualText("Could not take it out: " + trouble + ".", "无法移除：" + trouble + "。")) : null);
                break;
            case PageCommand.AskAuthor askAuthor:
                AskTheAuthor(askAuthor.NexusId);
                break;
            case PageCommand.OpenNexusPage nexusPage:
                Open(NexusApi.PageUrl(nexusPage.NexusId));
                break;
            case PageCommand.ProfileSave profileSave:
                SaveProfile(Profile.Of(profileSave.Name, _catalog.Mods()));
                break;
            case PageCommand.ProfileDelete profileDelete:
                DeleteProfile(profileDelete.Name);
                break;
            case PageCommand.ProfileCopy profileCopy:
                CopyProfile(profileCopy.Name);
                break;
            case PageCommand.ProfileShow profileShow:
                // An unknown name gives a null profile, which ShowProfile treats as nothing shown.
                ShowProfile(SavedProfile(profileShow.Name), false, null);
                break;
            case PageCommand.ProfilePaste profilePaste:
                var (pasted, problem) = ShareCode.Read(profilePaste.Text);
                ShowProfile(pasted, true, problem);
                break;
            case PageCommand.ProfileUse:
                UseProfile();
                break;
            case PageCommand.ProfileKeep:
                // Only a pasted profile can be kept; for a saved profile this does nothing.
                if (_profileShown is (var kept, true)) SaveProfile(kept);
                break;
            case PageCommand.ProfileClose:
                _profileShown = null;
                _profileProblem = null;
                _profileNote = null;
                RefreshOpen();
                break;
            case PageCommand.Unknown unknown:
                _log("unknown message from the Mods page: " + unknown.Text);
                break;
            default:
                // Reached only for a command type this switch does not list.
                throw new ArgumentOutOfRangeException(nameof(command), command, null);
        }
    }

    /// <summary>
    /// Turning checks off also stops the Nexus lookups, which depend on them.
    /// </summary>
    public void CheckForUpdates(bool isOn)
    {
        if (isOn) _checks.Start(UpdateRepositories());
        else { _checks.Stop(); _nexus.Stop(); }
        if (_isOpen) _page.Run(PageScript.Refresh(Shown()));
    }

    /// <summary>
    /// Asks Nexus about installed mods the update index does not know, leaving out one fixed guid.
    /// </summary>
    private void AskNexus()
    {
        var index = _updates.Index;
        var asked = _catalog.Mods().Where(mod => index.ModOf(mod.Guid) == null && mod.Guid != Plugin.Guid).ToList();
        var nexusIds = asked.Select(mod => index.NexusIdOf(mod.Guid)).ToList();
        // Nexus ids already covered by index entries, collected from entries that have one.
        var indexed = index.Mods.Select(mod => mod.NexusId).OfType<int>().ToHashSet();
        // Name searches are kept for mods with no file hash or whose dll matches no known Nexus
        // file; each such mod adds three terms: its name, its file name without extension, and its
        // guid.
        var names = asked
            .Where(mod =>
            {
                var hash = _catalog.HashOf(mod.Guid);
                return hash == null || _updates.Nexus.FilesWithDll(hash).Count == 0;
            })
            .SelectMany(mod => new[] { mod.Name, Path.GetFileNameWithoutExtension(mod.FileName), mod.Guid })
            .ToList();
        _nexus.Start(indexed, nexusIds, names);
    }

    /// <summary>
    /// Only mods that declare an update repository take part in update checks.
    /// </summary>
    private IEnumerable<string> UpdateRepositories() =>
        _catalog.Mods().Select(mod => mod.Info.UpdateRepository).OfType<string>();

    /// <summary>
    /// Null when the guid is not installed or no newer release is known for its repository and
    /// version.
    /// </summary>
    private LatestRelease.Found UpdateFor(string guid)
    {
        var mod = _catalog.Mod(guid);
        return mod == null ? null : _updates.UpdateFor(mod.Info.UpdateRepository, mod.Version);
    }

    /// <summary>
    /// Runs only after the update book has settled. The flag is set before counting, so a session
    /// with no updates or with toasts turned off never shows the toast later.
    /// </summary>
    private void TellUpdatesOnce()
    {
        if (_hasToldUpdates || !_updates.IsSettled) return;
        _hasToldUpdates = true;
        // Updates the player chose to hold are not counted.
        var available = _catalog.Mods().Count(mod => mod.Update is UpdateState.Available && mod.Known.UpdateHeld == null);
        if (available == 0 || !_isShowingUpdateToast()) return;
        var words = UpdateToast.Text(available);
        var isChinese = GameLanguage.IsChinese();
        Toasts.Show(new ToastRequest("Mod Manager", isChinese ? "模组更新" : "Mod updates") { Body = isChinese ? words.Chinese : words.English, OnClick = () => OpenScreen(UpdatesFilter), Key = "modmanager-updates" });
    }

    private void SendPictures()
    {
        var icons = _catalog.Icons();
        var banners = _catalog.Banners();
        if (icons.Count > 0) _page.Run(PageScript.Icons(icons));
        if (banners.Count > 0) _page.Run(PageScript.Banners(banners));
    }

    /// <summary>
    /// Item tables are sent only once per page, only when some mod needs them, and only when the
    /// game's table is not empty; a failed Run leaves the flag false so the next open tries again.
    /// </summary>
    private void SendItems(ModsView view)
    {
        if (_itemsSent || !GameItems.AreNeeded(view.Mods)) return;
        var (items, categories) = _items.Read();
        if (items.Count == 0) return;
        if (_page.Run(PageScript.Items(items, categories))) _itemsSent = true;
    }

    private void CopyList()
    {
        try
        {
            // Copies a text report of the current view; a failing clipboard write is logged and
            // the page is told it failed.
            GUIUtility.systemCopyBuffer = ModReport.Text(View());
            _page.Run(PageScript.Copied(true));
        }
        catch (Exception ex) { _log($"could not copy the mod list: {ex.Message}"); _page.Run(PageScript.Copied(false)); }
    }

    /// <summary>
    /// Starts an update only when the mod is installed, a release is known, the mod was not rolled
    /// back and its update is not held. A missing install path is recorded as a failure so the page
    /// shows why.
    /// </summary>
    private void StartInstall(string guid)
    {
        var mod = _catalog.Mod(guid);
        var found = UpdateFor(guid);
        var (plugins, trouble) = _catalog.InstallPathOf(guid);
        if (mod == null || found == null || _updates.HasRolledBack(guid) || mod.Known.UpdateHeld != null) return;
        if (plugins == null) { _updates.Record(guid, new InstallState.Failed(trouble ?? "it cannot be updated here")); return; }
        AskForBackup();
        _installer.Start(mod, found, plugins, _catalog.IsStraightInPlugins(plugins));
    }

    /// <summary>
    /// Same guards as StartInstall except that no found release is needed, since the installer
    /// already holds what is being approved.
    /// </summary>
    private void ApproveInstall(string guid)
    {
        var mod = _catalog.Mod(guid);
        var (plugins, trouble) = _catalog.InstallPathOf(guid);
        if (mod == null || _updates.HasRolledBack(guid) || mod.Known.UpdateHeld != null) return;
        if (plugins == null) { _updates.Record(guid, new InstallState.Failed(trouble ?? "it cannot be updated here")); return; }
        AskForBackup();
        _installer.Approve(mod, plugins, _catalog.IsStraightInPlugins(plugins));
    }

    /// <summary>
    /// TakeTurn decides from the current time whether to ask again. Find returns a callable hook or
    /// null, and calling the hook gives the number of saves backed up; its exceptions are logged,
    /// never thrown.
    /// </summary>
    private void AskForBackup()
    {
        if (!_backupAsk.TakeTurn(DateTime.UtcNow)) return;
        var ask = SaveBackupAsk.Find(_catalog.AssemblyOf(SaveBackupsGuid));
        if (ask == null) { _log("no backup before updates: Save Backups is not loaded or is too old to be asked"); return; }
        try { _log($"asked Save Backups for a backup before updates: {ask()} saves"); }
        catch (Exception ex) { _log($"Save Backups could not back up before updates: {ex.Message}"); }
    }

    /// <summary>
    /// Installs a mod that is not installed yet. It needs update checks on and a target from the
    /// index, and it refuses when a turned-off copy of the same dll is already in the folder for
    /// turned-off mods.
    /// </summary>
    private void StartFresh(string guid)
    {
        if (!_isCheckingForUpdates()) return;
        if (_catalog.Mod(guid) != null) return;
        var target = Browse.TargetOf(_updates.Index, guid, _isUsingWikiCopies());
        if (target == null) return;
        if (_catalog.IsOffThere(target.Dll)) { _updates.Record(guid, new InstallState.Refused($"a turned-off {target.Dll} is in the folder for turned-off mods")); return; }
        AskForBackup();
        _installer.StartNew(target, _catalog.PluginsFolder);
    }

    /// <summary>
    /// After an install finishes, each new mod that is now Installed gets its missing needs
    /// installed, but only needs with no install state yet and a known target.
    /// </summary>
    private void InstallFreshNeeds()
    {
        var installed = _catalog.Mods().Select(mod => mod.Guid).ToHashSet(StringComparer.Ordinal);
        // The guids are copied first so the loop runs over a fixed list while StartFresh records
        // new states.
        foreach (var guid in _updates.FreshGuids.ToList())
        {
            var fresh = _updates.FreshOf(guid);
            if (fresh == null || _updates.InstallOf(guid) is not InstallState.Installed) continue;
            foreach (var need in Browse.MissingNeeds(fresh.Needs, installed, _updates.Index, _updates.InstallOf).Where(need =>
                _updates.InstallOf(need) is InstallState.None && Browse.TargetOf(_updates.Index, need, _isUsingWikiCopies()) != null))
            {
                _log($"installing {need}, which {guid} needs");
                StartFresh(need);
            }
        }
    }

    /// <summary>
    /// Copies a request message for the mod's author, reports whether the copy worked, then opens
    /// the mod's posts page either way.
    /// </summary>
    private void AskTheAuthor(int nexusId)
    {
        var mod = _updates.Nexus.ModById(nexusId);
        if (mod == null) return;
        try { GUIUtility.systemCopyBuffer = AskAuthor.Message(mod.Name); _page.Run(PageScript.Asked(true)); }
        catch (Exception ex) { _log($"could not copy the request for {mod.Name}: {ex.Message}"); _page.Run(PageScript.Asked(false)); }
        Open(NexusApi.PostsUrl(nexusId));
    }

    /// <summary>
    /// Gives an empty list while the file cannot be read, so callers never see null.
    /// </summary>
    private IReadOnlyList<Profile> Profiles()
    {
        if (!IsProfilesRead()) return Array.Empty<Profile>();
        return _profiles;
    }

    /// <summary>
    /// Caches after the first successful read; a failed read is tried again on the next call.
    /// </summary>
    private bool IsProfilesRead()
    {
        if (_profiles != null) return true;
        if (!_profileFile.TryRead(out var text)) return false;
        _profiles = ProfileShelf.Read(text);
        _profilesUnread = ProfileShelf.Unread(text);
        return true;
    }

    /// <summary>
    /// Returns null on success. The cache changes only after the file is saved, so a failed save
    /// leaves the old shelf in memory.
    /// </summary>
    private BilingualText WriteProfiles(IReadOnlyList<Profile> shelf)
    {
        if (!_profileFile.Save(ProfileShelf.Write(shelf, _profilesUnread))) return ProfileNotes.NotSaved;
        _profiles = shelf;
        return null;
    }

    /// <summary>
    /// A null note means go on; any other note becomes the profile note, the page is redrawn, and
    /// the caller stops.
    /// </summary>
    private bool StopsWith(BilingualText note)
    {
        if (note == null) return false;
        _profileNote = note;
        RefreshOpen();
        return true;
    }

    /// <summary>
    /// Names match without regard to case, so "Main" and "main" are the same profile.
    /// </summary>
    private Profile SavedProfile(string name) =>
        Profiles().FirstOrDefault(profile => string.Equals(profile.Name, name, StringComparison.OrdinalIgnoreCase));

    /// <summary>
    /// The checks run in order: file readable, profile small enough for a share code, then a limit
    /// of 100 that applies only to new names, so an existing name can still be replaced on a full
    /// shelf.
    /// </summary>
    private void SaveProfile(Profile profile)
    {
        if (StopsWith(IsProfilesRead() ? null : ProfileNotes.NotRead)) return;
        if (StopsWith(ProfileShelf.FitsACode(profile) ? null : ProfileNotes.TooBig)) return;
        var isNew = SavedProfile(profile.Name) == null;
        if (StopsWith(isNew && Profiles().Count >= ProfileShelf.MaxProfiles ? ProfileNotes.Full : null)) return;
        if (StopsWith(WriteProfiles(ProfileShelf.Put(Profiles(), profile)))) return;
        // A pasted profile that was just saved now shows as saved, so Keep no longer applies to
        // it.
        if (_profileShown is (var shown, true) && shown == profile) _profileShown = (profile, false);
        _profileNote = ProfileNotes.Saved(profile.Name, isNew);
        _log($"saved the profile {profile.Name}: {profile.Mods.Count} mods, {profile.Settings.Count} settings");
        RefreshOpen();
    }

    private void DeleteProfile(string name)
    {
        if (StopsWith(IsProfilesRead() ? null : ProfileNotes.NotRead)) return;
        var profile = SavedProfile(name);
        if (profile == null) return;
        if (StopsWith(WriteProfiles(ProfileShelf.Remove(Profiles(), profile.Name)))) return;
        // The open view closes only when it shows the deleted saved profile; a pasted one with the
        // same name stays.
        if (_profileShown is (var shown, false) && shown.Name == profile.Name) _profileShown = null;
        _profileNote = ProfileNotes.Deleted(profile.Name);
        _log($"deleted the profile {profile.Name}");
        RefreshOpen();
    }

    private void CopyProfile(string name)
    {
        var profile = SavedProfile(name);
        if (profile == null) return;
        try { GUIUtility.systemCopyBuffer = ShareCode.Write(profile); _page.Run(PageScript.ProfileCopied(profile.Name, true)); }
        catch (Exception ex) { _log($"could not copy the profile {profile.Name}: {ex.Message}"); _page.Run(PageScript.ProfileCopied(profile.Name, false)); }
    }

    /// <summary>
    /// A null profile clears the view but still shows the problem, as when a share code cannot be
    /// read.
    /// </summary>
    private void ShowProfile(Profile profile, bool isPasted, BilingualText problem)
    {
        _profileShown = profile == null ? null : (profile, isPasted);
        _profileProblem = problem;
        _profileNote = null;
        RefreshOpen();
    }

    /// <summary>
    /// True only with update checks on, a target in the index, and no turned-off copy of its dll.
    /// </summary>
    private bool CanInstallFresh(string guid) =>
        _isCheckingForUpdates() && Browse.TargetOf(_updates.Index, guid, _isUsingWikiCopies()) is { Dll: var dll } && !_catalog.IsOffThere(dll);

    /// <summary>
    /// Null when nothing is shown; install steps get their current install state so the page can
    /// show progress.
    /// </summary>
    private ProfileCheck ShownCheck(IReadOnlyList<ModEntry> mods)
    {
        if (_profileShown is not (var profile, var isPasted)) return null;
        var steps = ProfilePlan.For(profile, mods, CanInstallFresh, guid => _updates.Index.NexusIdOf(guid))
            .Select(step => step is ProfileStep.Install install ? install with { State = _updates.InstallOf(install.Guid) } : step)
            .ToList();
        return new ProfileCheck(profile, isPasted, steps);
    }

    /// <summary>
    /// Plans against the installed mods and applies each step. Held mods, failed switches, settings
    /// that cannot be found and setting writes that end in a warning are listed as skipped.
    /// </summary>
    private void UseProfile()
    {
        if (_profileShown is not (var profile, _)) return;
        var steps = ProfilePlan.For(profile, _catalog.Mods(), CanInstallFresh, guid => _updates.Index.NexusIdOf(guid));
        int switched = 0, installs = 0, settings = 0;
        var skipped = new List<string>();
        foreach (var step in steps)
        {
            switch (step)
            {
                case ProfileStep.TurnOn on:
                    if (_starts.IsHolding(on.Guid) || _catalog.Switch(on.Guid, true).IsWarning) skipped.Add(on.Name);
                    else switched++;
                    break;
                case ProfileStep.TurnOff off:
                    if (_starts.IsHolding(off.Guid) || _catalog.Switch(off.Guid, false).IsWarning) skipped.Add(off.Name);
                    else switched++;
                    break;
                case ProfileStep.Install install:
                    // Only installs that have not started or that failed are started again.
                    if (_updates.InstallOf(install.Guid) is InstallState.None or InstallState.Failed)
                    {
                        StartFresh(install.Guid);
                        installs++;
                    }
                    break;
                case ProfileStep.Set set:
                    // Setting returns the setting itself, and a null result counts as skipped.
                    var setting = _catalog.Setting(set.Id);
                    var note = setting == null ? null : Apply(setting, set.To);
                    if (setting == null || note is { IsWarning: true }) skipped.Add($"{set.ModName}: {set.Label}");
                    else settings++;
                    break;
            }
        }
        _log($"used the profile {profile.Name}: {switched} switches, {installs} installs, {settings} settings, {skipped.Count} failed");
        _profileNote = ProfileNotes.Used(profile.Name, switched, installs, settings, skipped);
        RefreshOpen();
    }

    /// <summary>
    /// Takes every available update that is not installing, not already rolled back, not held by
    /// the player and not held by a start plan, then starts them one by one.
    /// </summary>
    private void InstallAll()
    {
        var available = _catalog.Mods()
            .Where(mod => mod.Update is UpdateState.Available && mod.Install is InstallState.None or InstallState.Failed
                && mod.Rollback is not RollbackState.Done && mod.Known.UpdateHeld == null && !_starts.IsHolding(mod.Guid))
            .ToList();
        _log($"installing all {available.Count} updates");
        foreach (var mod in available) StartInstall(mod.Guid);
        RefreshOpen();
    }

    /// <summary>
    /// Rollback.VersionToTry picks the version; with no version to try, nothing happens and nothing
    /// is redrawn.
    /// </summary>
    private void RollBack(string guid)
    {
        var mod = _catalog.Mod(guid);
        var version = mod == null ? null : Rollback.VersionToTry(mod.Rollback);
        var (plugins, trouble) = _catalog.InstallPathOf(guid);
        if (mod == null || version == null) return;
        if (plugins == null) _updates.Record(guid, new RollbackState.Failed(version, trouble ?? "it cannot be rolled back here"));
        else _installer.RollBack(mod, version, plugins);
        RefreshOpen();
    }

    /// <summary>
    /// Undoes a rollback to the version UndoTo picks. A note is returned only for a failure;
    /// success returns null and the caller just redraws.
    /// </summary>
    private ModNote RollForward(string guid)
    {
        var mod = _catalog.Mod(guid);
        var version = mod == null ? null : Rollback.UndoTo(mod.Rollback, mod.Version);
        if (version == null) return null;
        var (plugins, trouble) = _catalog.InstallPathOf(guid);
        var result = plugins == null ? new RollbackState.Failed(version, trouble ?? "its files cannot be changed here") : _installer.RollBack(mod, version, plugins);
        return result is RollbackState.Failed failed ? new ModNote(guid, true, RollbackNotes.UndoFailed(version, failed.Reason)) : null;
    }

    public void Refresh() => RefreshOpen();
    public void Quitting() => _starts.Quitting();

    /// <summary>
    /// Does nothing while the page is closed; the next OpenScreen builds a fresh view anyway.
    /// </summary>
    private void RefreshOpen()
    {
        if (_isOpen) _page.Run(PageScript.Refresh(Shown()));
    }

    /// <summary>
    /// Walks needs breadth-first from guid, turning on each needed mod and then following its own
    /// needs. Missing and wrong-version names are gathered without duplicates for the result note.
    /// </summary>
    private void TurnOnNeeds(string guid)
    {
        var switched = new List<string>();
        var skipped = new List<string>();
        var missing = new List<string>();
        var wrongVersion = new List<string>();
        var seen = new HashSet<string> { guid };
        var queue = new Queue<string>();
        queue.Enqueue(guid);
        // The walk ends when the queue empties or 50 guids have been seen.
        while (queue.Count > 0 && seen.Count < MaxNeeded)
        {
            var mod = _catalog.Mod(queue.Dequeue());
            if (mod == null) continue;
            var needs = RelationResolver.Needed(mod.Relations);
            missing.AddRange(needs.Missing.Where(name => !missing.Contains(name)));
            wrongVersion.AddRange(needs.WrongVersion.Where(name => !wrongVersion.Contains(name)));
            // seen.Add is false for a guid already met, so each mod is switched at most once and
            // cycles end.
            foreach (var other in needs.TurnOn.Where(seen.Add))
            {
                var name = _catalog.Mod(other)?.DisplayName ?? other;
                // A skipped mod is not queued, so its own needs are not followed.
                if (_starts.IsHolding(other) || _catalog.Switch(other, true).IsWarning) skipped.Add(name);
                else { switched.Add(name); queue.Enqueue(other); }
            }
        }
        // The note is marked as a warning when anything was skipped, missing or of the wrong
        // version.
        var left = skipped.Count > 0 || missing.Count > 0 || wrongVersion.Count > 0;
        _page.Run(PageScript.Replace(Shown(), new(guid, left, NeedsNotes.TurnedOn(switched, missing, skipped, wrongVersion))));
    }

    /// <summary>
    /// Fetches release notes between the installed version and the found release; nothing happens
    /// without a known update.
    /// </summary>
    private void FetchNotes(string guid)
    {
        var mod = _catalog.Mod(guid);
        if (mod == null) return;
        var found = UpdateFor(guid);
        if (found == null) return;
        _checks.FetchNotes(found, mod.Version);
        RefreshOpen();
    }

    private void FetchChangelog(string guid)
    {
        var mod = _catalog.Mod(guid);
        if (mod == null) return;
        // TextUri turns the mod's changelog link into a fetchable address and gives null when
        // there is none.
        var uri = Changelogs.TextUri(mod.Info.Link(LinkKind.Changelog)?.Url);
        if (uri == null) return;
        _checks.FetchChangelog(uri);
        RefreshOpen();
    }

    private void Toggle()
    {
        if (_isOpen) Close();
        else Open();
    }

    /// <summary>
    /// Collects errors at most once a second and always passes them to the start plans. Redraws
    /// only when open, the error version changed and two seconds passed; with now at 5.0 and the
    /// last look at 4.5, it returns at once.
    /// </summary>
    private void RedrawForNewErrors(float now)
    {
        if (now - _errorsLookedAt < ErrorLookSeconds) return;
        _errorsLookedAt = now;
        _watch.Collect();
        _starts.NoteErrors(_watch.Book);
        if (!_isOpen || _watch.Book.Version == _errorsShown || now - _errorsDrawnAt < ErrorRedrawSeconds) return;
        _errorsDrawnAt = now;
        _page.Run(PageScript.Refresh(Shown()));
    }

    /// <summary>
    /// Builds the view and also sends any entry lists that changed, since the view does not carry
    /// them.
    /// </summary>
    private ModsView Shown()
    {
        var view = View();
        SendEntries(view.Mods);
        return view;
    }

    /// <summary>
    /// Only loaded mods and entry-list settings are sent. The sent text is recorded only after Run
    /// succeeds, so a failed send is tried again on the next redraw.
    /// </summary>
    private void SendEntries(IEnumerable<ModEntry> mods)
    {
        foreach (var mod in mods)
        {
            if (mod.State is not ModState.Loaded loaded) continue;
            foreach (var list in loaded.Settings.Where(setting => setting.Kind is SettingKind.EntryList))
            {
                var id = PageScript.EntriesId(list.Id);
                var entries = PageScript.Entries(id, list.Answer.Entries);
                if (_entriesSent.TryGetValue(id, out var sent) && sent == entries) continue;
                if (_page.Run(entries)) _entriesSent[id] = entries;
            }
        }
    }

    /// <summary>
    /// Redraws the whole view with one mod's note attached; a null note just redraws.
    /// </summary>
    private void ShowAfter(ModNote note) => _page.Run(PageScript.Replace(Shown(), note));

    private ModsView View()
    {
        // Recording the error version here stops RedrawForNewErrors from drawing the same errors
        // twice.
        _watch.Collect();
        _errorsShown = _watch.Book.Version;
        var (mods, problems, othersNotKept) = _catalog.Listing();
        var view = new ModsView(mods, _catalog.Problems(), GameLanguage.IsChinese(), ModManager.Core.MenuHotkey.Name(_openKey().ToString())) { GameVersion = _catalog.GameVersion, OtherErrors = problems, ErrorsNotKept = othersNotKept,
            Trash = _catalog.Trash(), Health = _catalog.Health(mods) };
        // The browse list is empty while update checks are off, since its data comes from those
        // checks.
        view = view with { Browse = _isCheckingForUpdates()
            ? Browse.List(_updates.Nexus, _updates.Index, mods.Select(mod => mod.Guid).ToHashSet(StringComparer.Ordinal),
                Browse.InstalledNexusIds(mods, _updates.Index), _updates.InstallOf, _updates.FreshOf, _isUsingWikiCopies())
            : Array.Empty<BrowseMod>() };
        // The feed shows Asking while Nexus is being asked or the index has not settled.
        view = view with { BrowseFeed = !_isCheckingForUpdates() ? BrowseFeed.Off : (_nexus.IsAsking || !_checks.IsIndexSettled) ? BrowseFeed.Asking : BrowseFeed.Ready };
        // An unreadable profile file still shows a pasted or shown profile, with the Unreadable
        // note in place of the normal one.
        view = view with { Profiles = IsProfilesRead()
            ? new ProfilesView(Profiles(), ShownCheck(mods), _profileProblem, _profileNote)
            : new ProfilesView(Array.Empty<Profile>(), ShownCheck(mods), _profileProblem, ProfileNotes.Unreadable) };
        return view with
        {
            GameKeys = GameKeyBindings(),
            DataCheck = _dataCheck,
            CodeCheck = _codeCheck,
            StartPlan = _starts.View,
            PlanHolds = _starts.Holds,
            PlanFailed = _starts.Failed,
            PlanRefusal = _starts.WhyNot(mods),
            LastCrash = _starts.LastCrash
        };
    }

    private static ModNote HeldNote(string guid) => new(guid, true, SwitchNotes.HeldByStartPlan());

    /// <summary>
    /// isAsked is true for the page's button and false on every open. The code check restarts only
    /// when Start reports it started; a finished result is replaced by Checking only when asked.
    /// </summary>
    private void CheckData(bool isAsked)
    {
        var claims = Claims.All();
        var dataState = _tables.Start(claims.Fields);
        if (_code.Start(claims, isAsked))
        {
            if (isAsked || _codeCheck is not CodeCheck.Done) _codeCheck = new CodeCheck.Checking();
        }
        // On an automatic restart, a finished data result stays shown instead of going back to
        // Checking.
        if (dataState is DataCheck.Checking && _dataCheck is DataCheck.Done && !isAsked) return;
        _dataCheck = dataState;
    }

    /// <summary>
    /// Only Done results carry changers; other states pass through unchanged.
    /// </summary>
    private CodeCheck WithChangers(CodeCheck check) =>
        check is not CodeCheck.Done done ? check : done with { Changers = CodeChangers() };

    /// <summary>
    /// Loaded mods whose fit says they change code, without duplicates and in ordinal order, so the
    /// list stays the same between checks.
    /// </summary>
    private IReadOnlyList<string> CodeChangers() =>
        _catalog.Mods().Where(mod => mod.State is ModState.Loaded && mod.Fit?.ChangesCode == true)
            .Select(mod => mod.Guid).Distinct(StringComparer.Ordinal).OrderBy(guid => guid, StringComparer.Ordinal).ToList();

    /// <summary>
    /// Matches the latest table reading against the claims and the fields each loaded mod writes.
    /// Any exception becomes an Unreadable result rather than breaking Update.
    /// </summary>
    private void SortReading()
    {
        if (_reading is not { } reading) return;
        try
        {
            var claims = Claims.All();
            var writers = _catalog.Mods()
                .Where(mod => mod.State is ModState.Loaded)
                .Select(mod => (mod.Guid, Writes: mod.Fit?.Writes ?? Array.Empty<string>()))
                .Where(mod => mod.Writes.Count > 0)
                .GroupBy(mod => mod.Guid, StringComparer.Ordinal)
                .ToDictionary(group => group.Key, group => group.First().Writes, StringComparer.Ordinal);
            // A field's read value comes from the reading by table, row and field, or null when it
            // was not read.
            _catalog.WrittenOver = ClaimClashes.WrittenOver(claims, field =>
                reading.Current.TryGetValue((field.Table, field.Row, field.Field), out var read) ? read : null);
            _dataCheck = DataCheck.Sort(reading.Tables, reading.Rows, reading.Changes, claims, writers);
        }
        catch (Exception ex)
        {
            _log($"could not sort what the check of the game's tables found: {ex.Message}");
            _dataCheck = new DataCheck.NoCopy(NoCopyReason.Unreadable);
        }
    }

    /// <summary>
    /// The game's hotkeys feed clash warnings; if they cannot be read, the page gets an empty list
    /// and the reason is logged.
    /// </summary>
    private IReadOnlyList<GameKeyBinding> GameKeyBindings()
    {
        try { return GameKeys.All().Select(key => new GameKeyBinding(key.Action, key.Key.ToString(), key.Label)).ToList(); }
        catch (Exception ex) { _log($"could not read the game's hotkeys, so the Mods screen shows no clashes with them: {ex.Message}"); return Array.Empty<GameKeyBinding>(); }
    }

    public void Open() => OpenScreen(null);

    /// <summary>
    /// Order matters: checks start, the view is built, the page is installed, items and entries are
    /// sent, and only if the open script runs does the session count as open and take the input
    /// gate.
    /// </summary>
    private void OpenScreen(string filter)
    {
        CheckData(false);
        var view = View();
        _page.Install();
        SendItems(view);
        SendEntries(view.Mods);
        if (!_page.Run(PageScript.Open(view, filter))) return;
        _isOpen = true;
        InputGate.Opened(Holder);
    }

    /// <summary>
    /// The close script is sent only when open, but Forget always runs so the capture, keyboard and
    /// input gate are released.
    /// </summary>
    private void Close()
    {
        if (_isOpen) _page.Run(PageScript.Close());
        Forget();
    }

    /// <summary>
    /// Shared by Close and by page reloads, where the old page is gone without a close script.
    /// </summary>
    private void Forget()
    {
        _isOpen = false;
        _capture.Stop();
        _keyboard.Release();
        InputGate.Closed(Holder);
    }

    /// <summary>
    /// The frame when typing ended starts the grace period that Update checks.
    /// </summary>
    private void Focus(bool isTyping, int frame)
    {
        if (isTyping) { _keyboard.Claim(); }
        else { _keyboard.Release(); _typingEndedAtFrame = frame; }
    }

    /// <summary>
    /// Only hotkey settings can be captured; anything else ends the bind on the page at once.
    /// </summary>
    private void StartCapture(SettingId id)
    {
        if (_catalog.Setting(id)?.Kind is SettingKind.Hotkey hotkey) _capture.Start(id, hotkey.AllowsModifiers);
        else _page.Run(PageScript.BindEnded());
    }

    /// <summary>
    /// Polls the capture once per frame. A captured key is written to the target setting, and a
    /// cancel ends the bind on the page.
    /// </summary>
    private void Capture()
    {
        CaptureStep step = _capture.Poll();
        if (step is CaptureStep.Captured captured)
        {
            // Capture stops before the write so the next frame does not capture again.
            if (_capture.Target is { } id) { _capture.Stop(); Write(id, _ => captured.Value); }
            return;
        }
        if (step is not CaptureStep.Cancelled) return;
        _capture.Stop();
        _page.Run(PageScript.BindEnded());
    }

    private void Write(SettingId id, Func<Setting, string> valueFor)
    {
        var setting = _catalog.Setting(id);
        // An unknown setting also ends any bind, so a page waiting for a key press is not left
        // hanging.
        if (setting == null) { _log($"the page asked to change {id}, which no loaded mod has"); _page.Run(PageScript.BindEnded()); return; }
        var note = Apply(setting, valueFor(setting));
        Refresh(id.Guid, note);
    }

    private void SetScope(SettingId id, bool keepForWorld)
    {
        var entry = _catalog.EntryOf(id);
        // WorldAccess is called only when the setting has an entry; a missing entry counts as a
        // failure.
        var worked = entry != null && (keepForWorld ? WorldAccess.KeepForWorld(entry) : WorldAccess.UseGlobal(entry));
        _log(worked
            ? (keepForWorld ? $"this world now keeps its own {id}" : $"this world now uses global {id}")
            : $"could not change where {id} is kept");
        Refresh(id.Guid, null);
    }

    /// <summary>
    /// Writes the default to every changed setting that is not read-only; the notes from each write
    /// are dropped and one redraw follows.
    /// </summary>
    private void ResetMod(string guid)
    {
        if (_catalog.Mod(guid)?.State is not ModState.Loaded loaded) return;
        foreach (var setting in loaded.Settings.Where(setting => setting.IsChanged && !setting.IsReadOnly))
            Apply(setting, setting.Default);
        Refresh(guid, null);
    }

    /// <summary>
    /// WritePlan decides whether the raw value may be written. A note from the writer replaces the
    /// plan's note, and a null note from the writer keeps it.
    /// </summary>
    private SettingNote Apply(Setting setting, string raw)
    {
        switch (WritePlan.For(setting, raw))
        {
            case WritePlan.Refuse refuse: return refuse.Note;
            case WritePlan.Write write:
                return ConfigWriter.Write(_catalog, setting, write.Value, _log) ?? write.Note;
            default: throw new InvalidOperationException("unknown write plan");
        }
    }

    /// <summary>
    /// Redraws one mod and resends only its entry lists; a mod that is no longer installed is
    /// ignored.
    /// </summary>
    private void Refresh(string guid, SettingNote note)
    {
        var mod = _catalog.Mod(guid);
        if (mod == null) return;
        SendEntries(new[] { mod });
        _page.Run(PageScript.Update(mod, note));
    }

    private void OpenLink(string guid, LinkKind kind) => Open(_catalog.Link(guid, kind)?.Url);

    /// <summary>
    /// A null address does nothing; failures to open are logged, never thrown.
    /// </summary>
    private void Open(string url)
    {
        if (url == null) return;
        try { Application.OpenURL(url); _log($"opened {url}"); }
        catch (Exception ex) { _log($"could not open {url}: {ex.Message}"); }
    }

    private void ShowConfigFile(string guid)
    {
        var path = _catalog.ConfigOf(guid)?.ConfigFilePath;
        if (path == null) return;
        // Opens Explorer with the mod's config file selected.
        try { Process.Start(new ProcessStartInfo("explorer.exe", $"/select,\"{path}\"") { UseShellExecute = true }); }
        catch (Exception ex) { _log($"could not show {path}: {ex.Message}"); }
    }
}
