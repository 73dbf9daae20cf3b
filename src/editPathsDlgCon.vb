Imports System.Windows.Forms.Integration
Imports dotNetRefManager.Utils.FromZRX

'The dialog that hosts editPathsDlg: the same dialog as findAndreplaceDlgCon, with its own caption

Public Class editPathsDlgCon
    Inherits findAndreplaceDlgCon
    Public EditHost As ElementHost = ReplaceHost

    Public Sub New()
        Text = LoadRes(286, "Edit Selected Paths")
    End Sub
End Class
