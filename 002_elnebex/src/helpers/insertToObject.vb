' Places annotations for measured drawing objects into the current space of the working drawing:
' either multiline text, or a block reference whose attributes and dynamic properties are filled
' from formula results. Each public entry point locks the document, opens one transaction, adds
' new entities to the current space and commits, placing them either at a point the user picks or
' next to every object in a list. For list placement, the object's entity class decides how an
' insertion point and angle are found: curve midpoint or segment, bounding box center, or region
' or polyline centroid. The angle is then made relative to the UCS X axis and, if asked, flipped
' so the label reads upright. Block placement goes through insertBlock or insertBlockAndConstray,
' and both hand the new reference to fillBlock, which maps formula results onto attribute tags and
' dynamic property names.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports elnebex.klase

Namespace helpers
Public Class insertToObject

    ''' <summary>
    ''' Chooses how getCurveInsPars and getRegionInsPars pick the point and angle. Only Aligned can
    ''' give a non-zero angle, and only for curves; Central uses the bounding box center and
    ''' Centroid uses a computed centroid.
    ''' </summary>
    Public Enum rotate2d
        Horizontal = 0
        Aligned = 1
        Central = 3
        Centroid = 4
    End Enum

    ''' <summary>
    ''' Each member carries an AttachmentPoint value, so it is assigned directly as MText.Attachment
    ''' or DBText.Justify.
    ''' </summary>
    Public Enum textPoint
        [Top] = AttachmentPoint.TopCenter
        Center = AttachmentPoint.MiddleCenter
        Bottom = AttachmentPoint.BottomCenter
    End Enum

    ''' <summary>
    ''' Point and angle pair returned by the placement helpers. A fresh instance starts at the
    ''' origin with angle zero, and the hatch and surface branches rely on that zero.
    ''' </summary>
    Private Class insParameters
        Public Property point() As Point3d
        Public Property angle() As Double
    End Class

    ''' <summary>
    ''' One shared instance serves every constrained block insertion.
    ''' </summary>
    Shared acParam As New acParametrics

    ''' <summary>
    ''' Puts one MText with angle zero at a picked point, using the text produced for the cumulative
    ''' object. The prompt runs inside the lock and the open transaction. If the user cancels, the
    ''' transaction still commits, but with nothing added.
    ''' </summary>
    Public Shared Sub insertTextToPickPosition(cumlea As elnebex.klase.cumulativeLengthAreaObject,
                                               textpoint As textPoint)
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Core.Application.DocumentManager.GetDocument(db)
        Dim ucscs As CoordinateSystem3d = doc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d
        Dim normal As Vector3d = ucscs.Zaxis

        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim blkTbl As BlockTable = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim mSpaceId As ObjectId = db.CurrentSpaceId
                Dim blkTblRec As BlockTableRecord = DirectCast(tr.GetObject(mSpaceId, OpenMode.ForWrite), BlockTableRecord)


                Dim edhelper As New EditorHelper(doc)
                Dim pointres As PromptPointResult = edhelper.PromptForPoint(vbCrLf & "Pick insert point")

                If pointres.Status = PromptStatus.OK Then
                    insertMText(blkTblRec, tr, pointres.Value, 0.0, cumlea.bus.getvaluesText(cumlea), textpoint, normal)
                    edhelper.WriteMessage("Inserted" & vbCrLf)
                End If
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts one block at a picked point and fills it from the cumulative object's formula
    ''' results. With no document, no map or an empty block name it returns before prompting, and if
    ''' the drawing has no block of that name it commits without prompting.
    ''' </summary>
    Public Shared Sub insertBlockToPickPosition(cumlea As cumulativeLengthAreaObject, blkMap As BlockFormulaMap)
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Core.Application.DocumentManager.GetDocument(db)
        If doc Is Nothing OrElse blkMap Is Nothing OrElse blkMap.blockName Is Nothing OrElse
           blkMap.blockName = "" Then
            Exit Sub
        End If
        Dim ucscs As CoordinateSystem3d = doc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d
        Dim normal As Vector3d = ucscs.Zaxis

        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim blkTbl As BlockTable = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim mSpaceId As ObjectId = db.CurrentSpaceId
                Dim blkTblRec As BlockTableRecord = DirectCast(tr.GetObject(mSpaceId, OpenMode.ForWrite), BlockTableRecord)
                If blkTbl.Has(blkMap.blockName) Then

                    Dim edhelper As New EditorHelper(doc)
                    Dim pointres As PromptPointResult = edhelper.PromptForPoint(vbCrLf & "Pick insert point")

                    If pointres.Status = PromptStatus.OK Then
                        Dim blockDef As BlockTableRecord =
                                DirectCast(tr.GetObject(blkTbl(blkMap.blockName), OpenMode.ForRead), BlockTableRecord)
                        ' The rotation is zero and the normal is the UCS Z axis, so the block lies
                        ' flat in the current UCS.
                        insertBlock(blkTblRec, blockDef, tr, pointres.Value, 0.0, blkMap,
                                    cumlea.listOfFormulaRes, textPoint.Bottom, normal)
                        edhelper.WriteMessage("Inserted" & vbCrLf)
                    End If
                End If
                tr.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Inserts one block per listed object, with the placement and rotation chosen per entity
    ''' class. The block definition is looked up once, before the loop. Entity classes other than
    ''' the four handled are skipped silently, and the screen is refreshed after the commit so the
    ''' new blocks appear.
    ''' </summary>
    Public Shared Sub insertBlockNextTo(objects As List(Of LengthAreaObject), blkMap As BlockFormulaMap,
                                        rotatePolicy As rotate2d, mostReadable As Boolean,
                                        orientation As textPoint, constrain As Boolean)
        If blkMap Is Nothing OrElse blkMap.blockName Is Nothing OrElse blkMap.blockName = "" Then
            Exit Sub
        End If
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Core.Application.DocumentManager.GetDocument(db)
        Dim ucscs As CoordinateSystem3d = doc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d
        Dim normal As Vector3d = ucscs.Zaxis

        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Dim blkTbl As BlockTable = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim blkTblRec As BlockTableRecord = DirectCast(tr.GetObject(db.CurrentSpaceId, OpenMode.ForWrite), BlockTableRecord)
                If blkTbl.Has(blkMap.blockName) Then
                    Dim blockDef As BlockTableRecord =
                        DirectCast(tr.GetObject(blkTbl(blkMap.blockName), OpenMode.ForRead), BlockTableRecord)
                    For Each lengtharea As LengthAreaObject In objects
                        Dim objent As Entity = DirectCast(tr.GetObject(lengtharea.oid, OpenMode.ForRead), Entity)
                        Dim iparam As New insParameters
                        Select Case lengtharea.entityclass
                            Case acklase.entClass.curve
                                Dim curve = DirectCast(objent, Curve)
                                ' A constraint is only used when the policy is Horizontal. In that
                                ' case the block stays unrotated at the origin and the constraint
                                ' moves it onto the curve's midpoint.
                                If constrain And rotatePolicy = rotate2d.Horizontal Then
                                    insertBlockAndConstray(curve, blkTblRec, blockDef, tr, blkMap,
                                                           lengtharea.listOfFormulaRes)
                                Else
                                    iparam = getCurveInsPars(rotatePolicy, curve, normal)
                                    If mostReadable Then
                                        insertBlock(blkTblRec, blockDef, tr, iparam.point, toMostReadable(iparam.angle, ucscs, True), blkMap,
                                                    lengtharea.listOfFormulaRes, orientation, normal)
                                    Else
                                        ' Subtracting the UCS X angle makes the rotation relative
                                        ' to the UCS. Both angles are measured on a plane with the
                                        ' same UCS Z normal, so their difference is the angle from
                                        ' the UCS X axis.
                                        iparam.angle = iparam.angle - getUcsAngleX(ucscs)
                                        insertBlock(blkTblRec, blockDef, tr, iparam.point, iparam.angle, blkMap,
                                                    lengtharea.listOfFormulaRes, orientation, normal)
                                    End If
                                End If
                            Case acklase.entClass.hatch
                                ' Hatches use the center of their bounding box. The angle left at
                                ' zero goes through toMostReadable, so the block follows the UCS X
                                ' axis, turned 180 degrees when that would read upside down.
                                iparam.point = getBoxCenterPoint3d(objent)
                                insertBlock(blkTblRec, blockDef, tr, iparam.point, toMostReadable(iparam.angle, ucscs, True), blkMap, lengtharea.listOfFormulaRes, orientation, normal)

                            Case acklase.entClass.region
                                Dim reg = DirectCast(objent, Region)
                                ' For regions every policy gives angle zero, so Aligned behaves
                                ' like Horizontal here.
                                iparam = getRegionInsPars(rotatePolicy, reg, normal)
                                If mostReadable Then
                                    insertBlock(blkTblRec, blockDef, tr, iparam.point,
                                                toMostReadable(iparam.angle, ucscs, True), blkMap,
                                                lengtharea.listOfFormulaRes, orientation, normal)
                                Else
                                    iparam.angle = iparam.angle - getUcsAngleX(ucscs)
                                    insertBlock(blkTblRec, blockDef, tr, iparam.point,
                                                iparam.angle, blkMap,
                                                lengtharea.listOfFormulaRes, orientation, normal)
                                End If


                            Case acklase.entClass.surface
                                iparam.point = getBoxCenterPoint3d(objent)
                                insertBlock(blkTblRec, blockDef, tr, iparam.point,
                                            toMostReadable(iparam.angle, ucscs, True), blkMap,
                                            lengtharea.listOfFormulaRes, orientation, normal)

                        End Select
                    Next
                End If
                tr.Commit()
            End Using
        End Using
        Core.Application.UpdateScreen()
    End Sub

    ''' <summary>
    ''' Creates the reference at the origin with the default normal and rotation and fills its
    ''' attributes. Its position then comes from a coincident constraint that ties the curve's
    ''' midpoint to a vertex of the reference, rather than from a computed point.
    ''' </summary>
    Private Shared Sub insertBlockAndConstray(curve As Curve, btr As BlockTableRecord, blockDef As BlockTableRecord, trans As Transaction, blkmap As BlockFormulaMap, fresList As List(Of formulaResItem))
        Using acBlkRef As New BlockReference(New Point3d(), blockDef.ObjectId)
            btr.AppendEntity(acBlkRef)
            trans.AddNewlyCreatedDBObject(acBlkRef, True)
            fillBlock(blockDef, trans, acBlkRef, blkmap, fresList)
            acParam.SetEntCoincidentConstraint(curve, acBlkRef, acParametrics.CurvePoint.MidPoint, SubentityType.Vertex, trans)
        End Using
    End Sub

    ''' <summary>
    ''' Fills a newly added block reference from formula results. For each non-constant attribute
    ''' definition it creates an attribute reference, and it sets writable dynamic properties. A map
    ''' entry is matched by its name and its dynamic flag, it must be checked, and it supplies an
    ''' index into fresList.
    ''' </summary>
    Private Shared Sub fillBlock(blockDef As BlockTableRecord, trans As Transaction, acNewBlockRef As BlockReference,
                                 blkmap As BlockFormulaMap, fresList As List(Of formulaResItem))
        'insert attributes
        For Each ObjId As ObjectId In blockDef
            Dim entity As Entity = DirectCast(trans.GetObject(ObjId, OpenMode.ForRead), Entity)
            If TypeOf entity Is AttributeDefinition Then
                Dim attDef As AttributeDefinition = DirectCast(entity, AttributeDefinition)
                ' Constant attributes are skipped because they have no per-reference value to set.
                If attDef IsNot Nothing AndAlso Not attDef.Constant Then
                    Using attRef As New AttributeReference()
                        ' The block transform places the attribute relative to the reference's
                        ' position, rotation and normal. That is why insertBlock sets these before
                        ' calling fillBlock.
                        attRef.SetAttributeFromBlock(attDef, acNewBlockRef.BlockTransform)
                        acNewBlockRef.AttributeCollection.AppendAttribute(attRef)
                        trans.AddNewlyCreatedDBObject(attRef, True)
                        ' The first checked, non-dynamic entry whose name equals the tag wins. A
                        ' later duplicate entry for the same tag is ignored.
                        Dim attfunction = blkmap.attnameToFormulaList _
                            .Where(Function(x) x.isChecked AndAlso x.attribName = attDef.Tag AndAlso Not x.isDynamic) _
                            .FirstOrDefault 'indexOfFunction
                        ' A negative index means no formula is bound, and an empty result list
                        ' leaves the attribute with its default text.
                        If attfunction IsNot Nothing AndAlso attfunction.indexOfFunction >= 0 AndAlso
                           fresList.Count > 0 Then
                            attRef.TextString = fresList(attfunction.indexOfFunction).resText
                            ' A result string that contains a field is evaluated at once, so the
                            ' attribute shows its computed value.
                            If attRef.HasFields Then
                                Dim mTextId As ObjectId = attRef.GetField()
                                Dim acField As Field = trans.GetObject(mTextId, OpenMode.ForWrite)
                                acField.Evaluate()
                            End If
                        End If
                    End Using
                End If
            End If
        Next

        If acNewBlockRef.IsDynamicBlock Then
            Dim props As DynamicBlockReferencePropertyCollection = acNewBlockRef.DynamicBlockReferencePropertyCollection
            For Each dbrp As DynamicBlockReferenceProperty In props
                If Not dbrp.ReadOnly Then
                    ' The first checked dynamic entry whose name equals the property name supplies
                    ' the value; as for attributes, a negative index means no formula is bound.
                    Dim attfunction = blkmap.attnameToFormulaList _
                        .Where(Function(x) x.isChecked AndAlso x.attribName = dbrp.PropertyName AndAlso x.isDynamic) _
                        .FirstOrDefault
                    If attfunction IsNot Nothing AndAlso attfunction.indexOfFunction >= 0 AndAlso
                       fresList.Count > 0 Then
                        Dim fresItem As formulaResItem = fresList(attfunction.indexOfFunction)

                        ' The property's type code picks the conversion. A text result is only
                        ' applied to a text property, and any type code not listed leaves the
                        ' property unchanged.
                        Select Case dbrp.PropertyTypeCode
                            Case 1 ' real
                                If fresItem.isText Then Continue For
                                Dim drVal As Double = fresItem.resN
                                dbrp.Value = drVal
                            Case 2 ' int32
                                If fresItem.isText Then Continue For
                                ' Convert.ToInt32 rounds to the nearest integer, with ties going
                                ' to even, so a result of 2.6 becomes 3. The Mod keeps the value
                                ' below Int32.MaxValue before the conversion.
                                Dim drVal As Integer = Convert.ToInt32(fresItem.resN Mod Int32.MaxValue)
                                ' When the property lists allowed values, the converted number is
                                ' written only if it equals one of them; otherwise the property is
                                ' left as it is.
                                If dbrp.GetAllowedValues.Count > 0 Then
                                    For Each item As Integer In dbrp.GetAllowedValues
                                        If drVal = item Then
                                            dbrp.Value = drVal
                                            GoTo propertyDone
                                        End If
                                    Next
                                    Continue For 'next property
                                Else
                                    dbrp.Value = drVal
                                End If
                            Case 3 ' int16
                                If fresItem.isText Then Continue For
                                ' The Mod with Int16.MaxValue wraps large results, so 40000
                                ' becomes 7233 before it is rounded to a Short.
                                Dim drVal As Short = Convert.ToInt16(fresItem.resN Mod Int16.MaxValue)
                                If dbrp.GetAllowedValues.Count > 0 Then
                                    For Each item As Short In dbrp.GetAllowedValues
                                        If drVal = item Then
                                            dbrp.Value = drVal
                                            GoTo propertyDone
                                        End If
                                    Next
                                    Continue For 'next property
                                Else
                                    ' An AutoCAD exception while setting the value is swallowed,
                                    ' and the property keeps its previous value.
                                    Try
                                        dbrp.Value = drVal
                                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                                    End Try
                                End If
                            Case 4 ' int8
                                If fresItem.isText Then Continue For
                                ' The Mod with Byte.MaxValue wraps large results, so 300 becomes
                                ' 45 before it is rounded to a Byte.
                                Dim drVal As Byte = Convert.ToByte(fresItem.resN Mod Byte.MaxValue)
                                If dbrp.GetAllowedValues.Count > 0 Then
                                    For Each item As Byte In dbrp.GetAllowedValues
                                        If drVal = item Then
                                            dbrp.Value = drVal
                                            GoTo propertyDone
                                        End If
                                    Next
                                    Continue For 'next property
                                Else
                                    dbrp.Value = drVal
                                End If

                            Case 5 ' text
                                ' A text property is set only when the result text equals one of
                                ' its allowed values. With no allowed values, it is never set.
                                For Each item As String In dbrp.GetAllowedValues
                                    If fresItem.resText = item Then
                                        dbrp.Value = fresItem.resText
                                        GoTo propertyDone
                                    End If
                                Next
                                Continue For
                            Case 13 ' int64
                                'imposta resN eccetto per le stringhe.
                                If Not fresItem.isText Then
                                    dbrp.Value = Convert.ToInt64(fresItem.resN Mod Int64.MaxValue)
                                Else
                                    Continue For
                                End If
                            Case Else
                                Continue For
                        End Select
' Every successful write jumps here, which simply ends the handling of the current property.
propertyDone:
                    End If
                End If
            Next

            ' The property collection is disposed once all properties have been handled.
            props.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Creates a reference with the given point, normal and rotation, then adds it to the space and
    ''' the transaction before fillBlock runs. Attribute references are built from the finished
    ''' block transform, and they are appended to a reference that is already in the database. The
    ''' orientation argument is not used here.
    ''' </summary>
    Private Shared Sub insertBlock(btr As BlockTableRecord, blockDef As BlockTableRecord, trans As Transaction, insPoint3d As Point3d, rotation As Double,
                                   blkmap As BlockFormulaMap, fresList As List(Of formulaResItem),
                                   orientation As textPoint, normal As Vector3d)
        Using acNewBlockRef As New BlockReference(insPoint3d, blockDef.ObjectId)
            acNewBlockRef.Normal = normal
            acNewBlockRef.Rotation = rotation
            btr.AppendEntity(acNewBlockRef)
            trans.AddNewlyCreatedDBObject(acNewBlockRef, True)
            fillBlock(blockDef, trans, acNewBlockRef, blkmap, fresList)
        End Using
    End Sub
    ''' <summary>
    ''' Text counterpart of insertBlockNextTo: for each object it places an MText holding the
    ''' object's values and name text. The placement rules per entity class are the same, except
    ''' that no block lookup or constraint is involved.
    ''' </summary>
    Public Shared Sub insertNextTo(objects As List(Of klase.LengthAreaObject), rotatePolicy As rotate2d, mostReadable As Boolean, orientation As textPoint)
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Dim doc As Document = Core.Application.DocumentManager.GetDocument(db)
        Dim ucscs As CoordinateSystem3d = doc.Editor.CurrentUserCoordinateSystem.CoordinateSystem3d
        Dim normal As Vector3d = ucscs.Zaxis

        Using doc.LockDocument()
            Using tr As Transaction = db.TransactionManager.StartTransaction()

                Dim blkTbl As BlockTable = DirectCast(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
                Dim mSpaceId As ObjectId = db.CurrentSpaceId
                Dim blkTblRec As BlockTableRecord = DirectCast(tr.GetObject(mSpaceId, OpenMode.ForWrite), BlockTableRecord)
                For Each lengtharea As LengthAreaObject In objects
                    Dim objent As Entity = DirectCast(tr.GetObject(lengtharea.oid, OpenMode.ForRead), Entity)
                    Dim iparam As New insParameters
                    Select Case lengtharea.entityclass
                        Case acklase.entClass.curve
                            Dim curve As Curve = DirectCast(objent, Curve)
                            iparam = getCurveInsPars(rotatePolicy, curve, normal)
                            If mostReadable Then
                                ' With mostReadable, the rotation is the curve angle relative to
                                ' the UCS, turned 180 degrees when it would read upside down.
                                insertMText(blkTblRec, tr, iparam.point, toMostReadable(iparam.angle, ucscs, True),
                                           lengtharea.bus.getvaluesAndNameTextCAD(lengtharea),
                                           orientation, normal)
                            Else
                                iparam.angle = iparam.angle - getUcsAngleX(ucscs)
                                insertMText(blkTblRec, tr, iparam.point, iparam.angle,
                                           lengtharea.bus.getvaluesAndNameTextCAD(lengtharea),
                                           orientation, normal)
                            End If

                        Case acklase.entClass.hatch
                            iparam.point = getBoxCenterPoint3d(objent)
                            insertMText(blkTblRec, tr, iparam.point, toMostReadable(iparam.angle, ucscs, True),
                                       lengtharea.bus.getvaluesAndNameTextCAD(lengtharea),
                                           orientation, normal)


                        Case acklase.entClass.region
                            Dim reg As Region = DirectCast(objent, Region)
                            iparam = getRegionInsPars(rotatePolicy, reg, normal)
                            If mostReadable Then
                                insertMText(blkTblRec, tr, iparam.point, toMostReadable(iparam.angle, ucscs, True),
                                                lengtharea.bus.getvaluesAndNameTextCAD(lengtharea),
                                           orientation, normal)
                            Else
                                iparam.angle = iparam.angle - getUcsAngleX(ucscs)
                                insertMText(blkTblRec, tr, iparam.point,
                                                iparam.angle, lengtharea.bus.getvaluesAndNameTextCAD(lengtharea),
                                           orientation, normal)
                            End If


                        Case acklase.entClass.surface
                            iparam.point = getBoxCenterPoint3d(objent)
                            insertMText(blkTblRec, tr, iparam.point,
                                toMostReadable(iparam.angle, ucscs, True),
                                lengtharea.bus.getvaluesAndNameTextCAD(lengtharea),
                                           orientation, normal)

                    End Select
                Next

                tr.Commit()

            End Using
        End Using
        Core.Application.UpdateScreen()
    End Sub

    ''' <summary>
    ''' Places single-line text. Because the justification is set to a non-left value, AutoCAD
    ''' positions the text by its AlignmentPoint, so the point is written there and not to Position.
    ''' </summary>
    Public Shared Sub insertText(btr As BlockTableRecord, trans As Transaction, insPoint3d As Point3d,
                                 rotation As Double, text As String,
                                 orientation As textPoint, normal As Vector3d)
        Using acTxT As New DBText()
            acTxT.Normal = normal
            acTxT.TextString = text
            acTxT.Justify = orientation
            acTxT.Rotation = rotation
            acTxT.AlignmentPoint = insPoint3d
            btr.AppendEntity(acTxT)
            trans.AddNewlyCreatedDBObject(acTxT, True)
        End Using
    End Sub
    ''' <summary>
    ''' Places multiline text whose attachment point, chosen by orientation, sits on insPoint3d. The
    ''' rotation is applied in the plane given by normal.
    ''' </summary>
    Public Shared Sub insertMText(btr As BlockTableRecord, trans As Transaction, insPoint3d As Point3d, rotation As Double, text As String,
                                  orientation As textPoint, normal As Vector3d)
        Using acmText As New MText()
            acmText.Normal = normal
            acmText.Contents = text
            acmText.Rotation = rotation
            acmText.Attachment = orientation
            acmText.Location = insPoint3d
            btr.AppendEntity(acmText)
            trans.AddNewlyCreatedDBObject(acmText, True)
            ' -- Assuming acmText is a DBObject with fields
            If acmText.HasFields Then
                ' -- Evaluate fields, notice that I'm using the ObjectId of the mText object here
                Dim mTextId As ObjectId = acmText.GetField()
                Dim acField As Field = trans.GetObject(mTextId, OpenMode.ForWrite)
                acField.Evaluate()
            End If

        End Using
    End Sub

    ''' <summary>
    ''' Computes the point and angle for a curve. It starts from the curve's midpoint along its
    ''' length. Exact class comparisons decide the polyline and circle cases, so derived classes
    ''' fall back to the general handling.
    ''' </summary>
    Private Shared Function getCurveInsPars(rotate As rotate2d, curve As Curve, normal As Vector3d) As insParameters
        Dim plineclass As RXClass = RXObject.GetClass(GetType(Polyline))
        Dim pline2dclass As RXClass = RXObject.GetClass(GetType(Polyline2d))
        Dim pline3dclass As RXClass = RXObject.GetClass(GetType(Polyline3d))
        Dim circleclass As RXClass = RXObject.GetClass(GetType(Circle))
        Dim objclass As RXClass = curve.GetRXClass()
        Dim iparam As New insParameters
        iparam.point = getCurveMidpoint(curve)

        Select Case rotate
            Case rotate2d.Horizontal
                iparam.angle = 0.0
            Case rotate2d.Aligned
                If objclass = plineclass Or objclass = pline2dclass Or objclass = pline3dclass Then
                    ' The whole polyline's midpoint is used only to find the segment it lies on.
                    ' That segment's own midpoint and direction then replace it, and if no segment
                    ' is found the angle stays zero.
                    Dim segcurve = tryGetOnPolySegment(curve, iparam.point)
                    If segcurve IsNot Nothing Then
                        iparam.point = getCurveMidpoint(segcurve)
                        iparam.angle = getAngleToXaxe(segcurve.StartPoint, segcurve.EndPoint, normal)
                        ' The segment is a temporary exploded object owned here, so it is disposed
                        ' once it has been measured.
                        segcurve.Dispose()
                    End If
                Else
                    iparam.angle = getAngleToXaxe(curve.StartPoint, curve.EndPoint, normal)
                End If
            Case rotate2d.Central
                iparam.angle = 0.0
                iparam.point = getBoxCenterPoint3d(curve)
            Case rotate2d.Centroid
                iparam.angle = 0.0
                ' Curves other than polylines and circles keep the length midpoint as their
                ' centroid point.
                If objclass = plineclass Or objclass = pline2dclass Or objclass = pline3dclass Then
                    iparam.point = getPolyCentroid(curve)
                ElseIf objclass = circleclass Then
                    iparam.point = DirectCast(curve, Circle).Center
                End If
        End Select
        Return iparam
    End Function

    ''' <summary>
    ''' Returns the point halfway along the curve's length. For example, distances of 0 at the start
    ''' and 10 at the end give the point at distance 5. A curve whose start and end coincide, such
    ''' as a circle, returns its start point instead.
    ''' </summary>
    Public Shared Function getCurveMidpoint(curve As Curve) As Point3d
        If curve.StartPoint = curve.EndPoint Then 'circle or 2 length curve
            Return curve.StartPoint
        End If

        Dim start As Double = curve.GetDistanceAtParameter(curve.StartParam)
        Dim [end] As Double = curve.GetDistanceAtParameter(curve.EndParam)
        Return curve.GetPointAtDist(start + ([end] - start) / 2.0)
    End Function

    ''' <summary>
    ''' Regions always get angle zero. Only Centroid changes the point, moving it from the bounding
    ''' box center to the area centroid.
    ''' </summary>
    Private Shared Function getRegionInsPars(rotate As rotate2d, region As Region, normal As Vector3d) As insParameters
        Dim iparam As New insParameters
        iparam.point = getBoxCenterPoint3d(region)
        Select Case rotate
            Case rotate2d.Horizontal
                iparam.angle = 0.0
            Case rotate2d.Aligned
                iparam.angle = 0.0
            Case rotate2d.Central
                iparam.angle = 0.0
            Case rotate2d.Centroid
                iparam.angle = 0.0
                iparam.point = getRegionCentroid(region)
        End Select
        Return iparam
    End Function

    ''' <summary>
    ''' Extrudes the region by 2 along its normal with no taper, so the solid's centroid lies 1 unit
    ''' above the region's centroid. Subtracting the unit normal brings it back onto the plane. For
    ''' example, a region in the XY plane centered at (3,4,0) gives a solid centroid of (3,4,1),
    ''' which becomes (3,4,0).
    ''' </summary>
    Public Shared Function getRegionCentroid(region As Region) As Point3d
        Dim solid As New Solid3d()
        solid.Extrude(region, 2, 0)
        Dim midPoint As Point3d = solid.MassProperties.Centroid - region.Normal
        solid.Dispose()
        Return midPoint
    End Function
    'non funziona(dara anche errore) con poligoni autointersecanti
    'magari con un approccio di divisione degli autointersecanti potrebbe andare bene
    Public Shared Function getPolyCentroid(curve As Curve) As Point3d
        ' The curve is checked first; only when the check accepts the curve is a region built, and
        ' otherwise the bounding box center is used.
        Dim exinfo As New acklase.curveExtraInfo()
        exinfo.testcurve(curve)
        If exinfo.isRegionOK Then
            Dim objColl As New DBObjectCollection
            objColl.Add(curve)
            Dim line As New Line
            ' The added line joins the curve's end back to its start, so the curves form a closed
            ' boundary for the region.
            If Not exinfo.isEndOnStart Then
                'create a closing line if is not already closed and planar
                line.StartPoint = curve.StartPoint
                line.EndPoint = curve.EndPoint
                objColl.Add(line)
            End If
            ' Only the first region created from the curves is used for the centroid.
            Dim tstregion As Region = DirectCast(Region.CreateFromCurves(objColl)(0), Region)
            getPolyCentroid = getRegionCentroid(tstregion)
            tstregion.Dispose()
            objColl.Clear()
            line.Dispose()
            objColl.Dispose()
        Else
            getPolyCentroid = getBoxCenterPoint3d(curve)
        End If
    End Function

    ''' <summary>
    ''' Averages the corners of the extents on each axis. For example, extents from (0,0,0) to
    ''' (4,2,0) give (2,1,0). The extents value is read without a check, so the entity must have
    ''' bounds.
    ''' </summary>
    Public Shared Function getBoxCenterPoint3d(ent As Entity) As Point3d
        Dim x As Double = (ent.Bounds.Value.MaxPoint.X + ent.Bounds.Value.MinPoint.X) / 2
        Dim y As Double = (ent.Bounds.Value.MaxPoint.Y + ent.Bounds.Value.MinPoint.Y) / 2
        Dim z As Double = (ent.Bounds.Value.MaxPoint.Z + ent.Bounds.Value.MinPoint.Z) / 2
        Return New Point3d(x, y, z)
    End Function

    ''' <summary>
    ''' Measures the direction from start to end with the same plane construction as getUcsAngleX,
    ''' so the two angles can be subtracted.
    ''' </summary>
    Public Shared Function getAngleToXaxe(startpoint As Point3d, endpoint As Point3d, normal As Vector3d) As Double
        Return getAngleToXaxe(startpoint.GetVectorTo(endpoint), normal)
    End Function

    ''' <summary>
    ''' AngleOnPlane projects the vector onto the plane through the origin with this normal and
    ''' measures it from that plane's reference axis, giving an angle from 0 up to 2 pi.
    ''' </summary>
    Public Shared Function getAngleToXaxe(vector As Vector3d, normal As Vector3d) As Double
        Dim plane As New Plane(Point3d.Origin, normal)
        Return vector.AngleOnPlane(plane)
    End Function

    ''' <summary>
    ''' Angle of the UCS X axis, measured from the same reference axis that getAngleToXaxe uses when
    ''' the normal is the UCS Z axis.
    ''' </summary>
    Public Shared Function getUcsAngleX(ucs As CoordinateSystem3d)
        Return ucs.Xaxis.AngleOnPlane(New Plane(Point3d.Origin, ucs.Zaxis))
    End Function

    ''' <summary>
    ''' Turns an angle into one that reads upright relative to the UCS. With relativeToUcs it
    ''' returns the UCS-relative result, and otherwise it adds the UCS X angle back. Every call in
    ''' this class passes True.
    ''' </summary>
    Public Shared Function toMostReadable(angleRAD As Double, ucs As CoordinateSystem3d, relativeToUcs As Boolean) As Double
        Dim ucsValue As Double = getUcsAngleX(ucs)
        angleRAD -= ucsValue
        ' Angles between 90 and 270 degrees would draw the label upside down, so they are turned
        ' by 180 degrees. Example: 3.5 rad becomes about 0.36 rad. A negative angle after the UCS
        ' subtraction is first taken into the range 0 to 2 pi.
        If angleRAD < 0 Then angleRAD += 2 * Math.PI
        ' Exactly pi/2 is kept as it is, while 3 pi/2 is flipped to pi/2. Angles above 3 pi/2,
        ' such as 5.5 rad, are already readable and stay unchanged.
        If angleRAD > Math.PI / 2 AndAlso angleRAD <= (Math.PI * 1.5) Then
            angleRAD -= Math.PI
        End If
        If relativeToUcs Then
            Return angleRAD
        End If
        Return angleRAD + ucsValue
    End Function

    ''' <summary>
    ''' Explodes the curve and returns the first segment with a positive length whose geometry
    ''' contains the point. The caller owns the returned segment and must dispose it. Nothing is
    ''' returned when no segment contains the point.
    ''' </summary>
    Public Shared Function tryGetOnPolySegment(curve As Curve, point As Point3d) As Curve
        Dim curveclass As RXClass = RXObject.GetClass(GetType(Curve))
        Dim objcoll As New DBObjectCollection
        curve.Explode(objcoll)
        For Each obj As DBObject In objcoll
            If obj.GetRXClass().IsDerivedFrom(curveclass) Then
                Dim tcurve = DirectCast(obj, Curve)
                ' Zero-length segments are skipped, since they give no usable direction.
                If tcurve.GetDistanceAtParameter(tcurve.EndParam) > 0 Then
                    Dim tgc = tcurve.GetGeCurve()
                    If tgc.IsOn(point) Then
                        ' The match is removed from the collection so that disposing the rest does
                        ' not also dispose the segment being returned.
                        objcoll.Remove(tcurve)
                        tgc.Dispose()
                        ' The segments left in the collection are not returned, so they are disposed.
                        For Each rest As DBObject In objcoll
                            rest.Dispose()
                        Next
                        objcoll.Dispose()
                        Return tcurve
                    End If
                    tgc.Dispose()
                End If
                tcurve.Dispose()
            End If
        Next
        objcoll.Dispose()
        Return Nothing
    End Function

End Class
End Namespace
