' Shows a small wait window centred over a parent form. It pumps messages with DoEvents so the
' window repaints during long work on the UI thread.
Namespace ModManager
Public Class frmWait
    Dim MyParent As Form

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub New(ByRef Parent As Form)
        Me.New()
        MyParent = Parent
    End Sub

    Public Overloads Sub Show()
        Me.Top = MyParent.Top + (MyParent.Height - Me.Height) / 2
        Me.Left = MyParent.Left + (MyParent.Width - Me.Width) / 2
        MyBase.Show()
        Focus()
        Application.DoEvents()
    End Sub
    ''' <summary>
    ''' This ShowDialog shows the window non-modally and returns at once.
    ''' </summary>
    Public Overloads Sub ShowDialog()
        Me.Show()
    End Sub
    Private Sub frmWait_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Application.DoEvents()
    End Sub
    Public Sub SetDynamic(ByVal Text As String)
        lblDynamic.Text = Text
        Me.Refresh()
        Focus()
        Application.DoEvents()
    End Sub

End Class
End Namespace
