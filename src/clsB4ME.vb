Namespace ModManager
''' <summary>
''' The main class for handling the LotR:B4ME files and installation
''' </summary>
''' <remarks>
''' </remarks>
Friend Class clsB4ME
    Public BIG As New clsBIGPack
    Public CSF As New clsCSF
    Private aPath As String
    Private aModPath As String

    ''' <summary>
    ''' Raised when the Path to the RotWK installation is set to a framework that doesn't exist.
    ''' </summary>
    Event PathNotValid(ByVal Pathname As String, ByRef DefaultErrorMessage As Boolean)

    ''' <summary>
    ''' The Path to the RotWK installation
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>The setting of the Path variable checks if the path is valid first, otherwise it won't set it.<br>
    ''' The getting of the path reads it from the registry.</br></remarks>
    Public Property Path() As String
        Get
            Return aPath
        End Get
        Set(ByVal Value As String)
            ' An invalid folder is ignored without notice, so the previous Path stays in effect.
            If Not isPathValid(Value) Then Exit Property
            aPath = Value
            ' A failed registry write, such as without write access to HKEY_LOCAL_MACHINE, is
            ' swallowed, and the in-memory Path is still set.
            Try
                modRegistry.RegKey("HKEY_LOCAL_MACHINE\\SOFTWARE\EA GAMES\The Battle for Middle-earth", "Install Dir") = Value
            Catch
            End Try
        End Set
    End Property

    ''' <summary>
    ''' The Path to the RotWK modifications
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This value will be saved to the registry for private usage! (HKEY_CURRENT_USER\\Software\ExampleVendor\B4ME_ModManager)</remarks>
    Public Property ModPath() As String
        Get
            Return aModPath
        End Get
        Set(ByVal Value As String)
            ' A folder that doesn't exist is ignored. There is no Try here, so a registry write
            ' error reaches the caller.
            If Not System.IO.Directory.Exists(Value) Then Exit Property
            aModPath = Value
            modRegistry.RegKey("HKEY_CURRENT_USER\\Software\ExampleVendor\B4ME_ModManager", "ModPath") = Value
        End Set
    End Property

    Public Sub New(Optional ByVal AskForFolder As Boolean = True)
        ' Any error in the constructor, including registry read failures, is skipped, and aPath
        ' may stay empty.
        On Error Resume Next
        aPath = modRegistry.RegKey("HKEY_LOCAL_MACHINE\\SOFTWARE\EA GAMES\The Battle for Middle-earth", "Install Dir")
        ' With AskForFolder False, an invalid install path is kept as it is.
        If AskForFolder And Not isPathValid() Then
            If Not SelectPath() Then
                MsgBox("The ModManager can't be started without a valid 'Lord of the Rings: Battle for Middle-earth(tm)' installation!" & ControlChars.CrLf & "This program will exit now.", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "No valid B4ME installation")
                End
            End If
        End If

        aModPath = modRegistry.RegKey("HKEY_CURRENT_USER\\Software\ExampleVendor\B4ME_ModManager", "ModPath")
        ' The fallback folder is only held in memory. It isn't written to the registry, and it is
        ' created when missing.
        If aModPath = "" Or Not System.IO.Directory.Exists(aModPath) Then aModPath = System.Windows.Forms.Application.StartupPath & "\mods"
        If Not System.IO.Directory.Exists(aModPath) Then System.IO.Directory.CreateDirectory(aModPath)
    End Sub

    ''' <summary>
    ''' Launches the RotWK game engine
    ''' </summary>
    ''' <param name="Wait">Whether to wait until the RotWK game execution has finished.</param>
    ''' <param name="PreferLocalFiles">Whether to automatically use the preferLocalFiles parameter.</param>
    ''' <param name="Parameter">A specific parameter to set.</param>
    ''' <remarks>Note that the -mod[name] parameters are NOT supported by this ModManager! Use the B4ME_Mod list instead</remarks>
    Friend Sub Launch(Optional ByVal Wait As Boolean = False, Optional ByVal PreferLocalFiles As Boolean = True, Optional ByVal Parameter As String = "")
        ' Parameter is appended verbatim after a space. With Wait True, the timeout of -1 blocks
        ' until the game exits.
        Shell(System.IO.Path.Combine(Me.Path, "lotrbfme.exe") & IIf(PreferLocalFiles, " -preferLocalFiles", "") & IIf(Parameter <> "", " " & Parameter, ""), AppWinStyle.NormalFocus, Wait, -1)
    End Sub

    ''' <summary>
    ''' Checks whether the path is valid
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>This checks the path by checking whether the 'lotrbfme.exe' file is present in that folder</remarks>
    Friend Function isPathValid() As Boolean
        If Path = "" Then Return False
        Return System.IO.File.Exists(System.IO.Path.Combine(Me.Path, "lotrbfme.exe"))
    End Function
    Private Function isPathValid(ByVal Path As String) As Boolean
        If Path = "" Then Return False
        Return System.IO.File.Exists(System.IO.Path.Combine(Path, "lotrbfme.exe"))
    End Function


    Public Function GetMods() As String()
        Dim Res() As String = {}
        Dim r As Integer = -1
        ' Directory.GetDirectories throws when ModPath doesn't exist. The result holds full folder
        ' paths, and it is an empty array when no mod matches.
        For Each d As String In System.IO.Directory.GetDirectories(ModPath)
            ' A folder counts as a mod only if it holds a .mod file whose base name is
            ' getFilename(d, True).
            If System.IO.File.Exists(d & "\" & getFilename(d, True) & ".mod") Then
                r += 1
                ReDim Preserve Res(r)
                Res(r) = d
            End If
        Next
        Return Res
    End Function

    ''' <summary>
    ''' Let's the user select the path to the RotWK installation
    ''' </summary>
    ''' <returns>True on success, false on abort</returns>
    ''' <remarks>This also checks the path by using the isPathValid function and raising the PathNotValid event on error</remarks>
    Public Function SelectPath() As Boolean
        Dim f As New System.Windows.Forms.FolderBrowserDialog
        f.RootFolder = Environment.SpecialFolder.MyComputer
        f.ShowNewFolderButton = False
        f.Description = "Please select the main folder of your 'Lord of the Rings: Battle for Middle-earth(tm)' installation!"
        f.SelectedPath = Path

        ' The dialog reopens after each invalid choice, until a valid folder is picked or the user
        ' cancels.
        While f.ShowDialog = DialogResult.OK
            If isPathValid(f.SelectedPath) Then
                ' The setter validates the path again before storing it and writing it to the
                ' registry.
                Path = f.SelectedPath & "\"
                Return True
            Else
                ' A PathNotValid handler can set this to False to suppress the built-in message
                ' box.
                Dim [Default] As Boolean = True
                RaiseEvent PathNotValid(f.SelectedPath, [Default])
                If [Default] Then MsgBox("This obviously isn't a valid LotR:B4ME Installation!", MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Error")
                f.SelectedPath = Path
            End If
        End While

        Return False
    End Function

    ''' <summary>
    ''' Let's the user select the path to the RotWK mods
    ''' </summary>
    ''' <returns>True on success, false on abort</returns>
    Public Function SelectModPath() As Boolean
        Dim f As New System.Windows.Forms.FolderBrowserDialog
        f.RootFolder = Environment.SpecialFolder.MyComputer
        f.ShowNewFolderButton = False
        f.Description = "Please select the folder where your 'Lord of the Rings: Battle for Middle-earth(tm)' modifications are stored!"
        f.SelectedPath = ModPath

        If f.ShowDialog = DialogResult.OK Then
            ModPath = f.SelectedPath
            Return True
        Else
            Return False
        End If
    End Function
End Class
End Namespace
