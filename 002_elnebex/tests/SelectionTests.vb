Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports elnebex.business
Imports elnebex.klase
Imports Xunit

Public Class SelectionTests
    ''' <summary>
    ''' The pick-first selection fills the list as the palette shows it: objects with a length or
    ''' an area are read, others skipped, and totalled; a new selection keeps only what is pinned.
    ''' </summary>
    <Fact>
    Public Sub SelectionFillsTheListWithLengthsAndAreas()
        Dim doc As Document = openDrawing("selection.dwg")
        Dim pline As New Polyline With {.Closed = True}
        pline.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
        pline.AddVertexAt(1, New Point2d(4, 0), 0, 0, 0)
        pline.AddVertexAt(2, New Point2d(4, 3), 1, 0, 0) ' a half circle out to (2,5)
        pline.AddVertexAt(3, New Point2d(0, 3), 0, 0, 0)
        Dim ids = addEntities(doc, New Line(New Point3d(0, 0, 0), New Point3d(3, 4, 0)),
                              New Circle(New Point3d(10, 0, 0), Vector3d.ZAxis, 2), pline, New DBText())

        selectObjects(doc, ids)

        Dim list = apprun.mydata1.activeData.lengthAreaList
        Assert.Equal(ids.Take(3), list.Select(Function(o) o.oid))
        Dim expected = {(5.0, 0.0), (4 * Math.PI, 4 * Math.PI), (10 + 2 * Math.PI, 12 + 2 * Math.PI)}
        For i = 0 To 2
            Assert.Equal(expected(i).Item1, list(i).lengthNUM, 9)
            Assert.Equal(expected(i).Item2, list(i).areaNUM, 9)
            Assert.False(list(i).hasReadError)
        Next
        Assert.Equal(3, apprun.mydata1.activeData.helper.countofObjs)
        Assert.Equal(mathCalc.convertToString(expected.Sum(Function(e) e.Item1)), apprun.mydata1.activeData.cumulative.length)
        Assert.Equal(mathCalc.convertToString(expected.Sum(Function(e) e.Item2)), apprun.mydata1.activeData.cumulative.area)

        list(0).pinned = True
        selectObjects(doc, ids(1))
        Assert.Equal({ids(0), ids(1)}, list.Select(Function(o) o.oid))
    End Sub
End Class
