Imports System.Windows.Forms
Imports System.Windows.Forms.Integration
Imports dotNetRefManager.Utils.FromZRX

'The dialog that hosts findAndreplaceDlg

Public Class findAndreplaceDlgCon
    Inherits Form
    ''' <summary>
    ''' This host is created with the form and is public, so editPathsDlgCon can copy it into
    ''' EditHost: VB runs a derived class's field initializers after this base constructor, when the
    ''' host already exists.
    ''' </summary>
    Public ReplaceHost As New ElementHost With {.Dock = DockStyle.Fill}

    Public Sub New()
        Text = LoadRes(287, "Find and Replace")
        ClientSize = New System.Drawing.Size(420, 180)
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        Controls.Add(ReplaceHost)
    End Sub
End Class
