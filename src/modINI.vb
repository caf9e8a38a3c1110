' Gives one-call read and write access to a single INI setting by loading the whole file through
' clsINIFile on every access, with no caching between calls.
Namespace ModManager
''' <summary>
''' Provides static access to read and write to INI files
''' </summary>
Partial Friend Module modINI
    Friend Property INIVariable(ByVal INIPath As String, ByVal Attrib As String, Optional ByVal Block As String = "") As String
        Get
            Return GetINIVar(INIPath, Block, Attrib)
        End Get
        Set(ByVal value As String)
            SetINIVar(INIPath, Block, Attrib, value)
        End Set
    End Property
    Friend Property INIVariableBool(ByVal INIPath As String, ByVal Attrib As String, Optional ByVal Block As String = "") As Boolean
        Get
            Return (LCase(GetINIVar(INIPath, Block, Attrib)) = "true")
        End Get
        Set(ByVal value As Boolean)
            ' Writes True or False, which the getter reads back case-insensitively.
            SetINIVar(INIPath, Block, Attrib, value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' A missing file reads as an empty string without creating it.
    ''' </summary>
    Private Function GetINIVar(ByVal INIPath As String, ByVal Block As String, ByVal Attrib As String) As String
        If IO.File.Exists(INIPath) Then
            Return (New clsINIFile(INIPath)).Variable(Block, Attrib)
        End If
        Return ""
    End Function

    Private Sub SetINIVar(ByVal INIPath As String, ByVal Block As String, ByVal Attrib As String, ByVal Value As String)
        ' A missing file is created with just this setting.
        Dim INIFile As New clsINIFile
        ' Saving rewrites the whole file from its parsed form, so formatting not kept by Text is
        ' lost.
        If IO.File.Exists(INIPath) Then INIFile.Load(INIPath)
        INIFile.Variable(Block, Attrib) = Value
        INIFile.Save(INIPath)
    End Sub
End Module
End Namespace
