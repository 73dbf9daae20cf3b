' Asks for the new saved path for the selected references, inside the editPathsDlgCon window.
' Browse fills the path box from a folder picker. OK checks the input, then closes the window with
' DialogResult.OK. The caller reads folderPath and bAppFromFoundPath after that. Edit_Container
' must be set before OK or Cancel is clicked.
Imports System.Windows
Imports System.Windows.Forms
Imports System.IO
Imports dotNetRefManager.Utils.FromZRX

'Edit selected paths Dlg

Partial Public Class editPathsDlg
    Inherits System.Windows.Controls.UserControl
    Public Edit_Container As editPathsDlgCon
    Public folderPath As String
    Public bAppFromFoundPath As Boolean

    Private Sub initRes()
        tbPath.Text = LoadRes(300, "New saved path:")
        FromFoundPath.Content = LoadRes(301, "Use each reference's found path")
        OK.Content = LoadRes(302, "OK")
        Cancel.Content = LoadRes(143, "Cancel")
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        initRes()
    End Sub

    ''' <summary>
    ''' The path is checked only when each row does not take its found path instead.
    ''' </summary>
    Private Sub OK_Click(sender As Object, e As RoutedEventArgs) Handles OK.Click
        folderPath = TarPath.Text
        bAppFromFoundPath = CBool(FromFoundPath.IsChecked)
        ' The empty check comes before the existence check, so a blank box gets its own message.
        ' Both checks are skipped when each row takes its found path.
        If Not bAppFromFoundPath And folderPath = "" Then
            MsgBox(LoadRes(298, "Please specify the path!"), MsgBoxStyle.OkOnly, LoadRes(306, "Reference Manager"))
        ElseIf Not bAppFromFoundPath And Not Directory.Exists(folderPath) Then
            MsgBox(LoadRes(297, "Specified path is not existed."), MsgBoxStyle.OkOnly, LoadRes(306, "Reference Manager"))
        Else
            ' Only this branch sets OK, so Cancel leaves the window's result as it was.
            Edit_Container.DialogResult = DialogResult.OK
            Edit_Container.Close()
        End If
    End Sub

    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs) Handles Browse.Click
        Dim fd As New FolderBrowserDialog()
        fd.Description = LoadRes(299, "Browse for Folder")
        fd.ShowNewFolderButton = False
        ' Opens the picker at the typed path, so browsing again starts where the last choice left
        ' off.
        fd.SelectedPath = TarPath.Text
        If fd.ShowDialog() = DialogResult.OK AndAlso fd.SelectedPath <> "" Then
            TarPath.Text = fd.SelectedPath
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        Edit_Container.Close()
    End Sub
End Class
