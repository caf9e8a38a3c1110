' Holds an INI document in memory as ordered blocks, each an ordered collection of key/value
' entries and comment lines, and writes it back as text. FromFile, FromString and the file
' constructor all parse through FromReader, which first calls Clean, so each load replaces earlier
' content. Entries before any [section] go to a default block that Clean recreates first, and
' passing an empty block name reaches it.
Namespace ModManager
Friend Class clsINIFile
    Private Const DefaultBlock As String = "INIMain"

    ''' <summary>
    ''' Variables is a reference, so adding to it through a looked-up copy of the block changes the
    ''' stored block.
    ''' </summary>
    Private Structure aBlock
        Public ID As Integer
        Public Name As String
        Public Variables As Collection
        Public Sub Initialize()
            Variables = New Collection
        End Sub
    End Structure

    ''' <summary>
    ''' A structure, so editing a looked-up copy leaves the collection unchanged. For comments, Name
    ''' holds the raw line.
    ''' </summary>
    Private Structure aVar
        Public ID As Integer
        Public Name As String
        Public Value As String
        Public isComment As Boolean
    End Structure

    Private Blocks As New Collection
    Private ActFilename As String
    Public ReadOnly Property Filename() As String
        Get
            Return ActFilename
        End Get
    End Property

    ''' <summary>
    ''' A missing block or key reads as an empty string, indistinguishable from an empty value.
    ''' </summary>
    Default Public Property Variable(ByVal Block As String, ByVal Name As String) As String
        Get
            Name = Name.Trim
            Block = Block.Trim
            If Block = "" Then Block = DefaultBlock
            If VarExists(Block, Name) Then Return Blocks(Block).Variables(Name).Value
            Return ""
        End Get
        Set(ByVal value As String)
            Name = Name.Trim
            Block = Block.Trim
            Try
                If Block = "" Then Block = DefaultBlock
                If VarExists(Block, Name) Then
                    ' aV is a copy, so the old entry is removed and the copy reinserted at its
                    ' position, found case-insensitively among non-comments. Example: with entries
                    ' [comment, x, y], setting x finds i=2 and leaves count 2 after removal, so it
                    ' goes back before position 2; setting y finds i=3 > 2, so it is appended.
                    Dim aV As aVar = Blocks(Block).Variables(Name)
                    Dim i As Integer = 1
                    aV.Value = value
                    Do Until Not Blocks(Block).Variables(i).isComment AndAlso Blocks(Block).Variables(i).Name.ToLower = Name.ToLower
                        i = i + 1
                    Loop
                    Blocks(Block).Variables.Remove(i)
                    If i > Blocks(Block).Variables.Count Then
                        Blocks(Block).Variables.Add(aV, aV.Name)
                    Else
                        Blocks(Block).Variables.Add(aV, aV.Name, i)
                    End If
                Else
                    ' New keys go to the end of their block, creating the block at the end if
                    ' needed.
                    AddVariable(Block, Name, value)
                End If
            Catch
            End Try
        End Set
    End Property
    Public ReadOnly Property VariableBool(ByVal Block As String, ByVal Name As String) As Boolean
        Get
            Return (LCase(Variable(Block, Name)) = "true")
        End Get
    End Property
    Public ReadOnly Property VariableInteger(ByVal Block As String, ByVal Name As String) As Integer
        Get
            Return String2Integer(Variable(Block, Name), 0)
        End Get
    End Property
    Public ReadOnly Property VariableFloat(ByVal Block As String, ByVal Name As String) As Single
        Get
            Return String2Single(Variable(Block, Name), True, 0.0F)
        End Get
    End Property

#Region "Loader / Saver"
    Public Sub New()
        Clean()
    End Sub
    Public Sub New(ByVal Filename As String)
        If System.IO.File.Exists(Filename) Then
            Load(Filename)
        Else
            Clean()
            ActFilename = Filename
        End If
    End Sub
    Public Sub Load(ByVal Filename As String)
        FromFile(Filename)
    End Sub
    Public Sub FromFile(ByVal Filename As String)
        Dim theReader As System.IO.StreamReader

        ActFilename = Filename

        ' The filename is kept even for a missing file, so a later Save() creates it, and the
        ' current content stays as it was.
        If Not System.IO.File.Exists(Filename) Then Exit Sub
        theReader = System.IO.File.OpenText(Filename)
        FromReader(theReader)
        ' Repeated because FromReader calls Clean, which blanks the filename.
        ActFilename = Filename

        theReader.Close()
    End Sub
    ''' <summary>
    ''' Clean inside FromReader blanks the filename, so Save then needs one passed.
    ''' </summary>
    Public Sub FromString(ByVal SourceString As String)
        Dim theReader As System.IO.StringReader
        theReader = New System.IO.StringReader(SourceString)
        FromReader(theReader)
        theReader.Close()
    End Sub
    Public Sub FromReader(ByVal theReader As System.IO.TextReader)
        Dim CurrentBlock As String = DefaultBlock
        Dim Text As String
        Dim EqualsPos As Integer
        Clean()
        Do While theReader.Peek() >= 0
            Text = theReader.ReadLine()
            EqualsPos = InStr(Text, "=")
            ' Lines starting with // or ; are comments; bracketed text without = opens a block;
            ' otherwise a line is split at its first =; other non-blank lines stay as comments and
            ' blank ones are dropped. Example: 'key = a=b' has its first = at 5, giving key 'key'
            ' and value 'a=b' once trimmed.
            If Left(Text, 2) = "//" Then
                'Comment
                AddComment(CurrentBlock, Text)
            ElseIf Left(Text, 1) = ";" Then
                'Comment
                AddComment(CurrentBlock, Text)
            ElseIf GetContent(Text, "[", "]", 1, 1) <> "" And EqualsPos = 0 Then
                'aha! this is a block!
                CurrentBlock = GetContent(Text, "[", "]", 1, 1)
                ' A repeated header reselects the existing block, so its later entries are
                ' appended there.
                AddBlock(CurrentBlock)
            ElseIf EqualsPos > 0 Then
                'This is an attribute
                AddVariable(CurrentBlock, Mid(Text, 1, EqualsPos - 1), Mid(Text, EqualsPos + 1))
            ElseIf Text.Trim <> "" Then
                AddComment(CurrentBlock, Text)
            End If
        Loop
    End Sub
    ''' <summary>
    ''' An empty argument reuses the remembered filename; otherwise the given one is remembered.
    ''' </summary>
    Public Sub Save(Optional ByVal Filename As String = "")
        If Filename = "" Then
            Filename = ActFilename
        Else
            ActFilename = Filename
        End If
        Text2File(Text, Filename, False)
    End Sub
    ''' <summary>
    ''' The default block gets no header, blocks are separated by an empty line and comments are
    ''' written verbatim; entries come out as name=value, so spacing around = and blank lines in the
    ''' source are not kept.
    ''' </summary>
    Public ReadOnly Property Text() As String
        Get
            Dim aB As aBlock
            Dim Temp As String
            Dim aV As aVar
            For Each aB In Blocks
                If Temp <> "" Then Temp = Temp & vbNewLine
                If aB.Name <> DefaultBlock Then
                    Temp = Temp & "[" & aB.Name & "]" & vbNewLine
                End If
                For Each aV In aB.Variables
                    If aV.isComment Then
                        Temp = Temp & aV.Name & vbNewLine
                    Else
                        Temp = Temp & aV.Name & "=" & aV.Value & vbNewLine
                    End If
                Next
            Next
            Return Temp
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return ActFilename
    End Function
