Namespace _220_modmanager
    ' The folder picker btnBrowseServer_Click uses: shows a folder browser and gives the chosen folder.
    Public Class OpenFolderDialog
        Implements IDisposable
        Private ReadOnly dialog As New FolderBrowserDialog()

        Public ReadOnly Property Folder As String
            Get
                Return dialog.SelectedPath
            End Get
        End Property

        Public Function ShowDialog(owner As IWin32Window) As DialogResult
            Return dialog.ShowDialog(owner)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            dialog.Dispose()
        End Sub
    End Class
End Namespace
