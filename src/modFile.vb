' Helpers for binary file and byte-array access, path string handling, and copying, moving and
' deleting files and folders. The binary readers and writers that take a file number share one
' module-level cursor, ActOffset. The OpenFile functions reset it to 0, and every read or write
' advances it by the bytes it touched, so fields can be read in sequence without passing offsets.
' The byte-array overloads take explicit offsets and leave that cursor alone. Several path helpers
' build on getPathname and getFilename, and the write and copy helpers create missing target
' folders first.
Imports System.IO

Namespace ModManager
Friend Module modFile

    ''' <summary>
    ''' Opens the file only to ask its length. Any failure, such as a missing or locked file, jumps
    ''' to exit_ and yields 0.
    ''' </summary>
    Friend Function GetLOF(ByRef Path As String) As Integer
        On Error GoTo exit_

        Dim FileNum As Integer = FreeFile()
        FileOpen(FileNum, Path, OpenMode.Binary, OpenAccess.Read, OpenShare.Default, 1)
        GetLOF = LOF(FileNum)
        FileClose(FileNum)
        Exit Function

exit_:
        GetLOF = Nothing
    End Function

#Region "Universell"
    ''' <summary>
    ''' Zero-based position shared by all file-number overloads, whichever file they are given. VB
    ''' file positions are 1-based, hence the "+ 1" in every FileGet and FilePut below. Callers
    ''' alternating between two open files must pass explicit offsets.
    ''' </summary>
    Private ActOffset As Integer = 0
    Friend Property ActFileAccessOffset As Integer
        Set(ByVal Offset As Integer)
            ActOffset = Offset
        End Set
        Get
            ActFileAccessOffset = ActOffset
        End Get
    End Property

    ''' <summary>
    ''' An Offset of -1 (the default) continues from ActOffset, and any value of 0 or above first
    ''' moves the cursor there. The same rule holds for the other file-number readers and writers
    ''' below.
    ''' </summary>
    Friend Function getByte(ByVal FileNum As Integer, Optional ByVal Offset As Integer = -1) As Byte
        If Offset > -1 Then ActOffset = Offset
        Dim Value As Byte
        FileGet(FileNum, Value, ActOffset + 1)
        ActOffset += 1
        getByte = Value
    End Function

    Friend Sub setByte(ByVal FileNum As Integer, ByRef Value As Byte, Optional ByVal Offset As Integer = -1)
        If Offset > -1 Then ActOffset = Offset
        FilePut(FileNum, Value, ActOffset + 1)
        ActOffset += 1
    End Sub

    ''' <summary>
    ''' Reads Length bytes into a new array. A Length of 0 gives an empty array and leaves the
    ''' cursor in place.
    ''' </summary>
    Friend Function getBytes(ByVal FileNum As Integer, ByVal Length As Integer, Optional ByVal Offset As Integer = -1) As Byte()
        If Offset > -1 Then ActOffset = Offset
        Dim Wert(Length - 1) As Byte
        FileGet(FileNum, Wert, ActOffset + 1)
        ActOffset += Length
        getBytes = Wert
    End Function

    ''' <summary>
    ''' Scans byte by byte from Offset, or from the cursor, and returns the zero-based position of
    ''' the first match, or -1 once EOF is reached. The cursor is not moved.
    ''' </summary>
    Friend Function FindByte(ByVal FileNum As Integer, ByRef Value As Byte, Optional ByVal Offset As Integer = -1)
        If Offset = -1 Then Offset = ActOffset
        Dim val As Byte
        Do
            FileGet(FileNum, val, Offset + 1)
            If val = Value Then Return Offset
            Offset += 1
        Loop Until EOF(FileNum) Or (val = Value)
        Return -1
    End Function

    Friend Function getInteger(ByVal FileNum As Integer, Optional ByVal Offset As Integer = -1) As Integer
        If Offset > -1 Then ActOffset = Offset
        Dim Value As Integer
        FileGet(FileNum, Value, ActOffset + 1)
        ActOffset += 4
        getInteger = Value
    End Function
    ''' <summary>
    ''' Reads four bytes at the cursor, advancing it by 4, passes them through TurnArray and decodes
    ''' the result from index 0 with the byte-array getInteger overload.
    ''' </summary>
    Friend Function getIntegerTurned(ByVal FileNum As Integer, Optional ByVal Offset As Integer = -1) As Integer
        getIntegerTurned = getInteger(TurnArray(getBytes(FileNum, 4, Offset)), 0)
    End Function

    Friend Function getShort(ByVal FileNum As Integer, Optional ByVal Offset As Integer = -1) As Short
        If Offset > -1 Then ActOffset = Offset
        Dim Value As Short
        FileGet(FileNum, Value, ActOffset + 1)
        ActOffset += 2
        getShort = Value
    End Function

    ''' <summary>
    ''' With Length below 0 the string runs to the next zero byte. For example, with "AB" followed
    ''' by a zero at offset 10, FindByte returns 12, Length becomes 2, "AB" is read and the cursor
    ''' ends at 13, past the terminator. With an explicit Length exactly that many bytes are read
    ''' and nothing is skipped.
    ''' </summary>
    Friend Function getString(ByVal FileNum As Integer, Optional ByVal Offset As Integer = -1, Optional ByVal Length As Integer = -1) As String
        If Offset > -1 Then ActOffset = Offset
        Dim ISNULL As Boolean = False
        If Length < 0 Then
            Length = FindByte(FileNum, 0, ActOffset)
            ' With no terminator before EOF, the string runs to the end of the file.
            If Length = -1 Then Length = LOF(FileNum)
            Length = Length - ActOffset
            ISNULL = True
        End If
        ' An empty terminated string still consumes its zero byte.
        If Length = 0 Then
            If ISNULL Then ActOffset += 1
            Return ""
        End If
        ' The buffer of Length spaces sets how many characters FileGet reads.
        Dim aWert As String = Space(Length)
        FileGet(FileNum, aWert, ActOffset + 1)
        ' The terminator counts toward the cursor advance but is not part of the returned text.
        If ISNULL Then Length += 1
        ActOffset += Length
        Return aWert
    End Function

    ''' <summary>
    ''' With EndingNull a zero byte is written right after the text and the cursor moves past it as
    ''' well, matching what getString with no Length reads back.
    ''' </summary>
    Friend Sub setString(ByVal FileNum As Integer, ByRef Value As String, Optional ByVal Offset As Integer = -1, Optional ByVal EndingNull As Boolean = False)
        If Offset > -1 Then ActOffset = Offset
        FilePut(FileNum, Value, ActOffset + 1, False)
        If EndingNull Then
            FilePut(FileNum, CByte(0), ActOffset + 1 + Len(Value))
            ActOffset += Value.Length + 1
        Else
            ActOffset += Value.Length
        End If
    End Sub

    Friend Function getFloat(ByRef FileNum As Integer, Optional ByVal Offset As Integer = -1) As Single
        If Offset > -1 Then ActOffset = Offset
        Dim Value As Single
        FileGet(FileNum, Value, ActOffset + 1)
        ActOffset += 4
        getFloat = Value
    End Function

    Friend Sub setFloat(ByRef FileNum As Integer, ByVal Value As Single, Optional ByVal Offset As Integer = -1)
        If Offset > -1 Then ActOffset = Offset
        FilePut(FileNum, Value, ActOffset + 1)
        ActOffset += 4
    End Sub

