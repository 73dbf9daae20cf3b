' Represents one node of a tree shown in a TreeView, holding its label, full path, parent link, ID
' and expansion state, plus its child nodes. The constructor creates Children, so a new node can
' take child nodes at once. The other properties are plain stores that raise no change
' notifications, so only additions to and removals from Children reach a bound view automatically.
Imports System.Collections.ObjectModel

Friend Class PropertyNodeItem
    '对应TreeViewItem控件的显示内容
    Public Property DisplayName() As String
        Get
            Return m_DisplayName
        End Get
        Set(ByVal value As String)
            m_DisplayName = value
        End Set
    End Property
    Private m_DisplayName As String

    '自定义属性保存本类的完整路径
    Public Property FullPathStr() As String
        Get
            Return m_FullPathStr
        End Get
        Set(ByVal value As String)
            m_FullPathStr = value
        End Set
    End Property
    Private m_FullPathStr As String

    '自定义属性保存本类的父类（根节点的父节点是自己）
    Public Property Parent() As PropertyNodeItem
        Get
            Return m_Parent
        End Get
        Set(ByVal value As PropertyNodeItem)
            m_Parent = value
        End Set
    End Property
    Private m_Parent As PropertyNodeItem

    '自定义属性保存节点ID，可以通过此ID查询该节点在数据库表的信息
    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal value As Integer)
            m_ID = value
        End Set
    End Property
    Private m_ID As Integer

    '数据绑定到TreeViewItem的IsExpanded属性
    Public Property IsExpanded() As Boolean
        Get
            Return m_IsExpanded
        End Get
        Set(ByVal value As Boolean)
            m_IsExpanded = value
        End Set
    End Property
    Private m_IsExpanded As Boolean

    '所有子节点
    Public Property Children() As ObservableCollection(Of PropertyNodeItem)
        Get
            Return m_Children
        End Get
        Set(ByVal value As ObservableCollection(Of PropertyNodeItem))
            m_Children = value
        End Set
    End Property
    Private m_Children As ObservableCollection(Of PropertyNodeItem)

    ''' <summary>
    ''' If Children is later replaced through its setter, the whole collection is swapped and
    ''' nothing is raised, so a view bound to the old collection is not told about the new one.
    ''' </summary>
    Public Sub New()
        Me.Children = New ObservableCollection(Of PropertyNodeItem)()
    End Sub
End Class
