' Wraps one mutable string in a reference object whose ToString returns that string.
Namespace ModManager
Friend Class StringClass
    Public Value As String

    Sub New(Optional ByVal Value As String = "")
        Me.Value = Value
    End Sub

    Public Overrides Function ToString() As String
        Return Me.Value
    End Function
End Class
End Namespace