#End Region

#Region "Array"
    ''' <summary>
    ''' The byte-array overloads below take explicit zero-based offsets and never touch ActOffset.
    ''' </summary>
    Friend Function getByte(ByRef ByteArray() As Byte, ByVal Offset As Integer) As Byte
        Return ByteArray(Offset)
    End Function

    Friend Sub setByte(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal aWert As Byte)
        ByteArray(Offset) = aWert
    End Sub

    ''' <summary>
    ''' Clamps the request to the array end. With a 10-byte array, Offset 8 and Length 5, Length
    ''' becomes 2 and bytes 8 and 9 are copied. An Offset past the end gives an empty array.
    ''' </summary>
    Friend Function getBytes(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal Length As Integer) As Byte()
        If Offset > UBound(ByteArray) Then Return New Byte(-1) {}
        If Offset + Length - 1 > UBound(ByteArray) Then Length = UBound(ByteArray) - Offset + 1
        getBytes = New Byte(Length - 1) {}
        Array.Copy(ByteArray, Offset, getBytes, 0, Length)
    End Function

    Friend Function FindByte(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal FindValue As Byte) As Integer
        For i As Integer = Offset To UBound(ByteArray)
            If ByteArray(i) = FindValue Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Each byte becomes one character through Chr, and reading stops at the first zero byte; a
    ''' positive Length also caps the count. If nothing is appended, ret stays Nothing, which VB
    ''' string comparison treats as equal to "".
    ''' </summary>
    Friend Function getString(ByRef ByteArray() As Byte, ByVal Offset As Integer, Optional ByVal Length As Integer = 0) As String
        Dim i As Integer = 0
        Dim val As Byte
        Dim ret As String
        If Length > 0 Then
            For i = 0 To Length - 1
                val = getByte(ByteArray, Offset + i)
                If val = 0 Then Exit For
                ret &= Chr(val)
            Next
        Else
            ' Without a Length, the loop needs a zero byte before the array end, otherwise getByte
            ' indexes past it.
            Do
                val = getByte(ByteArray, Offset + i)
                If val > 0 Then ret &= Chr(val)
                i += 1
            Loop Until val = 0
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Writes one byte per character via Asc. aNULL adds a zero byte after the text, so the array
    ''' needs Len(aWert) + 1 bytes from Offset.
    ''' </summary>
    Friend Sub setString(ByRef ByteArray() As Byte, ByRef Offset As Integer, ByRef aWert As String, Optional ByRef aNULL As Boolean = False)
        For i As Integer = 0 To Len(aWert) - 1
            ByteArray(Offset + i) = Asc(Mid(aWert, i + 1, 1))
        Next
        If aNULL Then ByteArray(Offset + Len(aWert)) = 0
    End Sub

    ''' <summary>
    ''' Tests the first character cheaply before building the candidate string. Returns the first
    ''' zero-based match position, or -1.
    ''' </summary>
    Friend Function findString(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal FindValue As String) As Integer
        For i As Integer = Offset To UBound(ByteArray)
            If ByteArray(i) = Asc(Mid(FindValue, 1, 1)) AndAlso
            getString(ByteArray, i, Len(FindValue)) = FindValue Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Array.BinarySearch needs the array sorted ascending, and it returns some index holding the
    ''' first character, not necessarily the lowest. On a mismatch the search resumes one past that
    ''' index, and a negative result from BinarySearch ends the search with -1.
    ''' </summary>
    Friend Function findString2(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal FindValue As String) As Integer
        ' sehr schnelle Suche in sortierten Feldern
        Dim Start As Integer = Offset
        Dim Erg As Integer = -1
        Do
            Start = Array.BinarySearch(ByteArray, Start, UBound(ByteArray) - Start + 1, CByte(Asc(Mid(FindValue, 1, 1))))
            If Start >= 0 Then
                If getString(ByteArray, Start, Len(FindValue)) = FindValue Then
                    Erg = Start
                Else
                    Start += 1
                End If
            Else
                Erg = -1
                Exit Do
            End If
        Loop Until Erg >= 0
        Return Erg
    End Function

    Friend Function getBoolean(ByRef ByteArray() As Byte, ByVal Offset As Integer) As Boolean
        Dim B1 As Byte = getByte(ByteArray, Offset)
        If B1 = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' True is stored as TrueNum (255 by default) and False as 0. getBoolean reads any nonzero byte
    ''' as True.
    ''' </summary>
    Friend Sub setBoolean(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal aValue As Boolean, Optional ByVal TrueNum As Byte = 255)
        If aValue = True Then setByte(ByteArray, Offset, TrueNum) Else setByte(ByteArray, Offset, 0)
    End Sub

    ''' <summary>
    ''' BitConverter uses the platform byte order, which is little-endian on usual .NET hosts. The
    ''' integer, UInteger and float overloads below do the same.
    ''' </summary>
    Friend Function getShort(ByRef ByteArray() As Byte, ByVal Offset As Integer) As Short
        Return BitConverter.ToInt16(ByteArray, Offset)
    End Function

    Friend Sub setShort(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal aValue As Short)
        Dim Bytes() As Byte = BitConverter.GetBytes(aValue)
        For i As Integer = 0 To 1
            ByteArray(Offset + i) = Bytes(i)
        Next
    End Sub

    Friend Function getInteger(ByRef ByteArray() As Byte, ByVal Offset As Integer) As Integer
        Return BitConverter.ToInt32(ByteArray, Offset)
    End Function

    Friend Sub setInteger(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal Value As Integer)
        Dim Bytes() As Byte = BitConverter.GetBytes(Value)
        For i As Integer = 0 To 3
            ByteArray(Offset + i) = Bytes(i)
        Next
    End Sub
    ''' <summary>
    ''' Writes the four bytes in reverse order, so on a little-endian host 0x01020304 lands as 01 02
    ''' 03 04 from Offset upward.
    ''' </summary>
    Sub SetIntegerTurned(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal Value As Integer)
        Dim Bytes() As Byte = BitConverter.GetBytes(Value)
        For i As Integer = 0 To 3
            ByteArray(Offset + 3 - i) = Bytes(i)
        Next
    End Sub

    Friend Function getUInteger(ByRef ByteArray() As Byte, ByVal Offset As Integer) As UInteger
        Return BitConverter.ToUInt32(ByteArray, Offset)
    End Function

    Friend Sub setUInteger(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal aValue As UInt32)
        Dim Bytes() As Byte = BitConverter.GetBytes(aValue)
        For i As Integer = 0 To 3
            ByteArray(Offset + i) = Bytes(i)
        Next
    End Sub

    Friend Function getFloat(ByRef ByteArray() As Byte, ByVal Offset As Integer) As Single
        Return BitConverter.ToSingle(ByteArray, Offset)
    End Function

    Friend Sub setFloat(ByRef ByteArray() As Byte, ByVal Offset As Integer, ByVal aValue As Single)
        Dim Bytes() As Byte = BitConverter.GetBytes(aValue)
        For i As Integer = 0 To 3
            ByteArray(Offset + i) = Bytes(i)
        Next
    End Sub


#End Region

#Region "Ordner oder Laufwerk"
    ''' <summary>
    ''' Counts both files and subfolders, so a folder holding only empty subfolders is not reported
    ''' as empty.
    ''' </summary>
    Friend Function FolderIsEmpty(ByVal DirPath As String) As Boolean
        Dim count As Integer = Directory.GetFiles(DirPath).Length + Directory.GetDirectories(DirPath).Length
        FolderIsEmpty = (count = 0)
    End Function

    ''' <summary>
    ''' "" stands for the root, which getPathname returns for paths with no separator. Creation
    ''' errors are swallowed here, so failures only show up when the caller opens the file.
    ''' </summary>
    Friend Sub EnsureDirExists(ByVal DirPath As String)
        If DirPath = "" Then Exit Sub 'Root
        If Not Directory.Exists(DirPath) Then
            Try
                Directory.CreateDirectory(DirPath)
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Compares only the first letter of each logical drive name, ignoring case.
    ''' </summary>
    Friend Function DriveIsPresent(ByVal DriveLetter As Char) As Boolean
        For Each dr In Environment.GetLogicalDrives()
            If UCase(DriveLetter) = dr.Substring(0, 1).ToUpper Then Return True
        Next
        Return False
    End Function
 
