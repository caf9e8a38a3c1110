/*
 * Implements IFileMoves over System.IO as one shared instance. Copy replaces an existing target,
 * while Move goes through File.Move without overwriting.
 */
using ModManager.Core;

namespace ModManager.Adapters;

/// <summary>The real file system, for receiving mods and recording the settings retired by one.</summary>
internal sealed class DiskFiles : IFileMoves
{
    internal static readonly DiskFiles Instance = new();

    private DiskFiles()
    {
    }

    public bool Exists(string path) => File.Exists(path);

    /// <summary>
    /// Creates every missing folder above the file; a null folder part falls back to the current
    /// folder.
    /// </summary>
    public void MakeFolderFor(string path) =>
        Directory.CreateDirectory(Path.GetDirectoryName(path) ?? ".");

    public void Move(string from, string to) => File.Move(from, to);

    public void Copy(string from, string to) => File.Copy(from, to, overwrite: true);

    public void Delete(string path) => File.Delete(path);
}
