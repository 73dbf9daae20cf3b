' Lists the external files that drawings depend on and lets the user repoint them. Drawings the
' user picks are read as side databases, and their images, plot configurations, plot styles,
' fonts, shapes and xrefs become ObjectDatas rows in AllList. Matching PropertyNodeItem nodes go
' into the flat treeViewItems list; each node is linked to its parent through Parent and numbered
' from the shared counter n. ShowTreeView turns that flat list (drawing view), or a list regrouped
' from AllList by type (reference view), into the nested tree bound to tvProperties, and selecting
' a node filters AllList into the list view. Path edits only change rows in memory and set CFlag;
' applyAllChanges later opens each affected host drawing, writes the new paths and saves it, while
' AddedFiles holds the upper-cased path of every drawing already read, which stops repeats and
' ends the recursion through nested xrefs.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports ZwSoft.ZwCAD.ApplicationServices
Imports ZwSoft.ZwCAD.DatabaseServices
Imports ZwSoft.ZwCAD.Geometry
Imports ZwSoft.ZwCAD.EditorInput
Imports Forms = System.Windows.Forms
Imports System.Windows.Threading
Imports ZWCAD
Imports MessageBox = System.Windows.MessageBox
Imports MessageBoxButton = System.Windows.MessageBoxButton
Imports MessageBoxResult = System.Windows.MessageBoxResult
Imports dotNetRefManager.Utils
Imports dotNetRefManager.Utils.FromZRX
Imports System.Text
Imports dotNetRefManager.XmlObjectData
Imports DialogResult = System.Windows.Forms.DialogResult
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Window code-behind whose handlers share AllList, treeViewItems, AddedFiles and the ID counter n.
''' Any new code that adds nodes must take its IDs from n and put its rows into AllList, so that the
''' tree and the list view stay in step.
''' </summary>
Public Class RefWindow
    Public m_Container As FormContainer
#Region "Windows API"
    ''' <summary>
    ''' Used by Properties_Click to open the shell's Properties sheet for a drawing file. The
    ''' structure is passed ByRef so the shell can fill in hInstApp and hProcess on return.
    ''' </summary>
    <DllImport("Shell32", CharSet:=CharSet.Auto, SetLastError:=True)>
    Public Shared Function ShellExecuteEx(ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean
    End Function

    ''' <summary>
    ''' Field order and types mirror the native SHELLEXECUTEINFO layout, so the fields must not be
    ''' reordered. With CharSet.Auto on the call, the LPTStr strings marshal as wide strings on
    ''' current Windows.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure SHELLEXECUTEINFO
        Public cbSize As Integer
        Public fMask As Integer
        Public hwnd As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)> Public lpVerb As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpFile As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpParameters As String
        <MarshalAs(UnmanagedType.LPTStr)> Public lpDirectory As String
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        <MarshalAs(UnmanagedType.LPTStr)> Public lpClass As String
        Public hkeyClass As IntPtr
        Public dwHotKey As Integer
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Structure

    ''' <summary>
    ''' SW_SHOW and the three SEE_MASK flags are combined in Properties_Click. INVOKEIDLIST lets the
    ''' shell run a verb such as properties from the item's shell menu, and FLAG_NO_UI suppresses
    ''' the shell's error dialogs.
    ''' </summary>
    Public Const SW_SHOW As Short = 5
    Public Const SEE_MASK_NOCLOSEPROCESS As Short = &H40
    Public Const SEE_MASK_INVOKEIDLIST As Short = &HC
    Public Const SEE_MASK_FLAG_NO_UI As Short = &H400
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' True shows the drawing tree, with drawings and their reference categories. False shows the
    ''' reference tree grouped by type. Change it through ViewFlag so the menu check marks follow.
    ''' </summary>
    Private m_ViewFlag As Boolean = True
    ''' <summary>
    ''' When True, drawing nodes are labelled with their full path; otherwise they show the file
    ''' name only. It only has an effect in the drawing view.
    ''' </summary>
    Private m_ShowFlag As Boolean = True

    ''' <summary>
    ''' Holds one row per reference found in an added drawing, with its type, status, saved and
    ''' found paths, host drawing and the flags CFlag, IsLoaded and IsCircle. Every list-view filter
    ''' and both report formats read from this collection.
    ''' </summary>
    Public AllList As New ObservableCollection(Of ObjectDatas)
    ''' <summary>
    ''' Flat list of the stored tree nodes. The hierarchy exists only through each node's Parent and
    ''' ID, and ShowTreeView rebuilds nested copies from it. Item 0 is the All Drawings node added
    ''' by InitTreeView.
    ''' </summary>
    Private treeViewItems As New ObservableCollection(Of PropertyNodeItem)
    '记录PropertyNodeItem的ID
    Private AddedFiles As New ObservableCollection(Of String)
    '记录已经添加过的file
    Private n As Integer = 1
    ''' <summary>
    ''' Tree container under the most recent right-click, set in
    ''' tvProperties_PreviewMouseRightButtonDown. The branch expand and collapse menu handlers use
    ''' it, and it stays Nothing until the first right-click on a node.
    ''' </summary>
    Private selectedTreeViewItem As TreeViewItem
    ''' <summary>
    ''' Setting ViewFlag also updates the view check marks in all four context menus. It does not
    ''' rebuild the tree, so every caller follows it with ShowTreeView.
    ''' </summary>
    Public Property ViewFlag As Boolean
        Get
            Return m_ViewFlag
        End Get
        Set(ByVal value As Boolean)
            m_ViewFlag = value
            setCheckedWithViewFlag(value)
        End Set
    End Property
    ''' <summary>
    ''' Works like ViewFlag: the setter syncs the Show full path check mark, and the caller must
    ''' call ShowTreeView before the labels change.
    ''' </summary>
    Public Property ShowFlag As Boolean
        Get
            Return m_ShowFlag
        End Get
        Set(ByVal value As Boolean)
            m_ShowFlag = value
            setCheckedWithShowFlag(value)
        End Set
    End Property

#End Region

#Region "initiate Contextmenu"
    ''' <summary>
    ''' Fills the toolbar buttons, list columns and context menus with text from LoadRes; each call
    ''' pairs a number with English text. It must run after InitializeComponent, which creates these
    ''' controls and loads the menu resources.
    ''' </summary>
    Private Sub initRes()
        AddDrawing.Content = LoadRes(285, "Add Drawing")
        ExpReport.Content = LoadRes(401, "Export Report")
        editPaths.Content = LoadRes(286, "Edit Selected Paths")
        findAndreplace.Content = LoadRes(287, "Find and Replace")
        applyChanges.Content = LoadRes(288, "Apply Changes")

        colType.Header = LoadRes(289, "Type")
        colStatus.Header = LoadRes(290, "Status")
        colFName.Header = LoadRes(291, "File Name")
        colRName.Header = LoadRes(292, "Reference Name")
        colSPath.Header = LoadRes(293, "Saved Path")
        colFPath.Header = LoadRes(294, "Found Path")
        colHDwg.Header = LoadRes(295, "Host Drawing")
        colHVer.Header = LoadRes(296, "Host Version")

        initNoDWGMenu()
        initDefaultMenu()
        initRootMenu()
        initDrawingMenu()
        initHasChildrenMenu()
    End Sub

    ''' <summary>
    ''' Menu shown when no drawing has been added yet; its only labelled item is Add Drawings.
    ''' </summary>
    Private Sub initNoDWGMenu()
        DirectCast(Resources("NoDWGMenu"), ContextMenu).Items.Item(0).Header = LoadRes(404, "Add Drawings")
    End Sub

    ''' <summary>
    ''' The Items indices used here and in setCheckedWithViewFlag and setCheckedWithShowFlag depend
    ''' on the item order in each ContextMenu resource. Positions this code leaves untouched are 3
    ''' and 6 in this menu. Adding or moving a menu item means updating every index.
    ''' </summary>
    Private Sub initDefaultMenu()
        With DirectCast(Resources("DefaultMenu"), ContextMenu)
            DirectCast(.Items.Item(0), MenuItem).Header = LoadRes(404, "Add Drawings")
            DirectCast(.Items.Item(1), MenuItem).Header = LoadRes(405, "Expand All")
            DirectCast(.Items.Item(2), MenuItem).Header = LoadRes(406, "Collapse All")
            DirectCast(.Items.Item(4), MenuItem).Header = LoadRes(402, "View Drawings")
            DirectCast(.Items.Item(5), MenuItem).Header = LoadRes(400, "View References")
            DirectCast(.Items.Item(7), MenuItem).Header = LoadRes(403, "Show full path in tree")
        End With
    End Sub

    ''' <summary>
    ''' Same layout as DefaultMenu, with Remove All Drawings and the branch commands in front. That
    ''' pushes the two view items to 7 and 8 and the full-path item to 10.
    ''' </summary>
    Private Sub initRootMenu()
        With DirectCast(Resources("RootMenu"), ContextMenu)
            DirectCast(.Items.Item(0), MenuItem).Header = LoadRes(404, "Add Drawings")
            DirectCast(.Items.Item(1), MenuItem).Header = LoadRes(407, "Remove All Drawings")
            DirectCast(.Items.Item(2), MenuItem).Header = LoadRes(408, "Expand Branch")
            DirectCast(.Items.Item(3), MenuItem).Header = LoadRes(409, "Collapse Branch")
            DirectCast(.Items.Item(4), MenuItem).Header = LoadRes(405, "Expand All")
            DirectCast(.Items.Item(5), MenuItem).Header = LoadRes(406, "Collapse All")
            DirectCast(.Items.Item(7), MenuItem).Header = LoadRes(402, "View Drawings")
            DirectCast(.Items.Item(8), MenuItem).Header = LoadRes(400, "View References")
            DirectCast(.Items.Item(10), MenuItem).Header = LoadRes(403, "Show full path in tree")
        End With
    End Sub

    ''' <summary>
    ''' Menu for a drawing node in the drawing view. It is like RootMenu, but has Remove Drawing at
    ''' 1 and Properties... at 12, which opens the shell Properties sheet through Properties_Click.
    ''' </summary>
    Private Sub initDrawingMenu()
        With DirectCast(Resources("DrawingMenu"), ContextMenu)
            DirectCast(.Items.Item(0), MenuItem).Header = LoadRes(404, "Add Drawings")
            DirectCast(.Items.Item(1), MenuItem).Header = LoadRes(410, "Remove Drawing")
            DirectCast(.Items.Item(2), MenuItem).Header = LoadRes(408, "Expand Branch")
            DirectCast(.Items.Item(3), MenuItem).Header = LoadRes(409, "Collapse Branch")
            DirectCast(.Items.Item(4), MenuItem).Header = LoadRes(405, "Expand All")
            DirectCast(.Items.Item(5), MenuItem).Header = LoadRes(406, "Collapse All")
            DirectCast(.Items.Item(7), MenuItem).Header = LoadRes(402, "View Drawings")
            DirectCast(.Items.Item(8), MenuItem).Header = LoadRes(400, "View References")
            DirectCast(.Items.Item(10), MenuItem).Header = LoadRes(403, "Show full path in tree")
            DirectCast(.Items.Item(12), MenuItem).Header = LoadRes(411, "Properties...")
        End With
    End Sub

    ''' <summary>
    ''' Menu for any other node that has children. It has no remove item, so its view items sit at 6
    ''' and 7 and the full-path item at 9.
    ''' </summary>
    Private Sub initHasChildrenMenu()
        With DirectCast(Resources("HasChildrenMenu"), ContextMenu)
            DirectCast(.Items.Item(0), MenuItem).Header = LoadRes(404, "Add Drawings")
            DirectCast(.Items.Item(1), MenuItem).Header = LoadRes(408, "Expand Branch")
            DirectCast(.Items.Item(2), MenuItem).Header = LoadRes(409, "Collapse Branch")
            DirectCast(.Items.Item(3), MenuItem).Header = LoadRes(405, "Expand All")
            DirectCast(.Items.Item(4), MenuItem).Header = LoadRes(406, "Collapse All")
            DirectCast(.Items.Item(6), MenuItem).Header = LoadRes(402, "View Drawings")
            DirectCast(.Items.Item(7), MenuItem).Header = LoadRes(400, "View References")
            DirectCast(.Items.Item(9), MenuItem).Header = LoadRes(403, "Show full path in tree")
        End With
    End Sub

    ''' <summary>
    ''' Checks View Drawings when flag is True and View References otherwise. It enables Show full
    ''' path only in the drawing view, because ShowTreeView applies ShowFlag only there. The indices
    ''' match the ones labelled in the init method of each menu.
    ''' </summary>
    Private Sub setCheckedWithViewFlag(ByVal flag As Boolean)
        With DirectCast(Resources("DefaultMenu"), ContextMenu)
            .Items.Item(4).IsChecked = flag
            .Items.Item(5).IsChecked = Not flag
            .Items.Item(7).IsEnabled = flag
        End With

        With DirectCast(Resources("RootMenu"), ContextMenu)
            .Items.Item(7).IsChecked = flag
            .Items.Item(8).IsChecked = Not flag
            .Items.Item(10).IsEnabled = flag
        End With

        With DirectCast(Resources("DrawingMenu"), ContextMenu)
            .Items.Item(7).IsChecked = flag
            .Items.Item(8).IsChecked = Not flag
            .Items.Item(10).IsEnabled = flag
        End With

        With DirectCast(Resources("HasChildrenMenu"), ContextMenu)
            .Items.Item(6).IsChecked = flag
            .Items.Item(7).IsChecked = Not flag
            .Items.Item(9).IsEnabled = flag
        End With
    End Sub

    ''' <summary>
    ''' Copies ShowFlag onto the Show full path item of each menu. In the reference view the item is
    ''' disabled but still keeps its check state.
    ''' </summary>
    Private Sub setCheckedWithShowFlag(ByVal flag As Boolean)
        DirectCast(Resources("DefaultMenu"), ContextMenu).Items.Item(7).IsChecked = flag
        DirectCast(Resources("RootMenu"), ContextMenu).Items.Item(10).IsChecked = flag
        DirectCast(Resources("DrawingMenu"), ContextMenu).Items.Item(10).IsChecked = flag
        DirectCast(Resources("HasChildrenMenu"), ContextMenu).Items.Item(9).IsChecked = flag
    End Sub
#End Region


    ''' <summary>
    ''' Order matters here. InitializeComponent creates the controls that initRes labels. The
    ''' ViewFlag and ShowFlag setters run even though the fields already hold True, so the menus
    ''' start in step. InitTreeView must add the All Drawings node before ShowTreeView reads
    ''' treeViewItems(0). The report, edit, replace and apply buttons start disabled.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        initRes()

        MetroStyleBusyIndicator.ThreadWork.m_NeedShow = True
        Me.ExpReport.IsEnabled = False
        Me.editPaths.IsEnabled = False
        Me.findAndreplace.IsEnabled = False
        Me.applyChanges.IsEnabled = False

        ViewFlag = True
        ShowFlag = True

        InitTreeView()
        ShowTreeView()
    End Sub