#End Region

#Region "Offene Datei"
    ''' <summary>
    ''' Returns 0 when the file is missing, which File2Bytes tests with "= Nothing". The cursor is
    ''' reset even then. OpenShare.Shared lets other processes keep using the file.
    ''' </summary>
    Friend Function OpenFileForRead(ByRef Path As String, Optional ByRef ErrMsg As Boolean = False) As Integer
        Dim FileNum As Integer
        ActOffset = 0
        If File.Exists(Path) Then
            FileNum = FreeFile()
            FileOpen(FileNum, Path, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared) ' Lesender Zugriff
            OpenFileForRead = FileNum
        Else
            If ErrMsg Then MsgBox("File not found: '" & Path & "'", MsgBoxStyle.Critical, "File not found")
        End If
    End Function

    ''' <summary>
    ''' Creates the parent folder before opening the file.
    ''' </summary>
    Friend Function OpenFileForWrite(ByRef Path As String) As Integer
        Dim FileNum As Integer
        ActOffset = 0
        FileNum = FreeFile()
        EnsureDirExists(getPathname(Path))
        FileOpen(FileNum, Path, OpenMode.Binary, OpenAccess.Write) ' Vollständiger Schreibzugriff
        OpenFileForWrite = FileNum
    End Function

    Friend Function OpenFileForReadWrite(ByRef Path As String) As Integer
        Dim FileNum As Integer
        ActOffset = 0
        FileNum = FreeFile()
        FileOpen(FileNum, Path, OpenMode.Binary, OpenAccess.ReadWrite)
        OpenFileForReadWrite = FileNum
    End Function

    Friend Sub CloseOpenFile(ByRef FileNum As Integer)
        FileClose(FileNum)
    End Sub
#End Region
#Region "Datei Operationen"
    ''' <summary>
    ''' Creates the target folder beforehand. Returns False when the source is missing or File.Copy
    ''' throws, for example when the target exists and Overwrite is False.
    ''' </summary>
    Friend Function SecureCopy(ByVal SrcFile As String, ByVal TrgFile As String, Optional ByVal Overwrite As Boolean = False) As Boolean
        Dim TrgPath As String = getPathname(TrgFile)

        If Not File.Exists(SrcFile) Then Return False
        If Not Directory.Exists(TrgPath) Then MkDir(TrgPath)
        Try
            File.Copy(SrcFile, TrgFile, Overwrite)
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' When Overwrite is set, an existing target is deleted first, because File.Move with two
    ''' arguments throws if the destination exists. Without Overwrite, an existing target returns
    ''' False.
    ''' </summary>
    Friend Function SecureMove(ByVal SrcFile As String, ByVal TrgFile As String, Optional ByVal Overwrite As Boolean = False) As Boolean
        Dim TrgPath As String = getPathname(TrgFile)

        If Not File.Exists(SrcFile) Then Return False
        If File.Exists(TrgFile) Then
            If Overwrite Then
                Kill(TrgFile)
            Else
                Return False
            End If
        End If
        If Not Directory.Exists(TrgPath) Then MkDir(TrgPath)
        Try
            File.Move(SrcFile, TrgFile)
            Return True
        Catch
            Return False
        End Try
    End Function

    Friend Function SecureMoveDir(ByVal SrcPath As String, ByVal TrgPath As String, Optional ByVal Overwrite As Boolean = True) As Boolean
        If Not Directory.Exists(SrcPath) Then Return False
        If Directory.Exists(TrgPath) AndAlso Not Overwrite Then Return False
        Try
            ' Directory.Move will not replace an existing folder, so the target is removed first.
            If Directory.Exists(TrgPath) Then Directory.Delete(TrgPath, True)
            Directory.Move(SrcPath, TrgPath)
            Return True
        Catch
            ' The error text is shown to the user before the failure result is returned.
            MsgBox("SecureMoveDir:" & vbNewLine & Err.Description, MsgBoxStyle.Critical, "Error")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resetting the attributes to Normal clears read-only, which would otherwise make File.Delete
    ''' fail.
    ''' </summary>
    Friend Sub ForceDeleteFile(ByVal Filename As String)
        File.SetAttributes(Filename, FileAttributes.Normal)
        File.Delete(Filename)
    End Sub

    ''' <summary>
    ''' Setting the attributes to Directory alone clears read-only and hidden flags on the folder
    ''' before the recursive delete.
    ''' </summary>
    Friend Sub ForceDeleteFolder(ByVal Foldername As String)
        File.SetAttributes(Foldername, FileAttributes.Directory)
        Directory.Delete(Foldername, True)
    End Sub

    ''' <summary>
    ''' Non-recursive, so it throws if the folder still contains anything.
    ''' </summary>
    Friend Sub KillFolder(ByVal FolderPath As String)
        Directory.Delete(FolderPath, False)
    End Sub

    ''' <summary>
    ''' Works depth-first: subfolders are removed first, then this folder's files, then the folder
    ''' itself. On Error Resume Next lets it continue past items that cannot be deleted.
    ''' </summary>
    Friend Sub KillFolderSecure(ByVal FolderPath As String)
        On Error Resume Next

        For Each dir As String In Directory.GetDirectories(FolderPath)
            KillFolderSecure(dir)
        Next

        For Each fil As String In Directory.GetFiles(FolderPath)
            ForceDeleteFile(fil)
        Next

        ForceDeleteFolder(FolderPath)
    End Sub
#End Region

#Region "Text Datei"
    ''' <summary>
    ''' Read errors, including reading past EOF, are ignored, and the result then stays Nothing.
    ''' </summary>
    Friend Function getLine(ByRef FileNum As Integer) As String
        On Error Resume Next
        getLine = LineInput(FileNum)
    End Function
