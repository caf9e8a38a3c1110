/*
 * Lists the file checks and changes that core code makes through this interface.
 */
namespace ModManager.Core;

public interface IFileMoves
{
    bool Exists(string path);
    void MakeFolderFor(string path);
    void Move(string from, string to);
    void Copy(string from, string to);
    void Delete(string path);
}
