' Utility routines for the active drawing: curve validation, pickfirst selection access, zooming
' the view to objects, moving bytes between streams and ResultBuffers, and reading and writing
' Xrecords in an entity's extension dictionary. The zoom path runs makeUndoMark, then
' getEntityExtents to merge per-object boxes, then ZoomToExtents to fit the current view to the
' result. StreamToResBuf and ResBufToStream are inverse conversions used in pairs. The Xrecord
' methods expect the caller's open transaction, and writeToXrec creates the dictionary and record
' on demand through createXrec.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.IO
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Namespace helpers
Public Class acTools
    ''' <summary>
    ''' Locks the document and commits an empty transaction; both zoom overloads call it before
    ''' changing the view.
    ''' </summary>
    Private Shared Sub makeUndoMark()
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        Dim acDoc As Document = Application.DocumentManager.GetDocument(acCurDb)
        Using acDoc.LockDocument()
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()

                acTrans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Accepts a curve only if it is not of the class given by acbusiness.xlineType, has positive
    ''' length, reports no intersection or overlap with itself, and its start-to-end chord crosses
    ''' it 0 or 2 times.
    ''' </summary>
    Public Shared Function isAreaOK(testcurve As Autodesk.AutoCAD.DatabaseServices.Curve) As Boolean
        If testcurve.GetRXClass().IsDerivedFrom(acbusiness.xlineType) Then Return False

        If Not testcurve.GetDistanceAtParameter(testcurve.EndParam) > 0.0 Then Return False

        Dim intersectionsNum As Integer = 0

        Dim projectedCurve As Curve3d = testcurve.GetGeCurve()
        ' The curve is intersected with itself, projected along its plane normal; any reported
        ' point or overlap count later makes the result False.
        Dim cci As New CurveCurveIntersector3d(projectedCurve, projectedCurve,
         testcurve.GetPlane().Normal)
        intersectionsNum = cci.NumberOfIntersectionPoints

        Dim overlapingNum As Integer = cci.OverlapCount()

        ' The value 2 stands in for closed curves, where the start and end coincide and no chord
        ' is tested.
        Dim startend As Integer = 2

        If testcurve.StartPoint = testcurve.EndPoint Then

        Else
            Dim ln As New Line(testcurve.StartPoint, testcurve.EndPoint)
            Dim lnCurve As Curve3d = ln.GetGeCurve()
            Dim cci2 As New CurveCurveIntersector3d(projectedCurve, lnCurve, testcurve.GetPlane().Normal)
            startend = cci2.NumberOfIntersectionPoints
            ln.Dispose()
            lnCurve.Dispose()
            cci2.Dispose()
        End If
        projectedCurve.Dispose()
        cci.Dispose()
        If overlapingNum > 0 Then Return False
        ' For example, a closed curve with no self-intersections keeps startend at 2 and passes.
        ' An open curve whose chord touches it only at both ends gives 2 and passes, while a chord
        ' crossing it a third time gives 3 and fails.
        If (startend = 2 Or startend = 0) AndAlso intersectionsNum = 0 Then Return True
        Return False

    End Function

#Region "Selection Filter"

    'Pickfirst

    Public Shared Function get_selected_oids() As List(Of ObjectId)
        Dim s As New List(Of ObjectId)
        ' Get the PickFirst selection set
        Dim res As PromptSelectionResult =
        Application.DocumentManager.MdiActiveDocument.Editor.SelectImplied()
        If (res.Status = PromptStatus.OK) Then
            ' With no pickfirst selection, the status is not OK and an empty list is returned.
            s = res.Value.GetObjectIds().ToList
        End If
        Return s
    End Function
    ''' <summary>
    ''' Setting an empty ObjectId array as the implied selection clears the pickfirst set.
    ''' </summary>
    Public Shared Sub clearSelection()
        ' Clear the PickFirst selection set
        Application.DocumentManager.MdiActiveDocument.Editor.SetImpliedSelection(New ObjectId(-1) {})
    End Sub

#End Region

