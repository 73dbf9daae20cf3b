' Provides the content of a dialog that asks for two existing folders, one to find in saved paths
' and one to replace it with. The constructor sets the labels from LoadRes by numeric resource id.
' Replace All checks both paths, copies them into the public RfolderPath and OfolderPath fields,
' sets the hosting Replace_Container's DialogResult to OK and closes it. Cancel only closes the
' container, so callers read the two fields after an OK result.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Windows.Forms.Integration
Imports System.Windows.Media.Animation
Imports System.IO
Imports dotNetRefManager.Utils.FromZRX

'Find and replace Dlg

Partial Public Class findAndreplaceDlg
    Inherits System.Windows.Controls.UserControl
    ''' <summary>
    ''' The hosting code must assign this before any button is clicked, since Replace All and Cancel
    ''' use it without a Nothing check.
    ''' </summary>
    Public Replace_Container As findAndreplaceDlgCon
    Public RfolderPath As String
    Public OfolderPath As String

    Private Sub initRes()
        tbFind.Text = LoadRes(303, "Find saved path:")
        tbReplace.Text = LoadRes(304, "Replace with:")
        Replace_All.Content = LoadRes(305, "Replace All")
        Cancel.Content = LoadRes(143, "Cancel")
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        initRes()
    End Sub

    Private Sub Replace_All_Click(sender As Object, e As RoutedEventArgs) Handles Replace_All.Click
        ' Both fields are written before validation, so after a failed attempt they still hold the
        ' rejected text.
        RfolderPath = ReplacePath.Text
        OfolderPath = FindPath.Text
        ' The dialog closes with OK only when both boxes are non-empty and both name existing
        ' directories. Otherwise a message box says which check failed and the dialog stays open.
        If RfolderPath <> "" And OfolderPath <> "" Then
            If System.IO.Directory.Exists(RfolderPath) And System.IO.Directory.Exists(OfolderPath) Then
                Replace_Container.DialogResult = DialogResult.OK
                Replace_Container.Close()
            Else
                MsgBox(LoadRes(297, "Specified path is not existed."), MsgBoxStyle.OkOnly, LoadRes(306, "Reference Manager"))
            End If
        Else
            MsgBox(LoadRes(298, "Please specify the path!"), MsgBoxStyle.OkOnly, LoadRes(306, "Reference Manager"))
        End If
    End Sub

    Private Sub BrowseFind_Click(sender As Object, e As RoutedEventArgs) Handles BrowseFind.Click
        Dim fd As New FolderBrowserDialog()
        fd.Description = LoadRes(299, "Browse for Folder")
        fd.ShowNewFolderButton = False
        ' Opens the browser at the folder already typed, if there is one, and otherwise at the
        ' desktop root.
        If FindPath.Text <> "" Then
            fd.SelectedPath = FindPath.Text
        Else
            fd.RootFolder = Environment.SpecialFolder.Desktop
        End If
        If fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim fileP As String = fd.SelectedPath
            If fileP <> "" Then
                FindPath.Text = fileP
            End If
        End If

    End Sub

    Private Sub BrowseReplace_Click(sender As Object, e As RoutedEventArgs) Handles BrowseReplace.Click
        Dim fd As New FolderBrowserDialog()
        fd.Description = LoadRes(299, "Browse for Folder")
        fd.ShowNewFolderButton = False
        ' Unlike BrowseFind, this always starts at the desktop, whatever ReplacePath already
        ' holds.
        fd.RootFolder = Environment.SpecialFolder.Desktop
        If fd.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim fileP As String = fd.SelectedPath
            If fileP <> "" Then
                ReplacePath.Text = fileP
            End If
        End If

    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs) Handles Cancel.Click
        Replace_Container.Close()
    End Sub
End Class
