' Keeps wrappers for AutoCAD database objects in a bindable observable collection, indexed by each
' item's ObjectId and by the ObjectId of its xrecord, so that database notifications reach the
' right item. Callers pass database events to ifcontainsDoAction. The first event in a burst
' raises readStart and hooks the Idle event once. On Idle the list rereads items that asked for
' it, raises readFinished, then reports erased and unerased items in batches. Items signal read or
' write requests through PropertyChanged, and with auto-write on, a write request schedules one
' Idle write pass.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices



Namespace acklase
''' <summary>
''' T must be constructible and derive from acNETbaseLIGHT, whose oid, oidXrec, read and write
''' methods and request flags the list calls directly.
''' </summary>
Public Class acObjectTrackedList4(Of T As {New, acNETbaseLIGHT})
    Inherits System.Collections.ObjectModel.ObservableCollection(Of T)
    ''' <summary>
    ''' Primary index by an item's own ObjectId. Erased items stay here while autoRemoveErased is
    ''' False, so they can be restored.
    ''' </summary>
    Private _dictionary As New Generic.Dictionary(Of ObjectId, T)
    ''' <summary>
    ''' Index by xrecord ObjectId, filled by the initial read or when a write creates a new xrecord.
    ''' Only isXrecModified events consult it.
    ''' </summary>
    Private _xrecs As New Generic.Dictionary(Of ObjectId, T)
    ''' <summary>
    ''' Collects erased items during one burst of database events; they are reported and the list is
    ''' emptied on the next Idle.
    ''' </summary>
    Private _erased As New List(Of T)
    Private _unerased As New List(Of T)

    Public Event ErasedObjects(ByVal obj As IEnumerable(Of T))
    Public Event UnErasedObjects(ByVal obj As IEnumerable(Of T))
    Public Event readStart()
    Public Event readFinished()
    Public Event hasBeenNetModified()
    Public Event countChanged()

    ''' <summary>
    ''' Union of the subobject ids of items read by readInitialValues. Remove subtracts all of an
    ''' item's ids, so an id shared with another item leaves the set too.
    ''' </summary>
    Private _oidsSubojects As New HashSet(Of ObjectId)
    Private _oidsSubobjsUpdate As New HashSet(Of ObjectId)

    ''' <summary>
    ''' The field default of True for autoRemoveErased is always replaced by the constructor
    ''' argument.
    ''' </summary>
    Public Sub New(ByVal AutoWriteEnabled As Boolean, autoRemoveErased As Boolean)
        MyBase.New()
        isAutoWriteEnabled = AutoWriteEnabled
        _autoRemoveErased = autoRemoveErased
    End Sub

    Private _autoWriteEnabled As Boolean
    Private _autoRemoveErased As Boolean = True
    Public Property isAutoWriteEnabled As Boolean
        Get
            Return _autoWriteEnabled
        End Get
        Set(value As Boolean)
            _autoWriteEnabled = value
        End Set
    End Property

    Public Property autoRemoveErased As Boolean
        Get
            Return _autoRemoveErased
        End Get
        Set(value As Boolean)
            _autoRemoveErased = value
        End Set
    End Property

    Private _hasAcObjRequestRead As Boolean
    ''' <summary>
    ''' True once any item raised a Read request; cleared when the Idle pass rereads the requesting
    ''' items.
    ''' </summary>
    ReadOnly Property hasObjRequestsRead
        Get
            Return _hasAcObjRequestRead
        End Get
    End Property
    Private _hasNetModifiedObjects As Boolean
    ReadOnly Property hasNetModifiedObjects
        Get
            Return _hasNetModifiedObjects
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh copy, so changing the set does not affect the list.
    ''' </summary>
    ReadOnly Property getObjectIDsHash As HashSet(Of ObjectId)
        Get
            Return New HashSet(Of ObjectId)(_dictionary.Keys)
        End Get
    End Property

    Private _isAcModifyingActive As Boolean
    ReadOnly Property isAcModifyingActive As Boolean
        Get
            Return _isAcModifyingActive
        End Get
    End Property

    Public Function Contains(ObjectId As ObjectId) As Boolean
        Return (_dictionary.ContainsKey(ObjectId))
    End Function
    ''' <summary>
    ''' Returns Nothing when the id is not tracked; the instance created first is never returned.
    ''' </summary>
    Public Function TryGetObject(ObjectId As ObjectId) As T
        Dim obj As New T
        If _dictionary.TryGetValue(ObjectId, obj) Then
            Return obj
        Else
            Return Nothing
        End If
    End Function
