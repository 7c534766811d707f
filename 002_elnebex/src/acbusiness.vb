Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime
Imports elnebex.acklase
Imports elnebex.klase

''' <summary>
''' Hands the drawing's events (selection, object changes, drags, commands, drawings opened and
''' closed) to the data of the active drawing.
''' </summary>
Public Class acbusiness

    Public Shared ReadOnly curveType As RXClass = RXObject.GetClass(GetType(Curve))
    Public Shared ReadOnly hatchType As RXClass = RXObject.GetClass(GetType(Hatch))
    Public Shared ReadOnly regionType As RXClass = RXObject.GetClass(GetType(Region))
    Public Shared ReadOnly surfaceType As RXClass = RXObject.GetClass(GetType(Autodesk.AutoCAD.DatabaseServices.Surface))
    Public Shared ReadOnly xlineType As RXClass = RXObject.GetClass(GetType(Xline))

    ''' <summary>
    ''' Listed objects whose values a drag has shown; they are read again when the command ends.
    ''' </summary>
    Private Shared draggedOids As New HashSet(Of ObjectId)

    Private Shared ReadOnly Property data As business.mydataholder1
        Get
            Return mydata1.activeData
        End Get
    End Property

    ''' <summary>
    ''' The list follows the pick-first selection: objects that have a length or an area are added and
    ''' read, and what is not pinned is dropped.
    ''' </summary>
    Public Shared Sub selectionChanged()
        If Core.Application.DocumentManager.MdiActiveDocument Is Nothing Then Exit Sub
        Dim list As acObjectTrackedList4(Of LengthAreaObject) = data.lengthAreaList
        data.removeNonPinned()
        For Each oid As ObjectId In helpers.acTools.get_selected_oids()
            Dim cls As RXClass = oid.ObjectClass
            If Not list.Contains(oid) AndAlso (cls.IsDerivedFrom(curveType) OrElse cls.IsDerivedFrom(hatchType) OrElse
                cls.IsDerivedFrom(regionType) OrElse cls.IsDerivedFrom(surfaceType)) Then
                list.Add(New LengthAreaObject With {.oid = oid})
            End If
        Next
        list.readInitialValues()
        list.resetUI()
    End Sub

    Public Shared Sub ifcontainsDoAction(oid As ObjectId, dbobject As DBObject, action As oidAction)
        data.lengthAreaList.ifcontainsDoAction(oid, dbobject, action)
    End Sub

    ''' <summary>
    ''' A listed object is dragged: the list shows the values of the dragged copy.
    ''' </summary>
    Public Shared Sub directModifyClone(objectid As ObjectId, entity As Entity)
        If data.lengthAreaList.Contains(objectid) Then
            draggedOids.Add(objectid)
            data.lengthAreaList.ifcontainsDoActionClone(objectid, entity)
        End If
    End Sub

    ''' <summary>
    ''' A curve being drawn: its length and area show in the live readout.
    ''' </summary>
    Public Shared Sub directModifyUnknown(entity As Entity)
        Try
            Dim crv As Curve = entity
            Dim length As Double = crv.GetDistanceAtParameter(crv.EndParam) - crv.GetDistanceAtParameter(crv.StartParam)
            data.live.SetValues(length, If(helpers.acTools.isAreaOK(crv), crv.Area, 0))
            data.live.isActive = True
        Catch ex As System.Exception
            data.live.isActive = False
        End Try
    End Sub

    ''' <summary>
    ''' Called as each command ends, is cancelled or fails: the live readout ends, and objects a drag
    ''' showed are read again as the command left them (unchanged after a cancelled drag).
    ''' </summary>
    Public Shared Sub isDirectlyModifyingUnknown(value As Boolean)
        data.live.isActive = value
        If value OrElse draggedOids.Count = 0 Then Exit Sub
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Using trans As OpenCloseTransaction = db.TransactionManager.StartOpenCloseTransaction()
            For Each oid As ObjectId In draggedOids
                If oid.IsValid Then data.lengthAreaList.ifcontainsDoActionClone(oid, trans.GetObject(oid, OpenMode.ForRead))
            Next
            trans.Commit()
        End Using
        draggedOids.Clear()
    End Sub

    ''' <summary>
    ''' Nothing is left to do here: changed objects were read as they closed, dragged ones as the
    ''' command stopped tracking.
    ''' </summary>
    Public Shared Sub CommandEnded(globalCommandName As String)
    End Sub

    ''' <summary>
    ''' First activation of a drawing: its block names are read into its own data, which becomes the
    ''' active data right after.
    ''' </summary>
    Public Shared Sub docInitDataConnect()
        sve.ap.aktivni_podatci.data.blockNameList = New ObservableCollection(Of String)(helpers.acBlock.getBlockNames)
    End Sub

    ''' <summary>
    ''' A drawing closes: no drag is followed any more. Its data is dropped with it; the active data
    ''' may be another drawing's (one closed in the background), so its list is left as it is.
    ''' </summary>
    Public Shared Sub docCloseClean()
        draggedOids.Clear()
    End Sub

    Public Shared Sub docLastOneClosed()
        data.lengthAreaList.Clear()
        data.cumulative.resetVisible()
        data.live.isActive = False
    End Sub

    ''' <summary>
    ''' Another layout is shown: the listed objects are not in it.
    ''' </summary>
    Public Shared Sub clearList()
        data.lengthAreaList.Clear()
    End Sub

    Public Shared Sub showAboutFirstTimeEver()
        sve.ap.writemessage(vbNewLine & "Welcome to " & sve.ap.aktivne_postavke.reg_ime_aplikacije &
            ". Select objects: the palette lists their lengths and areas with totals and formulas, which you can copy," &
            " export, or insert into the drawing as text, a table or blocks." & vbNewLine)
    End Sub

End Class
