' The Export Report XML: each drawing with its references, grouped by type.
Namespace Global.dotNetRefManager.XmlObjectData
    Public Class Report
        Public Property Drawings As New List(Of Drawing)
    End Class

    Public Class Drawing
        Public Property filename As String
        Public Property References As New List(Of References)
    End Class

    Public Class References
        Public Property type As String
        Public Property reference As New List(Of Reference)
    End Class

    ''' <summary>
    ''' A Drawing too: a loaded xref holds the references of its own drawing, so xrefs of xrefs
    ''' nest in the report.
    ''' </summary>
    Public Class Reference
        Inherits Drawing
        Public Property type As String
        Public Property status As String
        Public Property savedPath As String
        Public Property foundPath As String
        Public Property hostDrawing As String
        Public Property hostVersion As String
        Public Property referenceName As String
    End Class
End Namespace