#Region "AcadObjectsEvents"
#Region "ObjectEvents"


    ''' <summary>
    ''' Only the first call in a burst raises readStart and hooks Idle, so many events before the
    ''' next Idle yield one readStart/readFinished pair.
    ''' </summary>
    Private Sub informAcIsModifying()
        If Not _isAcModifyingActive Then
            _isAcModifyingActive = True
            RaiseEvent readStart()
            AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf acIdle_when_read_finished
        End If
    End Sub

    ''' <summary>
    ''' Unhooks itself so it runs once per burst. Rereads run before readFinished, then the erased
    ''' and unerased batches go out. Handlers receive the live lists, which are cleared right after,
    ''' so they must copy what they keep. A UI reset pending from Add or Remove is sent only here.
    ''' </summary>
    Private Sub acIdle_when_read_finished(ByVal o As Object, ByVal e As EventArgs)
        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf acIdle_when_read_finished
        _isAcModifyingActive = False
        If _hasAcObjRequestRead Then
            _hasAcObjRequestRead = False
            readUpdateWhoNeeds()
        End If
        RaiseEvent readFinished()
        If _erased.Count > 0 Then
            RaiseEvent ErasedObjects(_erased)
            _erased.Clear()
        End If
        If _unerased.Count > 0 Then
            RaiseEvent UnErasedObjects(_unerased)
            _unerased.Clear()
        End If
        _lastModified = Nothing
        If _resetCountOnIdle Then
            resetUI()
            _resetCountOnIdle = False
        End If
    End Sub


    ''' <summary>
    ''' The lazy query is evaluated inside the transaction that readUpdateValues opens; no readStart
    ''' or readFinished is raised.
    ''' </summary>
    Public Sub readUpdateWhoNeeds()
        readUpdateValues((From i In Items Where i.isRequestingUpdateRead), False)
    End Sub

    ''' <summary>
    ''' Reads from the given entity and raises readFinished at once instead of waiting for Idle;
    ''' untracked ids are ignored.
    ''' </summary>
    Public Sub ifcontainsDoActionClone(oid As ObjectId, entity As Entity)

        If _dictionary.ContainsKey(oid) Then
            _dictionary(oid).readUpdateValuesClone(entity)
            RaiseEvent readFinished()
        End If
    End Sub
    ''' <summary>
    ''' Example: isErased for a tracked id marks the item erased, takes it out of Items and queues
    ''' it in _erased. With autoRemoveErased it also leaves the indexes, so a later isUnErased for
    ''' that id finds nothing and is ignored.
    ''' </summary>
    Public Sub ifcontainsDoAction(oid As ObjectId, dbobject As DBObject, action As oidAction)

        Select Case action
            Case oidAction.isModified
                If _dictionary.ContainsKey(oid) Then
                    informAcIsModifying()
                    _dictionary(oid).readUpdateValues(dbobject)
                End If
            Case oidAction.isErased
                ' The erased case looks up the id of dbobject rather than oid, so dbobject must
                ' not be Nothing here.
                If _dictionary.ContainsKey(dbobject.ObjectId) Then
                    informAcIsModifying()
                    Dim remobj As T = _dictionary(dbobject.ObjectId)
                    remobj.isErased = True
                    Me.Items.Remove(remobj)
                    _erased.Add(remobj)
                    If autoRemoveErased Then
                        ' Remove skips Items because isErased is already True, and only detaches
                        ' the handler and clears the indexes.
                        Me.Remove(remobj)
                    End If
                End If
            Case oidAction.isXrecModified
                If _xrecs.ContainsKey(oid) Then
                    informAcIsModifying()
                    _xrecs(oid).readUpdateValuesXrec(dbobject)
                End If
            Case oidAction.isUnErased
                If _dictionary.ContainsKey(oid) Then
                    informAcIsModifying()
                    Dim remobj As T = _dictionary(oid)
                    remobj.isErased = False
                    ' Appends at the end of Items, not at the item's former position.
                    Me.Items.Add(remobj)
                    _unerased.Add(remobj)
                End If
        End Select
    End Sub

