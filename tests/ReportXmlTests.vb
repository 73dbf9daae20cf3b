Imports System.IO
Imports System.Text
Imports System.Xml.Linq
Imports dotNetRefManager.Utils
Imports dotNetRefManager.XmlObjectData
Imports Xunit

' Export Report's .xml choice: the Report that detailReference builds, written by XmlHelper.
Public Class ReportXmlTests
    <Fact>
    Public Sub ReportKeepsTheDrawingItsReferencesAndTheNestedXrefs()
        Dim nested As New Reference With {.type = "Fonts", .filename = "txt.shx", .status = "Resolved"}
        Dim xref As New Reference With {.type = "Xrefs", .status = "Found in different location", .savedPath = "C:\old", .foundPath = "C:\new",
            .filename = "part.dwg", .hostDrawing = "C:\main.dwg", .hostVersion = "AutoCAD 2013", .referenceName = "part"}
        xref.References.Add(New References With {.type = "Fonts", .reference = New List(Of Reference) From {nested}})
        Dim drawing As New Drawing With {.filename = "C:\main.dwg"}
        drawing.References.Add(New References With {.type = "Xrefs", .reference = New List(Of Reference) From {xref}})
        Dim report As New Report()
        report.Drawings.Add(drawing)
        Dim path As String = IO.Path.GetTempFileName()
        ' The file is filled with text longer than the report beforehand, so that any old bytes
        ' left past the new end would be trailing content after the root, which would make
        ' XDocument.Load fail.
        File.WriteAllText(path, "an older report that is longer than the new one " & New String("x"c, 4000))

        Try
            ' VB needs Call to invoke a method on a New expression as a statement.
            Call New XmlHelper().XmlSerializeToFile(report, path, Encoding.UTF8)

            Dim written As XElement = XDocument.Load(path).Root
            ' XmlSerializer writes each List property as an element named after the property,
            ' holding one element per item named after its class, so the path is Drawings, then
            ' Drawing.
            Dim drawn As XElement = written.Element("Drawings").Element("Drawing")
            Assert.Equal("C:\main.dwg", drawn.Element("filename").Value)
            ' The References property holds References items, and their reference property holds
            ' Reference items, which gives this four-step path.
            Dim reference As XElement = drawn.Element("References").Element("References").Element("reference").Element("Reference")
            ' Because Reference inherits Drawing, the inherited filename is written alongside
            ' Reference's own properties, each as a child element named exactly as its property.
            Assert.Equal({"part.dwg", "Xrefs", "Found in different location", "C:\old", "C:\new", "C:\main.dwg", "AutoCAD 2013", "part"},
                {"filename", "type", "status", "savedPath", "foundPath", "hostDrawing", "hostVersion", "referenceName"}.Select(Function(name) reference.Element(name).Value))
            ' The nested font sits one level deeper, under the xref's own inherited References
            ' list.
            Assert.Equal("txt.shx", reference.Element("References").Element("References").Element("reference").Element("Reference").Element("filename").Value)
        Finally
            ' The Finally block deletes the temporary file even when an assertion fails.
            File.Delete(path)
        End Try
    End Sub
End Class