#Region "Zoom To Entity"
    ''' <summary>
    ''' Both overloads send the object ids through the same extents merge before fitting the view.
    ''' </summary>
    Public Shared Sub zoomto(oids As List(Of ObjectId))
        makeUndoMark()
        Dim ext As Extents3d = getEntityExtents(oids)
        ZoomToExtents(ext)
    End Sub

    Public Shared Sub zoomto(oid As ObjectId)
        makeUndoMark()
        Dim ext As Extents3d = getEntityExtents(oid)
        ZoomToExtents(ext)
    End Sub

    ''' <summary>
    ''' Wraps the single id in a list so there is only one merge path.
    ''' </summary>
    Private Shared Function getEntityExtents(ByRef oid As ObjectId) As Extents3d
        Dim l As New List(Of ObjectId)
        l.Add(oid)

        Return getEntityExtents(l)
    End Function
    Private Shared Function getEntityExtents(ByRef oids As List(Of ObjectId)) As Extents3d
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database

        Dim extents As Extents3d = New Extents3d()

        Using trans As Transaction = acCurDb.TransactionManager.StartTransaction
            Dim xlineClass As RXClass = RXObject.GetClass(GetType(Global.Autodesk.AutoCAD.DatabaseServices.Xline))
            For Each objectId As ObjectId In oids
                Dim acEnt As Entity = trans.GetObject(objectId, OpenMode.ForRead)

                Dim singleobjectextents As Extents3d = New Extents3d()
                Try
                    If acEnt.GetRXClass.IsDerivedFrom(xlineClass) Then

                        Dim xltmp As Xline = DirectCast(acEnt, Xline)

                        ' An Xline is unbounded, so a 200 by 200 box centred on its base point
                        ' stands in for its extents.
                        singleobjectextents = New Extents3d(
               New Point3d(xltmp.BasePoint.X - 100, xltmp.BasePoint.Y - 100, xltmp.BasePoint.Z),
              New Point3d(xltmp.BasePoint.X + 100, xltmp.BasePoint.Y + 100, xltmp.BasePoint.Z))


                    Else

                        singleobjectextents = acEnt.GeometricExtents
                    End If

                Catch ex2 As Autodesk.AutoCAD.Runtime.Exception
                    ' When an entity's extents cannot be read, the drawing extents between Extmin
                    ' and Extmax are used for it instead.
                    singleobjectextents = New Extents3d(acCurDb.Extmax, acCurDb.Extmax)
                    singleobjectextents.AddPoint(acCurDb.Extmin)
                End Try
                ' A new Extents3d is the box at the origin, so the first object's box replaces it
                ' and the others are added to that.
                If objectId = oids(0) Then extents = singleobjectextents Else extents.AddExtents(singleobjectextents)
            Next
        End Using

        Return extents
    End Function


    Private Shared Sub ZoomToExtents(ext As Extents3d)
        Dim acDoc As Document = Application.DocumentManager.MdiActiveDocument
        Dim actDb As Database = acDoc.Database
        Dim ed As Editor = acDoc.Editor

        Using tr As Transaction = actDb.TransactionManager.StartTransaction()

            Using view As ViewTableRecord = ed.GetCurrentView()

                ' Create a matrix that will
                ' move the camera to face the
                ' XY-Plane (so Z we'll see later what
                ' your data we'll see)
                Dim dir As Matrix3d = Matrix3d.PlaneToWorld(view.ViewDirection)
                ' The view matrix is built as plane-to-world for the view direction, then moved to
                ' the target and rotated by minus the twist. Inverting it gives a world-to-view
                ' transform, so the extents end up in view coordinates.
                dir = Matrix3d.Displacement(view.Target - Point3d.Origin) * dir
                dir = Matrix3d.Rotation(-view.ViewTwist,
                             view.ViewDirection,
                      view.Target) * dir

                dir = dir.Inverse()

                ext.TransformBy(dir)

                ' For example, a box from (0,0) to (10,4) in an untwisted plan view gives a width
                ' of 10, a height of 4 and a centre of (5,2).
                view.Width = (ext.MaxPoint.X - ext.MinPoint.X)
                view.Height = (ext.MaxPoint.Y - ext.MinPoint.Y)

                view.CenterPoint = New Point2d(
                (ext.MaxPoint.X + ext.MinPoint.X) / 2.0,
                (ext.MaxPoint.Y + ext.MinPoint.Y) / 2.0)

                ed.SetCurrentView(view)

                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Copies the stream from its current position into binary chunks of at most 127 bytes, each
    ''' typed 1004. For example, 300 bytes become chunks of 127, 127 and 46.
    ''' </summary>
    Public Shared Function StreamToResBuf(ms As MemoryStream) As ResultBuffer
        Dim resBuff As New ResultBuffer()
        Dim total As Int32 = 0

        While (total < ms.Length)
            Dim count As Integer = CInt((Math.Min((ms.Length - total), 127)))

            Dim chunk(count - 1) As Byte
            ms.Read(chunk, 0, count)
            total += count
            ' Write the data to the buffer
            resBuff.Add(New TypedValue(1004, chunk))
        End While
        Return resBuff
    End Function

    ''' <summary>
    ''' Concatenates the byte values of every item in order and rewinds the stream to 0 so callers
    ''' can read it from the start.
    ''' </summary>
    Public Shared Function ResBufToStream(resBuf As ResultBuffer) As MemoryStream
        Dim ms As New MemoryStream()
        Dim items() As TypedValue = resBuf.AsArray()
        For i As Int32 = 0 To items.Length - 1
            Dim data() As Byte = CType(items(i).Value, Byte())
            ms.Write(data, 0, data.Length)
        Next
        ms.Position = 0
        Return ms
    End Function
