' Wraps the AutoCAD associative-constraint API to add geometric, distance, radius, diameter and
' angular constraints between curves, points and dimensions in a drawing. Each public Set method
' starts a nested transaction from the caller's transaction manager. It then turns its entities
' into full subentity paths through the CreateSubEntityPath overloads and the persistent-subentity
' protocol extension, and fetches or creates the 2D constraint group for the current UCS plane via
' GetConstraintGroup. Finally it registers the geometry with AddConstrainedGeometry, adds the
' constraint and commits. Value-driven methods first create or update an associative variable with
' AddOrModifyVariable and link it through an AssocValueDependency, and some also bind a dimension
' through its dimension dependency. Constraint groups and variables both live in the associative
' network of the active document's model space, so the entities and transactions passed in are
' expected to belong to that document's database.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.GraphicsInterface
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports MessageBox = System.Windows.MessageBox

''' <summary>
''' Holds no fields. Every method works only through its arguments, the active document and that
''' document's model-space network, so nothing carries over between calls on one instance.
''' </summary>
Public Class acParametrics

    ''' <summary>
    ''' Picks which vertex of a curve's first edge the point-selecting CreateSubEntityPath overloads
    ''' return. The values start at 1, so an uninitialised value of 0 matches no case and leaves the
    ''' point path built on a default SubentityId.
    ''' </summary>
    Enum CurvePoint
        StartPoint = 1
        EndPoint = 2
        MidPoint = 3
    End Enum

    ''' <summary>
    ''' Adds a Horizontal constraint between the first edge of curve1 and the first vertex subentity
    ''' of ent1. The work happens inside a nested transaction that is merged into trans on Commit.
    ''' The edge path comes from opening curve1 in the nested transaction, while the vertex path is
    ''' built straight from ent1 as passed.
    ''' </summary>
    Sub SetEntColinear2(curve1 As Curve, ent1 As Entity, trans As Transaction)

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim subEntPath As FullSubentityPath
            CreateSubEntityPath(curve1, subEntPath, trans2)

            ' For a DBPoint the first vertex subentity is the point itself, so this path names the
            ' whole point.
            Dim subEntEdgePath2 As FullSubentityPath = CreateSubEntityPath(ent1, SubentityType.Vertex)
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            ' The group is opened for write because geometry and the constraint are both added to
            ' it.
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                ' A Runtime.Exception while registering geometry is swallowed and the constraint
                ' is still attempted with the same path. When the path is already in the group,
                ' AddConstrainedGeometry returns the existing geometry instead of adding a
                ' duplicate.
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Dim cstGeomArr(1) As FullSubentityPath
                cstGeomArr(0) = subEntPath
                cstGeomArr(1) = subEntEdgePath2
                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Horizontal, cstGeomArr)
            End Using
            ' Committing the nested transaction merges its changes into trans. They reach the
            ' drawing only when trans commits, and aborting trans undoes them as well.
            trans2.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Adds a Vertical constraint between the first edge of curve1 and the first vertex of ent1.
    ''' </summary>
    Sub SetEntColinear(curve1 As Curve, ent1 As Entity, trans As Transaction)

        Dim subEntPath As FullSubentityPath
        Dim subEntPath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            subEntPath2 = CreateSubEntityPath(ent1, SubentityType.Vertex)
            CreateSubEntityPath(ent1, SubentityType.Vertex)
            Dim pSubentityIdPE As AssocPersSubentityIdPE = GetProtocalExtension(curve1)

            Dim subIds() As SubentityId = Nothing
            ' Only the first edge reported is used, so on a curve that reports several edges the
            ' others are left unconstrained.
            subIds = pSubentityIdPE.GetAllSubentities(curve1, SubentityType.Edge)

            Dim startVertexId As SubentityId = SubentityId.Null
            Dim endVertexId As SubentityId = SubentityId.Null
            Dim arrMidVertexId() As SubentityId = Nothing
            pSubentityIdPE.GetEdgeVertexSubentities(curve1, subIds(0), startVertexId, endVertexId, arrMidVertexId)

            ' The path holds only curve1's own ObjectId, which marks it as a top-level entity. The
            ' nested CreateSubEntityPath overload builds its path from a caller-supplied ObjectId
            ' chain instead.
            subEntPath = New FullSubentityPath(New ObjectId() {curve1.ObjectId}, subIds(0))

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntPath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Dim cstGeomArr(1) As FullSubentityPath
                cstGeomArr(0) = subEntPath
                cstGeomArr(1) = subEntPath2
                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Vertical, cstGeomArr)
            End Using
            trans2.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Makes the chosen key point of curve1 coincide with the first subentity of type entType on
    ''' ent1. For curve1 the whole edge is registered, and its start, end or middle vertex goes into
    ''' the constraint. For ent1 one path serves both as the registered geometry and as the
    ''' constrained item. Example: curveEnd1 = EndPoint with a DBPoint and entType = Vertex makes
    ''' the curve's end and the point share one location.
    ''' </summary>
    Sub SetEntCoincidentConstraint(curve1 As Curve, ent1 As Entity, curveEnd1 As CurvePoint,
                                       entType As SubentityType, trans As Transaction)

        Dim subEntEdgePath1 As FullSubentityPath
        Dim subEntKeyPntPath1 As FullSubentityPath

        Dim subEntEdgePath2 As FullSubentityPath
        Dim subEntKeyPntPath2 As FullSubentityPath

        Dim arrCstGeom() As FullSubentityPath


        Using trans2 As Transaction = trans.TransactionManager.StartTransaction

            Me.CreateSubEntityPath(curve1, curveEnd1, subEntEdgePath1, subEntKeyPntPath1, trans2)
            subEntEdgePath2 = CreateSubEntityPath(ent1, entType)
            subEntKeyPntPath2 = CreateSubEntityPath(ent1, entType)

            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath1)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntKeyPntPath1
                arrCstGeom(1) = subEntKeyPntPath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Coincident, arrCstGeom)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Joins two curves at chosen key points. Example: curveEnd1 = EndPoint on line A and curveEnd2
    ''' = StartPoint on line B make A's end and B's start one point, so the two lines stay connected
    ''' when the solver moves them.
    ''' </summary>
    Sub SetCoincidentConstraint(curve1 As Curve, curve2 As Curve, curveEnd1 As CurvePoint,
                                       curveEnd2 As CurvePoint, trans As Transaction)

        Dim subEntEdgePath1 As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath
        Dim subEntKeyPntPath1 As FullSubentityPath
        Dim subEntKeyPntPath2 As FullSubentityPath

        Dim arrCstGeom() As FullSubentityPath


        Using trans2 As Transaction = trans.TransactionManager.StartTransaction

            ' Each call opens its curve in the nested transaction to read the subentity ids. The
            ' edge paths are what get registered; the vertex paths are only referenced by the
            ' constraint.
            Me.CreateSubEntityPath(curve1, curveEnd1, subEntEdgePath1, subEntKeyPntPath1, trans2)
            Me.CreateSubEntityPath(curve2, curveEnd2, subEntEdgePath2, subEntKeyPntPath2, trans2)

            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath1)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntKeyPntPath1
                arrCstGeom(1) = subEntKeyPntPath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Coincident, arrCstGeom)
            End Using
            trans2.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Fixes one key point of a curve (the start, end or middle vertex of its first edge) so the
    ''' solver may not move it. For example, Fix on StartPoint keeps the curve's start where it is
    ''' while its other end may still move. The edge is registered, and the single vertex path is
    ''' the constraint's only item.
    ''' </summary>
    Sub SetFixedConstraint(curve As Curve, curvePnt As CurvePoint, ByRef trans As Transaction)

        Dim subEntEdgePath As FullSubentityPath
        Dim subEntKeyPntPath As FullSubentityPath
        Dim arrCstGeom() As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(curve, curvePnt, subEntEdgePath, subEntKeyPntPath, trans2)
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)

                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                ' ReDim arrCstGeom(0) makes a one-element array, because VB array bounds are upper
                ' indices, not counts.
                ReDim arrCstGeom(0)
                arrCstGeom(0) = subEntKeyPntPath
                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Fix, arrCstGeom)
            End Using
            trans2.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Levels the start and end vertices of a curve's first edge by constraining the two vertex
    ''' paths Horizontal, giving them the same Y in the group plane. For a straight line this equals
    ''' SetHorizontalConstraint. For an arc or spline only the two ends are levelled.
    ''' </summary>
    Sub SetHorizontalAlignConstraint(curve As Curve, trans As Transaction)

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim pSubentityIdPE As AssocPersSubentityIdPE = Me.GetProtocalExtension(curve)

            Dim subEntEdgePath As FullSubentityPath
            Dim subEntKeyPntPath As FullSubentityPath
            Dim subEntKeyPntPath2 As FullSubentityPath

            Dim subIds() As SubentityId = Nothing
            subIds = pSubentityIdPE.GetAllSubentities(curve, SubentityType.Edge)

            Dim startVertexId As SubentityId = SubentityId.Null
            Dim endVertexId As SubentityId = SubentityId.Null
            Dim arrMidVertexId() As SubentityId = Nothing
            ' Reads the start and end vertex ids of the first edge through ByRef arguments; only
            ' those two ids are used below.
            pSubentityIdPE.GetEdgeVertexSubentities(curve, subIds(0), startVertexId, endVertexId, arrMidVertexId)

            Dim arrCstGeom() As FullSubentityPath

            ' All three paths hold only the curve's own ObjectId. The edge path is registered, and
            ' the two vertex paths are the ones constrained.
            subEntEdgePath = New FullSubentityPath(New ObjectId() {curve.ObjectId}, subIds(0))
            subEntKeyPntPath = New FullSubentityPath(New ObjectId() {curve.ObjectId}, startVertexId)
            subEntKeyPntPath2 = New FullSubentityPath(New ObjectId() {curve.ObjectId}, endVertexId)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntKeyPntPath
                arrCstGeom(1) = subEntKeyPntPath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Horizontal, arrCstGeom)
            End Using
            trans2.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Puts Horizontal on the first edge itself. For a straight edge this keeps it parallel to the
    ''' group plane's X axis, which is the X axis of the UCS that was current when
    ''' GetConstraintGroup found or made the group.
    ''' </summary>
    Sub SetHorizontalConstraint(curve As Curve, trans As Transaction)


        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim subEntEdgePath As FullSubentityPath
            Me.CreateSubEntityPath(curve, subEntEdgePath, trans2)

            Dim arrCstGeom() As FullSubentityPath
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                ReDim arrCstGeom(0)
                arrCstGeom(0) = subEntEdgePath
                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Horizontal, arrCstGeom)

            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Drives the radius of a curve's first edge from the associative variable varID, with no
    ''' dimension attached. The variable's value reaches the constraint through a new
    ''' AssocValueDependency on it. Unlike AddGeometricalConstraint, AddRadiusDiameterConstraint
    ''' needs the ConstrainedGeometry object, so the object returned by AddConstrainedGeometry is
    ''' kept.
    ''' </summary>
    Sub SetRadialConstraint(Roundedcurve As Curve, varID As ObjectId, trans As Transaction)

        Dim db As Database = Roundedcurve.Database
        Dim subEntEdgePath As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(Roundedcurve, subEntEdgePath, trans2)
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstGeom As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    cstGeom = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Dim arrCstGeom(0) As FullSubentityPath
                arrCstGeom(0) = subEntEdgePath

                Dim assocValueDepID As ObjectId

                ' The dependency is appended to the curve's database and attached to the variable
                ' through a CompoundObjectId; only its id is needed afterwards. Using closes the
                ' new object once it is database-resident.
                Using assocValueDep As New AssocValueDependency
                    assocValueDepID = db.AddDBObject(assocValueDep)
                    Dim depObjectId As CompoundObjectId =
                            New CompoundObjectId(varID, db)
                    assocValueDep.AttachToObject(depObjectId)
                End Using

                ' Nothing is passed as the dimension dependency, so no dimension shows or edits
                ' this radius. CircleRadius applies the variable's value as the radius: a variable
                ' of 12.5 gives radius 12.5, diameter 25.
                conGrp.AddRadiusDiameterConstraint(cstGeom,
                    RadiusDiameterConstraint.RadDiaConstrType.CircleRadius, assocValueDepID, Nothing)


            End Using
            trans2.Commit()
        End Using

    End Sub

    ''' <summary>
    ''' Levels two DBPoints. Each point's first vertex subentity is registered, and the pair is
    ''' constrained Horizontal so both get the same Y in the group plane.
    ''' </summary>
    Sub SetHorizontalPoints(point1 As DBPoint, point2 As DBPoint, trans As Transaction)
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction

            Dim subEntEdgePath1 As FullSubentityPath = CreateSubEntityPath(point1, SubentityType.Vertex)
            Dim subEntEdgePath2 As FullSubentityPath = CreateSubEntityPath(point2, SubentityType.Vertex)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)

                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath1)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim subEntPathArr(1) As FullSubentityPath
                subEntPathArr(0) = subEntEdgePath1
                subEntPathArr(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Horizontal, subEntPathArr)

            End Using
            trans2.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Constrains a curve's first edge Vertical, parallel to the group plane's Y axis. The path is
    ''' built from the curve object as passed, without reopening it in the nested transaction.
    ''' </summary>
    Sub SetVertical(curve As Curve, trans As Transaction)

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim subEntEdgePath As FullSubentityPath = CreateSubEntityPath(curve, SubentityType.Edge)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)

                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim subEntPathArr(0) As FullSubentityPath
                subEntPathArr(0) = subEntEdgePath

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Vertical, subEntPathArr)

            End Using
            trans2.Commit()

        End Using

    End Sub

    ''' <summary>
    ''' Vertical counterpart of SetHorizontalAlignConstraint: the first edge's start and end
    ''' vertices get the same X in the group plane. For a straight line this comes to the same as
    ''' SetVertical.
    ''' </summary>
    Sub SetVerticalAlign(curve As Curve, trans As Transaction)

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim pSubentityIdPE As AssocPersSubentityIdPE = Me.GetProtocalExtension(curve)

            Dim subEntEdgePath As FullSubentityPath
            Dim subEntKeyPntPath As FullSubentityPath
            Dim subEntKeyPntPath2 As FullSubentityPath

            Dim subIds() As SubentityId = Nothing
            subIds = pSubentityIdPE.GetAllSubentities(curve, SubentityType.Edge)

            Dim startVertexId As SubentityId = SubentityId.Null
            Dim endVertexId As SubentityId = SubentityId.Null
            Dim arrMidVertexId() As SubentityId = Nothing
            pSubentityIdPE.GetEdgeVertexSubentities(curve, subIds(0), startVertexId, endVertexId, arrMidVertexId)

            Dim arrCstGeom() As FullSubentityPath

            subEntEdgePath = New FullSubentityPath(New ObjectId() {curve.ObjectId}, subIds(0))
            subEntKeyPntPath = New FullSubentityPath(New ObjectId() {curve.ObjectId}, startVertexId)
            subEntKeyPntPath2 = New FullSubentityPath(New ObjectId() {curve.ObjectId}, endVertexId)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntKeyPntPath
                arrCstGeom(1) = subEntKeyPntPath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Vertical, arrCstGeom)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Makes the first edges of two curves lie on one infinite line; both edges are registered
    ''' before the constraint names them.
    ''' </summary>
    Sub SetColinear(curve1 As Curve, curve2 As Curve, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(curve1, subEntEdgePath, trans2)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans2)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntEdgePath
                arrCstGeom(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Colinear, arrCstGeom)
            End Using
            trans2.Commit()

        End Using
    End Sub

    ''' <summary>
    ''' Gives the first edges of two curves the same length. Registration here is not wrapped in
    ''' Try, so a failure throws out of the method. The nested transaction is then disposed without
    ''' Commit, rolling back anything it added.
    ''' </summary>
    Sub SetEqualLength(curve1 As Curve, curve2 As Curve, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(curve1, subEntEdgePath, trans2)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans2)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)

                Dim arrCstGeom() As FullSubentityPath

                arrCstGeom = New FullSubentityPath() {subEntEdgePath, subEntEdgePath2}

                ' Add the equal length constraint
                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.EqualLength, arrCstGeom)
            End Using
            trans2.Commit()

        End Using
    End Sub

    ''' <summary>
    ''' Makes the first edges of two curves share one centre point, which applies to arcs and
    ''' circles.
    ''' </summary>
    Sub SetConcentric(curve1 As Curve, curve2 As Curve, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(curve1, subEntEdgePath, trans2)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans2)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntEdgePath
                arrCstGeom(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Concentric, arrCstGeom)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Gives two circles the same radius, so when the solver resizes one, the other follows.
    ''' </summary>
    Sub SetEqualRadius(curve1 As Circle, curve2 As Circle, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(curve1, subEntEdgePath, trans2)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans2)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntEdgePath
                arrCstGeom(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.EqualRadius, arrCstGeom)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Makes the first edges of two curves parallel in the group plane.
    ''' </summary>
    Sub SetParallel(curve1 As Curve, curve2 As Curve, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(curve1, subEntEdgePath, trans2)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans2)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntEdgePath
                arrCstGeom(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Parallel, arrCstGeom)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Makes the first edges of two curves meet at a right angle in direction.
    ''' </summary>
    Sub SetPerpendicular(curve1 As Curve, curve2 As Curve, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(curve1, subEntEdgePath, trans2)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans2)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntEdgePath
                arrCstGeom(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Perpendicular, arrCstGeom)

            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Joins two splines with a G2 (curvature-continuous) constraint. Fit data is purged first,
    ''' leaving each spline defined by its control points. This modifies spline1 and spline2 as the
    ''' caller holds them, so the caller needs them open for write whenever they carry fit data.
    ''' </summary>
    Sub SetSmooth(spline1 As Spline, spline2 As Spline, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            If spline1.HasFitData Then
                spline1.PurgeFitData()
            End If
            If spline2.HasFitData Then
                spline2.PurgeFitData()
            End If

            ' Each spline is reopened ForRead in the nested transaction just to read its first
            ' edge id. A Nothing result shows a message and leaves the method, disposing the
            ' nested transaction without Commit.
            Using curve1 As Entity = trans2.GetObject(spline1.ObjectId, OpenMode.ForRead, False)
                If curve1 Is Nothing Then
                    MessageBox.Show("cannot get entity1")
                    Exit Sub
                End If
                Dim pSubentityIdPE As AssocPersSubentityIdPE = Me.GetProtocalExtension(curve1)

                Dim subIds() As SubentityId = Nothing
                subIds = pSubentityIdPE.GetAllSubentities(curve1, SubentityType.Edge)

                Dim startVertexId As SubentityId = SubentityId.Null
                Dim endVertexId As SubentityId = SubentityId.Null
                Dim arrMidVertexId() As SubentityId = Nothing
                pSubentityIdPE.GetEdgeVertexSubentities(curve1, subIds(0), startVertexId, endVertexId,
                                                        arrMidVertexId)

                subEntEdgePath = New FullSubentityPath(New ObjectId() {spline1.ObjectId}, subIds(0))
            End Using

            Using curve2 As Entity = trans2.GetObject(spline2.ObjectId, OpenMode.ForRead, False)
                If curve2 Is Nothing Then
                    MessageBox.Show("cannot get entity2")
                    Exit Sub
                End If
                Dim pSubentityIdPE As AssocPersSubentityIdPE = Me.GetProtocalExtension(curve2)

                Dim subIds() As SubentityId = Nothing
                subIds = pSubentityIdPE.GetAllSubentities(curve2, SubentityType.Edge)

                Dim startVertexId As SubentityId = SubentityId.Null
                Dim endVertexId As SubentityId = SubentityId.Null
                Dim arrMidVertexId() As SubentityId = Nothing
                pSubentityIdPE.GetEdgeVertexSubentities(curve2, subIds(0), startVertexId, endVertexId,
                                                        arrMidVertexId)

                subEntEdgePath2 = New FullSubentityPath(New ObjectId() {spline2.ObjectId}, subIds(0))
            End Using

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstCurve1 As ConstrainedCurve = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)


                Dim cstGeom As ConstrainedGeometry = Nothing
                Try
                    cstGeom = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                ' cstCurve1 keeps the first spline's geometry. cstGeom is then reset, so from
                ' here on it only holds the second spline's geometry.
                cstCurve1 = cstGeom

                cstGeom = Nothing
                Try
                    cstGeom = Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                ' Add the 'G2 - smooth' geometry constraint between them
                Dim arrCstKeyPntArr1() As ConstrainedImplicitPoint = cstCurve1.ConstrainedImplicitPoints
                ' The first implicit point listed for each curve is used, so the splines are
                ' joined at whichever point the group lists first for each. The CType expects the
                ' second geometry to be a ConstrainedCurve and throws InvalidCastException
                ' otherwise.
                Dim arrCstKeyPntArr2() As ConstrainedImplicitPoint =
                        (CType(cstGeom, ConstrainedCurve)).ConstrainedImplicitPoints
                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.G2Smooth,
                    New ConstrainedGeometry() {arrCstKeyPntArr1(0), arrCstKeyPntArr2(0)})
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Makes circle1 and circle2 mirror each other across line. All three edges are registered, and
    ''' the line is passed last as the symmetry axis.
    ''' </summary>
    Sub SetSymmetry(circle1 As Circle, circle2 As Circle, line As Line, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath
        Dim subEntEdgePath3 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(circle1, subEntEdgePath, trans2)
            Me.CreateSubEntityPath(circle2, subEntEdgePath2, trans2)
            Me.CreateSubEntityPath(line, subEntEdgePath3, trans2)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath3)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                arrCstGeom = New FullSubentityPath() {subEntEdgePath, subEntEdgePath2, subEntEdgePath3}

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Symmetric, arrCstGeom)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Makes the first edges of the two curves tangent, for example a line touching a circle at one
    ''' point.
    ''' </summary>
    Sub SetTangent(roundedCurve As Curve, curve2 As Curve, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(roundedCurve, subEntEdgePath, trans)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntEdgePath
                arrCstGeom(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Tangent, arrCstGeom)

            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Adds a Normal constraint between the first edges of the two curves, in the same order as
    ''' they are passed.
    ''' </summary>
    Sub SetNormal(roundedCurve As Curve, curve2 As Curve, trans As Transaction)
        Dim subEntEdgePath As FullSubentityPath
        Dim subEntEdgePath2 As FullSubentityPath

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Me.CreateSubEntityPath(roundedCurve, subEntEdgePath, trans)
            Me.CreateSubEntityPath(curve2, subEntEdgePath2, trans)

            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                Dim arrCstGeom() As FullSubentityPath
                ReDim arrCstGeom(1)
                arrCstGeom(0) = subEntEdgePath
                arrCstGeom(1) = subEntEdgePath2

                conGrp.AddGeometricalConstraint(GeometricalConstraint.ConstraintType.Normal, arrCstGeom)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Ties the vertical distance between two key points to the variable varID. The points
    ''' themselves, not their edges, are registered, and FixedDirection with (0,1,0) measures along
    ''' Y. Example: curve1's start at (0,0) and curve2's end at (10,20) with a variable of 35 read a
    ''' gap of 20 until the solver moves the geometry so it reads 35. Registration is not in Try, so
    ''' failures propagate.
    ''' </summary>
    Sub SetVerticalDistanceWithParameter(curve1 As Curve, curvePnt1 As CurvePoint, curve2 As Curve, _
                                        curvePnt2 As CurvePoint, varID As ObjectId, trans As Transaction)

        Dim db As Database
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            db = curve1.Database
            Dim assocValueDepID As ObjectId

            ' The value dependency is created and attached before the group is fetched; only its
            ' id goes on into AddDistanceConstraint.
            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            Dim ConGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Dim subEntEdgePath1 As FullSubentityPath
            Dim subEntKeyPntPath1 As FullSubentityPath

            Dim subEntEdgePath2 As FullSubentityPath
            Dim subEntKeyPntPath2 As FullSubentityPath

            Me.CreateSubEntityPath(curve1, curvePnt1, subEntEdgePath1, subEntKeyPntPath1, trans2)
            Me.CreateSubEntityPath(curve2, curvePnt2, subEntEdgePath2, subEntKeyPntPath2, trans2)
            Dim cstGeom1 As ConstrainedGeometry = Nothing
            Dim cstGeom2 As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(ConGrpID, OpenMode.ForWrite, False)

                ' AddDistanceConstraint takes ConstrainedGeometry objects, so the key-point paths
                ' are registered directly and their returned geometries kept. The edge paths
                ' filled alongside them are not registered here.
                cstGeom1 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath1)
                cstGeom2 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath2)

                conGrp.AddDistanceConstraint(cstGeom1, cstGeom2,
                        DistanceConstraint.DistanceDirectionType.FixedDirection, assocValueDepID,
                        Nothing, New Vector3d(0, 1, 0), Nothing)

            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Same as the vertical variant, but the direction is (1,0,0), so the X gap follows the
    ''' variable. Points at (0,0) and (10,20) with a variable of 35 end 35 apart along X.
    ''' </summary>
    Sub SetHorizontalDistanceWithParameter(curve1 As Curve, curvePnt1 As CurvePoint, curve2 As Curve, _
                                           curvePnt2 As CurvePoint, varID As ObjectId, trans As Transaction)

        Dim db As Database
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            db = curve1.Database
            Dim assocValueDepID As ObjectId

            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            Dim ConGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Dim subEntEdgePath1 As FullSubentityPath
            Dim subEntKeyPntPath1 As FullSubentityPath

            Dim subEntEdgePath2 As FullSubentityPath
            Dim subEntKeyPntPath2 As FullSubentityPath

            Me.CreateSubEntityPath(curve1, curvePnt1, subEntEdgePath1, subEntKeyPntPath1, trans2)
            Me.CreateSubEntityPath(curve2, curvePnt2, subEntEdgePath2, subEntKeyPntPath2, trans2)
            Dim cstGeom1 As ConstrainedGeometry = Nothing
            Dim cstGeom2 As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(ConGrpID, OpenMode.ForWrite, False)

                cstGeom1 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath1)
                cstGeom2 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath2)

                conGrp.AddDistanceConstraint(cstGeom1, cstGeom2,
                        DistanceConstraint.DistanceDirectionType.FixedDirection, assocValueDepID,
                        Nothing, New Vector3d(1, 0, 0), Nothing)

            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Straight-line variant: NotDirected constrains the true distance between the two key points.
    ''' For example, points at (0,0) and (30,40) are 50 apart, and a variable of 100 makes the
    ''' solver place them 100 apart.
    ''' </summary>
    Sub SetAlignedDistanceWithParameter(curve1 As Curve, curvePnt1 As CurvePoint, curve2 As Curve, _
                                           curvePnt2 As CurvePoint, varID As ObjectId, trans As Transaction)

        Dim db As Database
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            db = curve1.Database
            Dim assocValueDepID As ObjectId

            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            Dim ConGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Dim subEntEdgePath1 As FullSubentityPath
            Dim subEntKeyPntPath1 As FullSubentityPath

            Dim subEntEdgePath2 As FullSubentityPath
            Dim subEntKeyPntPath2 As FullSubentityPath

            Me.CreateSubEntityPath(curve1, curvePnt1, subEntEdgePath1, subEntKeyPntPath1, trans2)
            Me.CreateSubEntityPath(curve2, curvePnt2, subEntEdgePath2, subEntKeyPntPath2, trans2)
            Dim cstGeom1 As ConstrainedGeometry = Nothing
            Dim cstGeom2 As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(ConGrpID, OpenMode.ForWrite, False)

                cstGeom1 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath1)
                cstGeom2 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath2)

                conGrp.AddDistanceConstraint(cstGeom1, cstGeom2,
                        DistanceConstraint.DistanceDirectionType.NotDirected, assocValueDepID,
                        Nothing, New Vector3d(1, 0, 0), Nothing)

            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Creates a new radial dimension on an arc or circle, binds it to the variable varID and adds
    ''' a radius constraint linking both to the curve. The dimension goes into the block table
    ''' record btrID. A dimension dependency from CreateAndPostToDatabase links the dimension to the
    ''' constraint, and the value dependency links the variable. The returned value is Nothing,
    ''' which for ObjectId is the null id.
    ''' </summary>
    Function CreateRadiusDimensionalConstraint(roundedCurve As Curve, _
                                               varID As ObjectId, btrID As ObjectId, trans As Transaction) As ObjectId
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim db As Database = roundedCurve.Database
            Dim dimRadius As RadialDimension

            Dim dependencyId1 As ObjectId = ObjectId.Null
            Dim dependencyId2 As ObjectId = ObjectId.Null

            Dim pntCenter As Point3d
            Dim Radius As Double
            Dim pntOnCurve As Point3d = Nothing

            ' Picks the point the dimension measures to: an arc's start point, or for a circle the
            ' point one radius along +X from its centre. Example: a circle centred at (10,5,0)
            ' with radius 3 gives (13,5,0). Any other curve leaves both the centre and this point
            ' at the origin.
            If TypeOf roundedCurve Is Arc Then
                Dim curveAc As Arc = roundedCurve
                Radius = curveAc.Radius
                pntCenter = curveAc.Center
                pntOnCurve = curveAc.StartPoint
            ElseIf TypeOf roundedCurve Is Circle Then
                Dim curveAc As Circle = roundedCurve
                Radius = curveAc.Radius
                pntCenter = curveAc.Center
                pntOnCurve = New Point3d(pntCenter.X + Radius, pntCenter.Y, pntCenter.Z)
            End If
            ' Create a new dimension
            dimRadius = New RadialDimension(pntCenter, pntOnCurve, 1, "", db.DimStyleTableId)
            dimRadius.DynamicDimension = True

            ' btrID is opened for write to append the dimension. Adding the dimension to the
            ' nested transaction makes it commit or roll back with the other changes.
            Dim btr As BlockTableRecord = trans2.GetObject(btrID, OpenMode.ForWrite)
            btr.AppendEntity(dimRadius)
            trans2.AddNewlyCreatedDBObject(dimRadius, True)
            ' Set a value dependency to declare its dependency on the 
            ' Associative variable object - radius value
            Dim assocValueDepID2 As ObjectId
            Using assocValueDep2 As New AssocValueDependency
                assocValueDepID2 = db.AddDBObject(assocValueDep2)
                Dim depObjectId2 As New CompoundObjectId(varID, db)
                assocValueDep2.AttachToObject(depObjectId2)
            End Using

            ' Creates the dimension dependency and its body for the new dimension and returns
            ' their ids: dependencyId1 is the dependency given to the constraint, and
            ' dependencyId2 is its body.
            AssocDimDependencyBody.CreateAndPostToDatabase(dimRadius.ObjectId, dependencyId1, dependencyId2)

            ' Create a radius constraint

            Dim bOldValue As Boolean = _
                AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(False)

            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstGeom As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Dim subEntEdgePath As FullSubentityPath
                Me.CreateSubEntityPath(roundedCurve, subEntEdgePath, trans2)
                Try
                    cstGeom = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Exception
                End Try
                ' One constraint receives both the variable, through the value dependency, and the
                ' dimension, through dependencyId1, so geometry, variable and dimension are linked
                ' together.
                conGrp.AddRadiusDiameterConstraint(cstGeom, _
                     RadiusDiameterConstraint.RadDiaConstrType.CircleRadius, assocValueDepID2, dependencyId1)

                ' Restores the static erase-dimension setting saved when it was switched to False,
                ' so the False value spans only the building of this constraint.
                AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(bOldValue)
                Dim assocDimDep2 As AssocDimDependencyBody =
                 trans2.GetObject(dependencyId2, OpenMode.ForWrite)
                Dim assocValueDep2 As AssocValueDependency =
                    trans2.GetObject(assocValueDepID2, OpenMode.ForWrite)
            End Using
            trans2.Commit()
        End Using

        Return Nothing
    End Function

    ''' <summary>
    ''' Like CreateRadiusDimensionalConstraint, but works on an existing radial dimension and a
    ''' variable looked up or created by name. AddOrModifyVariable sets varExpression on varName
    ''' first. For example, varName "R1" with varExpression "15" gives the curve radius 15 once
    ''' solved.
    ''' </summary>
    Sub SetRadiusToDimension(roundedCurve As Curve, dimRadius As RadialDimension,
                             varName As String, varExpression As String,
                             trans As Transaction)
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim db As Database = roundedCurve.Database

            ' The variable lives in the active document's model-space network, the same network
            ' where GetConstraintGroup finds the group.
            Dim varID As ObjectId = Me.AddOrModifyVariable(varName, varExpression, trans2)

            Dim assocValueDepID As ObjectId
            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            ' This time we will let the system add a Dependency for the Dimension
            Dim dependencyId1 As ObjectId = ObjectId.Null
            Dim dependencyId2 As ObjectId = ObjectId.Null

            AssocDimDependencyBody.CreateAndPostToDatabase(dimRadius.ObjectId, dependencyId1, dependencyId2)

            ' Create a radius constraint

            Dim bOldValue As Boolean =
                AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(False)

            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstGeom As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)
                Dim subEntEdgePath As FullSubentityPath
                CreateSubEntityPath(roundedCurve, subEntEdgePath, trans2)
                Try
                    cstGeom = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Exception
                End Try
                conGrp.AddRadiusDiameterConstraint(cstGeom,
                     RadiusDiameterConstraint.RadDiaConstrType.CircleRadius, assocValueDepID, dependencyId1)

                AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(bOldValue)
                Dim assocDimDep2 As AssocDimDependencyBody =
                    trans.GetObject(dependencyId2, OpenMode.ForWrite)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Drives a curve's radius from a named variable without a dimension. AddOrModifyVariable
    ''' creates or updates varName, a value dependency points at it, and the radius constraint gets
    ''' Nothing as its dimension dependency.
    ''' </summary>
    Sub SetRadiusWithoutDimension(roundedCurve As Curve, varName As String, varExpression As String,
                                  trans As Transaction)

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim db As Database = roundedCurve.Database
            Dim subEntEdgePath As FullSubentityPath = CreateSubEntityPath(roundedCurve, SubentityType.Edge)

            Dim varID As ObjectId = Me.AddOrModifyVariable(varName, varExpression, trans2)

            Dim assocValueDepID As ObjectId
            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstGeom As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)

                Try
                    cstGeom = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                conGrp.AddRadiusDiameterConstraint(cstGeom,
                    RadiusDiameterConstraint.RadDiaConstrType.CircleRadius,
                    assocValueDepID, Nothing)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Binds an existing diametric dimension and a named variable to the diameter of a curve's
    ''' first edge. The edge path is built from roundedCurve as passed, and the dependencies and
    ''' erase setting are handled as in SetRadiusToDimension. For example, varExpression "20" gives
    ''' a circle of radius 10.
    ''' </summary>
    Sub SetDiameterToDimension(roundedCurve As Curve, dimDiameter As DiametricDimension,
                               varName As String, varExpression As String, trans As Transaction)

        Dim db As Database = roundedCurve.Database

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim subEntEdgePath As FullSubentityPath = CreateSubEntityPath(roundedCurve, SubentityType.Edge)

            Dim varID As ObjectId = Me.AddOrModifyVariable(varName, varExpression, trans2)

            Dim assocValueDepID As ObjectId
            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            Dim dependencyId1 As ObjectId = ObjectId.Null
            Dim dependencyId2 As ObjectId = ObjectId.Null

            AssocDimDependencyBody.CreateAndPostToDatabase(dimDiameter.ObjectId, dependencyId1, dependencyId2)

            Dim bOldValue As Boolean = AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(False)


            ' Create a diameter constraint
            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstGeom As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)

                Try
                    cstGeom = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                ' The constraint type is CircleDiameter, so the variable's value is applied as a
                ' diameter, as the dimension shows it.
                conGrp.AddRadiusDiameterConstraint(cstGeom,
                     RadiusDiameterConstraint.RadDiaConstrType.CircleDiameter, assocValueDepID, dependencyId1)

                AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(bOldValue)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Binds an existing angular dimension and a named variable to the angle between the first
    ''' edges of line1 and line2. Both geometries are cast to ConstrainedLine, so an edge that is
    ''' not straight makes CType throw InvalidCastException. ParallelClockwise selects which of the
    ''' angle sectors between the two lines is constrained.
    ''' </summary>
    Sub SetAngularToDimension(line1 As Curve, line2 As Curve,
                              dimAngular As LineAngularDimension2,
                              varName As String, varExpression As String, trans As Transaction)

        Dim db As Database = line1.Database

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim subEntEdgePath As FullSubentityPath = CreateSubEntityPath(line1, SubentityType.Edge)
            Dim subEntEdgePath2 As FullSubentityPath = CreateSubEntityPath(line2, SubentityType.Edge)

            Dim varID As ObjectId = Me.AddOrModifyVariable(varName, varExpression, trans2)
            Dim assocValueDepID As ObjectId
            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                ' Among the value dependencies built in this class, only this one is also added to
                ' the nested transaction, which then commits or rolls it back with the other
                ' changes.
                trans2.AddNewlyCreatedDBObject(assocValueDep, True)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            Dim dependencyId1 As ObjectId = ObjectId.Null
            Dim dependencyId2 As ObjectId = ObjectId.Null

            AssocDimDependencyBody.CreateAndPostToDatabase(dimAngular.ObjectId, dependencyId1, dependencyId2)

            Dim bOldValue As Boolean = AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(False)


            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstGeom1 As ConstrainedGeometry = Nothing
            Dim cstGeom2 As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)

                Try
                    cstGeom1 = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    cstGeom2 = Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                conGrp.AddAngularConstraint(CType(cstGeom1, ConstrainedLine), CType(cstGeom2, ConstrainedLine),
                     AngularConstraint.AngularSectorType.ParallelClockwise, assocValueDepID, dependencyId1)

                AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(bOldValue)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Binds an existing aligned dimension and a named variable to the straight-line distance
    ''' between two DBPoints. Here dependencyId1 is passed as the dimension dependency, so the
    ''' dimension is tied to this constraint. Example: points at (0,0) and (3,4) are 5 apart, and
    ''' varExpression "8" makes them 8 apart.
    ''' </summary>
    Sub Set2PointDistanceToDimension(point1 As DBPoint, point2 As DBPoint,
                                     dimAligned As AlignedDimension,
                                     varName As String, varExpression As String, trans As Transaction)

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            Dim db As Database = point1.Database

            Dim subEntEdgePath As FullSubentityPath = CreateSubEntityPath(point1, SubentityType.Vertex)
            Dim subEntEdgePath2 As FullSubentityPath = CreateSubEntityPath(point2, SubentityType.Vertex)

            Dim varID As ObjectId = Me.AddOrModifyVariable(varName, varExpression, trans2)
            Dim assocValueDepID As ObjectId
            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            Dim dependencyId1 As ObjectId = ObjectId.Null
            Dim dependencyId2 As ObjectId = ObjectId.Null

            AssocDimDependencyBody.CreateAndPostToDatabase(dimAligned.ObjectId, dependencyId1, dependencyId2)

            Dim bOldValue As Boolean = AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(False)


            ' Add the entities to the constraint group
            Dim conGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)

            Dim cstGeom1 As ConstrainedGeometry = Nothing
            Dim cstGeom2 As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(conGrpID, OpenMode.ForWrite, False)

                Try
                    cstGeom1 = Me.AddConstrainedGeometry(conGrp, subEntEdgePath)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try
                Try
                    cstGeom2 = Me.AddConstrainedGeometry(conGrp, subEntEdgePath2)
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                End Try

                conGrp.AddDistanceConstraint(cstGeom1, cstGeom2,
                     DistanceConstraint.DistanceDirectionType.NotDirected, assocValueDepID,
                     dependencyId1, New Vector3d(1, 0, 0), Nothing)

                AssocDimDependencyBodyBase.SetEraseDimensionIfDependencyIsErased(bOldValue)
            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Aligned-distance variant in which the first key point's curve is reached through the
    ''' ObjectId chain SubEnt1NestedIDs. Its paths are built on that chain, while its subentity ids
    ''' are still read from curve1 itself, so the chain is expected to end at curve1.
    ''' </summary>
    Sub SetNestedAlignedDistanceWithParameter(ByRef SubEnt1NestedIDs As List(Of ObjectId), curve1 As Curve, curvePnt1 As CurvePoint, curve2 As Curve, _
                                            curvePnt2 As CurvePoint, varID As ObjectId, trans As Transaction)

        Dim db As Database
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            db = curve1.Database
            Dim assocValueDepID As ObjectId

            Using assocValueDep As New AssocValueDependency
                assocValueDepID = db.AddDBObject(assocValueDep)
                Dim depObjectId As CompoundObjectId =
                        New CompoundObjectId(varID, db)
                assocValueDep.AttachToObject(depObjectId)
            End Using

            Dim ConGrpID As ObjectId = Me.GetConstraintGroup(True, trans2)
            Dim subEntEdgePath1 As FullSubentityPath
            Dim subEntKeyPntPath1 As FullSubentityPath

            Dim subEntEdgePath2 As FullSubentityPath
            Dim subEntKeyPntPath2 As FullSubentityPath

            Me.CreateSubEntityPath(curve1, curvePnt1, subEntEdgePath1, SubEnt1NestedIDs, subEntKeyPntPath1, trans2)
            Me.CreateSubEntityPath(curve2, curvePnt2, subEntEdgePath2, subEntKeyPntPath2, trans2)
            Dim cstGeom1 As ConstrainedGeometry = Nothing
            Dim cstGeom2 As ConstrainedGeometry = Nothing
            Using conGrp As Assoc2dConstraintGroup = trans2.GetObject(ConGrpID, OpenMode.ForWrite, False)

                cstGeom1 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath1)
                cstGeom2 = Me.AddConstrainedGeometry(conGrp, subEntKeyPntPath2)

                conGrp.AddDistanceConstraint(cstGeom1, cstGeom2,
                        DistanceConstraint.DistanceDirectionType.NotDirected, assocValueDepID,
                        Nothing, New Vector3d(1, 0, 0), Nothing)

            End Using
            trans2.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the associative network kept under strDictionary in the active document's database,
    ''' creating it when missing. A null id gives Nothing. The network is opened ForRead in the
    ''' caller's transaction, so it can be used while that transaction is open.
    ''' </summary>
    Function GetAssociativeNetwork(strDictionary As String, trans As Transaction) As AssocNetwork
        ' The network is looked up in the active document, so trans is expected to come from that
        ' document's database.
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        Dim assocNet As AssocNetwork = Nothing

        Dim network As ObjectId = AssocNetwork.GetInstanceFromDatabase(db, True, strDictionary)
        ' New ObjectId is the null id, so this is the IsNull test written another way.
        If network <> New ObjectId Then
            assocNet = CType(trans.GetObject(network, OpenMode.ForRead), AssocNetwork)
        End If
        Return assocNet
    End Function

    ''' <summary>
    ''' Opens srcCurve in trans only to read subentity ids, then fills two paths on the curve's own
    ''' ObjectId: the first edge, and the vertex of that edge chosen by curvePnt. MidPoint takes the
    ''' first middle vertex reported, and indexing throws when none is reported. When GetObject
    ''' gives Nothing, a message is shown and both ByRef paths keep what they held.
    ''' </summary>
    Private Sub CreateSubEntityPath(srcCurve As Curve, curvePnt As CurvePoint, ByRef SubEntEdgePath As FullSubentityPath, ByRef subEntPointPath As FullSubentityPath, trans As Transaction)


        Using curve2dEnt As Entity = trans.GetObject(srcCurve.ObjectId, OpenMode.ForRead, False)
            If curve2dEnt Is Nothing Then
                MessageBox.Show("Cannot Get entity")
                Exit Sub
            End If
            Dim pSubentityIdPE As AssocPersSubentityIdPE = Me.GetProtocalExtension(curve2dEnt)

            Dim subIds() As SubentityId = Nothing
            subIds = pSubentityIdPE.GetAllSubentities(curve2dEnt, SubentityType.Edge)

            ' Get the startvertex, endvertex and midvertices  of the edge 
            Dim startVertexId As SubentityId = SubentityId.Null
            Dim endVertexId As SubentityId = SubentityId.Null
            Dim arrMidVertexId() As SubentityId = Nothing
            ' Returns the start, end and middle vertex ids of the first edge through its ByRef
            ' arguments.
            pSubentityIdPE.GetEdgeVertexSubentities(curve2dEnt, subIds(0), startVertexId,
                                                    endVertexId, arrMidVertexId)

            SubEntEdgePath = New FullSubentityPath(New ObjectId() {srcCurve.ObjectId}, subIds(0))
            Dim vertexSubEntId As SubentityId
            Select Case curvePnt
                Case CurvePoint.StartPoint
                    vertexSubEntId = startVertexId
                Case CurvePoint.EndPoint
                    vertexSubEntId = endVertexId
                Case CurvePoint.MidPoint
                    vertexSubEntId = arrMidVertexId(0)
            End Select
            subEntPointPath = New FullSubentityPath(New ObjectId() {srcCurve.ObjectId}, vertexSubEntId)
        End Using

    End Sub

    ''' <summary>
    ''' Nested-path overload: the lookup is the same, but both paths are built on nestedIDs.ToArray,
    ''' which copies the list's order into the path's id chain. srcCurve supplies only the subentity
    ''' ids, so those ids apply only when the chain ends at srcCurve.
    ''' </summary>
    Private Sub CreateSubEntityPath(srcCurve As Curve, curvePnt As CurvePoint, _
    ByRef SubEntEdgePath As FullSubentityPath, nestedIDs As List(Of ObjectId), ByRef subEntPointPath As FullSubentityPath, trans As Transaction)


        Using curve2dEnt As Entity = trans.GetObject(srcCurve.ObjectId, OpenMode.ForRead, False)
            If curve2dEnt Is Nothing Then
                MessageBox.Show("Cannot Get entity")
                Exit Sub
            End If
            Dim pSubentityIdPE As AssocPersSubentityIdPE = Me.GetProtocalExtension(curve2dEnt)

            Dim subIds() As SubentityId = Nothing
            subIds = pSubentityIdPE.GetAllSubentities(curve2dEnt, SubentityType.Edge)

            ' Get the startvertex, endvertex and midvertices  of the edge 
            Dim startVertexId As SubentityId = SubentityId.Null
            Dim endVertexId As SubentityId = SubentityId.Null
            Dim arrMidVertexId() As SubentityId = Nothing
            pSubentityIdPE.GetEdgeVertexSubentities(curve2dEnt, subIds(0), startVertexId,
                                                    endVertexId, arrMidVertexId)

            SubEntEdgePath = New FullSubentityPath(nestedIDs.ToArray, subIds(0))

            Dim vertexSubEntId As SubentityId
            Select Case curvePnt
                Case CurvePoint.StartPoint
                    vertexSubEntId = startVertexId
                Case CurvePoint.EndPoint
                    vertexSubEntId = endVertexId
                Case CurvePoint.MidPoint
                    vertexSubEntId = arrMidVertexId(0)
            End Select
            subEntPointPath = New FullSubentityPath(nestedIDs.ToArray, vertexSubEntId)
        End Using

    End Sub

    ''' <summary>
    ''' Edge-only overload: fills SubEntEdgePath with the curve's first edge on its own ObjectId. If
    ''' the curve cannot be opened, the caller's path comes back unchanged.
    ''' </summary>
    Private Sub CreateSubEntityPath(srcCurve As Curve, ByRef SubEntEdgePath As FullSubentityPath, trans As Transaction)
        Using curve2dEnt As Entity = trans.GetObject(srcCurve.ObjectId, OpenMode.ForRead, False)
            If curve2dEnt Is Nothing Then
                MessageBox.Show("Cannot Get entity")
                Exit Sub
            End If
            Dim pSubentityIdPE As AssocPersSubentityIdPE = Me.GetProtocalExtension(curve2dEnt)

            Dim subIds() As SubentityId = Nothing
            subIds = pSubentityIdPE.GetAllSubentities(curve2dEnt, SubentityType.Edge)

            SubEntEdgePath = New FullSubentityPath(New ObjectId() {srcCurve.ObjectId}, subIds(0))
        End Using
    End Sub

    ''' <summary>
    ''' Builds a path without any transaction, from the entity object the caller already holds,
    ''' using the first subentity of subEntType. A Nothing entity shows a message and returns the
    ''' default path. Callers use it with Vertex for points and ent1, and with Edge for curves.
    ''' </summary>
    Private Function CreateSubEntityPath(targetEntity As Entity, subEntType As SubentityType) As FullSubentityPath
        Dim subEntPath As FullSubentityPath
        Dim ent1SubentityIdPE As AssocPersSubentityIdPE

        ' Get the subentityId interface for each entity
        If targetEntity Is Nothing Then
            MessageBox.Show("cannot get entity")
            Return Nothing
        End If
        ent1SubentityIdPE = Me.GetProtocalExtension(targetEntity)

        Dim entSubIds() As SubentityId = Nothing
        entSubIds = ent1SubentityIdPE.GetAllSubentities(targetEntity, subEntType)

        ' Build the Fullsubentitypaths
        subEntPath = New FullSubentityPath(New ObjectId() {targetEntity.ObjectId}, entSubIds(0))

        Return subEntPath
    End Function

    ''' <summary>
    ''' Asks the entity's runtime class for its AssocPersSubentityIdPE extension through QueryX,
    ''' which returns a native pointer; zero means the entity type has none. RXObject.Create with
    ''' autoDelete False wraps that pointer without taking ownership, so the wrapper does not delete
    ''' the extension. Both failures show a message box and return Nothing.
    ''' </summary>
    Function GetProtocalExtension(ent As Entity) As AssocPersSubentityIdPE
        ' Get the subentityId interface for each  entity
        Dim oClass As RXClass = RXObject.GetClass(GetType(AssocPersSubentityIdPE))
        Dim pObj As IntPtr = ent.QueryX(oClass)
        Dim pSubentityIdPE As AssocPersSubentityIdPE
        If pObj = IntPtr.Zero Then
            MessageBox.Show("cannot get pSubentityIdPE1")
            Return Nothing
        End If
        pSubentityIdPE = TryCast(RXObject.Create(pObj, False), AssocPersSubentityIdPE)
        If pSubentityIdPE Is Nothing Then
            MessageBox.Show("cannot get subentityIdPE1")
            Return Nothing
        End If
        Return pSubentityIdPE
    End Function

    ' This funtion return the Assoc2dconstraintgroup
    ' If the constraint group does not exist and createIfDoesNotExist is true, a new
    ' constraint group is created.
    Private Function GetConstraintGroup(createIfDoesNotExist As Boolean, trans As Transaction) As ObjectId

        'Query the UCS
        Dim ucs As Matrix3d = Application.DocumentManager.MdiActiveDocument.Editor.CurrentUserCoordinateSystem
        ' The group plane is the current UCS XY plane, shifted along the UCS Z axis by the
        ' ELEVATION system variable. A group matches only if its work plane is coplanar with this
        ' plane.
        Dim origin As Point3d = ucs.CoordinateSystem3d.Origin
        Dim xAxis As Vector3d = ucs.CoordinateSystem3d.Xaxis
        Dim yAxis As Vector3d = ucs.CoordinateSystem3d.Yaxis
        Dim zAxis As Vector3d = ucs.CoordinateSystem3d.Zaxis


        ' Example: a UCS equal to the WCS with ELEVATION 5 gives origin (0,0,5), the plane z = 5.
        ' A group made at ELEVATION 0 is not coplanar with it, so a second group is created for z
        ' = 5.
        origin = origin + CDbl(Application.GetSystemVariable("ELEVATION")) * zAxis

        Dim plane3 As New Plane(origin, xAxis, yAxis)
        Dim associatedConstraintGroup As ObjectId = ObjectId.Null

        'Open the current doc Associative Network
        Dim db As Database = Application.DocumentManager.MdiActiveDocument.Database
        ' The network is the one attached to model space, whichever space is current.
        Dim assocNetworkID As ObjectId = _
        AssocNetwork.GetInstanceFromObject(SymbolUtilityServices.GetBlockModelSpaceId(db), createIfDoesNotExist, True, "")
        If assocNetworkID.IsNull Then
            MessageBox.Show("Network id is null")
            Return associatedConstraintGroup
        End If
        ' The search runs in its own nested transaction; a newly made group joins the caller's
        ' transaction when it commits at the end.
        Using trans2 As Transaction = trans.TransactionManager.StartTransaction

            ' Get the associative network object
            Using assocNet As AssocNetwork =
                        trans2.GetObject(assocNetworkID, OpenMode.ForRead, False)
                If assocNet Is Nothing Then
                    ' This Return and the one on a found group leave the Using blocks without
                    ' Commit, which aborts the nested transaction; on both paths it has only read.
                    Return associatedConstraintGroup
                End If
                'Check all of the AssocActions owned by the Associative Network object
                'to see whether a constraint group exists for the same plane
                Dim objIdCol As ObjectIdCollection = assocNet.GetActions
                ' Actions are scanned in network order and the first coplanar group wins. Null ids
                ' and actions of other classes are skipped before anything is opened, since
                ' ObjectClass is read from the id alone.
                For I As Integer = 0 To (objIdCol.Count - 1)
                    'Iterate through all the AssocAction objects in the network
                    Dim assocActionId As ObjectId = objIdCol(I)
                    If assocActionId = ObjectId.Null Then
                        Continue For
                    End If
                    ' Check whether the current AssocAction object is derived from 
                    ' Assoc2dConstraintGroup
                    If Not (assocActionId.ObjectClass.IsDerivedFrom(
                                         RXObject.GetClass(GetType(Assoc2dConstraintGroup)))) Then
                        Continue For
                    End If

                    'Open the Assoc2dConstraintGroup object
                    Using cstGroup As AssocAction =
                            trans2.GetObject(assocActionId, OpenMode.ForRead, False)
                        If cstGroup Is Nothing Then
                            Continue For
                        End If
                        ' Check whether the plane of this group is as we need
                        If CType(cstGroup, Assoc2dConstraintGroup).WorkPlane.IsCoplanarTo(plane3) Then
                            ' Found the constraint group
                            associatedConstraintGroup = assocActionId
                            Return associatedConstraintGroup
                        End If
                    End Using
                Next
            End Using

            ' If the constraint group does not exist, create one and get its ID
            If associatedConstraintGroup.IsNull Then

                If createIfDoesNotExist Then
                    'No required constraint group found, so create one
                    Using assocNetwork2 As AssocNetwork =
                        trans2.GetObject(assocNetworkID, OpenMode.ForWrite, False)

                        ' The new group's plane starts as a copy of the UCS plane. When the
                        ' drawing's minimum extents lie more than 1e8 units from the origin, the
                        ' plane's origin moves to the point on it nearest the extents' centre, and
                        ' the normal is kept. Only Extmin is tested. Example: Extmin (2e8,0,0) and
                        ' Extmax (2e8+100,50,0) give centre (2e8+50,25,0), which becomes the
                        ' origin of a world-aligned plane at z = 0.
                        Dim planeWD As Plane = New Plane(plane3)

                        Dim minExtend As Point3d = db.Extmin
                        Dim maxExtend As Point3d = db.Extmax
                        If minExtend.GetAsVector.Length > 100000000 Then
                            Dim ptCen As Point3d = minExtend + ((maxExtend - minExtend) / 2)
                            Dim checkPoint As PointOnSurface = plane3.GetClosestPointTo(ptCen)
                            planeWD.Set(checkPoint.GetPoint, plane3.Normal)
                        End If

                        ' The group is added to the database and then handed to the network as an
                        ' owned action; Using closes the new object afterwards.
                        Using cstGroup2 As New Assoc2dConstraintGroup(planeWD)
                            associatedConstraintGroup = db.AddDBObject(cstGroup2)
                        End Using
                        assocNetwork2.AddAction(associatedConstraintGroup, True)
                    End Using
                End If
            End If

            trans2.Commit()
        End Using
        ' Reached when no coplanar group was found. The result is the new group's id, or the null
        ' id when createIfDoesNotExist was False.
        Return associatedConstraintGroup
    End Function


    ''' <summary>
    ''' Uses the active document's model space as the source. GetConstraintGroup takes its network
    ''' from the same object, so variables made here sit in the same network as the constraint
    ''' groups that use them.
    ''' </summary>
    Function AddOrModifyVariable(varName As String, varExpression As String, trans As Transaction) As ObjectId
        'if not data with aimed name exist, add the associative variable to database
        'if exist,switch the expression of variable to aimed varExpression
        Dim sourceObjectID As ObjectId = _
            SymbolUtilityServices.GetBlockModelSpaceId(Application.DocumentManager.MdiActiveDocument.Database)
        Return AddOrModifyVariable(varName, varExpression, sourceObjectID, trans)
    End Function

    ''' <summary>
    ''' Looks up an AssocVariable by exact name among the actions of sourceObjectID's network, which
    ''' is created when missing. The variable is created when absent, then varExpression is set and
    ''' evaluated. With duplicate names the first match wins. The variable's id is returned, or the
    ''' null id when the expression was refused or could not be evaluated.
    ''' </summary>
    Function AddOrModifyVariable(varName As String, varExpression As String, sourceObjectID As ObjectId, trans As Transaction) As ObjectId
        ' Stays null unless a variable with this name is found or created; an expression error
        ' sets it back to null at the end.
        Dim varID As ObjectId = ObjectId.Null

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            ' Get the associative network object id for the source database
            Dim assocNetworkID As ObjectId = AssocNetwork.GetInstanceFromObject(sourceObjectID, True, True, "")

            ' Opened for write because a new variable may have to be added as an action.
            Dim assocNet As AssocNetwork = CType(trans2.GetObject(assocNetworkID, OpenMode.ForWrite), AssocNetwork)
            Dim assocVar As AssocVariable = Nothing

            'Look through the list of AssocVariables for one with the given name

            For Each assocActionId As ObjectId In assocNet.GetActions
                ' The class is read from the id, so only AssocVariable actions are opened. Each
                ' one is opened for write, since the match then receives a new expression.
                If assocActionId.ObjectClass.IsDerivedFrom(RXObject.GetClass(GetType(AssocVariable))) Then

                    assocVar = CType(trans2.GetObject(assocActionId, OpenMode.ForWrite), AssocVariable)
                    If Not assocVar Is Nothing Then
                        If assocVar.Name = varName Then
                            varID = assocActionId
                            Exit For
                        Else
                            ' Clearing a non-matching variable keeps the rule that after the loop
                            ' assocVar is either the match or Nothing.
                            assocVar = Nothing
                        End If
                    End If
                End If
            Next

            If assocVar Is Nothing Then
                'No variable with the given name exists, creates a new variable
                assocVar = New AssocVariable()
                varID = assocNet.Database.AddDBObject(assocVar)
                assocNet.AddAction(varID, True)

                ' Inform the transaction about the newly created object,
                ' so that it can be disposed at the end of this transaction
                trans2.AddNewlyCreatedDBObject(assocVar, True)

                ' Set its name
                assocVar.SetName(varName, True)
            End If

            ' Set the expression and evaluate it
            Dim errString As String = ""
            ' A Runtime.Exception from SetExpression or evaluation is caught; its error, or the one
            ' the evaluation reports, makes the null id the result.
            Try
                ' SetExpression reports problems in errString. Evaluation still runs afterwards
                ' and overwrites errString with its own result, and that final text decides the
                ' outcome.
                assocVar.SetExpression(varExpression, "", True, True, errString, False)

                Dim currVal As ResultBuffer = New ResultBuffer()
                errString = assocVar.EvaluateExpression(currVal)

                ' The evaluated value is stored on the variable, so its Value reflects
                ' varExpression after this call.
                assocVar.Value = currVal
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                If errString = "" Then errString = ex.Message
            End Try
            ' The commit still runs, so a newly created variable keeps its name and place in the
            ' network even when the caller receives the null id.
            If errString <> "" Then varID = ObjectId.Null
            trans2.Commit()
        End Using

        Return varID
    End Function

    ''' <summary>
    ''' Returns every AssocVariable in sourceObjectID's network, keyed by name, with its expression
    ''' text and a freshly evaluated value; the network is created when missing. Values come from
    ''' evaluating each expression, not from reading Value. A repeated name makes Dictionary.Add
    ''' throw ArgumentException.
    ''' </summary>
    Function getVariables(sourceObjectID As ObjectId, trans As Transaction) As Dictionary(Of String, Tuple(Of String, Double))
        Dim varList As New Dictionary(Of String, Tuple(Of String, Double))

        Using trans2 As Transaction = trans.TransactionManager.StartTransaction
            ' Get the associative network object id for the source database
            Dim assocNetworkID As ObjectId = AssocNetwork.GetInstanceFromObject(sourceObjectID, True, True, "")
            If Not assocNetworkID.IsNull Then
                Dim assocNet As AssocNetwork = CType(trans2.GetObject(assocNetworkID, OpenMode.ForRead), AssocNetwork)
                Dim assocVar As AssocVariable = Nothing

                For Each assocActionId As ObjectId In assocNet.GetActions
                    If assocActionId.ObjectClass.IsDerivedFrom(RXObject.GetClass(GetType(AssocVariable))) Then

                        assocVar = CType(trans2.GetObject(assocActionId, OpenMode.ForRead), AssocVariable)

                        If Not assocVar Is Nothing Then
                            Dim oot2 As ResultBuffer = Nothing
                            assocVar.EvaluateExpression(oot2)
                            ' The first item of the evaluation result becomes the Double: it is
                            ' formatted with G17, which keeps every significant digit of a Double,
                            ' then parsed back by CDbl. A non-numeric first item makes CDbl throw.
                            Dim oot As Double = CDbl(String.Format("{0:G17}", oot2.AsArray(0).Value, System.Globalization.CultureInfo.InvariantCulture))
                            varList.Add(assocVar.Name, New Tuple(Of String, Double)(assocVar.Expression, oot))
                        End If
                    End If
                Next
            End If
            trans2.Commit()
        End Using

        Return varList


    End Function

    ''' <summary>
    ''' Returns the group's existing geometry when any of its subentity paths equals SubEntPath;
    ''' otherwise it adds the path as new geometry. Repeated calls with the same path therefore
    ''' reuse one geometry, which is why the Set methods can register a curve again. The search is
    ''' linear over every geometry and every path, so its cost grows with the size of the group.
    ''' </summary>
    Function AddConstrainedGeometry(constGrp As Assoc2dConstraintGroup, SubEntPath As FullSubentityPath) As ConstrainedGeometry
        ' Make sure the object has not been added
        Dim nCnt As Integer = constGrp.ConstrainedGeometries.Length
        If nCnt > 0 Then
            For I As Integer = 0 To (nCnt - 1)

                Dim GeomItem As ConstrainedGeometry = constGrp.ConstrainedGeometries(I)
                Dim nSubEntPaths As Integer = GeomItem.FullSubentityPaths.Length
                If nSubEntPaths > 0 Then
                    For J As Integer = 0 To (nSubEntPaths - 1)
                        If GeomItem.FullSubentityPaths(J) = SubEntPath Then
                            Return GeomItem
                        End If
                    Next
                End If
            Next
        End If

        Return constGrp.AddConstrainedGeometry(SubEntPath)
    End Function

End Class