#End Region

#Region "File <--> Byte-Array"
    ''' <summary>
    ''' Reads the whole file into an array sized from LOF. A missing or unopenable file gives an
    ''' empty array.
    ''' </summary>
    Friend Function File2Bytes(ByVal Path As String) As Byte()
        If Not File.Exists(Path) Then Return New Byte(-1) {}
        Dim Bytes() As Byte
        Dim FNum As Integer
        FNum = OpenFileForRead(Path)
        If FNum = Nothing Then Return New Byte(-1) {}
        ReDim Bytes(LOF(FNum) - 1)
        FileGet(FNum, Bytes)
        FileClose(FNum)
        File2Bytes = Bytes
    End Function

    ''' <summary>
    ''' An empty Path is ignored. The existing file is deleted first so that no bytes from a longer
    ''' old file remain after the new data.
    ''' </summary>
    Friend Sub Bytes2File(ByVal Data() As Byte, ByVal Path As String)
        Dim FNum As Integer
        If Path = "" Then Exit Sub
        If File.Exists(Path) Then Kill(Path)
        FNum = OpenFileForWrite(Path)
        If FNum = Nothing Then Exit Sub
        FilePut(FNum, Data)
        FileClose(FNum)
    End Sub
#End Region
#Region "File <--> Text"
    ''' <summary>
    ''' Decodes with Encoding.Default when no encoding is given.
    ''' </summary>
    Friend Function File2Text(ByVal Path As String, Optional ByVal Encoding As System.Text.Encoding = Nothing) As String
        If Encoding Is Nothing Then Encoding = System.Text.Encoding.Default

        Dim Bytes() As Byte = File2Bytes(Path)

        File2Text = Encoding.GetString(Bytes)
    End Function

    ''' <summary>
    ''' An existing file is either appended to or deleted and recreated. File.CreateText and
    ''' File.AppendText write UTF-8. The folder is created only when the file is new.
    ''' </summary>
    Friend Sub Text2File(ByRef theText As String, ByRef Path As String, Optional ByVal AddToExisting As Boolean = False)
        Dim TextFile As StreamWriter
        If File.Exists(Path) Then
            If AddToExisting Then
                TextFile = File.AppendText(Path)
            Else
                File.Delete(Path)
                TextFile = File.CreateText(Path)
            End If
        Else
            EnsureDirExists(getPathname(Path))
            TextFile = File.CreateText(Path)
        End If
        TextFile.Write(theText)
        TextFile.Close()
    End Sub
#End Region

#Region "Datei Infos"
    Friend Function AppPath() As String
        AppPath = Application.StartupPath
    End Function

    ''' <summary>
    ''' PF is the position of the last separator (either slash) and PP that of the last dot. The
    ''' extension is stripped only when the dot lies after PF, so "C:\a.b\c" gives "c" rather than
    ''' being cut at the folder's dot.
    ''' </summary>
    Friend Function getFilename(ByVal Filepath As String, Optional ByVal includeExtension As Boolean = True) As String
        Dim PP, PF As Integer
        PF = InStrRev(Filepath.Replace("/", "\"), "\")
        PP = InStrRev(Filepath, ".")
        If Not includeExtension And PP > PF Then
            Return Mid2(Filepath, PF + 1, PP - 1)
        Else
            Return Mid(Filepath, PF + 1)
        End If
    End Function

    ''' <summary>
    ''' With includeDot the start moves back one so the dot is kept: "x.txt" gives "txt", or ".txt"
    ''' with includeDot. With no dot and includeDot False, the whole path comes back.
    ''' </summary>
    Friend Function getFileExtension(ByVal Filepath As String, Optional ByVal includeDot As Boolean = False) As String
        Dim PP As Integer = InStrRev(Filepath, ".")
        If includeDot Then PP -= 1
        Return Mid(Filepath, PP + 1)
    End Function

    ''' <summary>
    ''' "C:\a\b.txt" gives "C:\a", or "C:\a\" with includeLastSeperator. A path with no backslash
    ''' gives "". A forward slash counts as a separator too.
    ''' </summary>
    Friend Function getPathname(ByVal Filepath As String, Optional ByVal includeLastSeperator As Boolean = False) As String
        Dim PF As Integer = InStrRev(Filepath.Replace("/", "\"), "\")
        If PF = 0 Then Return ""
        If Not includeLastSeperator Then PF -= 1
        Return Mid(Filepath, 1, PF)
    End Function

    ''' <summary>
    ''' Trims spaces, then strips leading and trailing backslashes until none remain, so " \\a\b\\ "
    ''' gives "a\b". Forward slashes are left as they are.
    ''' </summary>
    Function CleanFilepath(ByVal Path As String) As String
        Path = Path.Trim

        Dim ok As Boolean
        Do
            ok = True
            If Path.StartsWith("\") Then Path = Mid(Path, 2) : ok = False
            If Path.EndsWith("\") Then Path = Mid(Path, 1, Path.Length - 1) : ok = False
        Loop Until ok

        Return Path
    End Function
    ''' <summary>
    ''' Cleans each part and joins them with single backslashes, so ("C:\", "\dir\", "f.txt") gives
    ''' "C:\dir\f.txt". Ret starts as Nothing, which compares equal to "", so no separator comes
    ''' before the first part.
    ''' </summary>
    Public Function JoinFilepath(ByVal ParamArray Path() As String) As String
        Dim Ret As String
        For Each Part As String In Path
            If Ret <> "" Then Ret &= "\"
            Ret &= CleanFilepath(Part)
        Next

        Return Ret
    End Function
#End Region


    ''' <summary>
    ''' Renames the file to the same path with its extension replaced by ".old" ("a\b.txt" becomes
    ''' "a\b.old"), or with ".old" appended when there is no dot past the first character. Any
    ''' existing .old file is deleted first so Rename cannot collide. Failures show a message box.
    ''' </summary>
    Friend Sub makeOld(ByRef Path As String)
        Dim OldPath As String, DotPos As Integer
        On Error GoTo exit_

        If File.Exists(Path) Then
            DotPos = InStrRev(Path, ".")
            OldPath = Path
            If DotPos > 1 Then
                OldPath = Mid(OldPath, 1, DotPos - 1)
            End If
            OldPath = OldPath & ".old"
            File.Delete(OldPath)
            Rename(Path, OldPath)
        End If
        Exit Sub
exit_:
        MsgBox("Error oldening '" & Path & "'!", MsgBoxStyle.Critical, "Oldening Error")
    End Sub

#Region "Bit und Byte"
    ''' <summary>
    ''' Bit i of the byte goes to Bits(i), least significant first, so 5 gives True at indexes 0 and
    ''' 2.
    ''' </summary>
    Friend Function Byte2Bits(ByVal aByte As Byte) As Boolean()
        Dim Bits(7) As Boolean
        For i As Integer = 7 To 0 Step -1
            If aByte >= (2 ^ i) Then
                aByte -= 2 ^ i
                Bits(i) = True
            Else
                Bits(i) = False
            End If
        Next
        Byte2Bits = Bits
    End Function

    ''' <summary>
    ''' Reverses Byte2Bits. Arrays longer than 8 are cut to 8 entries, and missing high bits count
    ''' as False, so {True, False, True} gives 5.
    ''' </summary>
    Friend Function Bits2Byte(ByVal Bits() As Boolean) As Byte
        If Bits.Length > 8 Then ReDim Preserve Bits(7)
        For i As Integer = 0 To UBound(Bits)
            If Bits(i) = True Then Bits2Byte += 2 ^ i
        Next
    End Function
#End Region

#Region "Operationen auf Verzeichnissen"
    ''' <summary>
    ''' Deletes all subfolders recursively and all files but keeps the folder itself. On Error
    ''' Resume Next skips any item that fails and moves on.
    ''' </summary>
    Friend Sub DelFolderContent(ByVal Path As String)
        On Error Resume Next
        If Not Directory.Exists(Path) Then Return

        For Each dir As String In Directory.GetDirectories(Path)
            Directory.Delete(dir, True)
        Next

        For Each fil As String In Directory.GetFiles(Path)
            File.Delete(fil)
        Next
    End Sub

    ''' <summary>
    ''' Returns the later of the creation time and the last-write time.
    ''' </summary>
    Friend Function NewestFileDate(ByVal Filename As String) As Date
        If File.GetCreationTime(Filename) > File.GetLastWriteTime(Filename) Then
            Return File.GetCreationTime(Filename)
        Else
            Return File.GetLastWriteTime(Filename)
        End If
    End Function

    ''' <summary>
    ''' Gives the parent folder of the ALLUSERSPROFILE path, or "" if the variable is unset.
    ''' </summary>
    Friend Function DocumentsAndSettingsPath() As String
        DocumentsAndSettingsPath = getPathname(Environ("allusersprofile"))
    End Function

    ''' <summary>
    ''' Copies creation, access and write times, and does nothing unless both files exist.
    ''' </summary>
    Friend Sub CopyFileTime(ByVal SrcFile As String, ByVal TrgFile As String)
        If Not File.Exists(SrcFile) Or Not File.Exists(TrgFile) Then Exit Sub
        File.SetCreationTime(TrgFile, File.GetCreationTime(SrcFile))
        File.SetLastAccessTime(TrgFile, File.GetLastAccessTime(SrcFile))
        File.SetLastWriteTime(TrgFile, File.GetLastWriteTime(SrcFile))
    End Sub

    Friend Sub CopyFileTime2(ByVal SrcFile As String, ByVal TrgFile As String)
        CopyFileTime(SrcFile, TrgFile)
        CopyFileTime(TrgFile, SrcFile)
    End Sub

    ''' <summary>
    ''' Copies the whole tree recursively; getFilename on a folder path yields its last component.
    ''' With Overwrite False, File.Copy throws on the first existing target file and the copy stops
    ''' there.
    ''' </summary>
    Friend Sub CopyDirectory(ByVal SourceDir As String, ByVal TargetDir As String, Optional ByVal Overwrite As Boolean = True)
        If Not Directory.Exists(TargetDir) Then Directory.CreateDirectory(TargetDir)
        For Each SubDir As String In Directory.GetDirectories(SourceDir)
            Dim TrgDir As String = TargetDir & "\" & getFilename(SubDir)
            CopyDirectory(SubDir, TrgDir, Overwrite)
        Next

        For Each SrcFile As String In Directory.GetFiles(SourceDir)
            Dim TrgFile As String = TargetDir & "\" & getFilename(SrcFile)
            File.Copy(SrcFile, TrgFile, Overwrite)
        Next
    End Sub

    ''' <summary>
    ''' Splits the argument into folder and wildcard, so "C:\x\*.dat" searches "C:\x" for "*.dat".
    ''' Only that folder is searched, not its subfolders.
    ''' </summary>
    Friend Sub CopyFiles(ByVal FilePathPattern As String, ByVal TargetDir As String, Optional ByVal Overwrite As Boolean = True)
        If Not Directory.Exists(TargetDir) Then Directory.CreateDirectory(TargetDir)
        For Each SrcFile As String In Directory.GetFiles(getPathname(FilePathPattern), getFilename(FilePathPattern))
            Dim TrgFile As String = TargetDir & "\" & getFilename(SrcFile)
            File.Copy(SrcFile, TrgFile, Overwrite)
        Next
    End Sub

    ''' <summary>
    ''' Collects each subfolder's list through JoinArrays before adding this folder's own matches
    ''' for Pattern.
    ''' </summary>
    Friend Function getFileList(ByVal FolderName As String, Optional ByVal Pattern As String = "*") As String()
        Dim li() As String = {}
        For Each sub_folder As String In Directory.GetDirectories(FolderName)
            JoinArrays(li, getFileList(sub_folder, Pattern))
        Next
        JoinArrays(li, Directory.GetFiles(FolderName, Pattern))
        getFileList = li
    End Function

    ''' <summary>
    ''' Returns WhishPath if no folder exists there. Otherwise it returns the first free name with a
    ''' number appended: if "C:\t" and "C:\t1" exist, the result is "C:\t2". The folder is not
    ''' created, and "" comes back only after every number up to Integer.MaxValue is taken.
    ''' </summary>
    Friend Function GetTempFolder(ByVal WhishPath As String) As String
        If Not Directory.Exists(WhishPath) Then Return WhishPath
        Dim nr As Integer = 0
        Do
            nr += 1
            If Not Directory.Exists(WhishPath & nr) Then
                Return WhishPath & nr
            End If
        Loop Until nr = Integer.MaxValue

        Return ""
    End Function

#End Region

End Module
End Namespace
