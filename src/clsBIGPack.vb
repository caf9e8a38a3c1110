Namespace ModManager
''' <summary>
''' Holds and handles all BIG files
''' </summary>
''' <remarks>
''' </remarks>
Friend Class clsBIGPack
    Public VFS As New clsVFS
    Friend LoadedFiles() As StringClass = {}
    Public Event ProcessingFile(ByVal Filename As String)
    Public RaiseEvents As Boolean = True

    Public Sub ClearVFS()
        VFS.Clear()
        ReDim LoadedFiles(-1)
    End Sub

    ''' <summary>
    ''' Loads all BIG files in a folder into the VFS
    ''' </summary>
    ''' <param name="Foldername">The folder where the BIG files are</param>
    ''' <remarks></remarks>
    Public Sub LoadBIGFiles(ByVal Foldername As String)
        ' The VFS is cleared first, so archives from a previously loaded folder don't stay
        ' searchable.
        ClearVFS()
        For Each f As String In System.IO.Directory.GetFiles(Foldername, "*.big")
            LoadBIGtoVFS(f)
        Next
    End Sub

    Friend Function isBIGFileLoaded(ByVal Filename As String) As Boolean
        Filename = getFilename(Filename, True).ToLower
        For r As Integer = 0 To UBound(LoadedFiles)
            If getFilename(LoadedFiles(r).Value, True).ToLower = Filename Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Loads a BIG file into the VFS
    ''' </summary>
    ''' <param name="Filename">The filename of the BIG file</param>
    ''' <remarks></remarks>
    Public Sub LoadBIGtoVFS(ByVal Filename As String)
        If Not System.IO.File.Exists(Filename) Then Exit Sub
        ' Duplicates are detected by file name alone, ignoring case, so a same-named archive in
        ' another folder is skipped.
        If isBIGFileLoaded(Filename) Then Exit Sub

        Dim f As Integer
        f = OpenFileForRead(Filename, False)
        If f < 1 Then Exit Sub

        ' The archive is registered before its index is read, because each VFS entry tags this
        ' same StringClass object.
        Dim i As Integer = UBound(LoadedFiles) + 1
        ReDim Preserve LoadedFiles(i)
        LoadedFiles(i) = New StringClass(Filename)

        Dim Header As String = getString(f, -1, 4)
        Dim FileSize As Integer = getInteger(f, -1)
        Dim FileCount As Integer = getIntegerTurned(f, -1)
        getInteger(f, -1)

        Dim FilePosition As Integer
        Dim FileLength As Integer

        For r As Integer = 0 To FileCount - 1
            FilePosition = getIntegerTurned(f, -1)
            FileLength = getIntegerTurned(f, -1)
            Dim EntryName As String = getString(f, -1, -1).Trim
            Dim vfsFile As clsVFS.clsVFSFile = VFS.AddFile(EntryName, FileLength)
            ' Tags(0) holds the archive name and Tags(1) the data offset. FindFileDataInFolder
            ' reads them back to fetch the bytes.
            ReDim vfsFile.Tags(1)
            vfsFile.Tags(0) = LoadedFiles(i)
            vfsFile.Tags(1) = FilePosition
        Next

        FileClose(f)
    End Sub

    ''' <summary>
    ''' Extracts a file from the BIG files in the specified folder. This may be useful for single file extractions.
    ''' </summary>
    ''' <param name="Filename">The name of the file to find (recommended to use correct case, this is needed on mono)</param>
    ''' <param name="BigFileFolder">The folder where the BIG files are</param>
    ''' <returns>An empty array on failure, the data on success</returns>
    ''' <remarks>This unpacks the needed BIG file, for RotWK to be launched, the full VFS must be unpacked.</remarks>
    Public Function FindFileDataInFolder(ByVal Filename As String, ByVal BigFileFolder As String) As Byte()
        Dim n As Integer = 0
        Dim np As Integer = -1
        Dim f() As String = System.IO.Directory.GetFiles(BigFileFolder, "*.big")
        Dim g As String
        ' The VFS is cleared here only when it holds archives from another folder.
        Dim folderFull As String = System.IO.Path.GetFullPath(BigFileFolder).TrimEnd(System.IO.Path.DirectorySeparatorChar)
        For Each lf As StringClass In LoadedFiles
            If Not String.Equals(System.IO.Path.GetFullPath(System.IO.Path.GetDirectoryName(lf.Value)).TrimEnd(System.IO.Path.DirectorySeparatorChar), folderFull, StringComparison.OrdinalIgnoreCase) Then
                ClearVFS()
                Exit For
            End If
        Next
        ' Guesses come first, by GuessNr. Once GuessBigFile returns "", every archive in the
        ' folder is tried in turn. The loop ends through Exit Do when both are exhausted.
        Do
            n += 1
            g = GuessBigFile(Filename, n)
            If g = "" Then
                np += 1
                If np > UBound(f) Then Exit Do
                g = f(np)
            Else
                g = BigFileFolder & "\" & g
            End If

            ' Archives already loaded from this folder, including ones from earlier calls, are
            ' skipped cheaply. A guessed archive that doesn't exist simply adds nothing.
            LoadBIGtoVFS(g)
            Dim vf As clsVFS.clsVFSFile = VFS.OpenFile(Filename)
            If Not vf Is Nothing Then
                Return DataFromBIG(vf.Tags(0).Value, CInt(vf.Tags(1)), vf.Size)
            End If
        Loop While g <> ""
        Return New Byte() {}
    End Function
    Private Function GuessBigFile(ByVal FileToFind As String, Optional ByVal GuessNr As Integer = 1) As String 'only a guess, but anyway...
        ' Lowercasing makes the prefix matching case-insensitive.
        FileToFind = FileToFind.ToLower
        Dim la() As String = FileToFind.Split("\")
        If FileToFind.StartsWith("data\ini\") And GuessNr = 1 Then Return "ini.big"
        If FileToFind.StartsWith("libraries\") And GuessNr = 1 Then Return "libraries.big"
        If FileToFind.StartsWith("data\audio\ambientstreams\") And GuessNr = 1 Then Return "ambientstreams.big"
        If (FileToFind.StartsWith("data\audio\sounds\") Or FileToFind.StartsWith("data\audio\speech\")) And GuessNr = 1 Then Return "audio.big"
        If FileToFind.StartsWith("bases\") And GuessNr = 1 Then Return "bases.big"
        If FileToFind.StartsWith("data\scripts\") And GuessNr = 1 Then Return "data.big"
        ' The language audio prefixes must be tested before the generic "lang\" rule below.
        If FileToFind.StartsWith("lang\english\data\audio\") And GuessNr = 1 Then Return "englishaudio.big"
        If FileToFind.StartsWith("lang\german\data\audio\") And GuessNr = 1 Then Return "germanaudio.big"
        If FileToFind.StartsWith("lang\korean\data\audio\") And GuessNr = 1 Then Return "koreanaudio.big"
        ' For "lang\" paths, guesses 2 and 3 try the other language archives. Every other prefix
        ' only yields a guess for GuessNr 1.
        If FileToFind.StartsWith("lang\") Then
            Select Case GuessNr
                Case 1 : Return "english.big"
                Case 2 : Return "german.big"
                Case 3 : Return "korean.big"
            End Select
        End If
        If FileToFind = "lotrb.sec" And GuessNr = 1 Then Return "lotrsec.big"
        If FileToFind.StartsWith("maps\") And GuessNr = 1 Then Return "maps.big"
        If FileToFind.StartsWith("data\audio\tracks\") And GuessNr = 1 Then Return "music.big"
        If FileToFind.StartsWith("shaders\") And GuessNr = 1 Then Return "shaders.big"
        If FileToFind.StartsWith("art\terrain\") And GuessNr = 1 Then Return "terrain.big"
        If FileToFind.StartsWith("art\textures\") And GuessNr = 1 Then Return "textures.big"
        If FileToFind.StartsWith("art\w3d\") And GuessNr = 1 Then Return "w3d.big"
        If FileToFind.StartsWith("window\") And GuessNr = 1 Then Return "window.big"

        Return ""
    End Function

    ''' <summary>
    ''' Unpacks a BIG file into a specific folder
    ''' </summary>
    ''' <param name="Filename">The name of the (BIG) file</param>
    ''' <param name="Overwrite">Overwrite existing folder and its files?</param>
    ''' <param name="TargetFolder">The Target folder (default: replaces the .big file with an empty directory of its filename)</param>
    ''' <returns></returns>
    ''' <remarks>This method unpacks BIG files without making use of the VFS.<br>
    ''' It is about 50% faster than the VFS function but it doesn't load the file names into the VFS!</br></remarks>
    Public Function UnpackBIG(ByVal Filename As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal TargetFolder As String = "") As Boolean
        If Not System.IO.File.Exists(Filename) Then Return False
        Dim EntryPath As String
        If TargetFolder = "" Then TargetFolder = System.IO.Path.Combine(getPathname(Filename, False), getFilename(Filename, False))

        Dim f As Integer
        f = OpenFileForRead(Filename, False)
        If f < 1 Then Return False

        Dim Header As String = getString(f, -1, 4)
        Dim FileSize As Integer = getInteger(f, -1)
        Dim FileCount As Integer = getIntegerTurned(f, -1)
        getInteger(f, -1)

        Dim FilePosition As Integer
        Dim FileLength As Integer
        Dim nf As String
        Dim pos As Integer
        For r As Integer = 0 To FileCount - 1
            FilePosition = getIntegerTurned(f, -1)
            FileLength = getIntegerTurned(f, -1)

            nf = getString(f, -1, -1).Trim
            EntryPath = System.IO.Path.Combine(TargetFolder, nf)
            ' An entry whose combined path resolves outside TargetFolder, such as one with ".."
            ' segments or a rooted name, is skipped rather than written.
            If Not IsInsideFolder(TargetFolder, EntryPath) Then Continue For
            If RaiseEvents Then RaiseEvent ProcessingFile(nf)

            ' With Overwrite False, existing files are left untouched.
            If Overwrite And System.IO.File.Exists(EntryPath) Then System.IO.File.Delete(EntryPath)
            If Not System.IO.File.Exists(EntryPath) Then
                ' getBytes jumps to the entry's data. Restoring ActFileAccessOffset lets the next
                ' index read continue right after this entry's name.
                pos = ActFileAccessOffset
                Bytes2File(getBytes(f, FileLength, FilePosition), EntryPath)
                ActFileAccessOffset = pos
            End If
        Next

        FileClose(f)
        Return True
    End Function

    Private Function IsInsideFolder(ByVal Folder As String, ByVal Candidate As String) As Boolean
        ' An empty Folder is resolved against the current directory.
        Dim root As String = System.IO.Path.GetFullPath(If(Folder = "", ".", Folder))
        ' The trailing separator stops "C:\mods2" from counting as inside "C:\mods".
        If Not root.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then root &= System.IO.Path.DirectorySeparatorChar
        Dim full As String = System.IO.Path.GetFullPath(Candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Packs multiple files into a BIG archive
    ''' </summary>
    ''' <param name="Foldername">The folder of files to be packed</param>
    ''' <param name="Overwrite">Overwrite the archive if it already exists?</param>
    ''' <param name="TargetFile">The target file</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PackBIG(ByVal Foldername As String, Optional ByVal Overwrite As Boolean = True, Optional ByVal TargetFile As String = "") As Boolean
        If Not System.IO.Directory.Exists(Foldername) Then Return False
        Dim BigName As String = getFilename(Foldername, False)

        If TargetFile = "" Then
            TargetFile = Foldername & ".big"
        Else
            TargetFile = TargetFile
        End If
        If System.IO.File.Exists(TargetFile) And Not Overwrite Then Return False

        Dim Files() As String = getFileList(Foldername, "*")

        Dim bf As New clsFile
        bf.AddString("BIG4")
        bf.AddInteger(0)
        ' Offset 4 (total size) is only a placeholder here and is filled in at the end.
        bf.AddIntegerTurned(Files.Length)
        bf.AddInteger(0)

        Dim l As Integer = Len(Foldername & "\")
        Dim Unknown As String = "L225"

        Dim BigSize As Integer
        For k As Integer = 0 To UBound(Files)
            ' Each index entry takes 8 bytes for two integers, plus the relative name and a
            ' terminator. Example: folder "C:\m" gives l = 5, so "C:\m\a.ini" (10 chars) needs 8 +
            ' 10 - 5 + 1 = 14 bytes.
            BigSize += 8
            BigSize += Files(k).Length - l + 1
        Next

        Dim FirstFilePosition As Integer = bf.Length
        Dim FileDataArea(BigSize - 1) As Byte

        ' The index area is reserved as zeros and then overwritten entry by entry in the loop
        ' below.
        bf.AddByteArray(FileDataArea)
        bf.AddString(Unknown)
        bf.AddInteger(0)
        ' Offset 12 is only written now, because its value depends on the size of the index area
        ' and the trailing marker.
        SetIntegerTurned(bf.getBytes, 12, bf.Length - 1)

        Dim FilePosition As Integer = FirstFilePosition
        Dim FileData() As Byte
        Dim FileName As String
        For k As Integer = 0 To UBound(Files)
            FileName = Mid(Files(k), l + 1).Replace("/", "\")
            If RaiseEvents Then RaiseEvent ProcessingFile(FileName)
            FileData = File2Bytes(Files(k))

            ' The offset is taken from bf.Length before AddByteArray, so it points at the first
            ' byte of this file's data.
            SetIntegerTurned(bf.getBytes, FilePosition + 0, bf.Length)
            SetIntegerTurned(bf.getBytes, FilePosition + 4, FileData.Length)
            setString(bf.getBytes, FilePosition + 8, FileName, True)
            bf.AddByteArray(FileData)
            ' The next entry starts 8 + name length + 1 bytes further on, matching the space
            ' reserved above.
            FilePosition = FilePosition + (8 + FileName.Length + 1)
        Next

        ' The total size is known only after all file data has been appended.
        setInteger(bf.getBytes, 4, bf.Length)

        If System.IO.File.Exists(TargetFile) Then System.IO.File.Delete(TargetFile)
        bf.Save(TargetFile, 0, -1, False)

        Return True
    End Function

    ''' <summary>
    ''' Inserts a Filename (or Folder) as NameInATD into a BIG archive
    ''' </summary>
    ''' <param name="ATDFilename">The name of the (BIG) file where the file will be added into.</param>
    ''' <param name="InsertFilename">The source file (Insertfilename will always be the [basefoldername]\NameInATD)</param>
    ''' <param name="NameInATD">The relative(!) destination path in the ATD file (i.e. this equals the path of an existing RotWK file like "WINDOW\Back.wnd")</param>
    ''' <param name="TempPath"></param>
    ''' <param name="Overwrite">Whether to Overwrite the file in the ATD archive if it already exists there.</param>
    ''' <returns>True on success, false on failure (basefolder of ATDFilename isn't empty OR Overwrite=False and Destination exists)</returns>
    Public Function InsertFileIntoBIG(ByVal ATDFilename As String, ByVal InsertFilename As String, Optional ByVal NameInATD As String = "", Optional ByVal TempPath As String = "", Optional ByVal Overwrite As Boolean = True) As Boolean
        If Not System.IO.File.Exists(ATDFilename) Then Return False
        If Not System.IO.File.Exists(InsertFilename) Then Return False
        If TempPath = "" Then TempPath = Environ("temp")
        TempPath = GetTempFolder(TempPath & "\" & getFilename(ATDFilename, False))
        System.IO.Directory.CreateDirectory(TempPath)
        If NameInATD = "" Then NameInATD = getFilename(InsertFilename, True)

        ' From here on, NameInATD is the full path of the entry inside the unpacked temp folder.
        NameInATD = TempPath & "\" & NameInATD

        If UnpackBIG(ATDFilename, True, TempPath) Then
            ' This creates nested folders for a name such as "WINDOW\Back.wnd".
            EnsureDirExists(getPathname(NameInATD, False))
            ' If the entry exists and Overwrite is False, nothing is copied, and the code falls
            ' through to cleanup and returns False.
            If Not System.IO.File.Exists(NameInATD) Or Overwrite Then
                System.IO.File.Copy(InsertFilename, NameInATD, True)
                ' The whole temp folder is repacked over the original archive.
                If PackBIG(TempPath, True, ATDFilename) Then
                    KillFolderSecure(TempPath)
                    Return True
                End If
            End If
        End If
        ' The temp folder is removed on every failure path as well.
        If System.IO.Directory.Exists(TempPath) Then KillFolderSecure(TempPath)
        Return False
    End Function

    ''' <summary>
    ''' Copies a file from a BIGfile to a specific position
    ''' </summary>
    ''' <param name="ATDFilename">The source (BIG) file</param>
    ''' <param name="FileInATD">The source path in the ATD file</param>
    ''' <param name="CopyToFilename">The destination path on the disk</param>
    ''' <param name="Overwrite">Whether to overwrite the destination path if it exists.</param>
    ''' <returns>True on success, false on failure (file not found, destination exists &amp; overwrite=false)</returns>
    ''' <remarks></remarks>
    Public Function CopyFileFromBIG(ByVal ATDFilename As String, ByVal FileInATD As String, ByVal CopyToFilename As String, Optional ByVal TempPath As String = "", Optional ByVal Overwrite As Boolean = True) As Boolean
        If Not System.IO.File.Exists(ATDFilename) Then Return False
        If System.IO.File.Exists(CopyToFilename) And Not Overwrite Then Return False

        Dim ff As Byte() = DataFromBIG(ATDFilename, FileInATD)
        ' An empty result means the entry wasn't found. An existing zero-length entry is also
        ' reported as a failure.
        If ff.Length = 0 Then Return False

        If System.IO.File.Exists(CopyToFilename) Then System.IO.File.Delete(CopyToFilename)
        Bytes2File(ff, CopyToFilename)
        Return True
    End Function

    ''' <summary>
    ''' Deletes a file in an ATD archive
    ''' </summary>
    ''' <param name="ATDFilename">The name of the file to remove from</param>
    ''' <param name="FileInATD">The name of the file to remove. (note: this file must exist in the ATD archive)</param>
    ''' <returns>True on success, false on failure (filename isn't an ATD archive, file doesn't exist in the ATD archive)</returns>
    ''' <remarks></remarks>
    Public Function DeleteFileFromBIG(ByVal ATDFilename As String, ByVal FileInATD As String, Optional ByVal TempPath As String = "") As Boolean
        If Not System.IO.File.Exists(ATDFilename) Then Return False
        If TempPath = "" Then TempPath = Environ("temp")
        TempPath = GetTempFolder(TempPath & "\" & getFilename(ATDFilename, False))
        System.IO.Directory.CreateDirectory(TempPath)
        FileInATD = TempPath & "\" & FileInATD

        If UnpackBIG(ATDFilename, True, TempPath) Then
            ' A missing entry returns False and leaves the archive unchanged.
            If System.IO.File.Exists(FileInATD) Then
                System.IO.File.Delete(FileInATD)
                If PackBIG(TempPath, True, ATDFilename) Then
                    KillFolderSecure(TempPath)
                    Return True
                End If
            End If
        End If
        If System.IO.Directory.Exists(TempPath) Then KillFolderSecure(TempPath)
        Return False
    End Function

    ''' <summary>
    ''' Extracts the binary data of 1 file from a BIG archive
    ''' </summary>
    ''' <param name="ATDFilename">The name of the (BIG) file</param>
    ''' <param name="FileInATD">The path of the file inside of 'ATDFilename'</param>
    ''' <returns>Returns the data (in bytes) or an empty array on failure (filename not found, file not found)</returns>
    Public Function DataFromBIG(ByVal ATDFilename As String, ByVal FileInATD As String) As Byte()
        Dim Result() As Byte = {}
        If Not System.IO.File.Exists(ATDFilename) Then Return Result

        Dim f As Integer
        f = OpenFileForRead(ATDFilename, False)
        If f < 1 Then Return Result

        Dim Header As String = getString(f, -1, 4)
        Dim FileSize As Integer = getInteger(f, -1)
        Dim FileCount As Integer = getIntegerTurned(f, -1)
        Dim ReadFilename As String
        getInteger(f, -1)

        Dim FilePosition As Integer
        Dim FileLength As Integer
        For r As Integer = 0 To FileCount - 1
            FilePosition = getIntegerTurned(f, -1)
            FileLength = getIntegerTurned(f, -1)

            ReadFilename = getString(f, -1, -1).Trim
            ' Names are compared ignoring case, and the first match wins.
            If ReadFilename.ToLower = FileInATD.ToLower Then
                Result = getBytes(f, FileLength, FilePosition)
                Exit For
            End If
        Next

        FileClose(f)
        Return Result
    End Function
    ''' <summary>
    ''' This overload reads Length bytes at StartPos without consulting the index. It is used with
    ''' the offsets stored in the VFS tags.
    ''' </summary>
    Friend Function DataFromBIG(ByVal ATDFilename As String, ByVal StartPos As Integer, ByVal Length As Integer) As Byte()
        Dim False_() As Byte = {}
        If Not System.IO.File.Exists(ATDFilename) Then Return False_

        Dim f As Integer
        f = OpenFileForRead(ATDFilename, False)
        If f < 1 Then Return False_

        DataFromBIG = getBytes(f, Length, StartPos)
        FileClose(f)
    End Function

    ''' <summary>
    ''' Checks whether a BIG file has a specific file with a specific name
    ''' </summary>
    ''' <param name="ATDFilename">The filename of the BIG file</param>
    ''' <param name="FileInATD">The path of the file inside the ATD file</param>
    ''' <returns></returns>
    Public Function HasFileInBIG(ByVal ATDFilename As String, ByVal FileInATD As String) As Boolean
        If Not System.IO.File.Exists(ATDFilename) Then Return False

        Dim f As Integer
        f = OpenFileForRead(ATDFilename, False)
        If f < 1 Then Return False

        Dim Header As String = getString(f, -1, 4)
        Dim FileSize As Integer = getInteger(f, -1)
        Dim FileCount As Integer = getIntegerTurned(f, -1)
        Dim ReadFilename As String
        getInteger(f, -1)

        For r As Integer = 0 To FileCount - 1
            ' Each entry's two integers are skipped by reading the name 8 bytes past the current
            ' offset.
            ReadFilename = getString(f, ActFileAccessOffset + 8, -1).Trim()
            If ReadFilename.ToLower = FileInATD.ToLower Then
                FileClose(f)
                Return True
            End If
        Next

        FileClose(f)
        Return False
    End Function

    ''' <summary>
    ''' Returns a list of files inside of a BIG archive
    ''' </summary>
    ''' <param name="ATDFilename"></param>
    ''' <returns></returns>
    ''' <remarks>This might return the files including a subpath</remarks>
    Public Function GetBIGFileList(ByVal ATDFilename As String, Optional ByVal Ending As String = "", Optional ByVal SubFolders As Boolean = False) As String()
        Dim False_() As String = {}
        If Not System.IO.File.Exists(ATDFilename) Then Return False_

        Dim f As Integer
        f = OpenFileForRead(ATDFilename, False)
        If f < 1 Then Return False_

        Dim Files() As String
        ReDim Files(-1)
        Dim Returner As Integer = -1

        Dim Header As String = getString(f, -1, 4)
        Dim FileSize As Integer = getInteger(f, -1)
        Dim FileCount As Integer = getIntegerTurned(f, -1)
        Dim ReadFilename As String
        getInteger(f, -1)

        For r As Integer = 0 To FileCount - 1
            ReadFilename = getString(f, ActFileAccessOffset + 8, -1).Trim()
            ' Without SubFolders, only entries with no "\" in their name, meaning those at the
            ' archive root, are listed.
            If SubFolders Or InStr(ReadFilename, "\") = 0 Then
                ' Ending is matched as a suffix ignoring case. An empty Ending accepts every
                ' entry.
                If (Ending = "") Or (ReadFilename.ToLower.EndsWith(Ending.ToLower)) Then
                    Returner += 1
                    ReDim Preserve Files(Returner)
                    Files(Returner) = ReadFilename
                End If
            End If
        Next
        FileClose(f)
        Return Files
    End Function
End Class
End Namespace
