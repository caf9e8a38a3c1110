' Reads, writes and deletes Windows registry values and keys named by one path string whose first
' segment is the hive, such as "HKCU\Software\App". Each operation goes through OpenRegKey, which
' splits off the hive, opens the subkey and, for writable access, creates it if missing. Callers
' close each key they open. Boolean settings are stored as strings and read back by comparing them
' with "true".
Option Explicit On
Option Strict On

Imports Microsoft.Win32

Namespace ModManager
Friend Module modRegistry

    Friend Property RegKey(ByVal RegPath As String, ByVal RegValue As String) As String
        Get
            Dim regkeytmp As RegistryKey = OpenRegKey(RegPath, False)
            ' A missing key or value reads as an empty string rather than Nothing. CStr of an
            ' absent value gives Nothing, which is normalised below.
            RegKey = ""
            If regkeytmp IsNot Nothing Then
                RegKey = CStr(regkeytmp.GetValue(RegValue))
                regkeytmp.Close()
            End If
            If RegKey Is Nothing Then RegKey = ""
        End Get
        Set(ByVal Value As String)
            ' Opened writable, so writing to a missing key creates that key first.
            Dim regkeytmp As RegistryKey = OpenRegKey(RegPath)
            If regkeytmp IsNot Nothing Then
                regkeytmp.SetValue(RegValue, Value)
                regkeytmp.Close()
            End If
        End Set
    End Property

    ' Registry entries
    Friend Property RegKeyBool(ByVal RegPath As String, ByVal RegValue As String) As Boolean
        Get
            ' The comparison ignores case, so any other text, including an empty string, reads as
            ' False.
            Return LCase(RegKey(RegPath, RegValue)) = "true"
        End Get
        Set(ByVal Value As Boolean)
            RegKey(RegPath, RegValue) = BoolToStr(Value)
        End Set
    End Property

    Friend Sub DeleteRegKey(ByVal RegPath As String, ByVal RegValue As String)
        Dim regkeytmp As RegistryKey = OpenRegKey(RegPath)
        If regkeytmp IsNot Nothing Then
            regkeytmp.DeleteValue(RegValue, False)
            regkeytmp.Close()
        End If
    End Sub

    Friend Sub DeleteRegKey(ByVal RegPath As String)
        Dim regkeytmp As RegistryKey = OpenRegKey(RegPath)
        Dim x As Integer
        Dim SubKeyName As String, SubkeyPath As String

        If regkeytmp Is Nothing Then Exit Sub
        ' The key is opened only to confirm it can be reached, and is closed before its parent is
        ' opened.
        regkeytmp.Close()

        ' Trailing backslashes are stripped so LastIndexOf finds the separator before the last
        ' name. For example, "HKCU\Software\App\" gives SubKeyName "App" and SubkeyPath
        ' "HKCU\Software".
        While (RegPath.EndsWith("\"))
            RegPath = RegPath.Substring(0, RegPath.Length - 1)
        End While
        x = RegPath.LastIndexOf("\")

        SubKeyName = RegPath.Substring(x + 1)
        SubkeyPath = RegPath.Substring(0, x)
        While (SubkeyPath.EndsWith("\"))
            SubkeyPath = SubkeyPath.Substring(0, SubkeyPath.Length - 1)
        End While

        ' The backslash is re-appended so a bare hive such as "HKCU" still has the separator
        ' OpenRegKey needs. DeleteSubKeyTree removes the named key together with all its subkeys.
        Dim regkeytmp2 As RegistryKey = OpenRegKey(SubkeyPath & "\")
        If regkeytmp2 IsNot Nothing Then
            regkeytmp2.DeleteSubKeyTree(SubKeyName)
            regkeytmp2.Close()
        End If
    End Sub

    Friend Function OpenRegKey(ByVal RegPath As String, Optional ByVal Writable As Boolean = True) As RegistryKey
        Dim treeStr As String

        OpenRegKey = Nothing

        ' InStr is 1-based and the path must contain a backslash. For "HKLM\\Software", TreePos is
        ' 5, treeStr is "HKLM", and the doubled backslash is skipped, leaving "Software".
        Dim TreePos As Integer = InStr(RegPath, "\")
        treeStr = Mid(RegPath, 1, TreePos - 1)
        If Mid(RegPath, TreePos + 1, 1) = "\" Then
            RegPath = Mid(RegPath, TreePos + 2)
        Else
            RegPath = Mid(RegPath, TreePos + 1)
        End If

        ' Hive names match regardless of case. An unrecognised hive leaves the result Nothing.
        Select Case UCase(treeStr)
            Case "HKLM", "HKEY_LOCAL_MACHINE"
                OpenRegKey = Registry.LocalMachine.OpenSubKey(RegPath, Writable)
                ' CreateSubKey runs only when writable access is requested, so read-only lookups
                ' never create keys.
                If OpenRegKey Is Nothing And Writable = True Then OpenRegKey = Registry.LocalMachine.CreateSubKey(RegPath)
            Case "HKUS", "HKEY_USER", "HKEY_USERS"
                OpenRegKey = Registry.Users.OpenSubKey(RegPath, Writable)
                If OpenRegKey Is Nothing And Writable = True Then OpenRegKey = Registry.Users.CreateSubKey(RegPath)
            Case "HKCU", "HKEY_CURRENT_USER"
                OpenRegKey = Registry.CurrentUser.OpenSubKey(RegPath, Writable)
                If OpenRegKey Is Nothing And Writable = True Then OpenRegKey = Registry.CurrentUser.CreateSubKey(RegPath)
            Case "HKCR", "HKEY_CLASSES_ROOT"
                OpenRegKey = Registry.ClassesRoot.OpenSubKey(RegPath, Writable)
                If OpenRegKey Is Nothing And Writable = True Then OpenRegKey = Registry.ClassesRoot.CreateSubKey(RegPath)
        End Select
        'OpenRegKey is Nothing if the key wasn't found and couldn't be
        'created (or Writable = False).
        Return OpenRegKey
    End Function

    Friend Function RegKeyExists(ByVal RegPath As String) As Boolean
        ' Opened read-only, so checking whether a key exists never creates it.
        Dim regkeytmp As RegistryKey = OpenRegKey(RegPath, False)
        If regkeytmp Is Nothing Then Return False
        regkeytmp.Close()
        Return True
    End Function

End Module
End Namespace
