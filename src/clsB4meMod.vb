' Models one mod folder: reads its mod.ini for name, author, description, version, requirements
' and custom strings. It also keeps the mod's activated flag and load order in a registry key
' named after IDName. The constructor loads the INI before reading requirements and registry
' state. Install and Uninstall only change the stored flag, and Install first checks requirements
' against the parent form's active mods. CopyModFilesTo writes the mod's object, include,
' overwrite and string data into a temp folder given by the caller.
Namespace ModManager
''' <summary>Represents a mod</summary>
Friend Class clsB4meMod
    'Need to be accessed by other procedures
    Public IDName As String
    Public ModPath As String
    Public Image As Bitmap
    Public ListID As Integer = -1
    Public Loaded As Boolean = False

    'private varibales
    Private Parent As frmMain
    Private INIFile As New clsINIFile
    ''' <summary>
    ''' Starts as an empty array, so the requirement checks loop zero times until the constructor
    ''' fills it from the INI.
    ''' </summary>
    Private Requirements(-1) As String
    Public aOrder As Integer = -1
    Private aActivated As Boolean = False

    ''' <summary>
    ''' Reads or writes one named value under a registry key that ends with IDName, so stored Order
    ''' and Activated values follow IDName, not the INI Name.
    ''' </summary>
    Default Friend Property RegValue(ByVal ValueName As String) As String
        Get
            Return RegKey("HKEY_CURRENT_USER\\Software\\SampleDev\\B4ME_ModManager\\Mods\\" & IDName, ValueName)
        End Get
        Set(ByVal Value As String)
            RegKey("HKEY_CURRENT_USER\\Software\\SampleDev\\B4ME_ModManager\\Mods\\" & IDName, ValueName) = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return INIFile("ModInfo", "Name")
        End Get
        Set(ByVal Value As String)
            INIFile("ModInfo", "Name") = Value
        End Set
    End Property

    Public ReadOnly Property DisplayName()
        Get
            Dim ModName As String = Name
            ' An INI without a Name entry gives an empty string here, so IDName is shown instead.
            If ModName = "" Then
                Return IDName
            Else
                Return ModName
            End If
        End Get
    End Property

    Public Property Author() As String
        Get
            Return INIFile("ModInfo", "Author")
        End Get
        Set(ByVal Value As String)
            INIFile("ModInfo", "Author") = Value
        End Set
    End Property

    Public ReadOnly Property Description() As String
        Get
            ' The INI stores line breaks as a backslash followed by n; they become real newlines
            ' only when read.
            Return INIFile("ModInfo", "Desc").Replace("\n", ControlChars.NewLine)
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return INIFile("ModInfo", "Version")
        End Get
    End Property

    Public Property Order() As Integer
        Get
            Return aOrder
        End Get
        Set(ByVal Value As Integer)
            aOrder = Value
            ' Setting the property persists at once; the registry value is read back only in the
            ' constructor.
            RegValue("Order") = Value
        End Set
    End Property

    Public ReadOnly Property ModPathObject() As String
        Get
            ' With Order 3 and IDName MyMod this gives data\ini\object\z3_MyMod; an unset Order of
            ' -1 gives z-1_MyMod.
            Return "data\ini\object\z" & Order & "_" & IDName
        End Get
    End Property

    Public Property Activated() As Boolean
        Get
            Return aActivated
        End Get
        Set(ByVal Value As Boolean)
            aActivated = Value
            RegValue("Activated") = BoolToStr(Value)
        End Set
    End Property

    Sub New(ByRef Parent As frmMain, ByVal ModPath As String)
        Me.Parent = Parent
        Me.ModPath = ModPath
        IDName = getFilename(ModPath, False)
        Loaded = True

        ' The INI must be loaded before GetRequirements runs, because requirements are read from
        ' the loaded data.
        LoadINIData()
        Requirements = GetRequirements()
        aActivated = String2Boolean(RegValue("Activated"))
        aOrder = String2Integer(RegValue("Order"), -1)
    End Sub

    Private Sub LoadINIData()
        If System.IO.File.Exists(ModPath & "\mod.ini") Then
            INIFile.Load(ModPath & "\mod.ini")
        Else
            ' A fresh INI object replaces the old one, gets a default Name and Author, and is
            ' saved as mod.ini, so later loads take the first branch.
            INIFile = New clsINIFile
            Name = IDName
            Author = "Unknown"
            INIFile.Save(ModPath & "\mod.ini")
        End If
    End Sub

    Public Function CopyModFilesTo(ByVal TempModFolder As String) As Boolean
        'Our modfolder holds more subfolders (object,include,overwrite)

        On Error GoTo ErrorHandler
        ' Reloading picks up edits to mod.ini made since construction, and recreates the file if
        ' it was deleted.
        LoadINIData()

        Dim CustomStrings() As String

        'the "object"-folder keeps all INI-changes
        If System.IO.Directory.Exists(ModPath & "\object") Then
            Dim Length As Integer = Len(ModPath & "\object\")
            Dim ObjectFilename As String
            For Each ObjectFilename In getFileList(ModPath & "\object", "*.ini")
                ' new Filename: z<ModOrder>_<ModIDName>\<FilenameFOUND>
                Dim NewFilename As String = TempModFolder & "\" & ModPathObject & "\" & Mid(ObjectFilename, Length + 1)
                EnsureDirExists(getPathname(NewFilename, False))
                System.IO.File.Copy(ObjectFilename, NewFilename, True)
            Next ObjectFilename
        End If

        'the "include"-folder holds files, which get included into existing files (movements etc.)
        If System.IO.Directory.Exists(ModPath & "\include") Then
            Dim Length As Integer = Len(ModPath & "\include\")
            Dim IncludeFilenameData As String
            Dim IncludeFilenameSearch As String
            Dim IncludeFilenameSearchData As String
            Dim IncludeText As String
            For Each IncludeFilenameData In getFileList(ModPath & "\include", "*.ini")
                IncludeFilenameSearch = "data\ini\" & Mid(IncludeFilenameData, Length + 1)
                IncludeFilenameSearchData = TempModFolder & "\" & IncludeFilenameSearch
                EnsureDirExists(getPathname(IncludeFilenameSearchData, False))
                ' The original is extracted from ini.big only when the target is not yet in the
                ' temp folder, so a file already placed there by another mod is reused.
                If Not System.IO.File.Exists(IncludeFilenameSearchData) Then
                    Bytes2File( _
                        Parent.B4ME.BIG.DataFromBIG( _
                            System.IO.Path.Combine(Parent.B4ME.Path, "ini.big"), _
                        IncludeFilenameSearch), _
                    IncludeFilenameSearchData)
                End If

                IncludeText = File2Text(IncludeFilenameData, System.Text.Encoding.ASCII)
                Text2File(IncludeText, IncludeFilenameSearchData, True)
            Next IncludeFilenameData
        End If

        'the "Overwrite"-folder is for all other additional files
        If System.IO.Directory.Exists(ModPath & "\overwrite") Then
            Dim Length As Integer = Len(ModPath & "\overwrite\")
            Dim ActFile As String
            Dim TargetPath As String
            For Each ActFile In getFileList(ModPath & "\overwrite", "*")
                TargetPath = TempModFolder & "\" & Mid(ActFile, Length + 1)
                EnsureDirExists(getPathname(TargetPath, False))
                System.IO.File.Copy(ActFile, TargetPath, True)
            Next ActFile
        End If

        'Add language-data
        Dim ActKey As String
        ' Each key in the CustomStrings section becomes one string entry; with no keys the
        ' language file is not touched.
        CustomStrings = INIFile.GetVariables("CustomStrings", False)
        If CustomStrings.Length > 0 Then
            Dim CSFFilename As String = TempModFolder & "\" & Parent.B4ME.CSF.GetCSFFile()
            If System.IO.File.Exists(CSFFilename) Then
                Parent.B4ME.CSF.OpenCSFFile(CSFFilename)
            ElseIf System.IO.File.Exists(System.IO.Path.Combine(Me.Parent.B4ME.Path, Me.Parent.B4ME.CSF.GetBIGFile())) Then
                Parent.B4ME.CSF.OpenCSFData(Parent.B4ME.BIG.DataFromBIG( _
                    System.IO.Path.Combine(Me.Parent.B4ME.Path, Me.Parent.B4ME.CSF.GetBIGFile()), _
                    Parent.B4ME.CSF.GetCSFFile()))
                Parent.B4ME.CSF.AddCSFString("TEMP:ModManager", Parent.ProgramName & " by SampleDev")
            Else
                ' Under On Error GoTo this throw goes to ErrorHandler, so the caller gets False,
                ' not an exception.
                Throw New Exception("Language File '" & System.IO.Path.Combine(Me.Parent.B4ME.Path, Me.Parent.B4ME.CSF.GetBIGFile()) & "' not found!")
            End If
            For Each ActKey In CustomStrings
                Parent.B4ME.CSF.AddCSFString(ActKey, INIFile("CustomStrings", ActKey))
            Next ActKey
            Parent.B4ME.CSF.SaveCSFFile(CSFFilename)
        End If

        Return True
' Reached only through an error; files copied before the failure stay in the temp folder.
ErrorHandler:
        MsgBox("An error occured during installation of mod '" & IDName & "':" & ControlChars.NewLine & Err.Description)
        Dim LogText As String = Err.GetException().ToString
        ' The log is named by TickCount and gets the full exception text, while the message box
        ' shows only the description.
        Dim LogFilename As String = System.IO.Path.Combine(Application.StartupPath, "error_" & Environment.TickCount & ".log")
        Text2File(LogText, LogFilename, False)
        Return False
    End Function

    ''' <summary>Activates the mod</summary>
    ''' <returns>True if the mod is activated</returns>
    Public Function Install() As Boolean
        ' Returning early keeps a repeated Install from rechecking requirements or rewriting the
        ' registry.
        If Activated Then Return True
        ' Requirements are checked against the currently active mods, so prerequisites must be
        ' installed first.
        If Not CheckRequirements() Then Return False
        Activated = True
        Return True
    End Function

    ''' <summary>Deactivates the mod</summary>
    Public Sub Uninstall()
        If Not Activated Then Exit Sub
        Activated = False
    End Sub

    Private Function GetRequirements() As String()
        Return INIFile.BlockList2Array("Requirements", 1)
    End Function

    ''' <summary>
    ''' Checks all requirements if they are fullfilled
    ''' </summary>
    ''' <returns>true - All requirements are met, false - One requirement isn't</returns>
    Public Function CheckRequirements() As Boolean
        Dim Found As Boolean
        Dim ActReq As String
        Dim CheckMod As clsB4meMod
        For Each ActReq In Requirements
            Found = False
            For Each CheckMod In Parent.ActiveMods()
                ' Matching on IDName ignores case; a mod with no requirements passes because the
                ' outer loop never runs.
                If CheckMod.IDName.ToLower = ActReq.ToLower Then
                    Found = True
                    Exit For
                End If
            Next CheckMod
            If Not Found Then Return False
        Next ActReq
        Return True
    End Function

    ''' <summary>
    ''' Checks if this mod is required for another mod
    ''' </summary>
    ''' <returns>true - at least one mod needs this mod, false - nothing needs it.</returns>
    Public Function CheckIfRequired() As Boolean
        Dim ActReq As String
        Dim CheckMod As clsB4meMod
        ' Only active mods count, so an inactive mod that lists this one does not make it
        ' required.
        For Each CheckMod In Parent.ActiveMods
            For Each ActReq In CheckMod.Requirements
                If ActReq.ToLower = IDName.ToLower Then Return True
            Next ActReq
        Next CheckMod
        Return False
    End Function

    ''' <summary>
    ''' Returns a string-list of requirements
    ''' </summary>
    Public Function GetRequirementList() As String
        Return ArrayString(Requirements, ", ", False)
    End Function

    Public Overrides Function ToString() As String
        Return DisplayName
    End Function
End Class
End Namespace