#Region "Add Drawing"

    ''' <summary>
    ''' Creates the All Drawings node with ID n, which is 1 after construction or
    ''' RemoveAllDrawings_Click, and advances n to 2. Its parent is a detached node with ID 0 that
    ''' never enters treeViewItems. Other code recognises the top node by Parent.ID = 0 and drawing
    ''' nodes by Parent.ID = 1.
    ''' </summary>
    Public Sub InitTreeView()
        Dim pRootNode As New PropertyNodeItem()
        pRootNode.ID = 0
        '根节点

        Dim pSubNode As New PropertyNodeItem()
        pSubNode.DisplayName = LoadRes(265, "All Drawings")
        pSubNode.ID = n
        pSubNode.Parent = pRootNode
        pSubNode.IsExpanded = True
        treeViewItems.Add(pSubNode)
        n = n + 1
    End Sub

#Region "Build and Show the TreeView"
    ''' <summary>
    ''' Rebuilds the nested tree and binds it to tvProperties. In the drawing view it first relabels
    ''' drawing nodes according to ShowFlag, then copies treeViewItems into a fresh hierarchy and
    ''' marks circular xrefs. In the reference view it builds a separate flat list from AllList and
    ''' copies that instead. Both paths insert a No drawings added node when the top node would
    ''' otherwise be empty.
    ''' </summary>
    Public Sub ShowTreeView()

        Dim itemList As New ObservableCollection(Of PropertyNodeItem)
        Dim pSubNode As New PropertyNodeItem()

        If ViewFlag Then
            If ShowFlag Then
                For Each item In treeViewItems
                    ' Drawing nodes are those whose parent has ID 1. FullPathStr <> Nothing is
                    ' False for both Nothing and the empty string, so nodes without a path keep
                    ' their label. The relabelling changes the stored nodes, so it lasts until the
                    ' flag changes.
                    If item.Parent.ID = 1 AndAlso item.FullPathStr <> Nothing Then

                        item.DisplayName = item.FullPathStr
                    End If
                Next
            Else
                For Each item In treeViewItems
                    If item.Parent.ID = 1 AndAlso item.FullPathStr <> Nothing Then

                        item.DisplayName = Path.GetFileName(item.FullPathStr)
                    End If
                Next
            End If

            ' The top node is copied rather than reused, so each call starts with fresh Children
            ' collections and children from earlier builds are not added twice.
            pSubNode.DisplayName = treeViewItems.Item(0).DisplayName
            pSubNode.ID = treeViewItems.Item(0).ID
            pSubNode.Parent = treeViewItems.Item(0).Parent
            pSubNode.IsExpanded = True
            ForeachPropertyNode(pSubNode)  ''This is a recursive call

            ' The No drawings added node is stored in treeViewItems with ID 2 without advancing n.
            ' On the next build it appears as a child of ID 1, so at most one is added.
            ' ProcessRefManager removes it before merging the first drawing, which after
            ' InitTreeView also takes ID 2.
            If pSubNode.Children.Count = 0 Then

                Dim item As New PropertyNodeItem
                item.DisplayName = LoadRes(266, "No drawings added")
                item.ID = 2
                item.Parent = pSubNode
                item.IsExpanded = False
                pSubNode.Children.Add(item)

                treeViewItems.Add(item)
            End If
            itemList.Add(pSubNode)
            ' Called only in the drawing view, since the circular-reference marking works on
            ' treeViewItems and the Xrefs category nodes.
            CircleFlag(itemList)

        ElseIf Not ViewFlag Then
            ' Reference view: itemTreeList is rebuilt from AllList on every call with its own IDs,
            ' and its No drawings added node is never stored. This branch therefore leaves
            ' treeViewItems and n untouched.
            Dim itemTreeList As New ObservableCollection(Of PropertyNodeItem)
            BuilditemTreeList(itemTreeList)
            pSubNode.DisplayName = itemTreeList(0).DisplayName
            pSubNode.ID = itemTreeList(0).ID
            pSubNode.Parent = itemTreeList(0).Parent
            pSubNode.IsExpanded = True
            ForeachSubPropertyNode(pSubNode, itemTreeList)  ''This is a recursive call
            If pSubNode.Children.Count = 0 Then

                Dim item As New PropertyNodeItem
                item.DisplayName = LoadRes(266, "No drawings added")
                item.ID = 2
                item.Parent = pSubNode
                item.IsExpanded = False
                pSubNode.Children.Add(item)

                itemTreeList.Add(item)
            End If
            itemList.Add(pSubNode)

        End If

        Me.tvProperties.ItemsSource = itemList
    End Sub

    ''' <summary>
    ''' Walks the copied tree looking at each leaf directly under an Xrefs category. For every
    ''' AllList row with that reference name that is loaded and not Not Found, it adds a Circular
    ''' reference child to the leaf and sets the row's IsCircle, which findList checks before
    ''' following a row. The new node also goes into treeViewItems, so on the next build the xref
    ''' already has a child and is not marked again.
    ''' </summary>
    Private Sub CircleFlag(ByRef itemList As ObservableCollection(Of PropertyNodeItem))

        Dim tempList As New ObservableCollection(Of PropertyNodeItem)

        For Each item In itemList
            If item.Children.Count <> 0 Then
                For Each child In item.Children
                    ' Each child is passed in a one-item list so the recursion can reuse the same
                    ' signature. Nodes the deeper call appends to that list are not copied back
                    ' here; they survive only as children of their xref node and in treeViewItems.
                    Dim tempItemList As New ObservableCollection(Of PropertyNodeItem)
                    tempItemList.Add(child)
                    CircleFlag(tempItemList)
                Next
            ElseIf item.Children.Count = 0 And item.Parent.DisplayName = LoadRes(273, "Xrefs") Then
                For Each data As ObjectDatas In AllList
                    If data.ReferenceName = item.DisplayName And data.status <> LoadRes(276, "Not Found") AndAlso data.IsLoaded Then
                        Dim newItem As New PropertyNodeItem
                        newItem.DisplayName = LoadRes(412, "Circular reference")
                        newItem.ID = n
                        newItem.Parent = item
                        item.Children.Add(newItem)
                        tempList.Add(newItem)
                        treeViewItems.Add(newItem)
                        data.IsCircle = True
                        n = n + 1
                    End If
                Next
            End If
        Next

        For Each item In tempList
            itemList.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Builds the reference view as a flat list. Node 1 is View References, with one child per
    ''' distinct Type in the order first seen in AllList. Under each type there is one node per
    ''' distinct FileName, and IDs count up from 2. A file name is kept only with the first row that
    ''' has it, so rows typed T1 and then T2 with the same file x show x under T1 alone.
    ''' </summary>
    Private Sub BuilditemTreeList(ByRef itemTreeList As ObservableCollection(Of PropertyNodeItem))
        Dim stringList As New List(Of String)
        Dim fileNameList As New List(Of String)
        Dim tempAllList As New ObservableCollection(Of ObjectDatas)
        For Each data As ObjectDatas In AllList
            If Not stringList.Contains(data.Type) Then
                stringList.Add(data.Type)
            End If
            If Not fileNameList.Contains(data.FileName) Then
                fileNameList.Add(data.FileName)
                tempAllList.Add(data)
            End If
        Next
        Dim tempn As Integer = 1
        Dim pViewNode As New PropertyNodeItem
        pViewNode.DisplayName = LoadRes(400, "View References")
        pViewNode.ID = 1
        Dim rootNode As New PropertyNodeItem
        rootNode.ID = 0
        pViewNode.Parent = rootNode
        pViewNode.IsExpanded = True
        itemTreeList.Add(pViewNode)
        tempn = tempn + 1
        For Each temp As String In stringList
            Dim typeNode As New PropertyNodeItem
            typeNode.DisplayName = temp
            typeNode.ID = tempn
            typeNode.Parent = pViewNode
            typeNode.IsExpanded = True
            itemTreeList.Add(typeNode)
            tempn = tempn + 1

            For Each data As ObjectDatas In tempAllList
                If data.Type = temp Then
                    Dim tempItemNode As New PropertyNodeItem
                    tempItemNode.DisplayName = data.FileName
                    tempItemNode.ID = tempn
                    tempItemNode.Parent = typeNode
                    tempItemNode.IsExpanded = True
                    itemTreeList.Add(tempItemNode)
                    tempn = tempn + 1
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Recursively fills node.Children with copies of every treeViewItems entry whose Parent.ID
    ''' equals node.ID, so parent-child links rely only on IDs being distinct. Copies start
    ''' collapsed and keep the original stored node as Parent, which lets the selection handler
    ''' compare parents with stored nodes by reference. Each level scans the whole list, so the cost
    ''' grows with the square of the node count.
    ''' </summary>
    Private Sub ForeachPropertyNode(ByVal node As PropertyNodeItem)
        If treeViewItems.Count > 0 Then

            For Each item In treeViewItems
                If item.Parent.ID = node.ID Then
                    Dim pSubNode As New PropertyNodeItem()
                    pSubNode.DisplayName = item.DisplayName
                    pSubNode.ID = item.ID
                    pSubNode.Parent = item.Parent
                    pSubNode.IsExpanded = False
                    If item.FullPathStr <> Nothing Then
                        pSubNode.FullPathStr = item.FullPathStr
                    End If

                    ForeachPropertyNode(pSubNode)
                    node.Children.Add(pSubNode)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same copy-by-ID recursion as ForeachPropertyNode, but over the reference-view list, whose
    ''' nodes carry no FullPathStr.
    ''' </summary>
    Private Sub ForeachSubPropertyNode(ByVal node As PropertyNodeItem, ByVal itemTreeList As ObservableCollection(Of PropertyNodeItem))
        If itemTreeList.Count > 0 Then

            For Each item In itemTreeList
                If item.Parent.ID = node.ID Then
                    Dim pSubNode As New PropertyNodeItem()
                    pSubNode.DisplayName = item.DisplayName
                    pSubNode.ID = item.ID
                    pSubNode.Parent = item.Parent
                    pSubNode.IsExpanded = False


                    ForeachSubPropertyNode(pSubNode, itemTreeList)
                    node.Children.Add(pSubNode)
                End If
            Next
        End If
    End Sub

#End Region

#Region "MenuItem Click Handler"
    ''' <summary>
    ''' Adds each picked drawing. Files that do not end in .dwg, or that are already in AddedFiles,
    ''' are skipped. Each remaining file is read by ProcessRefManager, and after a Yes its xrefs are
    ''' followed to every depth by nestedSub. The tree is rebuilt once after all files, and Export
    ''' Report is enabled once any row exists.
    ''' </summary>
    Private Sub AddDrawing_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AddDrawing.Click
        Dim pDialog As New ZwSoft.ZwCAD.Windows.OpenFileDialog(LoadRes(306, "Reference Manager"), Nothing, "dwg", "", ZwSoft.ZwCAD.Windows.OpenFileDialog.OpenFileDialogFlags.AllowMultiple)
        If pDialog.ShowDialog() = Forms.DialogResult.OK Then
            Cursor = Cursors.Wait
            Dim NestedFlag As Boolean = False
            Dim Prompt As String = LoadRes(267, "Would you like to add all xrefs automatically regardless of nesting level?")
            ' The nesting answer is asked once and applies to every file in this batch.
            If MessageBox.Show(Prompt, LoadRes(306, "Reference Manager"), MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                NestedFlag = True
            End If
            MetroStyleBusyIndicator.ThreadWork.ShowLoading()

            For Each File As String In pDialog.GetFilenames
                ' Example: for C:\P\A.DWG the case-insensitive LastIndexOf of .dwg is 6, which
                ' equals Length - 4 = 10 - 4, so the file passes; C:\P\A.dwg.bak fails. AddedFiles
                ' holds upper-case paths, hence ToUpper.
                If File <> "" AndAlso File.LastIndexOf(".dwg", StringComparison.CurrentCultureIgnoreCase) = File.Length - 4 AndAlso Not AddedFiles.Contains(File.ToUpper()) Then

                    Dim SubXrefList As New ObservableCollection(Of ObjectDatas)
                    Me.ProcessRefManager(File, SubXrefList)
                    If NestedFlag Then
                        nestedSub(SubXrefList, File)
                    End If
                End If
            Next

            ShowTreeView()

            Me.Cursor = Cursors.Arrow

            MetroStyleBusyIndicator.ThreadWork.CloseLoading()
            If AllList.Count <> 0 Then
                Me.ExpReport.IsEnabled = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes AllList as CSV when FilterIndex is 1, otherwise writes the drawing tree as XML. The
    ''' CSV has a header line, then one line per row in AllList order, in the system's default ANSI
    ''' encoding. The XML groups rows by drawing and category following treeViewItems, and XmlHelper
    ''' writes it as UTF-8.
    ''' </summary>
    Private Sub ExpReport_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ExpReport.Click
        Dim dialog As New Forms.SaveFileDialog
        dialog.InitialDirectory = "c:\\"
        dialog.DefaultExt = ".csv"
        dialog.Filter = "(*.csv)|*.csv|(*.xml)|*.xml"
        dialog.FileName = "Report1"
        dialog.FilterIndex = 1
        dialog.RestoreDirectory = True
        dialog.Title = LoadRes(401, "Export Report")
        If dialog.ShowDialog() = Forms.DialogResult.OK Then
            Dim fullPath As String = dialog.FileName
            If dialog.FilterIndex = 1 Then
                Dim append As Boolean = False
                Dim sw As New StreamWriter(fullPath, append, System.Text.Encoding.Default)
                sw.WriteLine(String.Join(",", {LoadRes(295, "Host Drawing"), LoadRes(289, "Type"), LoadRes(290, "Status"), LoadRes(291, "File Name"), LoadRes(292, "Reference Name"), LoadRes(293, "Saved Path"), LoadRes(294, "Found Path"), LoadRes(296, "Host Version")}))
                ' Example of the quoting: a field a,b is written as "a,b", and say "x" becomes
                ' "say ""x"""; fields with neither character are written unchanged.
                For Each data As ObjectDatas In AllList
                    ' A field holding a comma or a quote is quoted, with its quotes doubled.
                    sw.WriteLine(String.Join(",", {data.HostDrawing, data.Type, data.status, data.FileName, data.ReferenceName, data.SavedPath, data.FoundPath, data.HostVersion}.Select(Function(field) If(field Like "*[,""]*", """" + field.Replace("""", """""") + """", field))))
                Next
                sw.Flush()
                sw.Close()
            Else
                ' Nodes whose parent has ID 1 are the drawings. Every other node except the top
                ' one goes into tempList, where detailReference finds category and xref nodes by
                ' their Parent reference.
                Dim report = New XmlObjectData.Report()
                Dim tempList, DwgList As New List(Of PropertyNodeItem)
                For Each item In treeViewItems
                    If item.Parent.ID = 1 Then
                        DwgList.Add(item)
                    ElseIf item.Parent.ID <> 0 Then
                        tempList.Add(item)
                    End If
                Next
                For Each dwgItem In DwgList
                    Dim drawing = New XmlObjectData.Drawing()
                    detailReference(tempList, dwgItem, drawing)
                    ''Continue to fullfill the report object
                    report.Drawings.Add(drawing)
                Next
                Dim helper As XmlHelper = New XmlHelper
                helper.XmlSerializeToFile(report, fullPath, System.Text.Encoding.UTF8)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one References group for each category node directly under dwgItem. Each group holds
    ''' every AllList row of that type whose HostDrawing equals dwgItem.FullPathStr. For an xref row
    ''' that is loaded and not Not Found, every tree node named after the reference is handled the
    ''' same way, with its groups nested into that Reference, so the XML follows the tree's nesting.
    ''' drawing.filename is set only inside the loop, so a node with no category children leaves it
    ''' unset.
    ''' </summary>
    Private Sub detailReference(ByVal tempList As List(Of PropertyNodeItem), ByVal dwgItem As PropertyNodeItem, ByRef drawing As XmlObjectData.Drawing)
        For Each item In tempList
            If (item.Parent Is dwgItem) Then
                Dim tempReference As New XmlObjectData.References
                Dim tempReferList As New List(Of XmlObjectData.Reference)
                For Each data As ObjectDatas In AllList
                    If (data.HostDrawing = dwgItem.FullPathStr And data.Type = item.DisplayName) Then
                        Dim tempRefer As New XmlObjectData.Reference
                        tempRefer.type = data.Type
                        tempRefer.status = data.status
                        tempRefer.savedPath = data.SavedPath
                        tempRefer.foundPath = data.FoundPath
                        tempRefer.filename = data.FileName
                        tempRefer.hostDrawing = data.HostDrawing
                        tempRefer.hostVersion = data.HostVersion
                        tempRefer.referenceName = data.ReferenceName
                        tempReferList.Add(tempRefer)
                        If (data.Type = item.DisplayName And data.IsLoaded And data.status <> LoadRes(276, "Not Found")) Then
                            For Each SubItem In tempList
                                If (SubItem.DisplayName = data.ReferenceName) Then
                                    detailReference(tempList, SubItem, tempRefer)
                                End If
                            Next
                        End If
                    End If
                Next
                tempReference.type = item.DisplayName
                tempReference.reference = tempReferList
                drawing.filename = dwgItem.FullPathStr
                drawing.References.Add(tempReference)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Depth-first search of a Windows Forms TreeNode tree for the first node whose ToolTipText
    ''' equals selectParentNum. It returns td itself when td matches, otherwise the first match
    ''' among its descendants, or Nothing if there is none.
    ''' </summary>
    Private Function SearchNode(ByVal td As Forms.TreeNode, ByVal selectParentNum As String) As Forms.TreeNode
        If td.ToolTipText = selectParentNum Then
            Return td
        Else
            Dim ptd As Forms.TreeNode = Nothing
            For Each tdi As Forms.TreeNode In td.Nodes
                ptd = SearchNode(tdi, selectParentNum)
                If ptd IsNot Nothing Then
                    Exit For
                End If
            Next
            Return ptd
        End If
    End Function

    ''' <summary>
    ''' Joins a folder and a file name with exactly one backslash: (C:\a, b.dwg) and (C:\a\, b.dwg)
    ''' both give C:\a\b.dwg. For an empty folder, LastIndexOf returns -1, which equals Length - 1,
    ''' so the result is just the file name.
    ''' </summary>
    Private Function getFullPath(ByVal path As String, ByVal name As String) As String
        Dim fullPath As String
        If (path.LastIndexOf("\") <> (path.Length - 1)) Then
            fullPath = path + "\" + name
        Else
            fullPath = path + name
        End If
        Return fullPath
    End Function

    ''' <summary>
    ''' Follows xrefs to any depth. Each record is marked IsLoaded, even one skipped for an empty
    ''' SavedPath. Its file is then located and read by ProcessRefManager, and the xrefs collected
    ''' by that read are followed in turn. The recursion ends because ProcessRefManager collects
    ''' nothing for a file already in AddedFiles or one it fails to open, so a loop of xrefs stops
    ''' at the first repeat.
    ''' </summary>
    Public Sub nestedSub(ByVal SubXrefList As ObservableCollection(Of ObjectDatas), ByVal hostName As String)
        If SubXrefList.Count <> 0 Then
            For Each item As ObjectDatas In SubXrefList
                item.IsLoaded = True
                If item.SavedPath <> "" Then
                    Dim ReferenceFullPath As String = getFullPath(item.SavedPath, item.FileName)
                    ' Resolving against the host file's URI makes a relative saved path relative
                    ' to the host's folder, while an absolute path is kept as it is. The result is
                    ' turned back into a backslash path.
                    Dim Base = New Uri(hostName)
                    Dim Rel As Uri = Nothing
                    If Uri.TryCreate(Base, ReferenceFullPath, Rel) AndAlso Rel.IsAbsoluteUri Then
                        ReferenceFullPath = Rel.LocalPath.Replace("/", "\")
                    End If
                    ' If nothing exists at the saved location, the folder found when the host was
                    ' read is used instead. If that folder is empty too, getFullPath yields just
                    ' the file name.
                    If Not File.Exists(ReferenceFullPath) Then
                        ReferenceFullPath = getFullPath(item.FoundPath, item.FileName)
                    End If
                    Dim NestedXrefList As New ObservableCollection(Of ObjectDatas)
                    ProcessRefManager(ReferenceFullPath, NestedXrefList)
                    If (NestedXrefList.Count <> 0) Then
                        nestedSub(NestedXrefList, ReferenceFullPath)
                    End If
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Finds nodes elsewhere in the tree that stand for DrawingName: their label is the file name
    ''' without extension, and their FullPathStr equals the path ignoring case. getXref gives xref
    ''' nodes that shape when the block name matches the file name, so a drawing read later also
    ''' gets its category nodes under each such xref node. Drawing nodes themselves never match,
    ''' because their label is the full path or the file name with its extension.
    ''' </summary>
    Private Function connectTreeItems(ByVal DrawingName As String) As List(Of PropertyNodeItem)
        Dim tempStr As String = Path.GetFileNameWithoutExtension(DrawingName)
        Dim newList As New List(Of PropertyNodeItem)
        For Each item As PropertyNodeItem In treeViewItems
            If item.DisplayName = tempStr AndAlso (item.FullPathStr.ToUpper = DrawingName.ToUpper) Then
                newList.Add(item)
            End If
        Next
        Return newList
    End Function
    ''' <summary>
    ''' Reads one drawing without opening it in the editor and records everything it references. New
    ''' nodes and rows are staged in newItems, newDatas and subSubXrefList, and are merged into
    ''' treeViewItems, AllList and the caller's SubXrefList only after every read succeeds. A
    ''' drawing that fails to open therefore leaves no partial entries, only skipped IDs, which just
    ''' need to be distinct. A path already in AddedFiles, compared in upper case, adds nothing.
    ''' </summary>
    Public Sub ProcessRefManager(ByVal DrawingName As String, ByRef SubXrefList As ObservableCollection(Of ObjectDatas))
        If Not AddedFiles.Contains(DrawingName.ToUpper) Then
            Dim newItems As ObservableCollection(Of PropertyNodeItem) = New ObservableCollection(Of PropertyNodeItem)
            Dim newDatas As ObservableCollection(Of ObjectDatas) = New ObservableCollection(Of ObjectDatas)
            Dim subSubXrefList As New ObservableCollection(Of ObjectDatas)

            ' Following Object is PropertyItemNode , is very same to OSNAPStatuItem
            Dim newItem As New PropertyNodeItem
            ' The drawing node starts out labelled with its full path, and ShowTreeView relabels
            ' it according to ShowFlag. Its parent is treeViewItems(0), the All Drawings node,
            ' which is why drawing nodes are found by Parent.ID = 1.
            newItem.DisplayName = DrawingName
            newItem.ID = n
            newItem.Parent = treeViewItems.Item(0)
            newItem.FullPathStr = DrawingName
            newItems.Add(newItem)
            n = n + 1

            ' The arguments ask for an empty database with no document, so the file is read into
            ' memory on its own. Finally disposes it whether or not the read succeeds.
            Dim NewDB As Database = New Database(False, True)
            Try

                NewDB.ReadDwgFile(DrawingName, FileShare.Read, True, "")

                With NewDB.TransactionManager
                    ' Every row stores the database's OriginalFileName as HostDrawing, and later
                    ' filters, the XML report and applyAllChanges match rows by that value.
                    Dim HostName As String = NewDB.OriginalFileName
                    Dim HostVersion As String = TranVersion(NewDB.OriginalFileVersion)

                    Using trans As Transaction = .StartTransaction()
                        Dim TempDict As DBDictionary = DirectCast(trans.GetObject(NewDB.NamedObjectsDictionaryId, OpenMode.ForRead, False), DBDictionary)

                        ' Images appear only when the named objects dictionary holds an image
                        ' dictionary. One Images node goes under the new drawing node and another
                        ' under each xref node that points at this drawing, and getImage adds the
                        ' rows.
                        If TempDict.Contains("ACAD_IMAGE_DICT") Then
                            '''Create a subnode of the image
                            Dim pSSubNode As New PropertyNodeItem()
                            pSSubNode.DisplayName = LoadRes(268, "Images")
                            pSSubNode.ID = n
                            pSSubNode.Parent = newItem
                            newItems.Add(pSSubNode)
                            n = n + 1
                            Dim treeItems As List(Of PropertyNodeItem) = connectTreeItems(DrawingName)

                            For Each treeItem In treeItems
                                Dim pSSSubNode As New PropertyNodeItem()
                                pSSSubNode.DisplayName = LoadRes(268, "Images")
                                pSSSubNode.ID = n
                                pSSSubNode.Parent = treeItem
                                newItems.Add(pSSSubNode)
                                n = n + 1
                            Next
                            ' **************** Get Image information , add to list *************
                            getImage(trans, TempDict, HostVersion, HostName, newDatas)
                            ' **************** End of Get Image information , Output *************
                        End If

                        ' **************** Get PlotConfig Style information Start *************
                        Dim PConStyle As Boolean = False
                        Dim PSetStyle As Boolean = False
                        Dim LayoutDic As DBDictionary = DirectCast(trans.GetObject(NewDB.LayoutDictionaryId, OpenMode.ForRead), DBDictionary)
                        ' Each layout is checked on its own. A .pc5 plot device adds a Plot
                        ' Configurations row, and any style sheet other than None or empty adds a
                        ' Plot Styles row, so a style used by three layouts gives three rows.
                        ' These two categories, like Shapes, get a node only under this drawing,
                        ' not under xref nodes that point at it.
                        For Each entry As DictionaryEntry In LayoutDic

                            Dim lay As Layout = DirectCast(trans.GetObject(DirectCast(entry.Value, ObjectId), OpenMode.ForRead), Layout)
                            Dim theLayoutName As String = lay.LayoutName
                            Dim theDevice As String = lay.PlotConfigurationName
                            If System.IO.Path.GetExtension(theDevice).ToUpper = ".PC5" Then
                                If Not PConStyle Then
                                    Dim pSubNode As New PropertyNodeItem()
                                    pSubNode.DisplayName = LoadRes(269, "Plot Configurations")
                                    pSubNode.ID = n
                                    pSubNode.Parent = newItem
                                    newItems.Add(pSubNode)
                                    n = n + 1
                                    PConStyle = True
                                End If
                                getPlotConfigStyle(theDevice, theLayoutName, NewDB, HostVersion, HostName, newDatas, "Con")
                            End If
                            Dim theStyle As String = lay.CurrentStyleSheet
                            If theStyle <> "None" And theStyle <> "" Then
                                If Not PSetStyle Then
                                    Dim pSubNode As New PropertyNodeItem()
                                    pSubNode.DisplayName = LoadRes(270, "Plot Styles")
                                    pSubNode.ID = n
                                    pSubNode.Parent = newItem
                                    newItems.Add(pSubNode)
                                    n = n + 1
                                    PSetStyle = True
                                End If
                                getPlotConfigStyle(theStyle, theLayoutName, NewDB, HostVersion, HostName, newDatas, "Set")
                            End If
                        Next
                        ' **************** End of Getting PlotConfig Style information *************

                        Dim TextStyles As TextStyleTable = DirectCast(trans.GetObject(NewDB.TextStyleTableId, OpenMode.ForRead), TextStyleTable)
                        ' The Fonts node is added whenever the text style table is read, here and
                        ' under each xref node pointing at this drawing. Each style then yields a
                        ' Shapes row if it is a shape file. Otherwise it yields a font row for its
                        ' main file, plus a second row for its big font when one is named.
                        If Not TextStyles Is Nothing Then
                            Dim pSubNode As New PropertyNodeItem()
                            pSubNode.DisplayName = LoadRes(271, "Fonts")
                            pSubNode.ID = n
                            pSubNode.Parent = newItem
                            newItems.Add(pSubNode)
                            n = n + 1

                            ''for changes tree view
                            Dim treeItems As List(Of PropertyNodeItem) = connectTreeItems(DrawingName)
                            For Each treeItem In treeItems
                                Dim pSSubNode As New PropertyNodeItem()
                                pSSubNode.DisplayName = LoadRes(271, "Fonts")
                                pSSubNode.ID = n
                                pSSubNode.Parent = treeItem
                                newItems.Add(pSSubNode)
                                n = n + 1
                            Next

                            ' ftFirst makes the Shapes node appear once, on the first shape style,
                            ' however many more follow.
                            Dim ftFirst As Boolean = True

                            For Each tStyleId As ObjectId In TextStyles
                                Dim tsR As TextStyleTableRecord = DirectCast(trans.GetObject(tStyleId, OpenMode.ForRead), TextStyleTableRecord)
                                If tsR.IsShapeFile Then
                                    If ftFirst Then
                                        Dim pSSubNode As New PropertyNodeItem()
                                        pSSubNode.DisplayName = LoadRes(272, "Shapes")
                                        pSSubNode.ID = n
                                        pSSubNode.Parent = newItem
                                        newItems.Add(pSSubNode)
                                        n = n + 1
                                        ftFirst = False
                                    End If
                                    ''''similar to the PlotConfig Styles
                                    getShape(HostVersion, HostName, NewDB, tsR, newDatas)
                                Else
                                    Dim filename As String = tsR.FileName
                                    getFont(filename, HostVersion, NewDB, HostName, tsR, newDatas, False)
                                    Dim bigfilename As String = tsR.BigFontFileName
                                    If bigfilename.Length > 0 Then
                                        getFont(bigfilename, HostVersion, NewDB, HostName, tsR, newDatas, True)
                                    End If
                                End If
                            Next

                        End If


                        ' *************** Start of getting XREF Information *****************
                        ' Here is a graph traverse, will read in the XREF nodes, and output the REFRENCE
                        Dim XrefGraph As XrefGraph = NewDB.GetHostDwgXrefGraph(True)
                        Dim XrefsNode As New PropertyNodeItem()
                        ' Besides the drawing's own Xrefs node, an Xrefs node is added under each
                        ' xref node that points at this drawing. getXref later hangs copies of
                        ' each reference under those nodes too.
                        If XrefGraph.NumNodes > 1 Then
                            XrefsNode.DisplayName = LoadRes(273, "Xrefs")
                            XrefsNode.ID = n
                            XrefsNode.Parent = newItem
                            newItems.Add(XrefsNode)
                            n = n + 1

                            Dim treeItems As List(Of PropertyNodeItem) = connectTreeItems(DrawingName)
                            For Each treeItem In treeItems
                                Dim rSubNode As New PropertyNodeItem()
                                rSubNode.DisplayName = LoadRes(273, "Xrefs")
                                rSubNode.ID = n
                                rSubNode.Parent = treeItem
                                newItems.Add(rSubNode)
                                n = n + 1
                            Next

                        End If

                        For i As Integer = 0 To XrefGraph.NumNodes - 1
                            Dim node As XrefGraphNode = XrefGraph.GetXrefNode(i)
                            ' Graph nodes that carry a Database or are nested are skipped, so rows
                            ' are made only for the drawing's direct references. Deeper levels
                            ' come from nestedSub reading each referenced file. The block record
                            ' supplies the saved path and the block name that becomes the
                            ' reference name.
                            If node.Database = Nothing AndAlso node.IsNested = False Then
                                Dim pBTR As BlockTableRecord = DirectCast(trans.GetObject(node.BlockTableRecordId, OpenMode.ForRead), BlockTableRecord)
                                Dim FullFileName As String = pBTR.PathName
                                Dim RefName As String = pBTR.Name
                                ' XrefsNode is only filled in when NumNodes > 1, which is also the
                                ' only case in which this loop can reach an xref.
                                getXref(FullFileName, NewDB, HostVersion, HostName, subSubXrefList, XrefsNode, RefName, newItems, newDatas)  'Display the XRef information
                            End If
                        Next


                        ' *************** End of Getting XREF Information *****************
                        trans.Commit()
                    End Using
                    ' The No drawings added node is dropped when it is the only node besides All
                    ' Drawings, before the new nodes are merged.
                    If treeViewItems.Count = 2 AndAlso treeViewItems.Item(1).DisplayName = LoadRes(266, "No drawings added") Then
                        treeViewItems.RemoveAt(1)
                    End If
                    For Each item In newItems
                        treeViewItems.Add(item)
                    Next
                    For Each item In newDatas
                        AllList.Add(item)
                    Next
                    For Each item In subSubXrefList
                        SubXrefList.Add(item)
                    Next
                    ' The path is recorded last, so a drawing counts as added only after its data
                    ' are merged. A failed read can therefore be retried by adding the file again.
                    AddedFiles.Add(DrawingName.ToUpper)
                End With
            Catch ex As ZwSoft.ZwCAD.Runtime.Exception
                ' Any ZwCAD runtime failure while reading, such as a file in use, ends here.
                ' Nothing has been merged yet, and Finally still disposes the database.
                MsgBox(DrawingName + LoadRes(274, " is failed to open!") + vbCrLf + LoadRes(275, " It might be using."), MsgBoxStyle.OkOnly, LoadRes(306, "Reference Manager"))
                Exit Sub
            Finally
                NewDB.Dispose()
            End Try
        End If

    End Sub


#Region "Get 4 Style Information" ''' There is no GUI help you change them except properties, so just get the information and Display it.
    ''' <summary>
    ''' Records one plot device or plot style row for a layout. FindFile first looks for the file
    ''' under the configured style-sheet or plot-configuration folder, then by bare name; its
    ''' runtime exceptions are swallowed. The folder of the first hit becomes FoundPath and the
    ''' status is Resolved; if both searches fail, the status is Not Found. flag Con or Set chooses
    ''' the Type, ReferenceName is the layout name, and SavedPath is not set.
    ''' </summary>
    Private Sub getPlotConfigStyle(ByVal FileName As String, ByVal ReferenceName As String, ByVal NewDB As Database, ByVal HostVersion As String, ByVal HostDrawing As String, ByVal newDatas As ObservableCollection(Of ObjectDatas), ByVal flag As String)
        Dim status As String = ""
        Dim FoundPath As String = ""

        Dim hostApp As HostApplicationServices = HostApplicationServices.Current
        Dim zcadApp As ZWCAD.ZcadApplication = DirectCast(ZwSoft.ZwCAD.ApplicationServices.Application.ZcadApplication, ZWCAD.ZcadApplication)
        Dim pSheetOrConfig As String = ""
        ' Style sheets are joined with getFullPath, which avoids a doubled backslash, while .pc5
        ' files are joined with a plain backslash.
        If System.IO.Path.GetExtension(FileName).ToUpper = ".CTB" Or System.IO.Path.GetExtension(FileName).ToUpper = ".STB" Then
            pSheetOrConfig = getFullPath(zcadApp.Preferences.Files.PrinterStyleSheetPath, FileName)
        ElseIf System.IO.Path.GetExtension(FileName).ToUpper = ".PC5" Then
            pSheetOrConfig = zcadApp.Preferences.Files.PrinterConfigPath + "\" + FileName
        End If

        Try
            FoundPath = System.IO.Path.GetDirectoryName(hostApp.FindFile(pSheetOrConfig, NewDB, FindFileHint.Default))
        Catch ex As ZwSoft.ZwCAD.Runtime.Exception
        End Try

        If (FoundPath = "") Then
            Try
                FoundPath = System.IO.Path.GetDirectoryName(hostApp.FindFile(FileName, NewDB, FindFileHint.Default))
            Catch ex As ZwSoft.ZwCAD.Runtime.Exception
            End Try
        End If

        If (FoundPath = "") Then
            status = LoadRes(276, "Not Found")
        Else
            status = LoadRes(277, "Resolved")
        End If

        Dim tempData As New ObjectDatas
        If flag = "Con" Then
            tempData.Type = LoadRes(269, "Plot Configurations")
        ElseIf flag = "Set" Then
            tempData.Type = LoadRes(270, "Plot Styles")
        End If
        tempData.status = status
        tempData.FileName = FileName
        tempData.ReferenceName = ReferenceName
        tempData.FoundPath = FoundPath
        tempData.HostDrawing = HostDrawing
        tempData.HostVersion = HostVersion
        newDatas.Add(tempData)
    End Sub


    ''' <summary>
    ''' Builds the shape-file row for one text style. The status compares where FindFile found the
    ''' file with where the style says it is. For a saved C:\s\a.shx, a find in C:\s gives Resolved,
    ''' a find in D:\t gives Found in different location, and no find gives Not Found. A style
    ''' holding only a.shx has an empty SavedPath, and if found it lands in the middle case.
    ''' </summary>
    Private Sub getShape(ByVal HostVersion As String, ByVal HostDrawing As String, ByVal NewDB As Database, ByVal textStyleR As TextStyleTableRecord, ByVal newDatas As ObservableCollection(Of ObjectDatas))
        Dim FullFileName As String = textStyleR.FileName
        Dim FileName As String = Path.GetFileName(FullFileName)
        Dim SavedPath As String = Path.GetDirectoryName(FullFileName)
        Dim hostApp As HostApplicationServices = HostApplicationServices.Current
        Dim FoundPath As String = ""
        Try
            FoundPath = System.IO.Path.GetDirectoryName(hostApp.FindFile(FullFileName, NewDB, FindFileHint.Default))
        Catch ex As ZwSoft.ZwCAD.Runtime.Exception
        End Try

        Dim status As String = ""
        If FoundPath = "" Then
            status = LoadRes(276, "Not Found")
        ElseIf getFullPath(FoundPath, FileName).ToUpper = FullFileName.ToUpper Then
            status = LoadRes(277, "Resolved")
        Else
            status = LoadRes(278, "Found in different location")
        End If
        Dim ReferenceName As String = Path.GetFileNameWithoutExtension(FileName)

        Dim tempData As New ObjectDatas
        tempData.Type = LoadRes(272, "Shapes")
        tempData.status = status
        tempData.FileName = FileName
        tempData.ReferenceName = ReferenceName
        tempData.SavedPath = SavedPath
        tempData.FoundPath = FoundPath
        tempData.HostDrawing = HostDrawing
        tempData.HostVersion = HostVersion
        newDatas.Add(tempData)
    End Sub
    ''' <summary>
    ''' Builds the font row for one text style, for either the main file or the big font. An empty
    ''' main file name is looked up from the style's Font.TypeFace through
    ''' FontHelper.getFontFileName; if that is empty too, the face name itself becomes the file
    ''' name. An empty big font name adds no row.
    ''' </summary>
    Public Sub getFont(FullFileName As String, HostVersion As String, NewDB As Database, HostDrawing As String, ByVal textStyleR As TextStyleTableRecord, ByVal newDatas As ObservableCollection(Of ObjectDatas), ByVal isBigFont As Boolean)
        'check if the font is the external font, if it is saving the info to the current list
        'end function if not

        Dim savedPath As String = ""
        Dim fileName As String = ""

        If FullFileName = "" Then
            If (isBigFont) Then
                Exit Sub
            End If
            FullFileName = FontHelper.getFontFileName(textStyleR.Font.TypeFace)
        End If
        If FullFileName = "" Then
            fileName = textStyleR.Font.TypeFace
        Else
            savedPath = System.IO.Path.GetDirectoryName(FullFileName)
            fileName = System.IO.Path.GetFileName(FullFileName)
        End If
        Dim status As String = ""
        Dim FoundPath As String = ""
        Dim hostApp As HostApplicationServices = HostApplicationServices.Current
        ' Status ladder: FindFile on the full name gives Resolved. Failing that, FindFile on the
        ' bare file name gives Found in different location, and so does a copy found in
        ' FontHelper.getFontDir(). If none of these hits, FoundPath stays empty and the status
        ' becomes Not Found below.
        Try
            FoundPath = System.IO.Path.GetDirectoryName(hostApp.FindFile(FullFileName, NewDB, FindFileHint.FontFile))
            status = LoadRes(277, "Resolved")
        Catch ex As ZwSoft.ZwCAD.Runtime.Exception
            Try
                FoundPath = System.IO.Path.GetDirectoryName(hostApp.FindFile(fileName, NewDB, FindFileHint.FontFile))
                status = LoadRes(278, "Found in different location")
            Catch ex2 As ZwSoft.ZwCAD.Runtime.Exception
                If IO.File.Exists(getFullPath(FontHelper.getFontDir(), fileName)) Then
                    FoundPath = FontHelper.getFontDir()
                    status = LoadRes(278, "Found in different location")
                End If
            End Try
        End Try

        If (FoundPath = "") Then
            status = LoadRes(276, "Not Found")
        End If

        Dim tempData As New ObjectDatas
        tempData.Type = LoadRes(271, "Fonts")
        tempData.status = status
        tempData.FileName = fileName
        tempData.ReferenceName = textStyleR.Name
        tempData.SavedPath = savedPath
        tempData.FoundPath = FoundPath
        tempData.HostDrawing = HostDrawing
        tempData.HostVersion = HostVersion
        ' IsBigFont tells applyAllChanges whether to write BigFontFileName or FileName on the
        ' matching style.
        tempData.IsBigFont = isBigFont
        newDatas.Add(tempData)
    End Sub
#End Region


#Region "Get Xref Information"
    ''' <summary>
    ''' Looks in items for the Xrefs category whose parent has ID pid. On a hit it returns that
    ''' node's ID and hands the node back through PXnode. With no hit the result stays 0, which
    ''' getXref reads as none found, and PXnode keeps whatever the caller passed in.
    ''' </summary>
    Private Function findPXidForXref(ByVal pid As Integer, ByVal items As ObservableCollection(Of PropertyNodeItem), ByRef PXnode As PropertyNodeItem) As Integer
        Dim tempI As Integer
        For Each item In items
            If item.Parent.ID = pid AndAlso item.DisplayName = LoadRes(273, "Xrefs") Then
                tempI = item.ID
                If tempI = 0 Then
                    Exit For
                Else
                    PXnode = item
                    Return tempI
                End If
            End If
        Next
        Return tempI
    End Function
    ''' <summary>
    ''' Adds one xref row and its tree nodes. The status is Resolved when FindFile finds the file in
    ''' the saved folder or the saved path is relative, and Found in different location when the
    ''' file is found elsewhere. It is Not Found when FindFile throws; FoundPath then stays empty
    ''' and FullPathStr is just the file name. The same data object goes into SubXrefList for
    ''' nestedSub and into newDatas for AllList.
    ''' </summary>
    Private Sub getXref(ByVal FullPathName As String, ByVal NewDB As Database, ByVal HostVersion As String, ByVal HostDrawing As String, ByRef SubXrefList As ObservableCollection(Of ObjectDatas), ByRef Pnode As PropertyNodeItem, ByVal ReferenceName As String, ByRef newItems As ObservableCollection(Of PropertyNodeItem), ByRef newDatas As ObservableCollection(Of ObjectDatas))

        Dim FileName As String = System.IO.Path.GetFileName(FullPathName)
        Dim SavedPath As String = System.IO.Path.GetDirectoryName(FullPathName)
        Dim Typename As String = LoadRes(273, "Xrefs")
        Dim status As String = Nothing
        Dim hostApp As HostApplicationServices = HostApplicationServices.Current
        Dim data As ObjectDatas = New ObjectDatas
        Dim FoundPath As String = ""
        Try
            FoundPath = System.IO.Path.GetDirectoryName(hostApp.FindFile(FullPathName, NewDB, FindFileHint.XRefDrawing))
            If (SavedPath.ToUpper = FoundPath.ToUpper OrElse Not System.IO.Path.IsPathRooted(FullPathName)) Then
                status = LoadRes(277, "Resolved")
            Else
                status = LoadRes(278, "Found in different location")
            End If

        Catch ex As ZwSoft.ZwCAD.Runtime.Exception
            status = LoadRes(276, "Not Found")
        End Try
        ' The node is labelled with the block name and carries the resolved file path.
        ' connectTreeItems, findList and the selection handler use that path to link the node to
        ' the file's own entries.
        Dim subItem As New PropertyNodeItem
        subItem.DisplayName = ReferenceName
        subItem.ID = n
        subItem.Parent = Pnode
        subItem.FullPathStr = getFullPath(FoundPath, FileName)
        newItems.Add(subItem)
        n = n + 1

        ' When the referenced file is already in the tree as a drawing, the row counts as loaded,
        ' and that drawing's whole subtree is copied under this node with fresh IDs. tempId stays
        ' -1 if no drawing node has this path, and AddCopyNode then copies nothing.
        If (AddedFiles.Contains(subItem.FullPathStr.ToUpper)) Then
            data.IsLoaded = True
            Dim tempId As Double = -1
            For Each item In treeViewItems
                If (item.Parent.ID = 1 AndAlso item.FullPathStr.ToUpper = subItem.FullPathStr.ToUpper) Then
                    tempId = item.ID
                    Exit For
                End If
            Next
            Dim tempTreeViewItems As New ObservableCollection(Of PropertyNodeItem)
            AddCopyNode(tempId, subItem, tempTreeViewItems)
            For Each item In tempTreeViewItems
                treeViewItems.Add(item)
            Next
        End If
        ' The reference is also added under the Xrefs category of every xref node that stands for
        ' the host drawing. The category is searched for first in treeViewItems and then among the
        ' nodes staged by the current read, where ProcessRefManager has just created it.
        Dim treeItems As List(Of PropertyNodeItem) = connectTreeItems(HostDrawing)
        For i = 0 To treeItems.Count - 1
            Dim itemId As Integer = treeItems(i).ID
            Dim tempItem As New PropertyNodeItem
            Dim pId As Integer = findPXidForXref(itemId, treeViewItems, tempItem)
            If pId = 0 Then
                pId = findPXidForXref(itemId, newItems, tempItem)
            End If
            If pId <> 0 Then
                Dim trSubNode As New PropertyNodeItem
                trSubNode.DisplayName = ReferenceName
                trSubNode.ID = n
                trSubNode.Parent = tempItem
                trSubNode.FullPathStr = getFullPath(FoundPath, FileName)
                newItems.Add(trSubNode)
                n = n + 1
            End If
        Next

        data.Type = Typename
        data.status = status
        data.FileName = FileName
        data.ReferenceName = ReferenceName
        data.SavedPath = SavedPath
        data.FoundPath = FoundPath
        data.HostDrawing = HostDrawing
        data.HostVersion = HostVersion
        SubXrefList.Add(data)

        newDatas.Add(data)

    End Sub

    ''' <summary>
    ''' Copies every descendant of the node with ID existId, depth first. Each copy gets a new ID
    ''' from n and hangs under the copy of its parent. Copies are collected in tempTreeViewItems
    ''' rather than added to treeViewItems during the loop, because adding to a collection while For
    ''' Each walks it throws.
    ''' </summary>
    Private Sub AddCopyNode(ByVal existId As Double, ByVal pSubNode As PropertyNodeItem, ByRef tempTreeViewItems As ObservableCollection(Of PropertyNodeItem))
        For Each item In treeViewItems
            If item.Parent.ID = existId Then
                Dim newNode As New PropertyNodeItem
                newNode.DisplayName = item.DisplayName
                newNode.FullPathStr = item.FullPathStr
                newNode.IsExpanded = False
                newNode.Parent = pSubNode
                newNode.ID = n
                n = n + 1
                tempTreeViewItems.Add(newNode)
                AddCopyNode(item.ID, newNode, tempTreeViewItems)
            End If
        Next
    End Sub
#End Region


    ''' <summary>
    ''' Builds image rows from the raster image definitions in the image dictionary; other entry
    ''' types are skipped. When a definition has an active file, that file's folder is FoundPath,
    ''' and the status compares it with the saved folder. Without an active file, a FindFile by bare
    ''' name against a scratch database decides between Found in different location and Not Found,
    ''' and FoundPath stays empty either way.
    ''' </summary>
    Public Sub getImage(ByVal ZcTran As Transaction, ByVal Dict As DBDictionary, ByVal HostVersion As String, ByVal HostDrawing As String, ByVal newDatas As ObservableCollection(Of ObjectDatas))
        Dim ImgDict As DBDictionary = DirectCast(ZcTran.GetObject(Dict.GetAt("ACAD_IMAGE_DICT"), OpenMode.ForRead), DBDictionary)
        Dim typeName As String = LoadRes(268, "Images")
        For Each imgEntry As DBDictionaryEntry In ImgDict
            Dim ImgId As ObjectId = imgEntry.Value
            Dim Img As DBObject = ZcTran.GetObject(ImgId, OpenMode.ForRead)
            If TypeOf Img Is RasterImageDef Then
                Dim RasterObj As RasterImageDef = DirectCast(Img, RasterImageDef)
                Dim FullPathName As String = RasterObj.SourceFileName
                Dim ActiveName As String = RasterObj.ActiveFileName
                Dim FileName As String = Path.GetFileName(FullPathName)
                Dim SavedPath As String = Path.GetDirectoryName(FullPathName)
                Dim status As String = Nothing
                '''''''''find the exterior path of the reference
                Dim data As ObjectDatas = New ObjectDatas
                Dim FoundPath As String = ""
                If (ActiveName <> "") Then
                    FoundPath = System.IO.Path.GetDirectoryName(ActiveName)
                    ' Examples: saved C:\img with active C:\IMG\a.png gives Resolved, and active
                    ' D:\x\a.png gives Found in different location. An active name with no folder,
                    ' so an empty FoundPath, paired with a rooted saved path gives Error. A
                    ' relative saved path always counts as Resolved.
                    If (SavedPath.ToUpper = FoundPath.ToUpper OrElse Not System.IO.Path.IsPathRooted(SavedPath)) Then
                        status = LoadRes(277, "Resolved")
                    ElseIf (FoundPath <> "" AndAlso SavedPath.ToUpper <> FoundPath.ToUpper) Then
                        status = LoadRes(278, "Found in different location")
                    Else
                        status = LoadRes(279, "Error")
                    End If
                Else
                    Dim hostApp As HostApplicationServices = HostApplicationServices.Current
                    Try
                        Using findDB As New Database
                            hostApp.FindFile(FileName, findDB, FindFileHint.EmbeddedImageFile)
                        End Using
                        status = LoadRes(278, "Found in different location")
                    Catch ex As ZwSoft.ZwCAD.Runtime.Exception
                        status = LoadRes(276, "Not Found")
                    End Try
                End If

                Dim ReferenceName As String = Path.GetFileNameWithoutExtension(FileName)

                data.Type = typeName
                data.status = status
                data.FileName = FileName
                data.ReferenceName = ReferenceName
                data.SavedPath = SavedPath
                data.FoundPath = FoundPath
                data.HostDrawing = HostDrawing
                data.HostVersion = HostVersion


                newDatas.Add(data)


            End If
        Next
    End Sub

    ''' <summary>
    ''' Maps five DwgVersion values to display labels; any other value gets the last label.
    ''' </summary>
    Public Function TranVersion(ByVal version As DwgVersion)
        Dim tempVersion As String
        Select Case version
            Case DwgVersion.AC1027 ' AutoCAD 2013 & 2014 DWG format (AC1027)
                tempVersion = "AutoCAD 2013"
            Case DwgVersion.AC1024
                tempVersion = "AutoCAD 2010"
            Case DwgVersion.AC1021
                tempVersion = "AutoCAD 2007"
            Case DwgVersion.AC1800
                tempVersion = "AutoCAD 2004"
            Case DwgVersion.AC1015
                tempVersion = "AutoCAD 2000"
            Case Else
                tempVersion = "Below AutoCAD 2000"
        End Select
        Return tempVersion
    End Function

    ''' <summary>
    ''' Returns a sorted copy, so binding the list view never reorders AllList itself. List.Sort
    ''' without a comparer uses the ordering that ObjectDatas defines.
    ''' </summary>
    Private Function SortList(ByVal lst As ObservableCollection(Of ObjectDatas)) As ObservableCollection(Of ObjectDatas)
        Dim sorted As List(Of ObjectDatas) = New List(Of ObjectDatas)(lst.ToList())
        sorted.Sort()
        Return New ObservableCollection(Of ObjectDatas)(sorted)
    End Function

#End Region

#End Region

#Region "Treeview Selection Handler"
    ''' <summary>
    ''' Fills the list view for the selected node. In the reference view, the top node shows all
    ''' rows, a type node shows the rows of that type, and a file node shows the rows with that file
    ''' name. In the drawing view, the top node shows all rows, and a drawing node shows its rows
    ''' plus those of loaded xrefs through findList. A node under an Xrefs category shows the
    ''' referenced file's rows, after offering to add the file if it is not in the tree yet. Any
    ''' other category node shows its drawing's rows filtered by type.
    ''' </summary>
    Private Sub tvProperties_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object)) Handles tvProperties.SelectedItemChanged
        Dim tempList As New ObservableCollection(Of ObjectDatas)
        If TypeOf e.NewValue Is PropertyNodeItem Then
            ' Parent is read late-bound. Because tree copies keep the stored node as Parent,
            ' parentItem is an entry of treeViewItems, and the reference comparisons below work.
            Dim parentItem As PropertyNodeItem = e.NewValue.Parent

            Dim d As String = DirectCast(e.NewValue, PropertyNodeItem).DisplayName
            If Not ViewFlag Then
                If (parentItem.ID = 0) Then
                    Me.BlankListView.ItemsSource = SortList(AllList)
                Else
                    If (parentItem.ID = 1) Then

                        For Each data As ObjectDatas In AllList
                            If data.Type = d Then
                                tempList.Add(data)
                            End If
                        Next
                        Me.BlankListView.ItemsSource = SortList(tempList)
                    Else
                        For Each data As ObjectDatas In AllList
                            If data.FileName = d Then
                                tempList.Add(data)
                            End If
                        Next
                        Me.BlankListView.ItemsSource = SortList(tempList)
                    End If
                End If
            Else
                If (parentItem.ID = 0) Then
                    Me.BlankListView.ItemsSource = SortList(AllList)
                Else
                    If (parentItem.ID = 1) Then
                        findList(d, tempList)
                        Me.BlankListView.ItemsSource = SortList(tempList)

                    Else
                        ' NodeFlag records whether the parent is an Xrefs category. If it is, the
                        ' grandparent, a drawing or xref node, supplies the host path, and the row
                        ' for this reference in that host is looked up ignoring case.
                        Dim NodeFlag As Boolean = False
                        Dim tempData As ObjectDatas = Nothing
                        For Each item In treeViewItems
                            If (item.ID = parentItem.ID AndAlso item.DisplayName = LoadRes(273, "Xrefs")) Then
                                NodeFlag = True
                                For Each ppitem In treeViewItems
                                    If ppitem Is item.Parent Then
                                        For i As Integer = 0 To AllList.Count - 1
                                            If (AllList.Item(i).HostDrawing.ToUpper = ppitem.FullPathStr.ToUpper) And AllList.Item(i).ReferenceName.ToUpper = d.ToUpper Then
                                                tempData = AllList.Item(i)
                                                Exit For
                                            End If
                                        Next
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                        ' Rows with an empty FoundPath are never offered for adding. A row not yet
                        ' marked loaded whose file is already in AddedFiles is simply marked.
                        ' Otherwise the user may add the file now, which reads it, optionally
                        ' follows its xrefs and rebuilds the tree.
                        If (Not tempData Is Nothing AndAlso tempData.FoundPath <> "") Then
                            If (Not tempData.IsLoaded) Then
                                If (AddedFiles.Contains(getFullPath(tempData.FoundPath, tempData.FileName).ToUpper)) Then
                                    tempData.IsLoaded = True
                                End If
                            End If
                            If Not tempData.IsLoaded Then
                                Dim Prompt As String = LoadRes(280, "The xref you selected has not yet been added to the tree view.") + vbCrLf + LoadRes(281, "Would you like to add this xref now?")
                                If MessageBox.Show(Prompt, LoadRes(306, "Reference Manager"), MessageBoxButton.OKCancel) = MessageBoxResult.OK Then
                                    Dim NestedFlag As Boolean = False
                                    Dim Prompt2 As String = LoadRes(267, "Would you like to add all xrefs automatically regardless of nesting level?")
                                    If MessageBox.Show(Prompt2, LoadRes(306, "Reference Manager"), MessageBoxButton.YesNo) = MessageBoxResult.Yes Then
                                        NestedFlag = True
                                    End If

                                    Dim ToAddFile As String = getFullPath(tempData.FoundPath, tempData.FileName)
                                    Dim SubXrefList As New ObservableCollection(Of ObjectDatas)
                                    Me.ProcessRefManager(ToAddFile, SubXrefList)
                                    If NestedFlag Then
                                        nestedSub(SubXrefList, ToAddFile)
                                    End If
                                    tempData.IsLoaded = True
                                    ShowTreeView()
                                End If
                            End If
                        End If
                        ' Category node: if its parent has a path, the rows of that drawing and of
                        ' its loaded xrefs are filtered down to the category's type. A parent
                        ' without a path goes through findSubXrefList instead. The loop stops at
                        ' the stored node identical to the parent.
                        If Not NodeFlag Then

                            For Each item In treeViewItems
                                If item Is parentItem Then
                                    Dim pPath As String = item.FullPathStr
                                    If pPath <> "" Then
                                        Dim PathList As New ObservableCollection(Of ObjectDatas)
                                        findList(pPath, PathList)
                                        If PathList.Count = 0 Then
                                            Exit For
                                        Else
                                            For Each pitem In PathList
                                                If pitem.Type = d Then
                                                    tempList.Add(pitem)
                                                End If
                                            Next
                                            Exit For
                                        End If
                                    Else
                                        findSubXrefList(d, tempList, item)
                                        Exit For
                                    End If
                                End If
                            Next
                            Me.BlankListView.ItemsSource = SortList(tempList)
                            NodeFlag = False
                        Else
                            ' Under an Xrefs category, the list shows the rows hosted by the
                            ' referenced file and, recursively, by that file's own references.
                            Dim pPath As String = e.NewValue.FullPathStr
                            findList(pPath, tempList)
                            Me.BlankListView.ItemsSource = SortList(tempList)
                        End If
                    End If
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Adds rows whose HostDrawing equals Pnode's label, ignoring case, and whose Type equals
    ''' selectText without its last character, so Fonts becomes Font. The scan of treeViewItems only
    ''' checks that Pnode is one of the stored nodes.
    ''' </summary>
    Private Sub findSubXrefList(ByVal selectText As String, ByRef TempList As ObservableCollection(Of ObjectDatas), ByVal Pnode As PropertyNodeItem)
        Dim tempstr As String = Mid(selectText, 1, selectText.Length - 1)
        For i As Integer = 0 To AllList.Count - 1
            For Each item In treeViewItems
                If (item Is Pnode) AndAlso ((AllList.Item(i).HostDrawing.ToUpper = item.DisplayName.ToUpper) And AllList.Item(i).Type = tempstr) Then
                    TempList.Add(AllList.Item(i))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Appends the rows hosted by selectText, ignoring case. For each xref row it also appends the
    ''' rows hosted by the referenced file, found by joining FoundPath and FileName. Rows marked
    ''' IsCircle by CircleFlag are listed but not followed.
    ''' </summary>
    Private Sub findList(ByVal selectText As String, ByRef TempList As ObservableCollection(Of ObjectDatas))
        For Each item In AllList
            If item.HostDrawing.ToUpper = selectText.ToUpper Then
                TempList.Add(item)
                If item.Type = LoadRes(273, "Xrefs") And Not item.IsCircle Then
                    Dim subFile As String = getFullPath(item.FoundPath, item.FileName)

                    findList(subFile, TempList)
                End If
            End If
        Next
    End Sub
