' Holds one entry's descriptive strings and flags as a data-binding source and gives collections
' of them a sort order. Each setter stores its value, and every property except IsBigFont and
' IsCircle then raises PropertyChanged with its own name so bound views refresh. CompareTo orders
' entries by Type first and FileName second, both ascending.
Imports System.ComponentModel

Public Class ObjectDatas
    Implements INotifyPropertyChanged, IComparable

    ''' <summary>
    ''' The string fields start as an empty string rather than Nothing, so CompareTo and bound text
    ''' have a value to use on a new instance.
    ''' </summary>
    Private s_Type As String = ""
    Private s_status As String = ""
    Private s_FileName As String = ""
    Private s_ReferenceName As String = ""
    Private s_SavedPath As String = ""
    Private s_FoundPath As String = ""
    Private s_HostDrawing As String = ""
    Private s_HostVersion As String = ""
    Private s_CFlag As Boolean = False
    Private m_IsLoaded As Boolean = False
    Private m_IsBigFont As Boolean = False
    Private m_IsCircle As Boolean = False
    Public Property Type As String
        Get
            Return s_Type
        End Get
        Set(value As String)
            s_Type = value
            NotifyPropertyChanged("Type")
        End Set
    End Property

    Public Property status As String
        Get
            Return s_status
        End Get
        Set(value As String)
            s_status = value
            NotifyPropertyChanged("status")
        End Set
    End Property

    Public Property FileName As String
        Get
            Return s_FileName
        End Get
        Set(value As String)
            s_FileName = value
            NotifyPropertyChanged("FileName")
        End Set
    End Property

    Public Property ReferenceName As String
        Get
            Return s_ReferenceName
        End Get
        Set(value As String)
            s_ReferenceName = value
            NotifyPropertyChanged("ReferenceName")
        End Set
    End Property


    Public Property SavedPath As String
        Get
            Return s_SavedPath
        End Get
        Set(value As String)
            s_SavedPath = value
            NotifyPropertyChanged("SavedPath")
        End Set
    End Property

    Public Property FoundPath As String
        Get
            Return s_FoundPath
        End Get
        Set(value As String)
            s_FoundPath = value
            NotifyPropertyChanged("FoundPath")
        End Set
    End Property


    Public Property HostDrawing As String
        Get
            Return s_HostDrawing
        End Get
        Set(value As String)
            s_HostDrawing = value
            NotifyPropertyChanged("HostDrawing")
        End Set
    End Property

    Public Property HostVersion As String
        Get
            Return s_HostVersion
        End Get
        Set(value As String)
            s_HostVersion = value
            NotifyPropertyChanged("HostVersion")
        End Set
    End Property

    Public Property CFlag As Boolean
        Get
            Return s_CFlag
        End Get
        Set(value As Boolean)
            s_CFlag = value
            NotifyPropertyChanged("CFlag")
        End Set
    End Property


    Public Property IsLoaded As Boolean
        Get
            Return m_IsLoaded
        End Get
        Set(value As Boolean)
            m_IsLoaded = value
            NotifyPropertyChanged("IsLoaded")
        End Set
    End Property

    ''' <summary>
    ''' IsBigFont and IsCircle raise no PropertyChanged, so a bound view shows a later change only
    ''' when it rereads the object.
    ''' </summary>
    Public Property IsBigFont As Boolean
        Get
            Return m_IsBigFont
        End Get
        Set(value As Boolean)
            m_IsBigFont = value
        End Set
    End Property

    Public Property IsCircle As Boolean
        Get
            Return m_IsCircle
        End Get
        Set(value As Boolean)
            m_IsCircle = value
        End Set
    End Property


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed in must match the property name exactly, because bindings compare the event
    ''' argument with the name of the property they are bound to.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Returns 1 when this instance sorts after obj, -1 when it sorts before, and 0 when both Type
    ''' and FileName are equal.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' An argument that is not an ObjectDatas makes the CType cast throw InvalidCastException.
        ' Nothing passes the cast and then fails when entity.Type is read.
        Dim entity As ObjectDatas = CType(obj, ObjectDatas)
        ' Visual Basic string operators are used here, so case handling follows the project's
        ' Option Compare setting. For example, Me.Type = "Xref" and entity.Type = "Block" makes
        ' entity.Type < Me.Type true, so 1 is returned and this entry sorts after.
        If (entity.Type < Me.Type) Then
            Return 1
        ElseIf (entity.Type > Me.Type) Then
            Return -1
        Else
            ' FileName only breaks ties between equal Types. With Type "Xref" on both, FileName
            ' "a.dwg" here and "b.dwg" in entity returns -1.
            If (entity.FileName < Me.FileName) Then
                Return 1
            ElseIf (entity.FileName > Me.FileName) Then
                Return -1
            Else
                Return 0
            End If
        End If
    End Function

End Class
