' Keeps an in-memory tree of folders and files, with no disk access, rooted at RootFolder. Paths
' split on backslashes are walked one part at a time with HasFolder and GetElement. OpenFolder can
' create missing folders as it walks, while OpenFile only looks things up. Each folder keeps its
' children in a Collection keyed by lowercased name, so lookups ignore case but keep the original
' spelling for FullPath. Clear empties the tree recursively from the root.
Namespace ModManager
Friend Class clsVFS
    ''' <summary>
    ''' The root's name is "" and it has no parent, so paths of its children carry no leading
    ''' backslash.
    ''' </summary>
    Friend RootFolder As New clsVFSRootFolder(Nothing)
    Friend Sub Clear()
        With RootFolder
            .Clear()
        End With
    End Sub

    Friend Function AddFile(ByVal Filename As String, Optional ByVal Size As Integer = 0) As clsVFSFile
        ' The result of getPathname is opened with creation allowed, so AddFile builds any missing
        ' folders before adding the file.
        With OpenFolder(getPathname(Filename, False))
            Return .AddFile(getFilename(Filename, True), Size)
        End With
    End Function

    Friend Function OpenFolder(ByVal Foldername As String, Optional ByVal CreateIfNeeded As Boolean = True) As clsVFSFolder
        ' An empty name stands for the root itself; splitting "" would give one empty part and add
        ' a folder with an empty name.
        If Foldername = "" Then
            Return RootFolder
        End If
        Dim Parts As String() = Foldername.Split("\")
        Dim Running As clsVFSFolder
        Dim i As Integer
        Running = RootFolder
        ' Each part descends one level, for example "a\b" on an empty tree adds "a" under the
        ' root, then "b" under "a". A trailing backslash gives a last part of "" and so a folder
        ' with an empty name.
        For i = 0 To UBound(Parts)
            If Running.HasFolder(Parts(i)) Then
                Running = Running.GetElement(Parts(i))
            Else
                If CreateIfNeeded Then
                    ' If a file already holds this name (in any letter case), Collection.Add
                    ' raises an error for the duplicate key.
                    Running = Running.AddFolder(Parts(i))
                Else
                    Return Nothing
                End If
            End If
        Next
        Return Running
    End Function

    Friend Function OpenFile(ByVal Filename As String) As clsVFSFile
        Dim Parts As String() = Filename.Split("\")
        Dim Running As clsVFSFolder
        Dim Fn As String
        Dim i As Integer
        Running = RootFolder
        Fn = getFilename(Filename, True)
        ' Every part but the last must be an existing folder; the last part is matched against Fn
        ' instead.
        For i = 0 To UBound(Parts) - 1
            If Running.HasFolder(Parts(i)) Then
                Running = Running.GetElement(Parts(i))
            Else
                Return Nothing
            End If
        Next
        If Running.HasFile(Fn) Then
            Return Running.GetElement(Fn)
        End If
        Return Nothing

    End Function

    Friend Sub EnsureFolderExists(ByVal Foldername As String)
        OpenFolder(Foldername)
    End Sub
    Friend MustInherit Class clsVFSElement
        Friend Parent As clsVFSElement
        Friend Name As String
        Friend Tags() As Object = {}
        ''' <summary>
        ''' Root children return just their Name, and deeper elements join with "\", so root →
        ''' "mods" → "a.txt" gives "mods\a.txt".
        ''' </summary>
        Friend Overridable ReadOnly Property FullPath() As String
            Get
                If Parent Is Nothing Then
                    Return Name
                Else
                    If TypeOf Parent Is clsVFSRootFolder Then
                        Return Parent.Name & Name
                    Else
                        Return Parent.FullPath & "\" & Name
                    End If
                End If
            End Get
        End Property
        ''' <summary>
        ''' The base property has empty accessors, so reading Size on a folder returns 0 and setting
        ''' it is ignored.
        ''' </summary>
        Friend Overridable Property Size() As Integer
            Get

            End Get
            Set(ByVal value As Integer)

            End Set
        End Property

        Public Sub New(ByVal Parent As clsVFSElement)
            Me.Parent = Parent
        End Sub

        Friend Overridable Sub Clear()
            ' ReDim to -1 leaves an empty array rather than Nothing, matching the {} the field
            ' starts with.
            ReDim Tags(-1)
        End Sub

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Friend Class clsVFSRootFolder
        Inherits clsVFSFolder

        Public Sub New(ByVal Parent As clsVFSElement)
            MyBase.New(Parent, "")
        End Sub

        Friend Overrides ReadOnly Property FullPath() As String
            Get
                Return Name
            End Get
        End Property
    End Class

    Friend Class clsVFSFolder
        Inherits clsVFSElement
        ''' <summary>
        ''' The keys are Name.ToLower, so two children whose names differ only in case cannot share
        ''' a folder.
        ''' </summary>
        Friend Children As New Collection
        Public Sub New(ByVal Parent As clsVFSElement, ByVal Foldername As String)
            MyBase.New(Parent)
            Name = Foldername
        End Sub

        Friend Overrides Sub Clear()
            MyBase.Clear()
            Dim i As Integer
            Dim x As clsVFSFolder
            ' The Collection is 1-based and shrinks on each Remove, so item 1 is taken Count
            ' times. Subfolders are cleared first so their own subtrees are emptied too.
            For i = 1 To Children.Count
                If TypeOf Children.Item(1) Is clsVFSFolder Then
                    x = Children.Item(1)
                    x.Clear()
                    x = Nothing
                End If
                Children.Remove(1)
            Next
        End Sub

        Friend Function GetElement(ByVal Name As String) As clsVFSElement
            Try
                ' A missing key makes Collection.Item throw; the exception is swallowed and
                ' Nothing is returned.
                Return Children.Item(Name.ToLower)
            Catch ex As Exception

            End Try
            Return Nothing
        End Function

        Friend Function AddFile(ByVal Filename As String, Optional ByVal Size As Integer = 0) As clsVFSFile
            Dim ret As New clsVFSFile(Me, Filename)
            ret.Size = Size
            Children.Add(ret, ret.Name.ToLower)
            Return ret
        End Function

        Friend Function HasFile(ByVal Filename As String) As Boolean
            Dim Found As clsVFSElement
            Found = GetElement(Filename)
            If Found Is Nothing Then
                Return False
            Else
                ' A folder with this name counts as not found, so HasFile and HasFolder never both
                ' return True for one name.
                Return TypeOf Found Is clsVFSFile
            End If
        End Function

        Friend Function AddFolder(ByVal Foldername As String) As clsVFSFolder
            Dim ret As New clsVFSFolder(Me, Foldername)
            Children.Add(ret, ret.Name.ToLower)
            Return ret
        End Function

        Friend Function HasFolder(ByVal Foldername As String) As Boolean
            Dim Found As clsVFSElement
            Found = GetElement(Foldername)
            If Found Is Nothing Then
                Return False
            Else
                Return TypeOf Found Is clsVFSFolder
            End If
        End Function

        Friend Function GetFiles() As clsVFSFile()
            Dim ret() As clsVFSFile = {}
            Dim i As Integer = -1
            Dim CurObj As clsVFSElement
            ' The result grows one slot per match, in the order the children were added.
            For Each CurObj In Children
                If TypeOf CurObj Is clsVFSFile Then
                    i += 1
                    ReDim Preserve ret(i)
                    ret(i) = CurObj
                End If
            Next
            Return ret
        End Function
        Friend Function GetFilesString(Optional ByVal IncludingSubfolders As Boolean = False) As String()
            Dim ret() As String = {}
            Dim i As Integer = -1
            Dim CurObj As clsVFSElement
            Dim Folder As clsVFSFolder
            ' Subfolder results come first, depth first, then this folder's own files. i starts
            ' from UBound(ret), which is -1 when the subfolders hold no files, so later entries
            ' are appended after theirs.
            If IncludingSubfolders Then
                For Each CurObj In Children
                    If TypeOf CurObj Is clsVFSFolder Then
                        Folder = CurObj
                        JoinArrays(ret, Folder.GetFilesString(True))
                    End If
                Next
                i = UBound(ret)
            End If
            For Each CurObj In Children
                If TypeOf CurObj Is clsVFSFile Then
                    i += 1
                    ReDim Preserve ret(i)
                    ' FullPath is relative to the root, so entries from every level can be used
                    ' as-is with OpenFile.
                    ret(i) = CurObj.FullPath
                End If
            Next
            Return ret
        End Function

        Friend Function GetFolders() As clsVFSFolder()
            Dim ret() As clsVFSFolder = {}
            Dim i As Integer = -1
            Dim CurObj As clsVFSElement
            For Each CurObj In Children
                If TypeOf CurObj Is clsVFSFolder Then
                    i += 1
                    ReDim Preserve ret(i)
                    ret(i) = CurObj
                End If
            Next
            Return ret
        End Function
        Friend Function GetFoldersString() As String()
            Dim ret() As String = {}
            Dim i As Integer = -1
            Dim CurObj As clsVFSElement
            For Each CurObj In Children
                If TypeOf CurObj Is clsVFSFolder Then
                    i += 1
                    ReDim Preserve ret(i)
                    ' Only the bare Name is returned here, unlike GetFilesString, which returns
                    ' full paths.
                    ret(i) = CurObj.Name
                End If
            Next
            Return ret
        End Function
    End Class

    Friend Class clsVFSFile
        Inherits clsVFSElement
        Friend _Size As String
        Friend Overrides Property Size() As Integer
            Get
                Return _Size
            End Get
            Set(ByVal value As Integer)
                _Size = value
            End Set
        End Property

        Public Sub New(ByVal Parent As clsVFSElement, ByVal Filename As String)
            MyBase.New(Parent)
            Name = Filename
        End Sub
    End Class

End Class
End Namespace
