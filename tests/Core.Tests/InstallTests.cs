/*
 * Covers installing and rolling back mod files. ZipPlan decides where each zip entry goes or why
 * the zip is refused, and FileSwap replaces files through an IFileMoves disk while keeping a
 * backup. RollbackPlan and Rollback choose and carry out a return to a backed-up version. The
 * in-memory Disk lets the tests fail one move and then check every file left behind.
 */
namespace Core.Tests;

public class InstallTests
{
    /// An in-memory disk: path to content, where the first move onto Breaks fails.
    sealed class Disk : IFileMoves
    {
        /// <summary>
        /// The tests compare this whole map to prove that no temporary or stray file is left.
        /// </summary>
        public readonly Dictionary<string, string> Files = new();
        public string? Breaks;
        public bool Exists(string path) => Files.ContainsKey(path);
        public void MakeFolderFor(string path) { }
        public void Move(string from, string to)
        {
            // Breaks is cleared before throwing, so only the first move onto that path fails and
            // the undo can use it again.
            if (to == Breaks) { Breaks = null; throw new IOException("disk full"); }
            Files[to] = Files[from];
            Files.Remove(from);
        }
        /// <summary>
        /// Unlike Move, Copy keeps the source.
        /// </summary>
        public void Copy(string from, string to) => Files[to] = Files[from];
        public void Delete(string path) => Files.Remove(path);
    }

    [Fact]
    public void PlacesAZipUnderTheModFolder()
    {
        // The folder entry is skipped, readme.txt outside pack/ is not placed, the pack/ prefix is
        // cut off, and the DLL name is matched regardless of case; a second copy of the DLL in a
        // subfolder is kept.
        var (files, reason) = ZipPlan.Place([new("pack/", 0), new("pack/MoreFPS.dll", 10), new("pack/lang/en.txt", 5), new("readme.txt", 1), new("pack/sub/MoreFPS.dll", 10)],
            "morefps.dll", "/mods/MoreFPS", isSharedFolder: false);
        Assert.Null(reason);
        Assert.Equal([new PlacedFile("pack/MoreFPS.dll", "/mods/MoreFPS/MoreFPS.dll"), new("pack/lang/en.txt", "/mods/MoreFPS/lang/en.txt"), new("pack/sub/MoreFPS.dll", "/mods/MoreFPS/sub/MoreFPS.dll")], files);

        // In a shared folder only the files named after the DLL are placed, so Other.dll and the
        // file under lang/ are left out.
        var (shared, _) = ZipPlan.Place([new("MoreFPS.dll", 1), new("MoreFPS.pdb", 1), new("Other.dll", 1), new("lang/MoreFPS.xml", 1)], "MoreFPS.dll", "/plugins", isSharedFolder: true);
        Assert.Equal(["/plugins/MoreFPS.dll", "/plugins/MoreFPS.pdb"], shared!.Select(file => file.Target));
    }

    /// <summary>
    /// The size row is exactly 200 MiB, so together with the 1-byte DLL the total goes over the
    /// limit.
    /// </summary>
    [Theory]
    [InlineData("Other.dll", 1, "the zip does not hold MoreFPS.dll")]
    [InlineData("../evil.txt", 1, "the zip has a file that would land outside the mod's folder: ../evil.txt")]
    [InlineData("con.txt.", 1, "the zip has a file name Windows would change or read differently: con.txt.")]
    [InlineData("a?.txt", 1, "the zip has a file name Windows would change or read differently: a?.txt")]
    [InlineData("run.BAT", 1, "the zip holds a program file, which is never installed: run.BAT")]
    [InlineData("big.bin", 209715200, "the zip unpacks to more than 200 MB")]
    public void RefusesAZipItMayNotPlace(string extra, long length, string reason)
    {
        var items = new List<ZipItem> { new(extra, length) };
        // A valid DLL is added, so each row fails only because of its extra entry.
        if (!extra.EndsWith(".dll")) items.Add(new("MoreFPS.dll", 1));
        Assert.Equal((null, reason), ZipPlan.Place(items, "MoreFPS.dll", "/mods/MoreFPS", false));
        // 101 entries is one more than the file limit.
        Assert.Equal("the zip has more than 100 files", ZipPlan.Place(Enumerable.Range(0, 101).Select(i => new ZipItem(i + ".txt", 1)).ToList(), "MoreFPS.dll", "/m", false).Reason);
    }