#End Region
    ''' <summary>
    ''' Existing names are left alone, so adding twice is harmless.
    ''' </summary>
    Public Sub AddBlock(ByVal Name As String)
        Name = Name.Trim
        If Name = "" Then Name = DefaultBlock
        If BlockExists(Name) Then Exit Sub
        Dim b As aBlock
        b.Name = Name
        b.Initialize()
        b.ID = Blocks.Count + 1
        Blocks.Add(b, Name)
    End Sub
    Public Sub AddVariable(ByVal BlockName As String, ByVal Name As String, Optional ByVal Value As String = "")
        BlockName = BlockName.Trim
        Name = Name.Trim
        If BlockName = "" Then BlockName = DefaultBlock
        If Not BlockExists(BlockName) Then AddBlock(BlockName)
        ' An existing key keeps its value, so on load the first duplicate wins; only the Variable
        ' setter changes values.
        If VarExists(BlockName, Name) Then Exit Sub

        Dim aV As aVar
        aV.Name = Name
        aV.Value = Value.Trim
        aV.isComment = False
        aV.ID = Blocks(BlockName).Variables.Count + 1
        Blocks(BlockName).Variables.Add(aV, Name)
    End Sub
    Public Sub AddComment(ByVal BlockName As String, ByVal Text As String)
        BlockName = BlockName.Trim
        If BlockName = "" Then BlockName = DefaultBlock
        If Not BlockExists(BlockName) Then AddBlock(BlockName)

        Dim aV As aVar

        aV.Name = Text
        aV.isComment = True
        ' Added without a key, so duplicates are allowed and only a positional search like
        ' DeleteComment's finds them.
        Blocks(BlockName).Variables.Add(aV)
    End Sub
    Public Sub DeleteBlock(ByVal Name As String)
        Name = Name.Trim
        If Name = "" Or Name = DefaultBlock Then Exit Sub
        If Not BlockExists(Name) Then Exit Sub
        Blocks.Remove(Name)
    End Sub
    Public Sub DeleteVariable(ByVal Block As String, ByVal Name As String)
        Name = Name.Trim
        Block = Block.Trim
        If Name = "" Then Exit Sub
        If Block = "" Then Block = DefaultBlock
        If Not VarExists(Block, Name) Then Exit Sub
        ' Removal by key never touches comments, which have none.
        Blocks(Block).Variables.Remove(Name)
    End Sub
    Public Sub DeleteComment(ByVal Block As String, ByVal CommentContent As String)
        Dim i As Integer
        ' Only the first comment matching exactly, case and spacing included, is removed; exiting
        ' right after Remove avoids indexing past the shortened collection.
        If CommentContent = "" Then Exit Sub
        Block = Block.Trim
        If Block = "" Then Block = DefaultBlock
        If Not BlockExists(Block) Then Exit Sub

        For i = 1 To Blocks(Block).Variables.Count
            If Blocks(Block).Variables(i).isComment Then
                If Blocks(Block).Variables(i).Name = CommentContent Then _
                    Blocks(Block).Variables.Remove(i) : Exit Sub
            End If
        Next i
    End Sub
    Public Function GetBlocks() As String()
        Dim i As Integer
        ' The default block is listed as an empty string, which the lookup methods map back to it.
        Dim Result(Blocks.Count - 1) As String
        For i = 0 To Blocks.Count - 1
            If Blocks(i + 1).Name = DefaultBlock Then
                Result(i) = ""
            Else
                Result(i) = Blocks(i + 1).Name
            End If
        Next i
        Return Result
    End Function
    Public Function GetVariables(ByVal Block As String, Optional ByVal IncludingComments As Boolean = False) As String()
        ' A missing block yields an empty array, not Nothing; included comments contribute their
        ' whole line.
        Dim Result(-1) As String
        Dim i As Integer
        Dim MaxIndex As Integer = -1
        Block = Block.Trim
        If Block = "" Then Block = DefaultBlock
        If Not BlockExists(Block) Then Return Result

        For i = 0 To Blocks(Block).Variables.Count - 1
            If IncludingComments Or Not Blocks(Block).Variables(i + 1).isComment Then
                MaxIndex = MaxIndex + 1
                ReDim Preserve Result(MaxIndex)
                Result(MaxIndex) = Blocks(Block).Variables(i + 1).Name
            End If
        Next i
        Return Result
    End Function
    ''' <summary>
    ''' Keys are read as numbers and each value is stored at number minus ListStart. Example: keys
    ''' converting to 1, 2 and 4 with ListStart 1 fill indexes 0, 1 and 3, leaving 2 unset; negative
    ''' indexes are skipped.
    ''' </summary>
    Friend Function BlockList2Array(ByVal BlockName As String, Optional ByVal ListStart As Integer = 1) As String()
        Dim aVariables() As String
        Dim aResult(-1) As String
        Dim aStr As String
        Dim index As Integer
        Dim i As Integer
        If Not BlockExists(BlockName) Then Return aResult

        aVariables = GetVariables(BlockName)
        For i = 0 To UBound(aVariables)
            aStr = aVariables(i)
            index = String2Integer(aStr, 0) - ListStart
            If index < 0 Then Continue For
            If UBound(aResult) < index Then ReDim Preserve aResult(index)
            aResult(index) = Variable(BlockName, aStr)
        Next
        Return aResult
    End Function
    ''' <summary>
    ''' A missing key makes the indexer throw, caught here as False; the lowercase comparison
    ''' ignores case.
    ''' </summary>
    Public Function BlockExists(ByVal Name As String) As Boolean
        Name = Name.Trim
        If Name = "" Then
            Name = DefaultBlock
        End If
        Try
            If Blocks(Name).Name.ToLower = Name.ToLower Then Return True
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns a boxed Boolean, with a missing block or key both giving False.
    ''' </summary>
    Public Function VarExists(ByVal Block As String, ByVal Name As String) As Object
        Name = Name.Trim
        Block = Block.Trim
        If Block = "" Then Block = DefaultBlock
        If Not BlockExists(Block) Then Return False
        Try
            If Blocks(Block).Variables(Name).Name.ToLower = Name.ToLower Then Return True
        Catch
        End Try
        Return False
    End Function
    Public Sub Clean()
        'Delete Blocks
        Dim i As Integer
        ActFilename = ""
        ' Removing item 1 each time works because later items shift down and the loop count is
        ' fixed at entry.
        For i = 1 To Blocks.Count
            Blocks.Remove(1)
        Next
        'Create default block (== Variables out of blocks)
        AddBlock(DefaultBlock)
    End Sub

End Class
End Namespace