#End Region
#End Region
#Region "Basic adding"
    ''' <summary>
    ''' Hides the base Add and writes to Items directly, so no CollectionChanged is raised until
    ''' resetUI runs, from AddRange or from an Idle pass after a database event.
    ''' </summary>
    Public Sub Add(ByVal item As T)
        If Not item Is Nothing Then
            AddHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ContainedElementChanged)
            ' A duplicate oid throws ArgumentException after the handler was already attached.
            _dictionary.Add(item.oid, item)
            Me.Items.Add(item)
            _resetCountOnIdle = True
        End If
    End Sub
    ''' <summary>
    ''' Detaching with a new delegate works because delegates to the same method and target compare
    ''' equal. An erased item is no longer in Items, so only the indexes are cleared.
    ''' </summary>
    Public Sub Remove(ByVal item As T)
        If Not item Is Nothing Then
            RemoveHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ContainedElementChanged)
            If Not item.isErased Then
                Me.Items.Remove(item)
            End If
            _dictionary.Remove(item.oid)
            If item.oidXrec <> ObjectId.Null Then
                _xrecs.Remove(item.oidXrec)
            End If
            _oidsSubojects.ExceptWith(item.oidsSubobjects)
            _resetCountOnIdle = True
        End If

    End Sub
    ''' <summary>
    ''' One Reset notification follows the whole batch instead of one per item.
    ''' </summary>
    Public Sub AddRange(items As IEnumerable(Of T))
        If items.Count > 0 Then
            For Each i In items
                Add(i)
            Next
            resetUI()
        End If
    End Sub
    Public Sub RemoveRange(items As IEnumerable(Of T))
        If items.Count > 0 Then
            ' ToList copies first, so the sequence may be a query over this list itself.
            For Each i In items.ToList
                Remove(i)
            Next
            resetUI()
        End If
    End Sub

    ''' <summary>
    ''' The index refers to Items, which holds only items that are not erased.
    ''' </summary>
    Public Sub RemoveAt(ByVal index As Integer)
        Dim item As T = Me.Items(index)
        Remove(item)
    End Sub
    Public Sub Clear()
        For Each i As acNETbaseLIGHT In _dictionary.Values
            RemoveHandler i.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ContainedElementChanged)
        Next
        _dictionary.Clear()
        Me.Items.Clear()
        _xrecs.Clear()
        _oidsSubojects = New HashSet(Of ObjectId)
        _erased = New List(Of T)
        _unerased = New List(Of T)
        resetUI()
    End Sub
    Private _resetCountOnIdle As Boolean

    ''' <summary>
    ''' Needed because direct Items changes raise no per-item events; countChanged fires before the
    ''' Reset.
    ''' </summary>
    Public Sub resetUI()
        RaiseEvent countChanged()
        MyBase.OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
    End Sub
