Imports dotNetRefManager.Utils.FromZRX
Imports Xunit

' Every caption, message and category name goes through LoadRes; with no string table the given
' text is what shows, and the rows' types are compared with it.
Public Class CaptionTests
    <Fact>
    Public Sub WithoutAStringTableTheGivenTextShows()
        Assert.Equal("Xrefs", LoadRes(273, "Xrefs"))
    End Sub
End Class
