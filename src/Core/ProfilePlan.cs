/*
 * Compares a profile with the library on disk and lists the steps applying it would take, without
 * changing anything. Each mod the profile names is matched by GUID to become an install, a missing
 * notice, an on or off switch, or a version warning. If the profile carries settings, setting
 * steps are added for the mods it turns on.
 */
namespace ModManager.Core;

/// <summary>
/// Works out what using a profile would do, before anything is changed.
/// </summary>
public static class ProfilePlan
{
    /// <param name="mods">Everything in the library, on disk right now.</param>
    /// <param name="canInstall">Whether Mod Manager can install this one itself.</param>
    /// <param name="nexusIdOf">Which page on Nexus Mods this is, when it is known.</param>
    public static IReadOnlyList<ProfileStep> For(
        Profile profile,
        IReadOnlyList<ModEntry> mods,
        Func<string, bool> canInstall,
        Func<string, int?> nexusIdOf)
    {
        var steps = new List<ProfileStep>();
        // Uninstalled mods are left out, so the plan treats them like absent ones. If two entries
        // share a GUID, the first one wins, and GUIDs are matched case-sensitively.
        var byGuid = mods
            .Where(mod => mod.Switch is not ModSwitch.Uninstalled)
            .GroupBy(mod => mod.Guid, StringComparer.Ordinal)
            .ToDictionary(group => group.Key, group => group.First(), StringComparer.Ordinal);

        foreach (var wanted in profile.Mods)
        {
            // A mod that is absent matters only if the profile wants it on. It becomes Install
            // when canInstall allows, or Missing with its Nexus page id otherwise.
            if (!byGuid.TryGetValue(wanted.Guid, out var have))
            {
                if (wanted.IsOn)
                {
                    steps.Add(canInstall(wanted.Guid)
                        ? new ProfileStep.Install(wanted.Guid, wanted.Name)
                        : new ProfileStep.Missing(wanted.Guid, wanted.Name, nexusIdOf(wanted.Guid)));
                }
                continue;
            }

            // A step is added only when the profile's on state differs from the mod's state at the
            // next start. Turning off yields TurnOff only for an Allowed or Held switch; any other
            // switch yields StaysOn.
            if (wanted.IsOn != have.IsOnNextStart)
            {
                if (wanted.IsOn)
                    steps.Add(new ProfileStep.TurnOn(have.Guid, have.DisplayName));
                else if (have.Switch is ModSwitch.Allowed or ModSwitch.Held)
                    steps.Add(new ProfileStep.TurnOff(have.Guid, have.DisplayName));
                else
                    steps.Add(new ProfileStep.StaysOn(have.Guid, have.DisplayName));
            }

            // A different version is only a problem for a mod the profile turns on.
            if (wanted.IsOn && wanted.Version.Length > 0 && wanted.Version != have.Version)
                steps.Add(new ProfileStep.OtherVersion(have.Guid, have.DisplayName,
                    have.Version, wanted.Version));
        }

        // Settings are only worked out for a mod that is loaded. For one that is not, its
        // saved settings wait until it is.
        if (profile.CarriesSettings)
            steps.AddRange(SettingSteps(profile, byGuid));

        return steps;
    }

    private static IEnumerable<ProfileStep> SettingSteps(
        Profile profile, IReadOnlyDictionary<string, ModEntry> byGuid)
    {
        // Saved settings are looked up by setting Id across all mods in the profile.
        var wantedOf = profile.Settings.ToDictionary(setting => setting.Id);

        foreach (var wanted in profile.Mods.Where(wanted => wanted.IsOn))
        {
            // Counted before the SettingsKnown check so a waiting mod can report how many saved
            // settings it holds.
            var saved = profile.Settings.Count(setting => setting.Guid == wanted.Guid);

            // A mod whose settings the profile does not know gets no setting steps, not even a
            // wait.
            if (!wanted.SettingsKnown)
                continue;

            // A mod that is absent or not loaded gets one SettingsWait step, and only if the
            // profile saved settings for it. The name falls back to the profile's name when the
            // mod is absent.
            if (!byGuid.TryGetValue(wanted.Guid, out var mod)
                || mod.State is not ModState.Loaded loaded)
            {
                if (saved > 0)
                    yield return new ProfileStep.SettingsWait(
                        wanted.Guid, mod?.DisplayName ?? wanted.Name, saved);
                continue;
            }

            foreach (var setting in loaded.Settings.Where(setting => !setting.IsReadOnly))
            {
                // A writable setting the profile did not save is reset to its default. For
                // example, with current "3" and default "1", it gives Set from "3" to "1".
                var want = wantedOf.TryGetValue(setting.Id, out var asked)
                    ? asked.Value
                    : setting.Default;
                // Values are compared as strings, so only an exact text difference produces a Set
                // step.
                if (want != setting.Current)
                    yield return new ProfileStep.Set(
                        setting.Id, mod.DisplayName, setting.Label, setting.Current, want);
            }
        }
    }
}
