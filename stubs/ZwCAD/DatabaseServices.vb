' Stand-in for the CAD host's drawing database (the host is not to be had here). A drawing is a
' plain text file under its .dwg name, one record a line, fields split by "|":
'   VERSION|AC1027
'   LAYOUT|name|plot device|plot style table
'   STYLE|name|font file|big font file|typeface|True when it is a shape file, else False
'   IMAGE|source file name
'   XREF|block name|saved path
Imports System.IO

Namespace ZwSoft.ZwCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Enum FindFileHint
        [Default]
        FontFile
        XRefDrawing
        EmbeddedImageFile
    End Enum

    Public Enum DwgVersion
        AC1015
        AC1800
        AC1021
        AC1024
        AC1027
    End Enum

    Public Structure ObjectId
        Friend ReadOnly Target As DBObject

        Friend Sub New(ByVal target As DBObject)
            Me.Target = target
        End Sub
    End Structure

    Public Class DBObject
        Friend ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property
    End Class

    Public Class Transaction
        Implements IDisposable

        ''' <summary>
        ''' The mode is ignored here and the object itself is returned, so it can be changed
        ''' whatever the mode, while the host's API throws when an object opened ForRead is
        ''' modified.
        ''' </summary>
        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode) As DBObject
            If id.Target Is Nothing Then Throw New Runtime.Exception("eNullObjectId")
            Return id.Target
        End Function

        Public Function GetObject(ByVal id As ObjectId, ByVal mode As OpenMode, ByVal openErased As Boolean) As DBObject
            Return GetObject(id, mode)
        End Function

        ' Objects are changed in place, so there is nothing left to commit.
        Public Sub Commit()
        End Sub

        ''' <summary>
        ''' Disposing undoes nothing here, since changes already stand, while in the host's API
        ''' disposing a transaction that was not committed aborts its changes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    Public Structure DBDictionaryEntry
        Public ReadOnly Property Key As String
        Public ReadOnly Property Value As ObjectId

        Friend Sub New(ByVal key As String, ByVal value As ObjectId)
            Me.Key = key
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(ByVal entry As DBDictionaryEntry) As DictionaryEntry
            Return New DictionaryEntry(entry.Key, entry.Value)
        End Operator
    End Structure

    Public Class DBDictionary
        Inherits DBObject
        Implements IEnumerable(Of DBDictionaryEntry)

        Private ReadOnly entries As New List(Of DBDictionaryEntry)

        ''' <summary>
        ''' A key that is already there gets a second entry here, and GetAt then returns the first
        ''' one, while the host's SetAt replaces the existing entry.
        ''' </summary>
        Friend Sub SetAt(ByVal key As String, ByVal value As DBObject)
            entries.Add(New DBDictionaryEntry(key, value.ObjectId))
        End Sub

        Public Function Contains(ByVal key As String) As Boolean
            Return entries.Exists(Function(entry) String.Equals(entry.Key, key, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetAt(ByVal key As String) As ObjectId
            If Not Contains(key) Then Throw New Runtime.Exception("eKeyNotFound: " & key)
            Return entries.Find(Function(entry) String.Equals(entry.Key, key, StringComparison.OrdinalIgnoreCase)).Value
        End Function

        Public Function GetEnumerator() As IEnumerator(Of DBDictionaryEntry) Implements IEnumerable(Of DBDictionaryEntry).GetEnumerator
            Return entries.GetEnumerator()
        End Function

        Private Function GetObjectEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>The records of a table, enumerated by ObjectId in the order they were read.</summary>
    Public Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend ReadOnly Records As New List(Of DBObject)

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(record) record.ObjectId).GetEnumerator()
        End Function

        Private Function GetObjectEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class Layout
        Inherits DBObject
        Public Property LayoutName As String
        Public Property PlotConfigurationName As String
        Public Property CurrentStyleSheet As String
    End Class

    Public Class FontDescriptor
        Public Property TypeFace As String
    End Class

    Public Class TextStyleTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property FileName As String
        Public Property BigFontFileName As String
        Public Property IsShapeFile As Boolean
        Public Property Font As New FontDescriptor()
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Public Property Name As String
        Public Property PathName As String
        Public Property IsFromExternalReference As Boolean
    End Class

    Public Class RasterImageDef
        Inherits DBObject
        Private ReadOnly owner As Database
        Public Property SourceFileName As String
        ''' <summary>The file the image was found at, or "" when it was not found.</summary>
        Public Property ActiveFileName As String = ""

        Friend Sub New(ByVal owner As Database)
            Me.owner = owner
        End Sub

        Public Sub Load()
            Try
                ActiveFileName = HostApplicationServices.Current.FindFile(SourceFileName, owner, FindFileHint.EmbeddedImageFile)
            Catch ex As Runtime.Exception
                ActiveFileName = ""
            End Try
        End Sub
    End Class

    Public Class XrefGraphNode
        Public ReadOnly Property Database As Database
        ''' <summary>
        ''' This is always False here because no nested nodes are made, while the host sets it for
        ''' xrefs that are attached inside other xrefs.
        ''' </summary>
        Public ReadOnly Property IsNested As Boolean
        Public ReadOnly Property BlockTableRecordId As ObjectId

        Friend Sub New(ByVal database As Database, ByVal blockTableRecordId As ObjectId)
            Me.Database = database
            Me.BlockTableRecordId = blockTableRecordId
        End Sub
    End Class

    Public Class XrefGraph
        Friend ReadOnly Nodes As New List(Of XrefGraphNode)

        Public ReadOnly Property NumNodes As Integer
            Get
                Return Nodes.Count
            End Get
        End Property

        Public Function GetXrefNode(ByVal index As Integer) As XrefGraphNode
            Return Nodes(index)
        End Function
    End Class

    Public Class Database
        Implements IDisposable
        Private ReadOnly namedObjects As New DBDictionary()
        Private ReadOnly images As New DBDictionary()
        Private ReadOnly layouts As New DBDictionary()
        Private ReadOnly textStyles As New TextStyleTable()
        Private ReadOnly blocks As New BlockTable()

        Public ReadOnly Property TransactionManager As New TransactionManager()
        Public ReadOnly Property OriginalFileName As String = ""
        Public ReadOnly Property OriginalFileVersion As DwgVersion = DwgVersion.AC1027

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Both arguments are ignored here and no default tables or records are built, while in the
        ''' host True creates the tables and records of a default drawing.
        ''' </summary>
        Public Sub New(ByVal buildDefaultDrawing As Boolean, ByVal noDocument As Boolean)
        End Sub

        ' The stand-in holds no native memory or file handle, so there is nothing to release.
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        Public ReadOnly Property NamedObjectsDictionaryId As ObjectId
            Get
                Return namedObjects.ObjectId
            End Get
        End Property

        Public ReadOnly Property LayoutDictionaryId As ObjectId
            Get
                Return layouts.ObjectId
            End Get
        End Property

        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return textStyles.ObjectId
            End Get
        End Property

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return blocks.ObjectId
            End Get
        End Property

        Public Shared Operator =(ByVal left As Database, ByVal right As Database) As Boolean
            Return left Is right
        End Operator

        Public Shared Operator <>(ByVal left As Database, ByVal right As Database) As Boolean
            Return left IsNot right
        End Operator

        ''' <summary>
        ''' The share, allowCPConversion and password arguments are ignored here, while the host
        ''' reads a binary DWG file rather than these text records.
        ''' </summary>
        Public Sub ReadDwgFile(ByVal fileName As String, ByVal share As FileShare, ByVal allowCPConversion As Boolean, ByVal password As String)
            Try
                For Each line In File.ReadAllLines(fileName)
                    Dim field As String() = line.Split("|"c)
                    Select Case field(0)
                        Case "VERSION"
                            _OriginalFileVersion = DirectCast([Enum].Parse(GetType(DwgVersion), field(1)), DwgVersion)
                        Case "LAYOUT"
                            layouts.SetAt(field(1), New Layout() With {.LayoutName = field(1), .PlotConfigurationName = field(2), .CurrentStyleSheet = field(3)})
                        Case "STYLE"
                            textStyles.Records.Add(New TextStyleTableRecord() With {.Name = field(1), .FileName = field(2), .BigFontFileName = field(3), .Font = New FontDescriptor() With {.TypeFace = field(4)}, .IsShapeFile = Boolean.Parse(field(5))})
                        Case "IMAGE"
                            images.SetAt(Path.GetFileNameWithoutExtension(field(1)), New RasterImageDef(Me) With {.SourceFileName = field(1)})
                        Case "XREF"
                            blocks.Records.Add(New BlockTableRecord() With {.Name = field(1), .PathName = field(2), .IsFromExternalReference = True})
                        Case ""
                        Case Else
                            Throw New FormatException("Unknown record " & field(0))
                    End Select
                Next
            Catch ex As System.Exception
                Throw New Runtime.Exception(fileName & " cannot be read: " & ex.Message)
            End Try
            _OriginalFileName = Path.GetFullPath(fileName)
            If images.Any() Then namedObjects.SetAt("ACAD_IMAGE_DICT", images)
            For Each entry In images
                DirectCast(entry.Value.Target, RasterImageDef).Load()
            Next
        End Sub

        Public Sub SaveAs(ByVal fileName As String, ByVal version As DwgVersion)
            Dim lines As New List(Of String) From {"VERSION|" & version.ToString()}
            For Each entry In layouts
                Dim lay = DirectCast(entry.Value.Target, Layout)
                lines.Add(String.Join("|", "LAYOUT", lay.LayoutName, lay.PlotConfigurationName, lay.CurrentStyleSheet))
            Next
            For Each style As TextStyleTableRecord In textStyles.Records
                lines.Add(String.Join("|", "STYLE", style.Name, style.FileName, style.BigFontFileName, style.Font.TypeFace, style.IsShapeFile))
            Next
            For Each entry In images
                lines.Add("IMAGE|" & DirectCast(entry.Value.Target, RasterImageDef).SourceFileName)
            Next
            For Each block As BlockTableRecord In blocks.Records
                lines.Add(String.Join("|", "XREF", block.Name, block.PathName))
            Next
            Try
                File.WriteAllLines(fileName, lines)
            Catch ex As System.Exception
                Throw New Runtime.Exception(fileName & " cannot be saved: " & ex.Message)
            End Try
        End Sub

        ''' <summary>Node 0 is this drawing; then one node for each xref block, not nested and not loaded.</summary>
        Public Function GetHostDwgXrefGraph(ByVal includeGhosts As Boolean) As XrefGraph
            ' The includeGhosts argument is ignored here.
            Dim graph As New XrefGraph()
            graph.Nodes.Add(New XrefGraphNode(Me, Nothing))
            For Each block As BlockTableRecord In blocks.Records
                If block.IsFromExternalReference Then graph.Nodes.Add(New XrefGraphNode(Nothing, block.ObjectId))
            Next
            Return graph
        End Function
    End Class

    Public Class HostApplicationServices
        Public Shared ReadOnly Property Current As New HostApplicationServices()

        ''' <summary>The folder of the stand-in; its Support folder is searched last.</summary>
        Public Shared ReadOnly Property HostFolder As String = Path.GetDirectoryName(GetType(HostApplicationServices).Assembly.Location)

        ''' <summary>
        ''' The full path of the first file that exists: the name as given (a relative name taken
        ''' from the drawing's folder), the bare file name in the drawing's folder, then in Support.
        ''' </summary>
        Public Function FindFile(ByVal fileName As String, ByVal database As Database, ByVal hint As FindFileHint) As String
            ' The hint is ignored here, while the host's FindFile uses it to choose where to
            ' search.
            If fileName <> "" Then
                Dim drawingFolder As String = If(database.OriginalFileName = "", "", Path.GetDirectoryName(database.OriginalFileName))
                Dim bareName As String = Path.GetFileName(fileName)
                For Each candidate In {Path.Combine(drawingFolder, fileName), Path.Combine(drawingFolder, bareName), Path.Combine(HostFolder, "Support", bareName)}
                    If File.Exists(candidate) Then Return Path.GetFullPath(candidate)
                Next
            End If
            Throw New Runtime.Exception("eFileNotFound: " & fileName)
        End Function
    End Class
End Namespace
