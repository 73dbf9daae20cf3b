Imports System.Collections.ObjectModel
Imports dotNetRefManager.dotNetRefManager
Imports Xunit

' The list view's order: SortList sorts the rows with List.Sort, through ObjectDatas.CompareTo.
Public Class ListOrderTests
    Private Shared Function Row(ByVal type As String, ByVal fileName As String) As ObjectDatas
        Return New ObjectDatas With {.Type = type, .FileName = fileName}
    End Function

    <Fact>
    Public Sub RowsSortByTypeThenByFileNameWithUpperCaseFirst()
        Dim rows As New ObservableCollection(Of ObjectDatas) From {Row("Xrefs", "b.dwg"), Row("Fonts", "a.shx"), Row("Xrefs", "B.dwg"), Row("Fonts", "Z.ttf")}
        ' The rows are copied into a List because ObservableCollection has no Sort, and List.Sort
        ' reaches ObjectDatas.CompareTo through IComparable.
        Dim sorted As New List(Of ObjectDatas)(rows.ToList())
        sorted.Sort()
        ' Type orders first, so Fonts precedes Xrefs, and within a type the expected order is
        ' ordinal, where capitals come before lower-case letters: Z.ttf precedes a.shx and B.dwg
        ' precedes b.dwg.
        Assert.Equal({"Fonts Z.ttf", "Fonts a.shx", "Xrefs B.dwg", "Xrefs b.dwg"}, sorted.Select(Function(r) r.Type & " " & r.FileName))
    End Sub

    <Fact>
    Public Sub EqualRowsCompareZeroAndOtherObjectsThrow()
        Assert.Equal(0, Row("Images", "a.png").CompareTo(Row("Images", "a.png")))
        ' CompareTo has to cast its argument to ObjectDatas without checking it, so any other
        ' object, a string here, fails with InvalidCastException.
        Assert.Throws(Of InvalidCastException)(Function() Row("Images", "a.png").CompareTo("Images"))
    End Sub
End Class