    [Fact]
    public void SwapsFilesKeepingABackupAndRollsBack()
    {
        var disk = new Disk();
        disk.Files["/m/A.dll"] = "old";
        // The writer puts new content at the temporary path. The old A.dll moves into the backup
        // folder, while lang/en.txt had no old copy and so gets no backup.
        FileSwap.Replace(disk, ["/m/A.dll", "/m/lang/en.txt"], (target, temporary) => disk.Files[temporary] = "new " + Path.GetFileName(target), "/m", "/b/1.0");
        Assert.Equal(new Dictionary<string, string> { ["/m/A.dll"] = "new A.dll", ["/m/lang/en.txt"] = "new en.txt", ["/b/1.0/A.dll"] = "old" }, disk.Files);

        // The backup holds A.dll and the mod folder holds A.dll and lang/en.txt. Restoring moves
        // both current files aside and copies the backup back, so the backup remains.
        var (steps, blocked) = RollbackPlan.For("/m", "a.dll", "/b/1.0", ["A.dll"], ["A.dll", "lang/en.txt"], "/b/aside");
        Assert.Null(blocked);
        Assert.Equal(new RollbackState.Done("1.0"), FileSwap.Restore(disk, steps!, "1.0"));
        Assert.Equal(new Dictionary<string, string> { ["/m/A.dll"] = "old", ["/b/1.0/A.dll"] = "old", ["/b/aside/A.dll"] = "new A.dll", ["/b/aside/lang/en.txt"] = "new en.txt" }, disk.Files);
    }

    [Fact]
    public void UndoesAFailedSwap()
    {
        // The move onto B.dll fails partway through the swap.
        var disk = new Disk { Breaks = "/m/B.dll" };
        disk.Files["/m/A.dll"] = "old A";
        disk.Files["/m/B.dll"] = "old B";
        Assert.Throws<IOException>(() => FileSwap.Replace(disk, ["/m/A.dll", "/m/B.dll"], (_, temporary) => disk.Files[temporary] = "new", "/m", "/b"));
        // The undo brings back both old files and leaves no backup or temporary file.
        Assert.Equal(new Dictionary<string, string> { ["/m/A.dll"] = "old A", ["/m/B.dll"] = "old B" }, disk.Files);

        disk.Files["/b/A.dll"] = "backup";
        // This time the move back onto A.dll fails during the restore.
        disk.Breaks = "/m/A.dll";
        var (steps, _) = RollbackPlan.For("/m", "A.dll", "/b", ["A.dll"], ["A.dll"], "/aside");
        // The failure keeps the version and the IO message. A.dll is still the old one, and only
        // the two mod files and the backup remain.
        Assert.Equal(new RollbackState.Failed("1.0", "disk full"), FileSwap.Restore(disk, steps!, "1.0"));
        Assert.Equal("old A", disk.Files["/m/A.dll"]);
        Assert.Equal(3, disk.Files.Count);
    }

    [Theory]
    [InlineData("/b/aside", "A.dll", "the backup is the version installed now")]
    [InlineData("/b/1.0", "B.dll", "the backup does not hold A.dll")]
    [InlineData("/b/1.0", "../x", "a file would land outside the mod's folder: ../x")]
    public void BlocksARollbackItCannotDo(string backup, string file, string blocked) =>
        Assert.Equal(blocked, RollbackPlan.For("/m", "A.dll", backup, file == "../x" ? ["A.dll", file] : [file], [], "/b/aside").Blocked);

    /// <summary>
    /// The versions are the backups on hand. While installing, nothing is chosen. With v1.3
    /// installed, the target is the running 1.2's own backup, matched despite the v. Otherwise it
    /// is the newest backup older than the running version: none is older than 1.0, and an
    /// unreadable version gets none.
    /// </summary>
    [Theory]
    [InlineData("Installing", "1.2", null)]
    [InlineData("Installed", "1.2", "v1.2")]
    [InlineData("None", "1.2", "1.1")]
    [InlineData("None", "1.0", null)]
    [InlineData("None", "x", null)]
    public void PicksTheVersionToRollBackTo(string install, string running, string? target)
    {
        InstallState state = install switch { "Installing" => new InstallState.Installing(), "Installed" => new InstallState.Installed("v1.3"), _ => new InstallState.None() };
        Assert.Equal(target, Rollback.Target(["1.0", "1.1", "v1.2", "1.3"], running, state));
    }

    [Fact]
    public void TellsWhatIsOnDiskAfterARollback()
    {
        // An installed version takes precedence over the rollback's version.
        Assert.Equal("v1.3", Rollback.OnDisk(new InstallState.Installed("v1.3"), new RollbackState.Done("1.0"), "1.2"));
        Assert.Equal("1.0", Rollback.OnDisk(new InstallState.None(), new RollbackState.Done("1.0"), "1.2"));
        // Undo returns to the running version, unless the rollback already went to that same
        // version, ignoring a leading v.
        Assert.Equal("1.2", Rollback.UndoTo(new RollbackState.Done("1.0"), "1.2"));
        Assert.Null(Rollback.UndoTo(new RollbackState.Done("v1.2"), "1.2"));
        Assert.Equal("1.1", Rollback.VersionToTry(new RollbackState.Failed("1.1", "x")));
        // A slash in a GUID becomes an underscore in the backup folder name.
        Assert.Equal("a_b", BackupFolder.Name("a/b"));
    }
}
