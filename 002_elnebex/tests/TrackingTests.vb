Imports System.IO
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports elnebex.business
Imports Xunit

''' <summary>
''' The list follows the drawing: edits, erasures and undo of the listed objects, drags and new
''' curves being drawn, layouts, and the drawings opened, switched and closed.
''' </summary>
Public Class TrackingTests
    Friend Shared Function lineAndCircle(doc As Document) As ObjectId()
        Return addEntities(doc, New Line(Point3d.Origin, New Point3d(3, 4, 0)), New Circle(New Point3d(10, 0, 0), Vector3d.ZAxis, 1))
    End Function

    ''' <summary>The line's end moves to (x, y), as a grip edit or an undo of one leaves it.</summary>
    Private Shared Sub setEnd(doc As Document, id As ObjectId, x As Double, y As Double)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            CType(tr.GetObject(id, OpenMode.ForWrite), Line).EndPoint = New Point3d(x, y, 0)
            tr.Commit()
        End Using
    End Sub

    <Fact>
    Public Sub ModifiedUndoneAndErasedObjectsUpdateTheList()
        Dim doc As Document = openDrawing("track.dwg")
        Dim ids = lineAndCircle(doc)
        selectObjects(doc, ids)

        setEnd(doc, ids(0), 6, 8)
        Core.Application.RaiseIdle()
        Assert.Equal(10.0, data.lengthAreaList(0).lengthNUM, 9)
        Assert.Equal(mathCalc.convertToString(10 + 2 * Math.PI), data.cumulative.length)

        doc.ExecuteCommand("U", Sub() setEnd(doc, ids(0), 3, 4))
        Core.Application.RaiseIdle()
        Assert.Equal(5.0, data.lengthAreaList(0).lengthNUM, 9)

        doc.ExecuteCommand("ERASE", Sub()
                                        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                                            tr.GetObject(ids(0), OpenMode.ForWrite).Erase()
                                            tr.Commit()
                                        End Using
                                    End Sub)
        Core.Application.RaiseIdle()
        Assert.Equal({ids(1)}, data.lengthAreaList.Select(Function(o) o.oid))
        Assert.Equal(mathCalc.convertToString(2 * Math.PI), data.cumulative.length)
    End Sub

    ''' <summary>
    ''' While a listed line is stretched by its grip the list shows the dragged copy; a cancelled drag
    ''' leaves the line as it was. A curve being drawn shows in the live readout until its command ends.
    ''' </summary>
    <Fact>
    Public Sub DraggedAndDrawnCurvesShowLiveValues()
        Dim doc As Document = openDrawing("drag.dwg")
        Dim ids = lineAndCircle(doc)
        selectObjects(doc, ids)
        Dim dragged As Double, total As String = "", live As String = ""

        doc.Editor.Input = New StringReader("")
        doc.ExecuteCommand("GRIP_STRETCH", Sub()
                                               doc.Editor.DragCopies({ids(0)}, Matrix3d.Identity)
                                               doc.Editor.DrawDragged(New Line(Point3d.Origin, New Point3d(6, 8, 0)))
                                               dragged = data.lengthAreaList(0).lengthNUM
                                               total = data.cumulative.length
                                               doc.Editor.GetPoint("Stretch to point: ")
                                           End Sub)
        Assert.Equal(10.0, dragged, 9)
        Assert.Equal(mathCalc.convertToString(10 + 2 * Math.PI), total)
        Assert.Equal(5.0, data.lengthAreaList(0).lengthNUM, 9)
        Assert.Equal(mathCalc.convertToString(5 + 2 * Math.PI), data.cumulative.length)

        doc.ExecuteCommand("LINE", Sub()
                                       doc.Editor.DrawDragged(New Line(Point3d.Origin, New Point3d(0, 7, 0)))
                                       live = data.live.length
                                       Assert.True(data.live.isActive)
                                   End Sub)
        Assert.Equal(mathCalc.convertToString(7), live)
        Assert.False(data.live.isActive)
    End Sub

    ''' <summary>
    ''' While the palette is hidden (its Hide state) the list stands still; shown again (ELNEBEX) it
    ''' takes up the current selection.
    ''' </summary>
    <Fact>
    Public Sub AHiddenPaletteCatchesUpWhenShown()
        Dim doc As Document = openDrawing("hidden.dwg")
        Dim ids = lineAndCircle(doc)
        sve.ap.acTrackObjects = False
        Try
            selectObjects(doc, ids)
            Assert.Empty(data.lengthAreaList)
        Finally
            sve.ap.acTrackObjects = True
        End Try
        Assert.Equal(ids, data.lengthAreaList.Select(Function(o) o.oid))
    End Sub

    <Fact>
    Public Sub ALayoutChangeEmptiesTheList()
        Dim doc As Document = openDrawing("layout.dwg")
        selectObjects(doc, lineAndCircle(doc))
        data.lengthAreaList(0).pinned = True
        doc.ExecuteCommand("LAYOUT_CONTROL", Sub()
                                                 End Sub)
        Assert.Empty(data.lengthAreaList)
        Assert.Equal(mathCalc.convertToString(0), data.cumulative.length)
    End Sub

    ''' <summary>
    ''' Each drawing keeps its own list: its pinned objects, and a selection made while it was in the
    ''' background. Closing another drawing leaves it so; closing the last one empties the list and
    ''' goes on to hide the palette, which can't be built here (WPF), so that step fails.
    ''' </summary>
    <Fact>
    Public Sub EachDrawingKeepsItsOwnList()
        Dim dm As DocumentCollection = Core.Application.DocumentManager
        Dim a As Document = openDrawing("a.dwg")
        Dim idsA = lineAndCircle(a)
        selectObjects(a, idsA(0))
        data.lengthAreaList(0).pinned = True
        Dim b As Document = openDrawing("b.dwg")
        selectObjects(b, lineAndCircle(b)(1))
        selectObjects(a, idsA)
        Assert.Equal(1, data.lengthAreaList.Count)

        dm.MdiActiveDocument = a
        Assert.Equal(idsA, data.lengthAreaList.Select(Function(o) o.oid))
        b.CloseAndDiscard()
        selectObjects(a, idsA(1))
        Assert.Equal(idsA, data.lengthAreaList.Select(Function(o) o.oid))
        openDrawing("c.dwg")
        dm.MdiActiveDocument = a
        Assert.Equal({idsA(0)}, data.lengthAreaList.Select(Function(o) o.oid))

        For Each d As Document In dm
            If d IsNot a Then d.CloseAndDiscard()
        Next
        Assert.NotNull(Record.Exception(Sub() a.CloseAndDiscard()))
        Assert.Empty(sve.ap.acOpenFiles)
        Assert.Empty(data.lengthAreaList)
    End Sub
End Class
