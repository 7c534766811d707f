Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Xunit

''' <summary>The constraint helpers bind the geometry they are given, from both curves.</summary>
Public Class ParametricTests

    <Fact>
    Public Sub ConstraintsBindBothObjects()
        Dim doc As Document = openDrawing("param.dwg")
        ' The first line runs (0,0)-(10,0) and the second (0,5)-(10,9); each distance is set
        ' between the first one's start and the second one's end.
        Dim ids = addEntities(doc, New Line(New Point3d(0, 0, 0), New Point3d(10, 0, 0)), New Line(New Point3d(0, 5, 0), New Point3d(10, 9, 0)))
        Dim par As New acParametrics
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim line1 As Curve = tr.GetObject(ids(0), OpenMode.ForRead)
            Dim line2 As Curve = tr.GetObject(ids(1), OpenMode.ForRead)
            ' The returned id of variable d, set to 4, drives both distance constraints.
            Dim varId As ObjectId = par.AddOrModifyVariable("d", "4", tr)
            par.SetVerticalDistanceWithParameter(line1, acParametrics.CurvePoint.StartPoint, line2, acParametrics.CurvePoint.EndPoint, varId, tr)
            par.SetHorizontalDistanceWithParameter(line1, acParametrics.CurvePoint.StartPoint, line2, acParametrics.CurvePoint.EndPoint, varId, tr)
            par.SetEntColinear(line1, line2, tr)
            ' Committing first lets the second transaction read the constraints as stored.
            tr.Commit()
        End Using

        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            ' False asks for the existing network rather than a new one.
            Dim network As AssocNetwork = tr.GetObject(AssocNetwork.GetInstanceFromDatabase(doc.Database, False, ""), OpenMode.ForRead)
            Dim group = network.GetActions.Cast(Of ObjectId).Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).OfType(Of Assoc2dConstraintGroup).Single()
            ' Each constrained geometry maps to its curve's 1-based position in ids through the
            ' last object id of its subentity path. Distance constraints are labelled as such and
            ' the others by Type, so each label names the two lines it binds.
            Dim objectOf = Function(g As ConstrainedGeometry) Array.IndexOf(ids, g.FullSubentityPaths(0).GetObjectIds().Last()) + 1
            Assert.Equal({"distance 1 2", "distance 1 2", "Vertical 1 2"}, group.Constraints.Select(
                Function(c) If(TypeOf c Is DistanceConstraint, "distance", c.Type.ToString()) & " " & String.Join(" ", c.Geometries.Select(objectOf))))
        End Using
    End Sub
End Class
