' Stand-in for the CAD host's file dialog (the host is not to be had here): it hands on to the
' WinForms OpenFileDialog.
Imports System.Windows.Forms

Namespace ZwSoft.ZwCAD.Windows
    Public Class OpenFileDialog
        <Flags>
        Public Enum OpenFileDialogFlags
            AllowMultiple = 1
        End Enum

        Private ReadOnly dialog As New System.Windows.Forms.OpenFileDialog()

        Public Sub New(ByVal title As String, ByVal defaultName As String, ByVal extension As String, ByVal dialogName As String, ByVal flags As OpenFileDialogFlags)
            dialog.Title = title
            dialog.FileName = defaultName
            dialog.Filter = String.Format("*.{0}|*.{0}", extension)
            dialog.Multiselect = flags.HasFlag(OpenFileDialogFlags.AllowMultiple)
        End Sub

        Public Function ShowDialog() As DialogResult
            Return dialog.ShowDialog()
        End Function

        Public Function GetFilenames() As String()
            Return dialog.FileNames
        End Function
    End Class
End Namespace
