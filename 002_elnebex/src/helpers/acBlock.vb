' Reads block information from the current working drawing, either from a block reference the user
' picks or from a block definition looked up by name. The pick-based methods prompt through
' EditorHelper.PromptForObject, which is limited to BlockReference. Each method opens its own
' transaction, only reads objects, and commits at the end. The attribute-reading methods fill a
' BlockFormulaMap with a name and an ObservableCollection of attribMapToFunction entries.
' Attribute tags come first in the list, followed by any writable dynamic block properties.
' getBlockNames lists the definition names that those by-name lookups can accept.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports System.Collections.ObjectModel
Imports Application = Autodesk.AutoCAD.ApplicationServices.Core.Application

Imports elnebex.klase
Imports elnebex.helpers

Namespace helpers
Public Class acBlock

    ''' <summary>
    ''' Returns the definition name of a picked block, or an empty string when there is no working
    ''' database or the prompt does not end with OK.
    ''' </summary>
    Public Shared Function getBlockNamePick() As String
        Dim strBlName As String = ""

        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        If acCurDb Is Nothing Then
            Return ""
        End If

        Dim acDoc As Document = Application.DocumentManager.GetDocument(acCurDb)
        Dim edh As New EditorHelper(acDoc)
        Dim pr As PromptEntityResult = edh.PromptForObject(ControlChars.CrLf & "Select block",
    GetType(BlockReference), True)
        If pr.Status = PromptStatus.OK Then
            edh.WriteMessage(ControlChars.CrLf)
            Using trans As Transaction = acCurDb.TransactionManager.StartTransaction
                Dim blRef As BlockReference = trans.GetObject(pr.ObjectId, OpenMode.ForRead)
                strBlName = blRef.Name
                ' A dynamic block reference can point to an anonymous definition of its own, so
                ' its name is replaced by the name of the DynamicBlockTableRecord it came from.
                If blRef.IsDynamicBlock Then
                    strBlName = DirectCast(trans.GetObject(blRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord).Name ' Name
                End If

                trans.Commit()
            End Using
        End If
        Return strBlName
    End Function
    ''' <summary>
    ''' Builds a map from a picked reference. Attributes become checked entries with isDynamic
    ''' False, and writable dynamic properties become unchecked entries with isDynamic True. A
    ''' cancelled pick still returns a map, but with an empty list and no block name.
    ''' </summary>
    Public Shared Function getBlockMapWithAttributesPick() As elnebex.klase.BlockFormulaMap

        Dim map As New BlockFormulaMap
        Dim blcoll As New ObservableCollection(Of attribMapToFunction)
        'Map parameters Dictionary Of string(map param name), attrib Collection(attributes)

        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        If acCurDb Is Nothing Then
            Return New BlockFormulaMap  'vraca blank
        End If

        Dim acDoc As Document = Application.DocumentManager.GetDocument(acCurDb)
        Dim edh As New EditorHelper(acDoc)
        Dim pr As PromptEntityResult = edh.PromptForObject(ControlChars.CrLf & "Select block",
    GetType(BlockReference), True)
        If pr.Status = PromptStatus.OK Then
            edh.WriteMessage(ControlChars.CrLf)
            Using trans As Transaction = acCurDb.TransactionManager.StartTransaction
                Dim blRef As BlockReference = trans.GetObject(pr.ObjectId, OpenMode.ForRead)
                map.blockName = blRef.Name
                ' Collect all the attribute references
                For i As Integer = 0 To blRef.AttributeCollection.Count - 1
                    ' The third argument True lets GetObject open erased attribute references as
                    ' well, which is why the IsErased test below is needed to skip them.
                    Dim attRef As AttributeReference =
                    CType(
                    trans.GetObject(
                        blRef.AttributeCollection(i),
                        OpenMode.ForRead,
                        True),
                    AttributeReference)

                    If attRef.IsErased = False Then
                        blcoll.Add(New attribMapToFunction With {.attribName = attRef.Tag, .isDynamic = False, .isChecked = True})
                    End If

                Next
                'end za attrib

                'now block propes
                If blRef.IsDynamicBlock Then
                    Dim btr As BlockTableRecord = DirectCast(trans.GetObject(blRef.DynamicBlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    ' This overwrites the reference name set earlier, so dynamic blocks report the
                    ' name of their dynamic definition instead of any anonymous name.
                    map.blockName = btr.Name
                    For Each dbrp As DynamicBlockReferenceProperty In blRef.DynamicBlockReferencePropertyCollection

                        If dbrp.ReadOnly = False Then
                            blcoll.Add(New attribMapToFunction With {.attribName = dbrp.PropertyName, .isDynamic = True, .isChecked = False})
                        End If

                    Next

                End If
                'end dynamic block

                trans.Commit()
            End Using
        End If
        map.attnameToFormulaList = blcoll
        Return map
    End Function
    ''' <summary>
    ''' Works from the block definition rather than a reference, so attribute tags come from
    ''' AttributeDefinition entities. An empty or null name, or a missing database, returns an empty
    ''' map.
    ''' </summary>
    Public Shared Function getBlockMapWithAttributesByName(name As String) As elnebex.klase.BlockFormulaMap
        Dim map As New BlockFormulaMap
        Dim blcoll As New ObservableCollection(Of attribMapToFunction)
        'Map parameters Dictionary Of string(map param name), attrib Collection(attributes)
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        If (name Is Nothing OrElse name = "") Or acCurDb Is Nothing Then Return map
        Dim ed As Editor = Application.DocumentManager.GetDocument(acCurDb).Editor

        ' Start a transaction on the active drawing 
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            Dim blkTbl As BlockTable = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)
            ' If the name is not in the block table, the map comes back with only an empty list
            ' attached.
            If blkTbl.Has(name) Then
                Dim btr As BlockTableRecord =
              acTrans.GetObject(blkTbl(name), OpenMode.ForRead)
                map.blockName = btr.Name

                If btr.HasAttributeDefinitions Then
                    ' Go through each objectId of the block table record
                    For Each entId As ObjectId In btr
                        Dim ent As Entity = acTrans.GetObject(entId, OpenMode.ForRead)

                        If TypeOf ent Is AttributeDefinition Then
                            Dim attDef As AttributeDefinition = ent
                            blcoll.Add(New attribMapToFunction With {.attribName = attDef.Tag, .isChecked = True})
                        End If
                    Next
                End If
                'now block propes
                If btr.IsDynamicBlock Then
                    ' A temporary reference that is never added to the database is built only to
                    ' read the dynamic property collection; both objects are disposed once the
                    ' loop ends.
                    Dim br As New BlockReference(New Point3d(0, 0, 0), btr.ObjectId)
                    Dim drbpc As DynamicBlockReferencePropertyCollection = br.DynamicBlockReferencePropertyCollection
                    For Each dbrp As DynamicBlockReferenceProperty In drbpc
                        If dbrp.ReadOnly = False Then
                            ' Properties with type code 3 are kept only when their value is not
                            ' -1; every other writable property is added unconditionally.
                            If dbrp.PropertyTypeCode = 3 Then
                                If dbrp.Value <> -1 Then blcoll.Add(New attribMapToFunction With {.attribName = dbrp.PropertyName, .isDynamic = True})

                            Else
                                blcoll.Add(New attribMapToFunction With {.attribName = dbrp.PropertyName, .isDynamic = True})
                            End If
                        End If
                    Next
                    drbpc.Dispose()
                    br.Dispose()
                End If
                'end dynamic block
            End If

            ' Save the changes and dispose of the transaction
            acTrans.Commit()
        End Using
        map.attnameToFormulaList = blcoll
        Return map
    End Function
    Public Shared Function getBlockNames() As List(Of String)
        Dim lista As New List(Of String)


        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        If acCurDb Is Nothing Then
            Return lista    'vraca blank
        End If
        Dim acDoc As Document = Application.DocumentManager.GetDocument(acCurDb)

        Dim ed As Editor = acDoc.Editor
        ' Start a transaction on the active drawing 
        Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
            Dim blkTbl As BlockTable = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)
            For Each tblId As ObjectId In blkTbl
                Dim btr As BlockTableRecord = acTrans.GetObject(tblId, OpenMode.ForRead)

                ' Skips layout records such as model and paper space, as well as anonymous blocks,
                ' so only named user definitions are listed.
                If btr.IsLayout = False AndAlso btr.IsAnonymous = False Then
                    lista.Add(btr.Name)
                End If

            Next

            ' Save the changes and dispose of the transaction
            acTrans.Commit()
        End Using
        Return lista
    End Function

End Class
End Namespace
