Namespace ModManager
''' <summary>Manipulates CSF-Language files</summary>
Friend Class clsCSF
    ''' <summary>The saved file - Loaded with LoadCSFFile</summary>
    Private CSFData As New clsFile
    ''' <summary>contains the access-position in a language-file</summary>
    Private ActPos As Integer = 0

    ''' <summary>
    ''' The header keeps the entry count at offset 8 and that count minus one at offset 12, so the
    ''' setter writes both into the bytes returned by getBytes. For example, 120 entries gives 120
    ''' and 119.
    ''' </summary>
    Friend Property StringCount() As Integer
        Get
            Dim Data As Byte() = CSFData.getBytes
            Return getInteger(Data, 8)
        End Get
        Set(ByVal Value As Integer)
            Dim Data As Byte() = CSFData.getBytes
            setInteger(Data, 8, Value)
            Data = CSFData.getBytes
            setInteger(Data, 12, Value - 1)
        End Set
    End Property

    Friend Enum Languages
        English = &H0
        German = &H2
        Korean = &H8
    End Enum

    ''' <summary>Gets or sets the current string-language-id</summary>
    Friend Property LanguageID() As Languages
        Get
            Dim Data As Byte() = CSFData.getBytes
            ' This reads the integer at offset 20 of the header. Ids missing from Languages still
            ' cast, but they have no name.
            Return CType(getInteger(Data, 20), Languages)
        End Get
        Set(ByVal Value As Languages)
            Dim Data As Byte() = CSFData.getBytes
            setInteger(Data, 20, Value)
        End Set
    End Property

    ''' <summary>Opens a stringfile</summary>
    ''' <param name="Filename">The file to open</param>
    Friend Function OpenCSFFile(ByVal Filename As String) As Boolean
        ' Loading and then checking Length means an empty or unreadable file raises an exception
        ' instead of returning False.
        CSFData.Load(Filename, False)
        CSFData.Filename = Filename
        If CSFData.Length = 0 Then Throw New Exception("Language-File '" & Filename & " not accessible!")
        ' This writes the count back onto itself so that the value at offset 12 is rewritten as
        ' count minus one.
        StringCount = getInteger(CSFData.getBytes, 8)
        Return True
    End Function

    ''' <summary>
    ''' Opens a stringfile using a byte array
    ''' </summary>
    ''' <param name="Data">The data as bytestring</param>
    Friend Function OpenCSFData(ByVal Data() As Byte) As Boolean
        ' Clearing first drops any file loaded earlier, so only the passed bytes remain.
        CSFData.Clear()
        CSFData.AddByteArray(Data)
        If CSFData.Length = 0 Then Throw New Exception("Language-File not accessible!")
        StringCount = getInteger(CSFData.getBytes, 8)
        Return True
    End Function

    ''' <summary>
    ''' Adds a new string to the CSF-markup
    ''' </summary>
    ''' <param name="Name">The Identificator of the string</param>
    ''' <param name="Text">The new string</param>
    ''' <param name="ReplaceNewLine">Specifies whether to replace \n with a real newline</param>
    Friend Sub AddCSFString(ByVal Name As String, ByVal Text As String, Optional ByVal ReplaceNewLine As Boolean = True)
        ' This turns the two characters "\n" into a CR LF pair, so the string length does not
        ' change.
        If ReplaceNewLine Then
            Text = Text.Replace("\n", ControlChars.NewLine)
        End If

        ' The count is raised before the entry is appended, so the header already counts the new
        ' entry.
        StringCount += 1

        CSFData.AddString(" LBL")
        ' Empty text writes 0 at this position and no text block; any other text writes 1 and
        ' one text block.
        If Text = "" Then
            CSFData.AddInteger(0)
        Else
            CSFData.AddInteger(1)
        End If
        CSFData.AddInteger(Name.Length)
        CSFData.AddString(Name)
        If Text = "" Then Exit Sub
        CSFData.AddString(" RTS")
        ' The length is in UTF-16 characters, and the text takes twice that many bytes. For
        ' example, "Hi" writes 2 followed by 4 bytes.
        CSFData.AddInteger(Text.Length)
        CSFData.AddByteArray(Text2Bytes(Text))
    End Sub

    ''' <summary>Saves the CSF-markup in a real language-file</summary>
    ''' <param name="Filename">The target-filename</param>
    Friend Sub SaveCSFFile(Optional ByVal Filename As String = "")
        ' With no name given, the file is saved back to where it was opened, so the source is
        ' overwritten.
        If Filename = "" Then Filename = CSFData.Filename
        CSFData.Save(Filename, 0, -1, False)
    End Sub

    ''' <summary>Opens the given file and returns the found language-file data</summary>
    ''' <param name="Filename">The stringfile to open</param>
    Friend Function GetStringData(ByVal Filename As String) As String(,)
        Dim ActFile As Integer
        Dim StringListFile As Integer = -1
        Dim Length As Integer
        Dim Output(-1, 1) As String
        Dim ReadString As Integer
        Dim ActList As Integer
        Dim ActIDLen As Integer
        Dim StringListHeader As Integer
        Dim ListCount As Integer

        ' A missing or unopenable file gives an array with zero rows instead of an error.
        If Not System.IO.File.Exists(Filename) Then Return Output

        'open language-file
        ActFile = OpenFileForRead(Filename, False)
        If ActFile < 1 Then Return Output

        Dim Header As String = getString(ActFile, -1, 4)
        Dim Version As Integer = getInteger(ActFile, -1)
        Length = getInteger(ActFile, -1)
        ' This makes one row per label: column 0 holds the label name and column 1 holds its text.
        ReDim Output(Length - 1, 1)
        getInteger(ActFile, -1)
        getInteger(ActFile, -1)
        StringListHeader = getInteger(ActFile, -1)

        'read string-entries 
        For ActList = 0 To Length - 1
            ListCount = getInteger(ActFile, ActFileAccessOffset + 4)

            ActIDLen = getInteger(ActFile, -1)
            Output(ActList, 0) = getString(ActFile, -1, ActIDLen)

            For ReadString = 1 To ListCount
                ActIDLen = getInteger(ActFile, ActFileAccessOffset + 4)
                Output(ActList, 1) = Bytes2Text(getBytes(ActFile, ActIDLen * 2, -1))
            Next ReadString
        Next ActList

        'close language-file
        FileClose(ActFile)
        Return Output
    End Function

    ''' <summary>Converts the markup-data to real strformat for better readability</summary>
    ''' <param name="CSFFilename">The markupfile to convert</param>
    ''' <param name="TargetFolder">The optional target-folder (default: source-directory)</param>
    Friend Sub ConvertToSTR(ByVal CSFFilename As String, Optional ByVal TargetFolder As String = "")
        If TargetFolder = "" Then TargetFolder = getPathname(CSFFilename, False)
        Dim CSFBytes() As Byte = File2Bytes(CSFFilename)
        MsgBox("File reading done!")
        Dim TextData As String
        TextData = ConvertCSFDataToSTRData(CSFBytes)
        Dim TargetFile As String
        TargetFile = System.IO.Path.Combine(TargetFolder, "lotr.str")
        Text2File(TextData, TargetFile, False)
    End Sub

    Friend Function ConvertCSFDataToSTRData(ByRef CSFInput() As Byte) As String
        Dim CSFHeader As String = getString(CSFInput, 0, 4)
        Dim STRData As String
        Dim CSFVersion As Integer = getInteger(CSFInput, 4)
        Dim StringLists As Integer = getInteger(CSFInput, 8)
        ' The header is 24 bytes: a 4-byte tag followed by integers at offsets 4 to 20.
        Dim Offset As Integer = 24

        Dim ActList, ListCount, ActStringLength As Integer
        Dim ActString As Integer
        For ActList = 0 To StringLists - 1
            ListCount = getInteger(CSFInput, Offset + 4)
            ActStringLength = getInteger(CSFInput, Offset + 8)
            STRData &= getString(CSFInput, Offset + 12, ActStringLength) & ControlChars.NewLine
            ' A label entry is a tag, a count, a length and the name. A 10-character name moves
            ' the offset forward by 22 bytes.
            Offset += (12 + ActStringLength)

            For ActString = 1 To ListCount
                ActStringLength = getInteger(CSFInput, Offset + 4)
                STRData &= """" & Bytes2Text(getBytes(CSFInput, Offset + 8, ActStringLength * 2)) & """" & ControlChars.NewLine
                ' A text entry is a tag, a length and two bytes per character. A 5-character text
                ' moves the offset forward by 18 bytes.
                Offset += (8 + ActStringLength * 2)
            Next ActString

            ' Each label is written as its name, one quoted line per text, then END and a blank
            ' line.
            STRData &= "END" & ControlChars.NewLine & ControlChars.NewLine
        Next ActList

        MsgBox("Converting done!")
        Return STRData
    End Function

    Private Function Bytes2Text(ByRef Input() As Byte) As String
        Dim ActByte As Integer
        For ActByte = 0 To UBound(Input)
            ' Each byte is stored as 255 minus its value. The passed array is changed in place, so
            ' the caller's bytes change too.
            Input(ActByte) = 255 - Input(ActByte)
        Next ActByte
        Return System.Text.Encoding.Unicode.GetString(Input)
    End Function

    Private Function Text2Bytes(ByRef Input As String) As Byte()
        Dim Output() As Byte
        Output = System.Text.Encoding.Unicode.GetBytes(Input)
        Dim ActByte As Integer
        For ActByte = 0 To UBound(Output)
            ' This is the same inversion as in Bytes2Text, so text written here reads back
            ' unchanged.
            Output(ActByte) = 255 - Output(ActByte)
        Next ActByte
        Return Output
    End Function

    ''' <summary>
    ''' Returns the filename of the language-BIG
    ''' </summary>
    ''' <param name="LangID">The targetted Language (optional - default: OS-Language)</param>
    ''' <returns>The filename</returns>
    Friend Function GetBIGFile(Optional ByVal LangID As Languages = -1) As String
        ' The default of -1 means the OS language is used.
        If LangID = -1 Then LangID = GetLangID()
        ' The enum name becomes the file name, for example English.big. An id not in Languages
        ' gives its digits, for example 5.big.
        Return LangID.ToString & ".big"
    End Function

    ''' <summary>
    ''' Returns the path to the stringfile
    ''' </summary>
    ''' <param name="LangID">The targetted Language (optional - default: OS-Language)</param>
    ''' <returns>The path to the stringfile</returns>
    Friend Function GetCSFFile(Optional ByVal LangID As Languages = -1) As String
        If LangID = -1 Then LangID = GetLangID()
        ' The result is a relative path, for example lang\english\lotr.csf for English.
        Return "lang\" & LangID.ToString.ToLower & "\" & "lotr.csf"
    End Function

    ''' <summary>Returns the language-id of the OS</summary>
    Friend Function GetLangID() As Integer
        ' The stored registry value is reduced by one, so a stored 3 gives 2 (German).
        Return String2Integer(RegKey("HKEY_LOCAL_MACHINE\\SOFTWARE\\EA GAMES\\The Battle for Middle-earth\\1.0", "Language"), 1) - 1
    End Function
End Class
End Namespace