#End Region


#Region "Xrecord"
    ' Create an extension dictionary entry 
    ' in the drawing
    Sub createXrec(ByVal name As String,
                       ByVal ent As Entity,
                       ByVal trans As Transaction)
        ' Undo recording is switched off while the dictionary and record are created, and switched
        ' back on afterwards.
        ent.Database.DisableUndoRecording(True)
        If ent.ExtensionDictionary.IsNull Then
            ent.UpgradeOpen()

            ent.CreateExtensionDictionary()
        End If
        Dim dict As DBDictionary =
            trans.GetObject(ent.ExtensionDictionary,
                                       OpenMode.ForWrite)
        Using rec As New Xrecord
            dict.SetAt(name, rec)
            trans.AddNewlyCreatedDBObject(rec, True)
        End Using
        ent.Database.DisableUndoRecording(False)
    End Sub

    ' Append a ResultBuffer to a DBDictionary
    Sub writeToXrec(ByVal name As String,
                        ByVal data As ResultBuffer,
                        ByVal ent As Entity,
                        ByVal trans As Transaction)

        ' The dictionary is created first if it is missing, and then the named record if it is
        ' missing, so the GetAt below always finds an entry.
        If ent.ExtensionDictionary.IsNull Then
            createXrec(name, ent, trans)
        End If
        Dim exDt As DBDictionary =
            trans.GetObject(ent.ExtensionDictionary,
                                        OpenMode.ForRead)
        If Not exDt.Contains(name) Then
            createXrec(name, ent, trans)
        End If
        ' Until now i found no other way how to write data to xrecord
        ' to avoid eWrongObjectType error
        Dim xrec As Xrecord = trans.GetObject(exDt.GetAt(name), OpenMode.ForWrite)
        xrec.Data = data
    End Sub

    ''' <summary>
    ''' Returns Nothing when the entity has no valid extension dictionary or no entry with the given
    ''' name.
    ''' </summary>
    Public Function readFromXrec(ByVal name As String,
                      ByVal ent As Entity,
                      ByVal trans As Transaction) As ResultBuffer
        Dim ret As ResultBuffer = Nothing
        If ent.ExtensionDictionary.IsValid Then
            Dim exDic As DBDictionary =
               trans.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)

            If exDic.Contains(name) Then
                ret = CType(trans.GetObject(exDic.GetAt(name), OpenMode.ForRead), Xrecord).Data
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns True only when the named entry exists; every other path falls through to the default
    ''' value False.
    ''' </summary>
    Public Function checkForMyXrec(ByVal name As String,
                                            ByVal ent As Entity,
                                            ByVal trans As Transaction) As Boolean
        If ent.ExtensionDictionary.IsValid Then
            Dim exDic As DBDictionary =
                            trans.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)

            If exDic.Contains(name) Then
                Return True
            End If
        End If
    End Function

    Public Shared Function GetAreaCom(curve As Autodesk.AutoCAD.DatabaseServices.Curve) As Double
        ' Reads the area through the entity's COM object using late binding.
        Return curve.AcadObject.Area
    End Function

#End Region
End Class
End Namespace