#End Region

#Region "DataGrid Event Handler"
    ''' <summary>
    ''' A click on the list clears the selection and disables the two edit buttons. SelectionChanged
    ''' only ever enables them, so this is where they are turned off again.
    ''' </summary>
    Private Sub BlankListView_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles BlankListView.MouseDown
        Dim lv As ListView = DirectCast(sender, ListView)
        lv.SelectedIndex = -1
        editPaths.IsEnabled = False
        findAndreplace.IsEnabled = False
        lv.Focus()
    End Sub

    ''' <summary>
    ''' Enables both edit buttons once an actual row is selected; any other selection leaves them as
    ''' they are.
    ''' </summary>
    Private Sub BlankListView_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles BlankListView.SelectionChanged
        If TypeOf Me.BlankListView.SelectedItem Is ObjectDatas Then
            Me.editPaths.IsEnabled = True
            Me.findAndreplace.IsEnabled = True
        End If
    End Sub

#Region "Edit Path&findAndreplace Handler"
    Private Sub editPaths_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles editPaths.Click
        EditPathFunction()
    End Sub

    ''' <summary>
    ''' Searches case-insensitively. On a hit, every occurrence is replaced in the lowercased path,
    ''' so the whole result comes back in lower case: C:\Dwg\Ref with find c:\dwg and replacement
    ''' D:\New gives d:\new\ref.
    ''' </summary>
    Private Function findAndReplacePath(ByVal findPath As String, ByVal repPath As String, ByRef oldPath As String) As Boolean
        Dim FoundFlag As Boolean = False
        Dim index As Integer = oldPath.IndexOf(findPath, StringComparison.CurrentCultureIgnoreCase)
        If index <> -1 Then
            FoundFlag = True
            oldPath = oldPath.ToLower.Replace(findPath.ToLower, repPath.ToLower)
        End If
        Return FoundFlag
    End Function

    ''' <summary>
    ''' Replaces part of the saved path in the chosen rows. The scope is the selected rows;
    ''' otherwise every row shown in the list; otherwise all of AllList when the list is not bound
    ''' to a row collection. Each changed row has its status recomputed and CFlag set, and nothing
    ''' is written to the drawings until Apply Changes.
    ''' </summary>
    Private Sub findAndreplace_Click(sender As Object, e As RoutedEventArgs) Handles findAndreplace.Click
        Dim f = New findAndreplaceDlg()
        If (Me.BlankListView.SelectedItems.Count = 1) Then
            Dim selectobjectDats = DirectCast(Me.BlankListView.SelectedItem, ObjectDatas)
            f.FindPath.Text = selectobjectDats.SavedPath
        End If

        Dim dlg = New findAndreplaceDlgCon()

        f.Replace_Container = dlg

        dlg.ReplaceHost.Child = f
        dlg.ShowInTaskbar = False

        If (dlg.ShowDialog() = Forms.DialogResult.OK) Then
            If (Not Me.applyChanges.IsEnabled) Then
                Me.applyChanges.IsEnabled = True
            End If

            Dim NewPath = f.RfolderPath
            Dim OldPath = f.OfolderPath
            Dim changesNum = 0

            Dim NewDB As New Database()

            Dim tempDatas As ObservableCollection(Of ObjectDatas)
            If (TypeOf Me.BlankListView.ItemsSource Is ObservableCollection(Of ObjectDatas)) Then
                If (Me.BlankListView.SelectedItems.Count > 0) Then
                    tempDatas = New ObservableCollection(Of ObjectDatas)
                    For Each selectedData As ObjectDatas In Me.BlankListView.SelectedItems
                        tempDatas.Add(selectedData)
                    Next
                Else
                    tempDatas = Me.BlankListView.ItemsSource
                End If
            Else
                tempDatas = Me.AllList
            End If

            For Each data As ObjectDatas In tempDatas
                Dim foundFlag = findAndReplacePath(OldPath, NewPath, data.SavedPath)
                If (foundFlag) Then
                    changesNum = changesNum + 1
                    data.status = getStatus(data)
                    data.CFlag = True
                End If
            Next
            NewDB.Dispose()
            MsgBox(CStr(changesNum) + " " + LoadRes(363, "paths have been replaced"), MsgBoxStyle.OkOnly, LoadRes(306, "Reference Manager"))

        End If
        f = Nothing
    End Sub

    ''' <summary>
    ''' Writes every row with CFlag set into its host drawing, then disables Apply Changes whether
    ''' or not anything was written.
    ''' </summary>
    Private Sub applyChanges_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles applyChanges.Click
        Dim ChangedList As ObservableCollection(Of ObjectDatas) = New ObservableCollection(Of ObjectDatas)
        Dim stringList As New List(Of String)
        findChanges(ChangedList, stringList)
        If (ChangedList.Count <> 0) Then
            Me.applyAllChanges(ChangedList, stringList)

        End If
        Me.applyChanges.IsEnabled = False
    End Sub

    ''' <summary>
    ''' Collects the flagged rows, leaving out plot configuration rows, together with their distinct
    ''' HostDrawing values compared exactly. Those values become the list of files to rewrite.
    ''' </summary>
    Public Sub findChanges(ByRef tempFlagList As ObservableCollection(Of ObjectDatas), ByRef strList As List(Of String))
        For Each item In AllList
            If (item.CFlag = True AndAlso item.Type <> LoadRes(269, "Plot Configurations")) Then
                tempFlagList.Add(item)
                If (Not inList(item.HostDrawing, strList)) Then
                    strList.Add(item.HostDrawing)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens each listed host drawing on its own, applies every flagged row for that host in one
    ''' transaction, and saves the file in its original format. Before writing, any row not Not
    ''' Found takes SavedPath as FoundPath and becomes Resolved. Images change the matching raster
    ''' definition, xrefs the matching block's PathName, and fonts and shapes the matching text
    ''' styles; rows of any other type only get CFlag cleared. A failure on one drawing shows a
    ''' message, and the loop moves on to the next.
    ''' </summary>
    Public Sub applyAllChanges(ByRef tempFlagList As ObservableCollection(Of ObjectDatas), ByRef strList As List(Of String))
        Me.Cursor = Cursors.Wait
        Dim saveSuccess As Integer = 0
        Dim updateSuccess As Integer = 0
        For Each dwg As String In strList
            Dim Newdb = New Database(False, True)
            Try
                ' updatesBefore is the update count before this drawing, used to decide whether
                ' this drawing changed anything.
                Dim updatesBefore = updateSuccess
                Newdb.ReadDwgFile(dwg, FileShare.ReadWrite, True, "")
                Using tran As Transaction = Newdb.TransactionManager.StartTransaction()
                    For Each item In tempFlagList
                        If (item.HostDrawing = dwg) Then
                            If (item.status <> LoadRes(276, "Not Found")) Then
                                item.FoundPath = item.SavedPath
                                item.status = LoadRes(277, "Resolved")
                            End If
                            Dim itemType = item.Type
                            If (itemType = LoadRes(268, "Images")) Then
                                Dim namedDict = DirectCast(tran.GetObject(Newdb.NamedObjectsDictionaryId, OpenMode.ForRead, False), DBDictionary)
                                Dim imgDict = DirectCast(tran.GetObject(namedDict.GetAt("ACAD_IMAGE_DICT"), OpenMode.ForWrite), DBDictionary)
                                For Each imgEntry As DBDictionaryEntry In imgDict
                                    Dim imgID = imgEntry.Value
                                    Dim Img = tran.GetObject(imgID, OpenMode.ForWrite)
                                    If (TypeOf Img Is RasterImageDef) Then

                                        Dim rasterObj = DirectCast(Img, RasterImageDef)
                                        Dim FoundFileName As String = rasterObj.SourceFileName
                                        ' Images are matched by file name, ignoring case. The
                                        ' first match gets SourceFileName and ActiveFileName set,
                                        ' each in its own Try so one refused value does not stop
                                        ' the other. The image is then reloaded and counted, and
                                        ' the search stops. A Not Found row also sets its active
                                        ' file from FoundPath.
                                        If (Path.GetFileName(FoundFileName).ToUpper = item.FileName.ToUpper) Then
                                            Try
                                                rasterObj.ActiveFileName = getFullPath(item.SavedPath, item.FileName)
                                            Catch ex As ZwSoft.ZwCAD.Runtime.Exception

                                            End Try
                                            Try
                                                rasterObj.SourceFileName = getFullPath(item.SavedPath, item.FileName)

                                            Catch ex As ZwSoft.ZwCAD.Runtime.Exception

                                            End Try

                                            If (item.status = LoadRes(276, "Not Found")) Then
                                                Try
                                                    rasterObj.ActiveFileName = getFullPath(item.FoundPath, item.FileName)
                                                Catch ex As ZwSoft.ZwCAD.Runtime.Exception

                                                End Try

                                            End If
                                            rasterObj.Load()
                                            updateSuccess = updateSuccess + 1
                                            Exit For
                                        End If
                                    End If
                                Next
                            ElseIf (itemType = LoadRes(273, "Xrefs")) Then
                                ' IsLoaded is refreshed from AddedFiles using FoundPath, which the
                                ' step above has just set to SavedPath for any row that was found.
                                item.IsLoaded = AddedFiles.Contains(getFullPath(item.FoundPath, item.FileName).ToUpper)
                                Dim blockTable = DirectCast(tran.GetObject(Newdb.BlockTableId, OpenMode.ForWrite), BlockTable)
                                For Each btrID As ObjectId In blockTable

                                    Dim tbtrRecord = DirectCast(tran.GetObject(btrID, OpenMode.ForWrite), BlockTableRecord)
                                    If (tbtrRecord.IsFromExternalReference) Then

                                        ' Xref blocks are matched by file name with case taken
                                        ' into account, and only the first match is repointed.
                                        If (Path.GetFileName(tbtrRecord.PathName) = item.FileName) Then

                                            tbtrRecord.PathName = getFullPath(item.SavedPath, item.FileName)
                                            updateSuccess = updateSuccess + 1
                                            Exit For
                                        End If
                                    End If

                                Next
                            Else
                                Dim tTable = DirectCast(tran.GetObject(Newdb.TextStyleTableId, OpenMode.ForWrite), TextStyleTable)
                                For Each styleID As ObjectId In tTable
                                    Dim styleR = DirectCast(tran.GetObject(styleID, OpenMode.ForWrite), TextStyleTableRecord)
                                    If (itemType = LoadRes(271, "Fonts")) Then
                                        ' Big-font rows match a style by its name and big font
                                        ' file name. Other font rows match by name and main file
                                        ' name, where an empty main file name is replaced by the
                                        ' file found for the style's typeface, the same lookup
                                        ' getFont used. Every matching style is updated, not only
                                        ' the first.
                                        If (item.IsBigFont) Then
                                            If (styleR.BigFontFileName <> "" AndAlso styleR.Name = item.ReferenceName AndAlso Path.GetFileName(styleR.BigFontFileName) = item.FileName) Then
                                                styleR.BigFontFileName = getFullPath(item.SavedPath, item.FileName)
                                                updateSuccess = updateSuccess + 1
                                            End If
                                        Else
                                            Dim FoundFileName As String = styleR.FileName
                                            If (FoundFileName.Length = 0) Then
                                                FoundFileName = FontHelper.getFontFileName(styleR.Font.TypeFace)
                                            End If

                                            If (Path.GetFileName(FoundFileName) = item.FileName And styleR.Name = item.ReferenceName) Then
                                                styleR.FileName = getFullPath(item.SavedPath, item.FileName)
                                                updateSuccess = updateSuccess + 1
                                            End If
                                        End If

                                    ElseIf (itemType = LoadRes(272, "Shapes")) Then
                                        If (Path.GetFileName(styleR.FileName) = item.FileName And styleR.IsShapeFile) Then
                                            styleR.FileName = getFullPath(item.SavedPath, item.FileName)
                                            updateSuccess = updateSuccess + 1
                                        End If
                                    End If
                                Next
                            End If
                            ' CFlag is cleared as each row is handled, inside the transaction and
                            ' before SaveAs.
                            item.CFlag = False
                        End If
                    Next
                    tran.Commit()
                End Using

                ' SaveAs writes back to the same path, in the version the file was read in. A
                ' drawing counts as saved only if at least one reference in it was updated, judged
                ' by comparing updateSuccess with updatesBefore.
                Newdb.SaveAs(dwg, Newdb.OriginalFileVersion)
                If (updateSuccess > updatesBefore) Then
                    saveSuccess = saveSuccess + 1
                End If
            Catch ex As ZwSoft.ZwCAD.Runtime.Exception
                ' The cursor returns to the arrow while the message is shown and then back to
                ' waiting, since the loop continues with the next drawing.
                Me.Cursor = Cursors.Arrow
                MsgBox(dwg + LoadRes(282, " is failed to save!"), MsgBoxStyle.OkOnly, LoadRes(306, "Reference Manager"))
                Me.Cursor = Cursors.Wait

            Finally
                Newdb.Dispose()
            End Try
        Next

        Me.Cursor = Cursors.Arrow

        MessageBox.Show(CType(saveSuccess, String) + LoadRes(283, " host drawings updated successfully.") + vbCrLf + CType(updateSuccess, String) + LoadRes(284, " reference updated successfully."), LoadRes(306, "Reference Manager"), MessageBoxButton.OK)
    End Sub


    ''' <summary>
    ''' Exact, case-sensitive membership test, used to keep the host list free of repeats.
    ''' </summary>
    Private Function inList(ByVal value As String, ByVal strList As List(Of String)) As Boolean
        Dim returnBol As Boolean = False
        For Each item In strList
            If (value = item) Then
                returnBol = True
                Exit For
            End If
        Next
        Return returnBol
    End Function

    ''' <summary>
    ''' Double-click opens the same path editor as the Edit button, but only when a row is selected.
    ''' </summary>
    Private Sub BlankListView_MouseDoubleClick(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles BlankListView.MouseDoubleClick
        If Me.BlankListView.SelectedItems.Count > 0 Then
            EditPathFunction()
        End If
    End Sub

    ''' <summary>
    ''' Recomputes a row's status after its SavedPath changed. It is Resolved when FoundPath is
    ''' non-empty and equals SavedPath ignoring case; comparing with Nothing is False for the empty
    ''' string. Otherwise FindFile checks SavedPath joined with FileName against a scratch database:
    ''' it gives Found in different location when FindFile returns that same path, and Not Found
    ''' when it returns another path or throws. Example: SavedPath D:\new, FoundPath C:\old and a
    ''' file at D:\new\a.shx give Found in different location.
    ''' </summary>
    Private Function getStatus(ByVal Sitem As ObjectDatas) As String
        Dim tempDB = New Database()
        Dim hostApp As HostApplicationServices = HostApplicationServices.Current
        Dim tempstatus As String = ""
        If (Sitem.FoundPath <> Nothing AndAlso Sitem.SavedPath.ToUpper = Sitem.FoundPath.ToUpper) Then
            tempstatus = LoadRes(277, "Resolved")
        Else
            Try
                Dim tempFullPath = getFullPath(Sitem.SavedPath, Sitem.FileName)

                If (tempFullPath.ToUpper = hostApp.FindFile(tempFullPath, tempDB, FindFileHint.Default).ToUpper) Then
                    tempstatus = LoadRes(278, "Found in different location")
                Else
                    tempstatus = LoadRes(276, "Not Found")
                End If
            Catch ex1 As ZwSoft.ZwCAD.Runtime.Exception
                tempstatus = LoadRes(276, "Not Found")
            End Try
        End If
        tempDB.Dispose()
        Return tempstatus
    End Function

    ''' <summary>
    ''' Shared by the Edit button and double-click. The dialog path is prefilled only when exactly
    ''' one row is selected. After OK, each selected row's SavedPath becomes either its own
    ''' FoundPath or the folder picked in the dialog, and its status is recomputed and CFlag set.
    ''' </summary>
    Private Sub EditPathFunction()
        Dim f = New editPathsDlg()

        If (Me.BlankListView.SelectedItems.Count = 1) Then
            Dim selectobjectDats = DirectCast(Me.BlankListView.SelectedItem, ObjectDatas)
            f.TarPath.Text = selectobjectDats.SavedPath
        End If

        Dim dlg = New editPathsDlgCon()

        f.Edit_Container = dlg

        dlg.EditHost.Child = f
        dlg.ShowInTaskbar = False

        If (dlg.ShowDialog() = Forms.DialogResult.OK) Then
            If (Not Me.applyChanges.IsEnabled) Then
                Me.applyChanges.IsEnabled = True
            End If

            Dim newpath = f.folderPath

            For i As Integer = 0 To Me.BlankListView.SelectedItems.Count - 1
                Dim tempData = DirectCast(Me.BlankListView.SelectedItems.Item(i), ObjectDatas)
                If (f.bAppFromFoundPath) Then
                    tempData.SavedPath = tempData.FoundPath
                Else
                    tempData.SavedPath = newpath
                End If

                tempData.status = getStatus(tempData)
                tempData.CFlag = True
            Next
        End If
        f = Nothing
    End Sub
