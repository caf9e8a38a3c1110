/*
 * Turns version tags into folder names and matches folder names back to versions. It tries the
 * sanitized name first, then falls back to comparing parsed release numbers.
 */
namespace ModManager.Core;

/// <summary>
/// The name a backup folder is given. The folders are sorted and looked up by name alone, so the
/// name has to say which version the files were taken from.
/// </summary>
public static class BackupFolder
{
    /// <summary>
    /// A tag's name with each character a file name cannot hold replaced by '_'; "_" when
    /// nothing but dots would be left.
    /// </summary>
    public static string Name(string text)
    {
        var invalid = Path.GetInvalidFileNameChars();
        var name = new string(text.Select(c => invalid.Contains(c) ? '_' : c).ToArray());
        // The trim only tests whether the name is all dots, as in "." or "..", which name the
        // current or parent folder. The name returned keeps its dots, so "1.2." stays as it is.
        return name.Trim('.').Length == 0 ? "_" : name;
    }

    /// <summary>Whether a backup folder's name stands for the version given, either by its
    /// folder name or as an equal release version.</summary>
    public static bool IsSameVersion(string name, string version)
    {
        if (string.Equals(name, Name(version), StringComparison.OrdinalIgnoreCase))
        {
            return true;
        }

        // Names that differ in text can still match when both parse to releases that compare
        // equal. A side that does not parse never matches here.
        var said = ReleaseVersion.Parse(name);
        var asked = ReleaseVersion.Parse(version);
        return said != null && asked != null && said.CompareTo(asked) == 0;
    }
}