#End Region
#Region "ReadAndWrite"
    ''' <summary>
    ''' Does nothing when no item is tracked; otherwise reads inside a committed transaction on the
    ''' working database.
    ''' </summary>
    Public Sub readInitialValues()
        If _dictionary.Count > 0 Then
            Dim db As Database = HostApplicationServices.WorkingDatabase
            Using trans As Transaction = db.TransactionManager.StartTransaction
                readInitialValues(trans)
                trans.Commit()
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Skips items already initialized, so a repeated call reads only newly added ones. Registering
    ''' an xrecord id that is already present throws.
    ''' </summary>
    Public Sub readInitialValues(trans As Transaction)
        RaiseEvent readStart()
        For Each i As T In Items
            If Not i.isReadInitialized Then
                i.readInitialValues(trans)
                _oidsSubojects.UnionWith(i.oidsSubobjects)
                If i.oidXrec <> ObjectId.Null Then
                    _xrecs.Add(i.oidXrec, i)
                End If
            End If
        Next
        RaiseEvent readFinished()
    End Sub


    ''' <summary>
    ''' Any failure, including an untracked id, becomes a SystemException without the original as
    ''' inner exception.
    ''' </summary>
    Public Sub readUpdateValues(ByVal dbobjectAC As DBObject)
        Try
            _dictionary(dbobjectAC.ObjectId).readUpdateValues(dbobjectAC)
            RaiseEvent readFinished()
        Catch
            Throw New SystemException("not exits or read error")
        End Try
    End Sub

    Public Sub readUpdateValuesClone(oid As ObjectId, dbobjectAC As Entity)
        Try
            _dictionary(oid).readUpdateValuesClone(dbobjectAC)
            RaiseEvent readFinished()
        Catch
            Throw New SystemException("not exits or read error")
        End Try
    End Sub
    Public Sub readUpdateValuesAndNotify(items As IEnumerable(Of T), ByVal trans As OpenCloseTransaction)
        RaiseEvent readStart()
        For Each i As T In items
            i.readUpdateValues(trans)
        Next
        RaiseEvent readFinished()
    End Sub

    Public Sub readUpdateValues(items As IEnumerable(Of T), ByVal trans As OpenCloseTransaction)
        For Each i As T In items
            i.readUpdateValues(trans)
        Next

    End Sub
    Private _lastModified As ObjectId
    ''' <summary>
    ''' notifyUI decides whether readStart and readFinished bracket the reads.
    ''' </summary>
    Public Sub readUpdateValues(items As IEnumerable(Of T), notifyUI As Boolean)
        Dim db As Database = HostApplicationServices.WorkingDatabase
        Using trans As OpenCloseTransaction = db.TransactionManager.StartOpenCloseTransaction
            If notifyUI Then
                readUpdateValuesAndNotify(items, trans)
            Else
                readUpdateValues(items, trans)
            End If
            trans.Commit()
        End Using
    End Sub

    ''' <summary>
    ''' Registering a newly created xrecord lets later isXrecModified events reach the item;
    ''' clearing isNewXrec first keeps it from being added twice.
    ''' </summary>
    Public Sub writeValues(items As IEnumerable(Of T), trans As Transaction)
        For Each i As T In items
            i.writeValues(trans)
            If i.isNewXrec Then
                i.isNewXrec = False
                _xrecs.Add(i.oidXrec, i)
            End If
        Next

    End Sub
    ''' <summary>
    ''' Locks the document that owns the working database, because writes from Idle or a modeless
    ''' context need it. The lock is held until the transaction commits.
    ''' </summary>
    Public Sub writeValues(items As IEnumerable(Of T))
        Dim adoc As Document
        Dim db As Database = HostApplicationServices.WorkingDatabase
        adoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.GetDocument(db)
        Using doclock As DocumentLock = adoc.LockDocument()
            Using trans As Transaction = db.TransactionManager.StartTransaction()
                writeValues(items, trans)
                trans.Commit()
            End Using
        End Using
    End Sub
#End Region
    ''' <summary>
    ''' Items raise PropertyChanged with a name matching a RequestType value. A Read request only
    ''' sets a flag, consumed on the next Idle pass after a database event. A Write request goes
    ''' through hasNetChangedObjects. Case 4 is tested first and does nothing.
    ''' </summary>
    Private Sub ContainedElementChanged(ByVal sender_o As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Select Case e.PropertyName
            Case 4
            Case RequestType.Read
                _hasAcObjRequestRead = True
            Case RequestType.Write
                hasNetChangedObjects = True
        End Select
    End Sub

    ''' <summary>
    ''' Only a False-to-True change raises hasBeenNetModified and, with auto-write, hooks one Idle
    ''' write, so repeated requests before Idle cause one write.
    ''' </summary>
    Public Property hasNetChangedObjects As Boolean
        Get
            Return _hasNetModifiedObjects
        End Get
        Set(value As Boolean)
            Dim old As Boolean = _hasNetModifiedObjects
            _hasNetModifiedObjects = value
            If value And (old = False) Then
                RaiseEvent hasBeenNetModified()
                If isAutoWriteEnabled Then
                    AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf acIdle_to_write
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unhooks itself so each scheduled write runs once, writing every item with isRequestingWrite
    ''' set.
    ''' </summary>
    Private Sub acIdle_to_write(ByVal o As Object, ByVal e As EventArgs)
        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf acIdle_to_write
        Dim requestingWrite = (From i In Items Where i.isRequestingWrite)
        Try
            writeValues(requestingWrite)
        Finally
            ' Resetting re-arms the False-to-True change for the next edit, also after a failed write.
            hasNetChangedObjects = False
        End Try
    End Sub

#Region "call objectmethods"
    ''' <summary>
    ''' Looks up a public method by name on the runtime type. A missing name is ignored, and
    ''' callFunction then returns Nothing.
    ''' </summary>
    Private Sub callSub(ByVal inst As T, ByVal name As String, ByVal p As Object())
        Dim met As Reflection.MethodInfo = inst.GetType.GetMethod(name)
        If Not met Is Nothing Then
            met.Invoke(inst, p)
        End If
    End Sub
    Private Function callFunction(ByVal inst As T, ByVal name As String, ByVal p As Object()) As Object
        Dim res As Object = Nothing
        Dim met As Reflection.MethodInfo = inst.GetType.GetMethod(name)
        If Not met Is Nothing Then
            res = met.Invoke(inst, p)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Only p(0) is used as the value, and callGetProperty ignores p; a missing property does
    ''' nothing or yields Nothing.
    ''' </summary>
    Private Sub callSetProperty(ByVal inst As T, ByVal name As String, ByVal p As Object())
        Dim prop As Reflection.PropertyInfo = inst.GetType.GetProperty(name)
        If Not prop Is Nothing Then
            prop.SetValue(inst, p(0), Nothing)
        End If
    End Sub
    Private Function callGetProperty(ByVal inst As T, ByVal name As String, ByVal p As Object()) As Object
        Dim res As Object = Nothing
        Dim prop As Reflection.PropertyInfo = inst.GetType.GetProperty(name)
        If Not prop Is Nothing Then
            res = prop.GetValue(inst, Nothing)
        End If
        Return res
    End Function

#End Region
End Class
End Namespace
