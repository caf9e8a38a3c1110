' Keeps a file's contents as an in-memory byte array that can be loaded from disk, grown by
' appending or inserting values, edited by index and written back whole or in part. The Unloaded
' flag marks the buffer as holding no real data. While it is set, Length reports 0 and the add and
' insert methods start a fresh array rather than growing the old one. Clear sets the flag but
' leaves a one-element placeholder array, which the first append replaces.
Namespace ModManager
Friend Class clsFile

    Private aBytes() As Byte
    ''' <summary>
    ''' Starts True so the parameterless constructor, which never allocates aBytes, still counts as
    ''' empty.
    ''' </summary>
    Private Unloaded As Boolean = True

    Public Filename As String

    Public ReadOnly Property Length() As Integer
        Get
            If Unloaded Then
                Return 0
            End If
            Return UBound(aBytes) + 1
        End Get
    End Property

    Public Sub New(ByVal aFilename As String)
        Load(aFilename)
    End Sub
    Public Sub New()
    End Sub

    Public Function Load(ByVal aFilename As String, Optional ByVal doAdd As Boolean = False) As Boolean

        ' Appending to an empty buffer is handled as a plain load, so the placeholder element from
        ' Clear is not kept in front of the new data.
        If Unloaded Then
            doAdd = False
        End If
        If doAdd = False Then
            Clear()
        End If
        Filename = aFilename

        Dim fh, OldLen As Integer, Buffer() As Byte

        ' Open file for binary reading.
        fh = OpenFileForRead(Filename, False)
        If fh = 0 Then
            MsgBox("File '" & Filename & "' could not be opened!", MsgBoxStyle.Critical, "Error")
            Return False
        End If

        If doAdd = False Then
            ' LOF gives the file size, so the array is sized to the file and FileGet fills it
            ' completely.
            ReDim aBytes(CInt(LOF(fh) - 1))
            Unloaded = False
            FileGet(fh, aBytes)
        Else
            ' For example, 10 bytes held (UBound 9) plus a 4-byte file gives UBound 13, and the
            ' new bytes are copied in starting at index 10.
            OldLen = UBound(aBytes)
            ReDim Buffer(CInt(LOF(fh) - 1))
            ReDim Preserve aBytes(CInt(OldLen + LOF(fh)))
            FileGet(fh, Buffer)
            Array.Copy(Buffer, 0, aBytes, OldLen + 1, Buffer.Length)
        End If
        FileClose(fh)
        Return True
    End Function

    Public Function Save(Optional ByVal aFilename As String = "", Optional ByVal StartOffset As Integer = 0, Optional ByVal aLength As Integer = -1, Optional ByVal KeepOldFile As Boolean = True) As Boolean

        If aFilename <> "" Then
            Filename = aFilename
        End If
        If Filename = "" Then
            MsgBox("You need to specify a Filename!", MsgBoxStyle.Critical, "File Error")
            Return False
        End If

        If aLength = -1 Then
            ' The default length runs from StartOffset to the end; 100 bytes with StartOffset 20
            ' gives 80.
            aLength = UBound(aBytes) - StartOffset + 1
        End If

        If System.IO.File.Exists(Filename) Then
            If KeepOldFile Then
                Dim Pos As Integer
                Dim OldFile As String
                Pos = InStrRev(Filename, ".")
                ' Pos becomes the number of characters after the last dot, and MidLeft receives it
                ' negated before "old" is appended to form the backup name.
                Pos = Len(Filename) - Pos
                OldFile = MidLeft(Filename, -Pos) + "old"
                If System.IO.File.Exists(OldFile) Then
                    System.IO.File.Delete(OldFile)
                End If
                System.IO.File.Move(Filename, OldFile)
            Else
                System.IO.File.Delete(Filename)
            End If
        End If

        Dim fh As Integer
        fh = OpenFileForWrite(Filename)
        If fh = 0 Then
            Return False
        End If

        ' When the range covers the whole buffer the array is written directly; otherwise the
        ' slice is first copied out.
        If StartOffset = 0 And aLength = UBound(aBytes) + 1 Then
            FilePut(fh, aBytes)
        Else
            Dim aBuffer(aLength - 1) As Byte
            Array.Copy(aBytes, StartOffset, aBuffer, 0, aLength)
            FilePut(fh, aBuffer)
        End If

        FileClose(fh)
        Return True
    End Function

    Public Function AddByte(ByVal Value As Byte, Optional ByVal Position As Integer = -1) As Integer

        ' An empty buffer ignores Position and appends; the return value is the index the byte was
        ' given.
        If Unloaded Then
            Position = -1
        End If
        If Position > -1 Then
            InsertByte(Position, Value)
        Else
            Dim Old As Integer
            If Unloaded Then
                Unloaded = False
                Old = 0
                ReDim aBytes(Old)
            Else
                Old = aBytes.Length
                ' Using the old length as the new upper bound grows the array by exactly one slot
                ' at its end.
                ReDim Preserve aBytes(Old)
            End If
            aBytes(Old) = Value
            Position = Old
        End If
        Return Position

    End Function

    Public Sub AddByteArray(ByRef Values() As Byte)

        Dim Old As Integer
        If Unloaded Then
            Unloaded = False
            ReDim aBytes(0)
            Old = -1
        Else
            Old = UBound(aBytes)
        End If

        ReDim Preserve aBytes(Old + Values.Length)
        Array.Copy(Values, 0, aBytes, Old + 1, Values.Length)

    End Sub

    Public Sub AddShort(ByVal Value As Short)
        Dim aBuffer(1) As Byte
        setShort(aBuffer, 0, Value)
        AddByteArray(aBuffer)
    End Sub

    Public Sub AddInteger(ByVal Value As Integer)
        Dim aBuffer(3) As Byte

        setInteger(aBuffer, 0, Value)
        AddByteArray(aBuffer)

    End Sub

    Public Sub AddIntegerTurned(ByVal Value As Integer)
        Dim aBuffer(3) As Byte
        setInteger(aBuffer, 0, Value)
        AddByteArray(TurnArray(aBuffer))
    End Sub

    Public Sub AddString(ByVal Value As String)
        AddByteArray(System.Text.Encoding.ASCII.GetBytes(Value))
    End Sub

    Public Sub InsertByte(ByVal Position As Integer, Optional ByVal Value As Byte = 0, Optional ByVal Amount As Integer = 1)

        Dim aBuffer() As Byte, x As Integer, AllNew As Boolean

        If Unloaded Then
            Position = 0
        End If
        ' Front insert: a new array gets Amount copies of Value first, then the old data shifted
        ' right by Amount; 5 bytes with Amount 2 become 7, with the old bytes starting at index 2.
        If Position = 0 Then
            AllNew = Unloaded
            If Unloaded Then
                Unloaded = False
                ReDim aBuffer(Amount - 1)
            Else
                ReDim Preserve aBuffer(UBound(aBytes) + Amount)
            End If
            For x = 0 To Amount - 1
                aBuffer(Position + x) = Value
            Next x
            If Not AllNew Then
                Array.Copy(aBytes, 0, aBuffer, Amount, aBytes.Length)
            End If
            aBytes = aBuffer
        ElseIf Position <= UBound(aBytes) Then
            Dim aBuffer2(0 To UBound(aBytes) + Amount) As Byte
            Array.Copy(aBytes, 0, aBuffer2, 0, Position)
            For x = 0 To Amount - 1
                aBuffer2(Position + x) = Value
            Next x
            ' For example, 5 bytes, Position 2, Amount 3: indices 0–1 are kept, 2–4 are filled
            ' with Value, and the old bytes at 2–4 move to 5–7.
            Array.Copy(aBytes, Position, aBuffer2, Position + Amount, UBound(aBytes) - (Position - 1))
            aBytes = aBuffer2
        Else
            ' Positions past the end turn into Amount single-byte appends.
            For x = 1 To Amount
                AddByte(Value)
            Next x
        End If

    End Sub

    Public Sub DelByte(ByVal Position As Integer, Optional ByVal Amount As Integer = 1)

        Dim aBuffer(UBound(aBytes) - Amount) As Byte
        Array.Copy(aBytes, 0, aBuffer, 0, Position)
        ' For example, 10 bytes, Position 3, Amount 2: the result has 8 bytes, indices 0–2 are
        ' kept and old indices 5–9 move to 3–7.
        Array.Copy(aBytes, Position + Amount, aBuffer, Position, UBound(aBytes) - (Position - 1) - Amount)
        aBytes = aBuffer

    End Sub

    ''' <summary>
    ''' As the default property, an instance can be indexed directly; out-of-range positions fail as
    ''' ordinary array access.
    ''' </summary>
    Default Public Property Bytes(ByVal Position As Integer) As Byte
        Get
            Return aBytes(Position)
        End Get
        Set(ByVal Value As Byte)
            aBytes(Position) = Value
        End Set
    End Property

    Public Sub Clear()
        Unloaded = True
        ReDim aBytes(0)
    End Sub

    Public Function getBytes() As Byte()
        ' The caller gets this object's own array, so writes through it change the buffer; after
        ' Clear it still holds the one placeholder element even though Length is 0.
        Return aBytes
    End Function

End Class
End Namespace
