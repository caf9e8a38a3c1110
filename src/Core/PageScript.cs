/*
 * Builds short JavaScript snippets that call methods on an object the page defines, and fills each
 * call's arguments with JSON-shaped literals assembled by hand from the manager's model. The
 * public entry points pass their models to nested writers. ViewJson builds the whole screen from
 * ModJson, SettingJson and the check and plan writers. Every text value goes through Str, numbers
 * go through Int or Num under the invariant culture, and absent optional values become the literal
 * null. Nothing is stored between calls: each method depends only on its arguments, so callers may
 * use them in any order. Each snippet is guarded so that it calls nothing while the page object is
 * undefined.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;

namespace ModManager.Core;

/// <summary>
///     The boring middle between a small C# model and the real page.
/// </summary>
public static class PageScript
{
    /// <summary>
    ///     Every call the C# side makes goes through this object, which the
    ///     page defines.
    /// </summary>
    public const string Api = "window.__modmanager";

    /// <summary>
    /// Sends the view as the first argument, plus the filter as a second escaped string only when
    /// one is given; with no filter the page gets one argument, not an explicit null.
    /// </summary>
    public static string Open(ModsView view, string? filter = null)
    {
        return Call("open", ViewJson(view) + (filter == null ? "" : "," + Str(filter)));
    }

    /// <summary>
    /// Sorts keys by ordinal comparison so the same dictionary always gives the same script text,
    /// whatever order the dictionary enumerates in; keys "b" and "a" come out as {"a":…,"b":…}.
    /// </summary>
    public static string Icons(IReadOnlyDictionary<string, string> icons)
    {
        // Both key and value pass through Str, so a key holding a quote or a '<' cannot break out
        // of the object literal.
        var body = string.Join(",", icons.OrderBy(icon => icon.Key, StringComparer.Ordinal)
            .Select(icon => $"{Str(icon.Key)}:{Str(icon.Value)}"));
        return Call("icons", "{" + body + "}");
    }

    /// <summary>
    /// Same shape and ordering rule as Icons, sent to the page's banners method instead.
    /// </summary>
    public static string Banners(IReadOnlyDictionary<string, string> banners)
    {
        var body = string.Join(",", banners.OrderBy(banner => banner.Key, StringComparer.Ordinal)
            .Select(banner => $"{Str(banner.Key)}:{Str(banner.Value)}"));
        return Call("banners", "{" + body + "}");
    }

    /// <summary>
    ///     The item pickers: the whole game's items and their categories,
    ///     with their names in both languages.
    /// </summary>
    public static string Items(IReadOnlyList<CatalogItem> items,
                               IReadOnlyList<CategoryName> categories)
    {
        // Field names are kept short because the whole game catalog goes out in one call: Grams is
        // written as g, Price as v, and RecipeUses as uses. The icon is null when the item has
        // none.
        string list = List(items, item => "{\"id\":" + Int(item.Id) + ",\"en\":" +
            Str(item.Name.English) + ",\"zh\":" + Str(item.Name.Chinese) + ",\"icon\":" +
            (item.Icon == null ? "null" : Str(item.Icon)) + ",\"cat\":" +
            Int(item.Category) + ",\"g\":" + Int(item.Grams) + ",\"v\":" + Int(item.Price) +
            ",\"uses\":" + Int(item.RecipeUses) + "}");
        // Categories carry only an id and the two names; each item's cat is its Category written
        // as a plain integer, the same kind of value as a category's id here.
        string groups = List(categories, category => "{\"id\":" + Int(category.Id) + ",\"en\":" +
            Str(category.Name.English) + ",\"zh\":" + Str(category.Name.Chinese) + "}");
        // Items and categories travel together in one object, so the page receives them in a
        // single call.
        return Call("items", "{\"items\":" + list + ",\"categories\":" + groups + "}");
    }

    /// <summary>
    ///     Which list it is: the mod, the section and the key, one per line.
    /// </summary>
    public static string EntriesId(SettingId id)
    {
        // Joins the three parts with newlines, so Guid "a.b", Section "General" and Key "Food"
        // give "a.b\nGeneral\nFood". The string is raw here; Str escapes the newlines when it is
        // written into a script.
        return id.Guid + "\n" + id.Section + "\n" + id.Key;
    }

    /// <summary>
    /// The id is expected to be an EntriesId string, the same value SettingJson writes as an
    /// entry-list setting's catalog field. The group, note and have fields are bilingual objects or
    /// null, through Text.
    /// </summary>
    public static string Entries(string id, IReadOnlyList<ListEntry> entries)
    {
        string rows = List(entries, entry => "{\"id\":" + Str(entry.Id) + ",\"en\":" +
            Str(entry.Name.English) + ",\"zh\":" + Str(entry.Name.Chinese) + ",\"icon\":" +
            (entry.Icon == null ? "null" : Str(entry.Icon)) + ",\"group\":" +
            Text(entry.Group) + ",\"note\":" + Text(entry.Note) + ",\"have\":" +
            Text(entry.Have) + "}");
        return Call("entries", Str(id) + "," + rows);
    }

    /// <summary>
    /// Invariant culture keeps the digits in plain ASCII with a '-' sign and no group separators,
    /// whatever culture the game runs under; a culture-specific sign or separator would not parse
    /// as a script number.
    /// </summary>
    private static string Int(int value) => value.ToString(CultureInfo.InvariantCulture);

    /// <summary>
    /// The answer goes out as a single boolean argument.
    /// </summary>
    public static string Copied(bool isCopied) => Call("copied", Bool(isCopied));

    /// <summary>
    ///     What the Yes/No dialog's answer came to.
    /// </summary>
    public static string Asked(bool isCopied) => Call("asked", Bool(isCopied));

    /// <summary>
    /// The profile name and the outcome go out as two separate arguments.
    /// </summary>
    public static string ProfileCopied(string name, bool isCopied)
        => Call("profileCopied", Str(name) + "," + Bool(isCopied));

    /// <summary>
    /// Unlike Open, an absent note is still passed as an explicit null second argument, so the page
    /// always gets two arguments here.
    /// </summary>
    public static string Update(ModEntry mod, SettingNote? note)
        => Call("update",
            ModJson(mod) + "," + (note == null ? "null" : NoteJson(note)));

    /// <summary>
    /// Sends the full view together with an optional note about one mod; a missing note becomes
    /// null.
    /// </summary>
    public static string Replace(ModsView view, ModNote? note)
        => Call("replace",
            ViewJson(view) + "," + (note == null ? "null" : ModNoteJson(note)));

    /// <summary>
    /// Reuses the page's replace method with only the view, so in the script the second argument is
    /// undefined rather than null.
    /// </summary>
    public static string Refresh(ModsView view) => Call("replace", ViewJson(view));
    /// <summary>
    /// An empty argument string yields, for example,
    /// "window.__modmanager&amp;&amp;window.__modmanager.close()".
    /// </summary>
    public static string Close() => Call("close", "");
    public static string Escape() => Call("escape", "");
    public static string BindEnded() => Call("bindEnded", "");

    /// <summary>
    /// Writes the whole screen as one object. The page reads fields by name, so their order here
    /// does not matter, but every field is always present, as null or an empty list when there is
    /// nothing to show.
    /// </summary>
    public static string ViewJson(ModsView view)
    {
        var json = new StringBuilder("{");
        json.Append("\"zh\":").Append(Bool(view.IsChinese));
        json.Append(",\"openKey\":").Append(Str(view.OpenKey));
        json.Append(",\"game\":").Append(view.GameVersion == null ? "null" : Str(view.GameVersion));
        json.Append(",\"mods\":").Append(List(view.Mods, ModJson));
        // Problems are plain strings, so each one is only escaped.
        json.Append(",\"problems\":").Append(List(view.Problems, Str));
        json.Append(",\"otherErrors\":").Append(List(view.OtherErrors, ErrorJson));
        json.Append(",\"trash\":").Append(List(view.Trash, TrashJson));
        json.Append(",\"health\":").Append(List(view.Health, HealthJson));
        // An enum's ToString gives its member name, which is lowercased invariantly so the page
        // sees a fixed spelling.
        json.Append(",\"browseFeed\":").Append(Str(view.BrowseFeed.ToString().ToLowerInvariant()));
        json.Append(",\"browse\":").Append(List(view.Browse, BrowseJson));
        // Profiles, data check, code check and start plan each have their own writer below.
        json.Append(",\"profiles\":").Append(ProfilesJson(view.Profiles));
        json.Append(",\"gameKeys\":").Append(List(view.GameKeys,
            key => "{\"action\":" + Str(key.Action) + ",\"key\":" + Str(key.Key) +
                ",\"label\":" + Str(key.Label) + "}"));
        json.Append(",\"dataCheck\":").Append(DataCheckJson(view.DataCheck));
        json.Append(",\"codeCheck\":").Append(CodeCheckJson(view.CodeCheck));
        // StartPlanJson takes the whole view, not just the plan, because it also needs the holds,
        // failures, refusal and last crash.
        json.Append(",\"startPlan\":").Append(StartPlanJson(view));
        return json.Append('}').ToString();
    }

    /// <summary>
    /// Builds one mod's object. It is used both inside ViewJson's mod list and on its own by
    /// Update.
    /// </summary>
    public static string ModJson(ModEntry mod)
    {
        var json = new StringBuilder("{");
        // Only a loaded mod has settings to show; in any other state the settings list is written
        // as an empty array.
        var settings = mod.State is ModState.Loaded loaded ? loaded.Settings : Array.Empty<Setting>();
        json.Append("\"guid\":").Append(Str(mod.Guid));
        json.Append(",\"name\":").Append(Str(mod.DisplayName));
        // Falls back to the display name when the mod gives no Chinese name, so nameZh is never
        // null.
        json.Append(",\"nameZh\":").Append(Str(mod.Info.Name?.Chinese ?? mod.DisplayName));
        json.Append(",\"plugin\":").Append(Str(mod.Name));
        json.Append(",\"version\":").Append(Str(mod.Version));
        json.Append(",\"file\":").Append(Str(mod.FileName));
        // loaded is a shortcut for the page; state carries the same fact as one of three names
        // from StateName.
        json.Append(",\"loaded\":").Append(Bool(mod.State is ModState.Loaded));
        json.Append(",\"state\":").Append(Str(StateName(mod.State)));
        json.Append(",\"author\":").Append(mod.Info.Author == null ? "null" : Str(mod.Info.Author));
        // The description object appears only when one exists; otherwise about is null.
        json.Append(",\"about\":").Append(mod.Info.Description is { } description
            ? "{\"en\":" + Str(description.English) + ",\"zh\":" + Str(description.Chinese) + "}"
            : "null");
        // Only each link's kind is sent, as the name PageCommand.LinkName returns for it.
        json.Append(",\"links\":").Append(List(mod.Info.Links,
            link => Str(PageCommand.LinkName(link.Kind))));
        json.Append(",\"category\":").Append(mod.Info.Category is { } category ? Str(category.ToString()) : "null");
        json.Append(",\"library\":").Append(Bool(mod.Info.IsLibrary));
        json.Append(",\"builtFor\":").Append(List(mod.Info.GameVersions, Str));
        json.Append(",\"listedFor\":").Append(List(mod.ListedGameVersions, Str));
        json.Append(",\"untested\":").Append(Bool(mod.IsUntestedOnGame));
        json.Append(",\"relations\":").Append(List(mod.Relations, RelationJson));
        json.Append(",\"dependents\":").Append(List(mod.Dependents, RelationJson));
        json.Append(",\"patchOverlaps\":").Append(List(mod.PatchOverlaps, OverlapJson));
        json.Append(",\"claimClashes\":").Append(List(mod.ClaimClashes, ClaimOverlapJson));
        json.Append(",\"errors\":").Append(List(mod.Errors, ErrorJson));
        json.Append(",\"install\":").Append(InstallJson(mod.Install));
        // The running version is passed along so a finished rollback can report whether it landed
        // back on that version.
        json.Append(",\"rollback\":").Append(RollbackJson(mod.Rollback, mod.Version));
        json.Append(",\"changelog\":").Append(ChangelogJson(mod.Changelog));
        json.Append(",\"switch\":").Append(SwitchJson(mod.Switch));
        json.Append(",\"update\":").Append(UpdateJson(mod.Update));
        json.Append(",\"known\":").Append(KnownJson(mod.Known));
        // The fit object is written only when the mod has one; missingCount is sent next to the
        // missing list as its own value from the model.
        json.Append(",\"fit\":").Append(mod.Fit is { } fit
            ? "{\"checked\":" + Int(fit.Checked) + ",\"missingCount\":" +
              Int(fit.MissingCount) + ",\"missing\":" + List(fit.Missing, Str) + "}"
            : "null");
        // A plain boolean that tells the page whether to offer uninstall preparation.
        json.Append(",\"uninstallPrep\":").Append(Bool(mod.OffersUninstallPrep));
        json.Append(",\"hotkeys\":").Append(List(mod.Info.Hotkeys,
            hotkey => "{\"keys\":" + Str(hotkey.Keys) + ",\"en\":" + Str(hotkey.Label.English) +
                ",\"zh\":" + Str(hotkey.Label.Chinese) + "}"));
        // Each setting in turn goes through SettingJson, including its kind-specific fields.
        json.Append(",\"settings\":").Append(List(settings, SettingJson));
        return json.Append('}').ToString();
    }

    /// <summary>
    ///     What the page shows while it is working or once it is: the
    ///     other two need nothing the scan itself says.
    /// </summary>
    public static string DataCheckJson(DataCheck check) => check switch
    {
        DataCheck.Checking => "{\"state\":\"checking\"}",
        DataCheck.NoCopy no => "{\"state\":\"noCopy\",\"reason\":" +
                               Str(no.Reason == NoCopyReason.LoadedFirst ? "loadedFirst" : "unreadable") + "}",
        DataCheck.Done done => "{\"state\":\"done\",\"tables\":" + Int(done.Tables) +
                               ",\"rows\":" + Int(done.Rows) + ",\"reported\":" + Int(done.Reported) +
                               ",\"unreported\":" + List(done.Unreported, TableChangesJson) + "}",
        _ => "{\"state\":\"waiting\"}",
    };

    /// <summary>
    ///     The start plan as the page shows it.
    /// </summary>
    public static string StartPlanJson(ModsView view)
    {
        // Each branch writes fields without braces, so the holds, failures, refusal and last crash
        // can be added to the same object below. Any other plan, null included, is written as kind
        // "none".
        var plan = view.StartPlan switch
        {
            PlanView.SafeSet set => "\"kind\":\"safeSet\",\"off\":" + List(set.Off, Str),
            PlanView.SafeNow now => "\"kind\":\"safeNow\",\"off\":" + List(now.Off, Str),
            PlanView.Round round => "\"kind\":\"round\",\"number\":" + Int(round.Number) +
                                    ",\"off\":" + List(round.Off, Str) + ",\"suspects\":" +
                                    Int(round.Suspects) + ",\"test\":" + Bool(round.IsTest) +
                                    ",\"running\":" + Bool(round.IsRunning) +
                                    ",\"crashed\":" + Bool(round.HasCrashed),
            PlanView.Found found => "\"kind\":\"found\",\"culprit\":" + List(found.Culprit, Str) +
                                    ",\"alsoOff\":" + List(found.AlsoOff, Str),
            PlanView.NotFound => "\"kind\":\"notFound\"",
            PlanView.Stopped stopped => "\"kind\":\"stopped\",\"search\":" + Bool(stopped.WasSearch),
            _ => "\"kind\":\"none\"",
        };
        // Only the two known refusals get names; any other value, including no refusal, is written
        // as null.
        var refusal = view.PlanRefusal switch
        {
            Core.StartRefusal.NothingToTurnOff => Str("nothing"),
            Core.StartRefusal.FilesWaiting => Str("files"),
            _ => "null",
        };
        // lastCrash is null when the view has none, which the page can tell apart from an empty
        // list of names.
        return "{" + plan + ",\"holds\":" + List(view.PlanHolds, Str) + ",\"failed\":" +
               List(view.PlanFailed, Str) + ",\"refusal\":" + refusal + ",\"lastCrash\":" +
               (view.LastCrash == null ? "null" : List(view.LastCrash, Str)) + "}";
    }

    /// <summary>
    ///     The page's part of the code check: what is being read, what
    ///     was found when it is done, or why it could not be read.
    /// </summary>
    public static string CodeCheckJson(CodeCheck check) => check switch
    {
        CodeCheck.NoScan no => "{\"state\":\"noScan\",\"reason\":" + Str(no.Reason switch
        {
            NoScanReason.FileChanged => "fileChanged",
            NoScanReason.TooMany => "tooMany",
            _ => "unreadable",
        }) + "}",
        CodeCheck.Done done => "{\"state\":\"done\",\"megabytes\":" +
                               Int((int)(done.Reading.Scanned / (1024 * 1024))) +
                               ",\"changed\":" + Int(done.Reading.Changed) +
                               ",\"byHarmony\":" + Int(done.Reading.ByHarmony) +
                               ",\"byClaims\":" + Int(done.Reading.ByClaims) +
                               ",\"reported\":" + Int(done.Reading.Reported) +
                               ",\"unreportedCount\":" + Int(done.Reading.Unreported.Count) +
                               ",\"unreported\":" + List(done.Reading.Unreported.Take(CodeCheck.Shown),
                                                         UnreportedCodeJson) +
                               ",\"changers\":" + List(done.Changers, Str) + "}",
        _ => "{\"state\":\"checking\"}",
    };

    /// <summary>
    /// The function value goes out as a lowercase hex string with a 0x prefix, so 4096 becomes
    /// "0x1000". As a string, it is shown exactly as written rather than as a script number. The
    /// method name may be null.
    /// </summary>
    private static string UnreportedCodeJson(UnreportedCode code)
        => "{\"function\":" + Str("0x" + code.Function.ToString("x", CultureInfo.InvariantCulture)) +
           ",\"offset\":" + Int(code.Offset) + ",\"bytes\":" + Int(code.Bytes) +
           ",\"runs\":" + Int(code.Runs) + ",\"method\":" + StrOrNull(code.Method) + "}";

    /// <summary>
    /// Sends the table's totals together with only the changes in Shown, plus the names of the mods
    /// listed as writers.
    /// </summary>
    private static string TableChangesJson(TableChanges table)
        => "{\"table\":" + Str(table.Table) + ",\"added\":" + Int(table.Added) +
           ",\"removed\":" + Int(table.Removed) + ",\"changed\":" + Int(table.Changed) +
           ",\"shown\":" + List(table.Shown, TableChangeJson) + ",\"writers\":" +
           List(table.Writers, Str) + "}";

    /// <summary>
    /// Added and removed rows need only the row, read from the shared base type; a changed value
    /// also carries field, old and new values, each possibly null. Any other subtype throws rather
    /// than writing something the page cannot read.
    /// </summary>
    private static string TableChangeJson(TableChange change) => change switch
    {
        TableChange.RowAdded => "{\"kind\":\"added\",\"row\":" + Str(change.Row) + "}",
        TableChange.RowRemoved => "{\"kind\":\"removed\",\"row\":" + Str(change.Row) + "}",
        TableChange.ValueChanged changed => "{\"kind\":\"changed\",\"row\":" + Str(changed.Row) +
                                            ",\"field\":" + Str(changed.Field) + ",\"was\":" +
                                            StrOrNull(changed.Was) + ",\"now\":" +
                                            StrOrNull(changed.Now) + "}",
        _ => throw new ArgumentOutOfRangeException(nameof(change), change, null),
    };

    /// <summary>
    /// Unlike most writers here, an unrecognised finding does not throw; it is written as kind
    /// "unknown". The tested value for the BepInEx finding is a fixed string.
    /// </summary>
    private static string HealthJson(HealthFinding finding) => finding switch
    {
        HealthFinding.OtherBepInEx bepinex => "{\"kind\":\"bepinex\",\"found\":" + Str(bepinex.Found) +
                                              ",\"tested\":" + Str(HealthCheck.TestedBepInEx) + "}",
        HealthFinding.OldToolkit old => "{\"kind\":\"toolkit\",\"mod\":" + Str(old.Mod) +
                                        ",\"range\":" + Str(old.Range) + ",\"installed\":" +
                                        Str(old.Installed) + "}",
        HealthFinding.SameGuid same => "{\"kind\":\"sameGuid\",\"guid\":" + Str(same.Guid) +
                                       ",\"files\":" + List(same.Files, Str) + "}",
        HealthFinding.SameDll same => "{\"kind\":\"sameDll\",\"files\":" + List(same.Files, Str) + "}",
        HealthFinding.NestedFolder nested => "{\"kind\":\"nested\",\"folder\":" + Str(nested.Folder) + "}",
        HealthFinding.UnusedSettings unused => "{\"kind\":\"unusedCfg\",\"files\":" + List(unused.Files, Str) + "}",
        _ => "{\"kind\":\"unknown\"}",
    };

    /// <summary>
    /// The guid, thumbnail and Nexus ids are written as null when absent. The support enum is
    /// lowercased like browseFeed. Each need carries a name and an optional Nexus id.
    /// </summary>
    private static string BrowseJson(BrowseMod mod)
        => "{\"key\":" + Str(mod.Key) + ",\"guid\":" + (mod.Guid == null ? "null" : Str(mod.Guid)) +
           ",\"name\":" + Str(mod.Name) + ",\"summary\":" + Str(mod.Summary) +
           ",\"author\":" + Str(mod.Author) + ",\"version\":" + Str(mod.Version) +
           ",\"updated\":" + Str(mod.UpdatedAt) + ",\"endorsements\":" + Int(mod.Endorsements) +
           ",\"downloads\":" + Int(mod.Downloads) +
           ",\"thumbnail\":" + (mod.Thumbnail == null ? "null" : Str(mod.Thumbnail)) +
           ",\"nexus\":" + (mod.NexusId is { } nexusId ? Int(nexusId) : "null") +
           ",\"support\":" + Str(mod.Support.ToString().ToLowerInvariant()) +
           ",\"install\":" + InstallJson(mod.Install) + ",\"fresh\":" + Bool(mod.IsFresh) +
           ",\"needs\":" + List(mod.Needs, need => "{\"name\":" + Str(need.Name) + ",\"nexus\":" +
               (need.NexusId is { } needId ? Int(needId) : "null") + "}") + "}";

    /// <summary>
    /// Saved profiles are sent only as counts: a profile listing 5 mods, 3 of them with IsOn set,
    /// and 2 settings gives mods 5, on 3, settings 2. The check object is null unless a profile is
    /// being checked.
    /// </summary>
    private static string ProfilesJson(ProfilesView profiles)
    {
        return "{\"saved\":" + List(profiles.Saved, profile =>
                "{\"name\":" + Str(profile.Name) + ",\"mods\":" + Int(profile.Mods.Count) +
                ",\"on\":" + Int(profile.Mods.Count(mod => mod.IsOn)) + ",\"settings\":" +
                Int(profile.Settings.Count) + "}") +
               ",\"check\":" + (profiles.Check is { } check
                   ? "{\"name\":" + Str(check.Profile.Name) + ",\"pasted\":" +
                     Bool(check.IsPasted) + ",\"withSettings\":" +
                     Bool(check.Profile.CarriesSettings) + ",\"mods\":" + Int(check.Profile.Mods.Count) +
                     ",\"steps\":" + List(check.Steps, StepJson) + "}"
                   : "null") +
               ",\"problem\":" + Text(profiles.Problem) + ",\"note\":" + Text(profiles.Note) + "}";
    }

    /// <summary>
    /// Each step kind gets its own tag. A Set step reads its guid from the setting id, and an
    /// install step nests the InstallJson state. An unknown step throws.
    /// </summary>
    private static string StepJson(ProfileStep step) => step switch
    {
        ProfileStep.TurnOn on => "{\"kind\":\"on\",\"guid\":" + Str(on.Guid) + ",\"name\":" + Str(on.Name) + "}",
        ProfileStep.TurnOff off => "{\"kind\":\"off\",\"guid\":" + Str(off.Guid) + ",\"name\":" + Str(off.Name) + "}",
        ProfileStep.Install install => "{\"kind\":\"install\",\"guid\":" + Str(install.Guid) + ",\"name\":" +
                                       Str(install.Name) + ",\"install\":" + InstallJson(install.State) + "}",
        ProfileStep.Missing miss => "{\"kind\":\"missing\",\"guid\":" + Str(miss.Guid) + ",\"name\":" +
                                    Str(miss.Name) + ",\"nexus\":" +
                                    (miss.NexusId is { } nexusId ? Int(nexusId) : "null") + "}",
        ProfileStep.Set set => "{\"kind\":\"set\",\"guid\":" + Str(set.Id.Guid) + ",\"name\":" +
                               Str(set.ModName) + ",\"label\":" + Str(set.Label) + ",\"from\":" +
                               Str(set.From) + ",\"to\":" + Str(set.To) + "}",
        ProfileStep.SettingsWait wait => "{\"kind\":\"wait\",\"guid\":" + Str(wait.Guid) + ",\"name\":" +
                                         Str(wait.Name) + ",\"count\":" + Int(wait.Count) + "}",
        ProfileStep.OtherVersion other => "{\"kind\":\"version\",\"guid\":" + Str(other.Guid) +
                                          ",\"name\":" + Str(other.Name) + ",\"installed\":" +
                                          Str(other.Installed) + ",\"wanted\":" + Str(other.InProfile) + "}",
        ProfileStep.StaysOn stays => "{\"kind\":\"stays\",\"guid\":" + Str(stays.Guid) + ",\"name\":" +
                                     Str(stays.Name) + "}",
        _ => throw new ArgumentOutOfRangeException(nameof(step), step, null),
    };

    /// <summary>
    /// Each trash entry carries its id, name, version and when text, with flags for kept settings
    /// and for the current session.
    /// </summary>
    private static string TrashJson(TrashEntry item)
        => "{\"id\":" + Str(item.Id) + ",\"name\":" + Str(item.Name) + ",\"version\":" + Str(item.Version) +
           ",\"when\":" + Str(item.When) + ",\"settings\":" + Bool(item.HasSettings) +
           ",\"thisSession\":" + Bool(item.IsThisSession) + "}";

    /// <summary>
    /// Broken and held-update notes are bilingual objects or null. Each conflict names the other
    /// mod's guid and why in both languages. nexus is null unless newest-release facts are known.
    /// </summary>
    private static string KnownJson(KnownFacts known)
    {
        var json = new StringBuilder("{");
        json.Append("\"broken\":").Append(Text(known.Broken));
        json.Append(",\"updateHeld\":").Append(Text(known.UpdateHeld));
        json.Append(",\"conflicts\":").Append(List(known.Conflicts,
            conflict => "{\"guid\":" + Str(conflict.OtherGuid) + ",\"en\":" + Str(conflict.Why.English) +
                        ",\"zh\":" + Str(conflict.Why.Chinese) + "}"));
        json.Append(",\"nexus\":").Append(known.Nexus is { } newest
            ? "{\"id\":" + Int(newest.ModId) + ",\"name\":" + Str(newest.Name) + ",\"version\":" +
              Str(newest.Version) + ",\"newer\":" + Bool(newest.IsNewer) + "}"
            : "null");
        return json.Append('}').ToString();
    }

    /// <summary>
    /// One of two Text overloads with identical output; this one takes BilingualText, the other
    /// Description, so the page gets the same {en,zh} shape or null from either.
    /// </summary>
    private static string Text(BilingualText? text)
        => text == null ? "null" : "{\"en\":" + Str(text.English) + ",\"zh\":" + Str(text.Chinese) + "}";

    /// <summary>
    /// Writes the fields every setting shares, lets AppendKind add the kind-specific ones, and then
    /// adds extras that only some kinds carry.
    /// </summary>
    private static string SettingJson(Setting setting)
    {
        var json = new StringBuilder("{");
        json.Append("\"section\":").Append(Str(setting.Id.Section));
        json.Append(",\"key\":").Append(Str(setting.Id.Key));
        json.Append(",\"label\":").Append(Str(setting.Label));
        json.Append(",\"en\":").Append(Str(setting.Description.English));
        json.Append(",\"zh\":").Append(Str(setting.Description.Chinese));
        json.Append(",\"default\":").Append(Str(setting.Default));
        json.Append(",\"current\":").Append(Str(setting.Current));
        json.Append(",\"atStart\":").Append(Str(setting.AtStart));
        json.Append(",\"readOnly\":").Append(Bool(setting.IsReadOnly));
        json.Append(",\"apply\":").Append(Str(ApplyName(setting.Apply)));
        json.Append(",\"shown\":").Append(Bool(setting.IsShown));
        json.Append(",\"advanced\":").Append(Bool(setting.IsAdvanced));
        json.Append(",\"world\":").Append(setting.World is { } world
            ? "{\"set\":" + Bool(world.IsSet) + ",\"global\":" + Str(world.Global) + "}" : "null");
        // Must come before the extras, because they assume the kind field is already written and
        // only add to it.
        AppendKind(json, setting.Kind);
        // Written only when a Chinese map exists. Each option maps to its translation or null, so
        // the array lines up with options by index: options ["A","B"] with only "B" translated
        // gives [null,"b-zh"].
        if (setting.Kind is SettingKind.Choice choice && setting.ChoiceZh.Count > 0)
            json.Append(",\"optionsZh\":").Append(List(choice.Options,
                option => setting.ChoiceZh.TryGetValue(option, out var zh) ? Str(zh) : "null"));
        // Written only when at least one option has a preview. Like optionsZh, the array lines up
        // by index with null for options that have none.
        if (setting.Kind is SettingKind.Choice previewed &&
            previewed.Options.Any(setting.ChoicePreview.ContainsKey))
            json.Append(",\"optionsPreview\":").Append(List(previewed.Options,
                option => setting.ChoicePreview.TryGetValue(option, out var preview) ? Str(preview) : "null"));
        // Item-based kinds also carry the makes, returnsOf and answer fields written by
        // AppendItemField.
        if (setting.Kind is SettingKind.ItemList or SettingKind.ItemCounts or SettingKind.EntryList)
            AppendItemField(json, setting);
        // Entry lists with a fixed choice set get translations aligned with choices, built the
        // same way as optionsZh.
        if (setting.Kind is SettingKind.EntryList entryList && entryList.Choices is { } choices)
            json.Append(",\"choicesZh\":").Append(List(choices, option =>
                setting.ChoiceZh.TryGetValue(option, out var zh) ? Str(zh) : "null"));
        // The catalog id lets the page match this setting to the entries later sent by Entries
        // under the same id.
        if (setting.Kind is SettingKind.EntryList)
            json.Append(",\"catalog\":").Append(Str(PageScript.EntriesId(setting.Id)));
        return json.Append('}').ToString();
    }

    /// <summary>
    /// Adds the fields shared by item-based settings. Makes and returnsOf become null when absent.
    /// </summary>
    private static void AppendItemField(StringBuilder json, Setting setting)
    {
        // The answer fields report whether the value was checked, any problem, and the blank value
        // with its note.
        var answer = setting.Answer;
        json.Append(",\"makes\":").Append(setting.Makes is { } makes ? Int(makes) : "null");
        json.Append(",\"returnsOf\":").Append(setting.ReturnsOf is { } returnsOf
            ? "{\"section\":" + Str(returnsOf.Section) + ",\"key\":" + Str(returnsOf.Key) + "}"
            : "null");
        json.Append(",\"checked\":").Append(Bool(answer.IsChecked));
        json.Append(",\"problem\":").Append(Text(answer.Problem));
        json.Append(",\"blank\":").Append(answer.Blank == null ? "null" : Str(answer.Blank));
        json.Append(",\"blankNote\":").Append(Text(answer.BlankNote));
    }

    /// <summary>
    /// Same output shape as the BilingualText overload above.
    /// </summary>
    private static string Text(Description? text)
        => text == null ? "null" : "{\"en\":" + Str(text.English) + ",\"zh\":" + Str(text.Chinese) + "}";

    /// <summary>
    /// Adds kind followed by that kind's limits. Any kind not listed throws, so a new SettingKind
    /// has to be handled here before it can be shown.
    /// </summary>
    private static void AppendKind(StringBuilder json, SettingKind kind)
    {
        switch (kind)
        {
            case SettingKind.Toggle:
                json.Append(",\"kind\":\"toggle\"");
                break;
            case SettingKind.Number number:
                // A number's min and max go out only when HasRange is set and the bound exists;
                // otherwise each is null. A range with only Min gives a number for min and null
                // for max.
                json.Append(",\"kind\":\"number\",\"whole\":").Append(Bool(number.IsWhole))
                    .Append(",\"min\":").Append(number is { HasRange: true, Min: { } min } ? Num(min) : "null")
                    .Append(",\"max\":").Append(number is { HasRange: true, Max: { } max } ? Num(max) : "null");
                break;
            // The choice's options are written in order; optionsZh and optionsPreview line up with
            // this same list.
            case SettingKind.Choice choice:
                json.Append(",\"kind\":\"choice\",\"options\":").Append(List(choice.Options, Str));
                break;
            case SettingKind.Hotkey hotkey:
                json.Append(",\"kind\":\"hotkey\",\"modifiers\":").Append(Bool(hotkey.AllowsModifiers));
                break;
            case SettingKind.Text:
                json.Append(",\"kind\":\"text\"");
                break;
            case SettingKind.Item:
                json.Append(",\"kind\":\"item\"");
                break;
            // maxKinds is null when the list has no limit.
            case SettingKind.ItemList items:
                json.Append(",\"kind\":\"itemList\",\"maxKinds\":")
                    .Append(items.MaxKinds is { } listKinds ? Int(listKinds) : "null")
                    .Append(",\"auto\":").Append(Bool(items.AutoWhenBlank));
                break;
            // Counted lists also carry an optional limit per entry as maxCount.
            case SettingKind.ItemCounts counts:
                json.Append(",\"kind\":\"itemCounts\",\"maxKinds\":")
                    .Append(counts.MaxKinds is { } countKinds ? Int(countKinds) : "null")
                    .Append(",\"maxCount\":")
                    .Append(counts.MaxCount is { } maxCount ? Int(maxCount) : "null")
                    .Append(",\"auto\":").Append(Bool(counts.AutoWhenBlank));
                break;
            case SettingKind.Category:
                json.Append(",\"kind\":\"category\"");
                break;
            // An entry list's min and max depend on HasNumber rather than HasRange. Choices is
            // null when entries are not limited to a fixed set.
            case SettingKind.EntryList entries:
                json.Append(",\"kind\":\"entryList\",\"maxKinds\":")
                    .Append(entries.MaxKinds is { } entryKinds ? Int(entryKinds) : "null")
                    .Append(",\"auto\":").Append(Bool(entries.AutoWhenBlank))
                    .Append(",\"choices\":").Append(entries.Choices is { } names
                        ? List(names, Str) : "null")
                    .Append(",\"min\":").Append(entries.HasNumber && entries.Min is { } entryMin ? Num(entryMin) : "null")
                    .Append(",\"max\":").Append(entries.HasNumber && entries.Max is { } entryMax ? Num(entryMax) : "null");
                break;
            default:
                throw new ArgumentOutOfRangeException(nameof(kind), kind, null);
        }
    }

    /// <summary>
    /// Maps the apply mode to the name the page expects; an unknown mode throws.
    /// </summary>
    private static string ApplyName(ApplyMode apply) => apply switch
    {
        ApplyMode.Live => "live",
        ApplyMode.Restart => "restart",
        ApplyMode.Unknown => "unknown",
        _ => throw new ArgumentOutOfRangeException(nameof(apply), apply, null),
    };

    /// <summary>
    ///     Tells <i>which</i> mods hook the same game method, and how.
    /// </summary>
    private static string OverlapJson(PatchOverlap overlap)
    {
        // Describes one other mod, by guid, that hooks the same methods, with an overall risk and
        // then per method the risk, this mod's effects, the other mod's effects, the reason, and
        // an optional lastWord.
        return "{\"guid\":" + Str(overlap.Guid) + ",\"risk\":" + Str(RiskName(overlap.Risk)) +
               ",\"methods\":" + List(overlap.Methods, method =>
                   "{\"name\":" + Str(method.Method) + ",\"risk\":" + Str(RiskName(method.Risk)) +
                   ",\"mine\":" + List(method.Mine, effect => Str(EffectName(effect))) +
                   ",\"theirs\":" + List(method.Theirs, effect => Str(EffectName(effect))) +
                   ",\"reason\":" + Str(ReasonName(method.Reason)) +
                   ",\"lastWord\":" + (method.LastWord == null ? "null" : Str(method.LastWord)) + "}") + "}";
    }

    /// <summary>
    ///     What two mods both claim: same shape as the hook clashes above.
    /// </summary>
    private static string ClaimOverlapJson(ClaimOverlap overlap)
    {
        // Same outer shape as OverlapJson, with a list of clashes in place of methods; where is
        // always a string, while mine, theirs and lastWord may be null.
        return "{\"guid\":" + Str(overlap.Guid) + ",\"risk\":" + Str(RiskName(overlap.Risk)) +
               ",\"clashes\":" + List(overlap.Clashes, clash =>
                   "{\"kind\":" + Str(ClaimKindName(clash.Kind)) + ",\"risk\":" +
                   Str(RiskName(clash.Risk)) + ",\"where\":" + Str(clash.Where) +
                   ",\"mine\":" + StrOrNull(clash.Mine) + ",\"theirs\":" + StrOrNull(clash.Theirs) +
                   ",\"lastWord\":" + StrOrNull(clash.LastWord) + "}") + "}";
    }

    /// <summary>
    /// Every claim kind has a fixed name; an unknown kind throws.
    /// </summary>
    private static string ClaimKindName(ClaimKind kind) => kind switch
    {
        ClaimKind.SameRow => "sameRow",
        ClaimKind.SameValue => "sameValue",
        ClaimKind.BothHook => "bothHook",
        ClaimKind.HookAndPatch => "hookAndPatch",
        ClaimKind.SameBytes => "sameBytes",
        ClaimKind.BytesUnderHook => "bytesUnderHook",
        ClaimKind.BothAdd => "bothAdd",
        ClaimKind.SetAfterAdded => "setAfterAdded",
        ClaimKind.AddedAfterSet => "addedAfterSet",
        ClaimKind.WrittenOver => "writtenOver",
        _ => throw new ArgumentOutOfRangeException(nameof(kind), kind, null),
    };

    /// <summary>
    /// Only ProblemLevel.Error is written as "error"; every other level becomes "warning". The
    /// stack is a list of strings, the count goes through Num, and clashes name a method with the
    /// guids involved.
    /// </summary>
    private static string ErrorJson(ModProblem error)
        => "{\"level\":" + Str(error.Problem.Level == ProblemLevel.Error ? "error" : "warning") +
           ",\"source\":" + Str(error.Problem.Source) + ",\"message\":" + Str(error.Problem.Message) +
           ",\"stack\":" + List(error.Problem.Stack, Str) + ",\"count\":" + Num(error.Problem.Count) +
           ",\"clashes\":" + List(error.Clashes, clash =>
               "{\"method\":" + Str(clash.Method) + ",\"guids\":" + List(clash.Guids, Str) + "}") + "}";

    /// <summary>
    /// The three risk levels get short names; any other value throws.
    /// </summary>
    private static string RiskName(PatchRisk risk) => risk switch
    {
        PatchRisk.Harmless => "harmless",
        PatchRisk.MayClash => "may",
        PatchRisk.LikelyClash => "likely",
        _ => throw new ArgumentOutOfRangeException(nameof(risk), risk, null),
    };

    /// <summary>
    /// Each patch effect gets a short name, used in the mine and theirs lists.
    /// </summary>
    private static string EffectName(PatchEffect effect) => effect switch
    {
        PatchEffect.RunsBefore => "before",
        PatchEffect.RunsAfter => "after",
        PatchEffect.ChangesArgs => "args",
        PatchEffect.SetsResult => "result",
        PatchEffect.CanSkip => "skip",
        PatchEffect.Rewrites => "rewrite",
        _ => throw new ArgumentOutOfRangeException(nameof(effect), effect, null),
    };

    /// <summary>
    /// None maps to an empty string, not null, so the page always gets a string for reason.
    /// </summary>
    private static string ReasonName(ClashReason reason) => reason switch
    {
        ClashReason.None => "",
        ClashReason.BothSetResult => "bothResult",
        ClashReason.BothRewrite => "bothRewrite",
        ClashReason.SkipDropsRewrite => "skipRewrite",
        ClashReason.BothChangeArgs => "bothArgs",
        ClashReason.Skips => "skip",
        ClashReason.Rewrites => "rewrite",
        _ => throw new ArgumentOutOfRangeException(nameof(reason), reason, null),
    };

    /// <summary>
    /// Both enums are mapped before the object is built, so an unknown kind or status throws before
    /// any text is produced.
    /// </summary>
    private static string RelationJson(Relation relation)
    {
        var kind = relation.Kind switch
        {
            RelationKind.Needs => "needs",
            RelationKind.WorksWith => "worksWith",
            RelationKind.DoesNotWorkWith => "doesNotWorkWith",
            _ => throw new ArgumentOutOfRangeException(nameof(relation), relation.Kind, null),
        };
        var status = relation.Status switch
        {
            RelationStatus.Missing => "missing",
            RelationStatus.On => "on",
            RelationStatus.Off => "off",
            RelationStatus.WrongVersion => "wrongVersion",
            _ => throw new ArgumentOutOfRangeException(nameof(relation), relation.Status, null),
        };
        // range is null when the relation states no version range.
        return "{\"kind\":" + Str(kind) + ",\"guid\":" + Str(relation.Guid) + ",\"name\":" + Str(relation.Name) +
               ",\"status\":" + Str(status) + ",\"canTurnOn\":" + Bool(relation.CanTurnOn) +
               ",\"range\":" + (relation.Range == null ? "null" : Str(relation.Range)) + "}";
    }

    /// <summary>
    /// A NeedsApproval state also lists the new powers the install asks for; every other state
    /// carries at most a tag or a reason.
    /// </summary>
    private static string InstallJson(InstallState install)
    {
        return install switch
        {
            InstallState.None => "{\"kind\":\"none\"}",
            InstallState.Installing => "{\"kind\":\"installing\"}",
            InstallState.Installed it => "{\"kind\":\"installed\",\"tag\":" + Str(it.Tag) + "}",
            InstallState.NeedsApproval it => "{\"kind\":\"needsApproval\",\"tag\":" + Str(it.Tag) +
                                             ",\"powers\":[" +
                                             string.Join(",", it.NewPowers.Select(power => Str(PowerName(power)))) +
                                             "]}",
            InstallState.Failed it => "{\"kind\":\"failed\",\"reason\":" + Str(it.Reason) + "}",
            InstallState.Refused it => "{\"kind\":\"refused\",\"reason\":" + Str(it.Reason) + "}",
            _ => throw new ArgumentOutOfRangeException(nameof(install), install, null),
        };
    }

    /// <summary>
    /// Each power gets a short name for the approval prompt; an unknown power throws.
    /// </summary>
    private static string PowerName(Power power) => power switch
    {
        Power.Network => "network",
        Power.StartsPrograms => "programs",
        Power.NativeCode => "native",
        Power.LoadsOtherCode => "loadsCode",
        Power.Registry => "registry",
        Power.OpensFiles => "opens",
        Power.AddsDll => "newDll",
        Power.Unreadable => "unreadable",
        _ => throw new ArgumentOutOfRangeException(nameof(power), power, null),
    };

    /// <summary>
    /// The three mod states get names for the state field; any other state throws.
    /// </summary>
    private static string StateName(ModState state) => state switch
    {
        ModState.Loaded => "loaded",
        ModState.NotLoaded => "notLoaded",
        ModState.Off => "off",
        _ => throw new ArgumentOutOfRangeException(nameof(state), state, null),
    };

    /// <summary>
    /// An unavailable switch is written as kind "none". Allowed and held switches say whether the
    /// mod will be on at next start; a locked one names the mods that need it.
    /// </summary>
    private static string SwitchJson(ModSwitch modSwitch)
    {
        return modSwitch switch
        {
            ModSwitch.Allowed it => "{\"kind\":\"allowed\",\"next\":" + Bool(it.IsOnNextStart) +
                                    ",\"stops\":" + List(it.AlsoStops, Str) + "}",
            ModSwitch.Locked it => "{\"kind\":\"locked\",\"self\":" + Bool(it.IsModManager) +
                                   ",\"neededBy\":" + List(it.NeededBy, Str) + "}",
            ModSwitch.Held it => "{\"kind\":\"held\",\"next\":" + Bool(it.IsOnNextStart) + "}",
            ModSwitch.Unavailable => "{\"kind\":\"none\"}",
            ModSwitch.Uninstalled it => "{\"kind\":\"uninstalled\",\"trash\":" + Str(it.TrashId) + "}",
            _ => throw new ArgumentOutOfRangeException(nameof(modSwitch), modSwitch, null),
        };
    }

    /// <summary>
    /// NotChecked is written as "none" and UpToDate as "current"; only Available carries release
    /// notes, through NotesJson.
    /// </summary>
    private static string UpdateJson(UpdateState update)
    {
        return update switch
        {
            UpdateState.NotChecked => "{\"kind\":\"none\"}",
            UpdateState.Checking => "{\"kind\":\"checking\"}",
            UpdateState.UpToDate it => "{\"kind\":\"current\",\"tag\":" + Str(it.Tag) + "}",
            UpdateState.Available it => "{\"kind\":\"available\",\"tag\":" + Str(it.Tag) +
                                        ",\"notes\":" + NotesJson(it.Notes) + "}",
            UpdateState.NoReleases => "{\"kind\":\"noReleases\"}",
            UpdateState.Failed it => "{\"kind\":\"failed\",\"reason\":" + Str(it.Reason) + "}",
            UpdateState.Unreadable it => "{\"kind\":\"unreadable\",\"tag\":" + Str(it.Tag) + "}",
            _ => throw new ArgumentOutOfRangeException(nameof(update), update, null),
        };
    }

    /// <summary>
    ///     The release notes above the update's Yes and No; a release
    ///     with nothing written says so rather than showing an empty
    ///     scroll box.
    /// </summary>
    private static string NotesJson(NotesState notes)
    {
        // A ready state is written as kind "releases" with each tag and text; Empty has its own
        // kind so the page can say no notes were written.
        return notes switch
        {
            NotesState.NotAsked => "{\"kind\":\"notAsked\"}",
            NotesState.Loading => "{\"kind\":\"loading\"}",
            NotesState.Ready it => "{\"kind\":\"releases\",\"releases\":" +
                                   List(it.Releases, note => "{\"tag\":" + Str(note.Tag) +
                                           ",\"text\":" + Str(note.Text) + "}") + "}",
            NotesState.Empty => "{\"kind\":\"empty\"}",
            NotesState.Busy => "{\"kind\":\"busy\"}",
            NotesState.Failed it => "{\"kind\":\"failed\",\"reason\":" + Str(it.Reason) + "}",
            _ => throw new ArgumentOutOfRangeException(nameof(notes), notes, null),
        };
    }

    /// <summary>
    /// A ready changelog carries its whole text as one escaped string.
    /// </summary>
    private static string ChangelogJson(ChangelogState changelog)
    {
        return changelog switch
        {
            ChangelogState.None => "{\"kind\":\"none\"}",
            ChangelogState.NotAsked => "{\"kind\":\"notAsked\"}",
            ChangelogState.Loading => "{\"kind\":\"loading\"}",
            ChangelogState.Ready it => "{\"kind\":\"ready\",\"text\":" + Str(it.Text) + "}",
            ChangelogState.Failed it => "{\"kind\":\"failed\",\"reason\":" + Str(it.Reason) + "}",
            _ => throw new ArgumentOutOfRangeException(nameof(changelog), changelog, null),
        };
    }

    /// <summary>
    ///     The rollback state, and for a finished one whether it is the
    ///     same as the running version, so the page marks it.
    /// </summary>
    private static string RollbackJson(RollbackState rollback, string runningVersion)
    {
        // A finished rollback's same flag comes from Core.Rollback.IsBackToRunning applied to it
        // and the running version.
        return rollback switch
        {
            RollbackState.None => "{\"kind\":\"none\"}",
            RollbackState.Available it => "{\"kind\":\"available\",\"version\":" + Str(it.Version) + "}",
            RollbackState.Done it => "{\"kind\":\"done\",\"version\":" + Str(it.Version) +
                                     ",\"same\":" + Bool(Core.Rollback.IsBackToRunning(it, runningVersion)) + "}",
            RollbackState.Failed it => "{\"kind\":\"failed\",\"version\":" + Str(it.Version) +
                                       ",\"reason\":" + Str(it.Reason) + "}",
            _ => throw new ArgumentOutOfRangeException(nameof(rollback), rollback, null),
        };
    }

    /// <summary>
    /// A note about one mod: its guid, a warning flag and the text in both languages.
    /// </summary>
    private static string ModNoteJson(ModNote note)
    {
        return "{\"guid\":" + Str(note.Guid) + ",\"warn\":" + Bool(note.IsWarning) +
               ",\"en\":" + Str(note.Text.English) + ",\"zh\":" + Str(note.Text.Chinese) + "}";
    }

    /// <summary>
    /// Same as ModNoteJson, but identifies the setting by section and key instead of the mod.
    /// </summary>
    private static string NoteJson(SettingNote note)
    {
        return "{\"section\":" + Str(note.Id.Section) + ",\"key\":" + Str(note.Id.Key) +
               ",\"warn\":" + Bool(note.IsWarning) + ",\"en\":" + Str(note.Text.English) +
               ",\"zh\":" + Str(note.Text.Chinese) + "}";
    }

    /// <summary>
    /// Repeating the object before the dot means nothing is called while window.__modmanager is
    /// undefined; Call("close","") gives
    /// "window.__modmanager&amp;&amp;window.__modmanager.close()".
    /// </summary>
    private static string Call(string method, string arguments)
        => $"{Api}&&{Api}.{method}({arguments})";

    /// <summary>
    /// An empty sequence gives "[]". Elements keep their input order, and each writer's output is
    /// inserted unchanged, so a writer must return a complete value.
    /// </summary>
    private static string List<T>(IEnumerable<T> items, Func<T, string> write)
        => "[" + string.Join(",", items.Select(write)) + "]";

    /// <summary>
    ///     A missing string the page is allowed to hold.
    /// </summary>
    private static string StrOrNull(string? value) => value == null ? "null" : Str(value);

    /// <summary>
    /// Written by hand because bool.ToString gives "True" and "False", which are not script
    /// literals.
    /// </summary>
    private static string Bool(bool value) => value ? "true" : "false";

    /// <summary>
    /// The "R" format writes enough digits to read back the same double, and the invariant culture
    /// keeps '.' as the decimal point.
    /// </summary>
    private static string Num(double value) => value.ToString("R", CultureInfo.InvariantCulture);

    /// <summary>
    ///     A string written out for a script. Escapes everything that could end
    ///     the string, start a new statement, or mislead the parser.
    /// </summary>
    public static string Str(string value)
    {
        // Capacity is set for the text plus its two quotes; escapes can make the result longer,
        // and the builder simply grows.
        var quoted = new StringBuilder("\"", value.Length + 2);
        // Works one UTF-16 unit at a time; surrogate pairs fall through to the default case and
        // are copied unchanged.
        foreach (var character in value)
        {
            switch (character)
            {
                // Quote and backslash must be escaped first of all, or the text could close the
                // literal early.
                case '"': quoted.Append("\\\""); break;
                case '\\': quoted.Append("\\\\"); break;
                case '\n': quoted.Append("\\n"); break;
                case '\r': quoted.Append("\\r"); break;
                case '\t': quoted.Append("\\t"); break;
                // "</" inside a script element ends it, and "<!--" does worse.
                case '<': quoted.Append("\\u003c"); break;
                // Two characters JavaScript calls line endings and a JSON writer does not.
                case '\u2028': quoted.Append("\\u2028"); break;
                case '\u2029': quoted.Append("\\u2029"); break;
                default:
                    if (character < 0x20) quoted.Append("\\u" + ((int)character).ToString("x4", CultureInfo.InvariantCulture));
                    else quoted.Append(character);
                    break;
            }
        }
        return quoted.Append('"').ToString();
    }
}