#End Region
#End Region

#Region "TreeControl and KeyControl Event Handler"
    Private Sub UserControl_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
    End Sub

    ''' <summary>
    ''' Uses the container stored by the right-click handler, which has already run by the time a
    ''' menu item is clicked.
    ''' </summary>
    Private Sub ExpandBranch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Not Me.selectedTreeViewItem.IsExpanded Then Me.selectedTreeViewItem.IsExpanded = True
    End Sub

    Private Sub CollapseBranch_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Me.selectedTreeViewItem.IsExpanded Then Me.selectedTreeViewItem.IsExpanded = False
    End Sub

    ''' <summary>
    ''' Expands every top-level container and, through ExpandAll, all levels below it.
    ''' </summary>
    Private Sub ExpandAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each item In tvProperties.Items
            Dim treeViewItem As TreeViewItem = TryCast(tvProperties.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            If treeViewItem IsNot Nothing Then
                ExpandAll(treeViewItem, True)
                treeViewItem.IsExpanded = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Walks the containers of item's children. When expanding, a child item whose own IsExpanded
    ''' is False causes item itself to be expanded and laid out first. Child containers are only
    ''' generated once their parent is expanded, and ContainerFromItem returns Nothing until then.
    ''' When collapsing, each child is collapsed after its own subtree.
    ''' </summary>
    Private Sub ExpandAll(ByVal item As ItemsControl, ByVal expand As Boolean)
        For Each child In item.Items
            If expand And child IsNot Nothing And Not child.IsExpanded Then
                TryCast(item, TreeViewItem).SetValue(TreeViewItem.IsExpandedProperty, True)
                TryCast(item, TreeViewItem).UpdateLayout()
            End If
            Dim childControl As ItemsControl
            childControl = TryCast(item.ItemContainerGenerator.ContainerFromItem(child), ItemsControl)
            If childControl IsNot Nothing Then
                ExpandAll(childControl, expand)
                If Not expand Then
                    DirectCast(childControl, TreeViewItem).IsExpanded = expand
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collapses every level below each top-level container and then the container itself.
    ''' </summary>
    Private Sub CollapseAll_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        For Each item In tvProperties.Items
            Dim treeViewItem As TreeViewItem = TryCast(tvProperties.ItemContainerGenerator.ContainerFromItem(item), TreeViewItem)
            If treeViewItem IsNot Nothing Then
                ExpandAll(treeViewItem, False)
                treeViewItem.IsExpanded = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' On right-click, finds the TreeViewItem under the pointer, focuses it and attaches the
    ''' context menu that fits the node during the preview phase, before the menu opens. Marking the
    ''' event handled stops the click from travelling further.
    ''' </summary>
    Private Sub tvProperties_PreviewMouseRightButtonDown(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.selectedTreeViewItem = TryCast(VisualUpwardSearch(Of TreeViewItem)(TryCast(e.OriginalSource, DependencyObject)), TreeViewItem)
        If Me.selectedTreeViewItem IsNot Nothing Then
            Me.selectedTreeViewItem.Focus()
            ' The menu that fits the node: no drawing added yet, the top node, a drawing of the
            ' drawing view, any other node with children, any other leaf.
            Dim node As PropertyNodeItem = DirectCast(Me.selectedTreeViewItem.Header, PropertyNodeItem)
            ' Example: with a drawing added and the drawing view on, a drawing node (parent ID 1)
            ' gets DrawingMenu. In the reference view a type node, whose parent also has ID 1,
            ' falls through to HasChildrenMenu.
            Dim menuKey As String = If(AddedFiles.Count = 0, "NoDWGMenu", If(node.Parent.ID = 0, "RootMenu",
                If(ViewFlag AndAlso node.Parent.ID = 1, "DrawingMenu", If(node.Children.Count <> 0, "HasChildrenMenu", "DefaultMenu"))))
            Me.selectedTreeViewItem.ContextMenu = DirectCast(Resources(menuKey), ContextMenu)
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Climbs the visual tree from source until it reaches an element whose type is exactly T;
    ''' subclasses of T do not count. It returns Nothing when it passes the root.
    ''' </summary>
    Private Shared Function VisualUpwardSearch(Of T)(ByVal source As DependencyObject) As DependencyObject
        While source IsNot Nothing AndAlso source.[GetType]() IsNot GetType(T)
            source = System.Windows.Media.VisualTreeHelper.GetParent(source)
        End While

        Return source
    End Function

    ''' <summary>
    ''' Switches to the reference tree. The list view keeps its current rows until a node is
    ''' selected.
    ''' </summary>
    Private Sub ViewReferences_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ViewFlag = False
        ShowTreeView()

    End Sub

    ''' <summary>
    ''' Switches back to the drawing tree. The list view keeps its current rows until a node is
    ''' selected.
    ''' </summary>
    Private Sub ViewDrawings_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ViewFlag = True
        ShowTreeView()
    End Sub

    ''' <summary>
    ''' Flips ShowFlag, which relabels the drawing nodes on the rebuild.
    ''' </summary>
    Private Sub showFPITree_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        ShowFlag = Not ShowFlag
        ShowTreeView()
    End Sub

    ''' <summary>
    ''' Removes a drawing and then rebuilds the tree. It removes the drawing's rows in AllList, its
    ''' node and children, and its entry in AddedFiles. It also removes the children of any node
    ''' labelled with its file name without extension, such as xref nodes pointing at it, and clears
    ''' IsLoaded on the rows for that reference. Rows hosted by its xrefs that were added as
    ''' drawings of their own stay.
    ''' </summary>
    Private Sub RemoveDrawing_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' The tree key is the node's DisplayName: with ShowFlag on the full path, with ShowFlag off
        ' only the file name. Rows and AddedFiles hold full paths, so they are matched by FullPath.
        Dim FileName As String = tvProperties.SelectedItem.displayname
        Dim FullPath As String = tvProperties.SelectedItem.FullPathStr
        RemoveItemsFromAllList(FullPath)
        Dim removeList As New List(Of PropertyNodeItem)
        For Each item In treeViewItems
            If item.DisplayName = FileName AndAlso item.FullPathStr = FullPath Then
                removeList.Add(item)
                RemoveTreeNodeList(item, removeList)
            ElseIf item.DisplayName = Path.GetFileNameWithoutExtension(FileName) Then
                RemoveTreeNodeList(item, removeList)
                'The Xref in other place has not load yet
                For Each reference In AllList
                    If reference.ReferenceName = item.DisplayName Then
                        reference.IsLoaded = False
                    End If
                Next
            End If
        Next

        For Each item In removeList
            treeViewItems.Remove(item)
        Next
        ' Exit For after Remove is required, because changing AddedFiles while For Each walks it
        ' would throw on the next step.
        For Each savedFile In AddedFiles
            If savedFile = FullPath.ToUpper Then
                AddedFiles.Remove(savedFile)
                Exit For
            End If
        Next
        ShowTreeView()
    End Sub
    ''' <summary>
    ''' Collects the direct children of selectedNode and descends only into Xrefs categories. Xref
    ''' nodes under those categories are therefore collected, while other categories are taken
    ''' without looking below them.
    ''' </summary>
    Private Sub RemoveTreeNodeList(ByVal selectedNode As PropertyNodeItem, ByRef removeList As List(Of PropertyNodeItem))
        For Each item In treeViewItems
            If item.Parent Is selectedNode Then
                removeList.Add(item)
                If item.DisplayName = LoadRes(273, "Xrefs") Then
                    RemoveTreeNodeList(item, removeList)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Removes the rows hosted by selectText, ignoring case. Indices are gathered in ascending
    ''' order, and each is shifted down by the number of rows already removed: for 2, 5, 6 the calls
    ''' are RemoveAt(2), RemoveAt(4), RemoveAt(4).
    ''' </summary>
    Private Sub RemoveItemsFromAllList(ByVal selectText As String)
        Dim deletedList As New List(Of Integer)
        For i As Integer = 0 To AllList.Count - 1
            If (AllList.Item(i).HostDrawing.ToUpper = selectText.ToUpper) Then
                deletedList.Add(i)
            End If
        Next
        For i As Integer = 0 To deletedList.Count - 1
            AllList.RemoveAt(deletedList(i) - i)
        Next
    End Sub

    ''' <summary>
    ''' Starts over with new, empty collections and resets n to 1, so InitTreeView gives All
    ''' Drawings ID 1 again, which every Parent.ID test relies on. All editing buttons are disabled
    ''' again.
    ''' </summary>
    Private Sub RemoveAllDrawings_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        treeViewItems = New ObservableCollection(Of PropertyNodeItem)
        AddedFiles = New ObservableCollection(Of String)
        AllList = New ObservableCollection(Of ObjectDatas)
        n = 1
        Me.ExpReport.IsEnabled = False
        Me.editPaths.IsEnabled = False
        Me.findAndreplace.IsEnabled = False
        Me.applyChanges.IsEnabled = False
        InitTreeView()
        ShowTreeView()
    End Sub

    ''' <summary>
    ''' Opens the shell's Properties sheet for the selected drawing's file. cbSize must hold the
    ''' structure's marshalled size for the shell to accept it, and the properties verb needs
    ''' SEE_MASK_INVOKEIDLIST.
    ''' </summary>
    Private Sub Properties_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim info As SHELLEXECUTEINFO = New SHELLEXECUTEINFO
        info.cbSize = Marshal.SizeOf(info)
        info.lpVerb = "properties"
        info.lpFile = tvProperties.SelectedItem.FullPathStr
        info.nShow = SW_SHOW
        info.fMask = SEE_MASK_NOCLOSEPROCESS Or SEE_MASK_INVOKEIDLIST Or SEE_MASK_FLAG_NO_UI
        ShellExecuteEx(info)
    End Sub
#End Region

End Class
