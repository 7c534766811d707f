' Watches drawing changes through AutoCAD overrules and reports each event to
' acbusiness.ifcontainsDoAction or to its direct-modify methods. The overrule classes are nested
' inside the tracker, so they can call its private shared add methods. Each overrule is a
' singleton whose Start and Stop are made idempotent by a private _overruling flag.
' entGetCloneOidOverrule and entMoveOverrule share state through clonedOid. When a curve is cloned
' for dragging, its id is stored until the application next goes idle, and meanwhile every drag
' redraw of the temporary copy is credited to that id. Copies dragged with no known source are
' reported only when trackThisCommand is True.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface

Namespace aplikacija_dll
Public Class acObjModifyOverruleTracker


    ''' <summary>
    ''' Set by CloneMeForDragging and cleared at the next Idle; a null value means no dragged source
    ''' is currently known.
    ''' </summary>
    Public Shared clonedOid As ObjectId

    Shared _waitingRead As Boolean

    Private Shared _modified As List(Of ObjectId)
    Private Shared _erased As List(Of ObjectId)
    Private Shared _unerased As List(Of ObjectId)
    Private Shared _xrecs As List(Of ObjectId)

    Private Shared _trackthiscommand As Boolean
    ''' <summary>
    ''' Read by entMoveOverrule to decide whether a dragged copy with no known source is reported as
    ''' unknown.
    ''' </summary>
    Public Shared Property trackThisCommand As Boolean
        Get
            Return _trackthiscommand
        End Get
        Set(value As Boolean)
            _trackthiscommand = value
        End Set
    End Property

    Private Shared Sub addModified(dbobject As DBObject)
        acbusiness.ifcontainsDoAction(dbobject.ObjectId, dbobject, acklase.oidAction.isModified)
    End Sub

    Private Shared Sub addErased(dbobject As DBObject)
        acbusiness.ifcontainsDoAction(dbobject.ObjectId, dbobject, acklase.oidAction.isErased)
    End Sub

    Private Shared Sub addUnErased(dbobject As DBObject)
        acbusiness.ifcontainsDoAction(dbobject.ObjectId, dbobject, acklase.oidAction.isUnErased)
    End Sub

    Private Shared Sub addXrec(dbobject As DBObject)
        acbusiness.ifcontainsDoAction(dbobject.ObjectId, dbobject, acklase.oidAction.isXrecModified)
    End Sub

    Private Shared Sub directModifyClone(objectid As ObjectId, entity As Entity)
        acbusiness.directModifyClone(objectid, entity)
    End Sub

    Private Shared Sub directModifyUnknown(entity As Entity)
        acbusiness.directModifyUnknown(entity)
    End Sub

    ''' <summary>
    ''' startOverruleAll turns on every overrule. The Track pair turns on only the two drag-related
    ''' overrules, for cases that need the drag source tracked without reporting modifications,
    ''' erasures or Xrecord changes.
    ''' </summary>
    Public Class overruledriver
        Public Shared Sub startOverruleAll()
            entErasedOverrule.Instance.StartOverrule()
            entModifiedOverrule.Instance.StartOverrule()
            entGetCloneOidOverrule.Instance.StartOverrule()
            entMoveOverrule.Instance.StartOverrule()
            xrecModifiedOverrule.Instance.StartOverrule()
        End Sub

        Public Shared Sub stopOverruleAll()
            entErasedOverrule.Instance.StopOverrule()
            entModifiedOverrule.Instance.StopOverrule()
            entGetCloneOidOverrule.Instance.StopOverrule()
            entMoveOverrule.Instance.StopOverrule()
            xrecModifiedOverrule.Instance.StopOverrule()
        End Sub

        Public Shared Sub startOverruleTrack()
            entGetCloneOidOverrule.Instance.StartOverrule()
            entMoveOverrule.Instance.StartOverrule()
        End Sub

        Public Shared Sub stopOverruleTrack()
            entGetCloneOidOverrule.Instance.StopOverrule()
            entMoveOverrule.Instance.StopOverrule()
        End Sub

    End Class

    Public Class entModifiedOverrule
        Inherits ObjectOverrule

        Private Shared _instance As New entModifiedOverrule()
        Private _overruling As Boolean

        Public Shared ReadOnly Property Instance() As entModifiedOverrule
            Get
                Return _instance
            End Get
        End Property

        Public Sub StartOverrule()
            If Not _overruling Then
                ' The third argument adds this overrule alongside any others registered for the
                ' class. Setting the global Overruling switch is needed for overrules to run at
                ' all. StopOverrule removes this overrule but leaves that switch as it is.
                Overrule.AddOverrule(RXObject.GetClass(GetType(Entity)), Me, True)
                Overrule.Overruling = True
                _overruling = True
            End If
        End Sub

        Public Sub StopOverrule()
            If _overruling Then
                Overrule.RemoveOverrule(RXObject.GetClass(GetType(Entity)), Me)
                _overruling = False
            End If
        End Sub

        ''' <summary>
        ''' Runs whenever any entity is closed. Only entities with IsModified set are reported. An
        ''' erased entity is reported both as modified and as erased, because erasure shows up here
        ''' and not in entErasedOverrule.
        ''' </summary>
        Public Overrides Sub Close(dbObject As DBObject)

            If dbObject.IsModified = True Then
                addModified(dbObject)
                If dbObject.IsErased = True Then addErased(dbObject)
            End If

            MyBase.Close(dbObject)
        End Sub

    End Class

    Public Class entErasedOverrule
        Inherits ObjectOverrule

        Private Shared _instance As New entErasedOverrule()
        Private _overruling As Boolean

        Public Shared ReadOnly Property Instance() As entErasedOverrule
            Get
                Return _instance
            End Get
        End Property

        Public Sub StartOverrule()
            If Not _overruling Then
                Overrule.AddOverrule(RXObject.GetClass(GetType(Entity)), Me, True)
                Overrule.Overruling = True
                _overruling = True
            End If
        End Sub

        Public Sub StopOverrule()
            If _overruling Then
                Overrule.RemoveOverrule(RXObject.GetClass(GetType(Entity)), Me)
                _overruling = False
            End If
        End Sub

        ''' <summary>
        ''' The base Erase runs first, so the state is already changed when it is reported. Only
        ''' unerasing is reported here; erasing is caught at Close by entModifiedOverrule.
        ''' </summary>
        Public Overrides Sub [Erase](dbObject As DBObject, erasing As Boolean)
            MyBase.Erase(dbObject, erasing)
            If erasing = False Then addUnErased(dbObject)

        End Sub

    End Class

    Public Class entMoveOverrule
        Inherits DrawableOverrule

        Private Shared _instance As New entMoveOverrule
        Private _overruling As Boolean

        Dim counter As Integer = 0

        Public Shared ReadOnly Property Instance() As entMoveOverrule
            Get
                Return _instance
            End Get
        End Property

        Public Sub StartOverrule()
            If Not _overruling Then
                Overrule.AddOverrule(RXObject.GetClass(GetType(Curve)), Me, True)
                Overrule.Overruling = True
                _overruling = True
            End If
        End Sub

        Public Sub StopOverrule()
            If _overruling Then
                Overrule.RemoveOverrule(RXObject.GetClass(GetType(Curve)), Me)
                _overruling = False

            End If
        End Sub

        ''' <summary>
        ''' During a drag, AutoCAD draws temporary copies that have no ObjectId. For example, if
        ''' curve A was cloned, clonedOid holds A, and every drag redraw calls directModifyClone
        ''' with A and the copy. If no clone was seen, the copy goes to directModifyUnknown only
        ''' when trackThisCommand is True. Curves using the ACAD_DYNDIM_LINETYPE linetype are
        ''' skipped.
        ''' </summary>
        Public Overrides Function WorldDraw(ByVal drawable As Drawable, wd As WorldDraw) As Boolean
            If wd.IsDragging = True Then
                Dim myent As Entity = DirectCast(drawable, Entity)
                If myent.ObjectId.IsNull = True AndAlso myent.Linetype <> "ACAD_DYNDIM_LINETYPE" Then
                    If clonedOid <> Nothing Then
                        directModifyClone(clonedOid, myent)
                    ElseIf trackThisCommand = True Then
                        directModifyUnknown(myent)
                    End If
                End If
            End If
            Return MyBase.WorldDraw(drawable, wd)
        End Function

    End Class

    Public Class xrecModifiedOverrule
        Inherits ObjectOverrule

        Private Shared _instance As New xrecModifiedOverrule()
        Private _overruling As Boolean

        Public Shared ReadOnly Property Instance() As xrecModifiedOverrule
            Get
                Return _instance
            End Get
        End Property

        Public Sub StartOverrule()
            If Not _overruling Then
                Overrule.AddOverrule(RXObject.GetClass(GetType(Xrecord)), Me, True)
                Overrule.Overruling = True
                _overruling = True
            End If
        End Sub

        Public Sub StopOverrule()
            If _overruling Then
                Overrule.RemoveOverrule(RXObject.GetClass(GetType(Xrecord)), Me)
                _overruling = False
            End If
        End Sub

        ''' <summary>
        ''' Fires for every Xrecord close; only modified records are passed on, with the action
        ''' isXrecModified.
        ''' </summary>
        Public Overrides Sub Close(dbObject As DBObject)

            If dbObject.IsModified = True Then
                addXrec(dbObject)
            End If

            MyBase.Close(dbObject)
        End Sub

    End Class

    Public Class entGetCloneOidOverrule
        Inherits TransformOverrule
        Private Shared _instance As New entGetCloneOidOverrule()
        Private _overruling As Boolean
        Private _iswaitingidle As Boolean

        Public Shared ReadOnly Property Instance() As entGetCloneOidOverrule
            Get
                Return _instance
            End Get
        End Property

        Public Sub StartOverrule()
            If Not _overruling Then
                Overrule.AddOverrule(RXObject.GetClass(GetType(Curve)), Me, True)
                Overrule.Overruling = True
                _overruling = True
            End If
        End Sub

        Public Sub StopOverrule()
            If _overruling Then
                Overrule.RemoveOverrule(RXObject.GetClass(GetType(Curve)), Me)
                _overruling = False
            End If
        End Sub

        ''' <summary>
        ''' Records which curve is being cloned, so that entMoveOverrule can link the drag graphics
        ''' back to it, then keeps the base behaviour.
        ''' </summary>
        Public Overrides Function CloneMeForDragging(ByVal entity As Entity) As Boolean
            clonedOid = entity.ObjectId
            clonedNow()
            Return MyBase.CloneMeForDragging(entity)
        End Function

        ''' <summary>
        ''' The flag ensures that at most one Idle handler is attached, even though
        ''' CloneMeForDragging may run many times before the application goes idle.
        ''' </summary>
        Private Sub clonedNow()
            If _iswaitingidle = True Then Exit Sub
            _iswaitingidle = True
            AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf cloneApplication_Idle
        End Sub

        ''' <summary>
        ''' Unhooks itself after one run, so clonedOid lives from the clone until the first idle
        ''' moment. After that, drags with no source fall through to the unknown path.
        ''' </summary>
        Private Sub cloneApplication_Idle(sender As Object, e As EventArgs)
            clonedOid = Nothing
            RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf cloneApplication_Idle
            _iswaitingidle = False
        End Sub
    End Class

End Class
End Namespace
