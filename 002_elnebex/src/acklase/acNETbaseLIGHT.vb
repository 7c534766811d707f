' Provides an abstract base for objects that mirror an AutoCAD database object, identified by its
' ObjectId and an optional Xrecord ObjectId. Derived classes implement the read and write routines
' against transactions. The base keeps state flags that decide when a re-read or a write is
' requested. It raises PropertyChanged when a request is first set, and it copies named property
' values between the AutoCAD object and two dictionaries by reflection.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports elnebex.acklase.Helpers
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace acklase
''' <summary>
''' Equality and hashing both come only from oid, so two instances that wrap the same ObjectId count
''' as the same item in sets and dictionaries.
''' </summary>
Public MustInherit Class acNETbaseLIGHT
    Implements INotifyPropertyChanged, IEquatable(Of acNETbaseLIGHT)

#Region "DIC proptoread to property + XREC + DB"
    ''' <summary>
    ''' Every read and write routine is left to the derived type, including the transaction,
    ''' DBObject, cloned Entity and Xrecord variants; this base class calls none of them itself.
    ''' </summary>
    Public Overloads MustOverride Sub readInitialValues(ByVal trans As Transaction)
    Public Overloads MustOverride Sub readUpdateValues(ByVal trans As OpenCloseTransaction)
    Public Overloads MustOverride Sub readUpdateValues(ByVal dbobjectAC As DBObject)
    Public Overloads MustOverride Sub readUpdateValuesClone(ByVal dbobjectAC As Entity)
    Public Overloads MustOverride Sub readUpdateValuesXrec(ByVal dbXrec As DBObject)
    Public Overloads MustOverride Sub writeInitializations(ByVal trans As Transaction)
    Public Overloads MustOverride Sub writeValues(ByVal trans As Transaction)
#End Region

#Region "AutoCAD Handle"
    Private _oid As ObjectId
    Property oid As ObjectId
        Get
            Return _oid
        End Get
        Set(value As ObjectId)
            _oid = value
        End Set
    End Property

    Public ReadOnly Property oidString As String
        Get
            ' ObjectId text comes in parentheses, so trimming them turns a text such as
            ' "(2130567800)" into "2130567800".
            Return _oid.ToString.Trim("("c, ")"c)
        End Get
    End Property

    Private _oidXrec As ObjectId
    Property oidXrec As ObjectId
        Get
            Return _oidXrec
        End Get
        Set(value As ObjectId)
            _oidXrec = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty set, so callers can add sub-object ids without a null check unless the
    ''' setter replaces it with Nothing.
    ''' </summary>
    Private _suboids As New HashSet(Of ObjectId)
    Public Property oidsSubobjects As HashSet(Of ObjectId)
        Get
            Return _suboids
        End Get
        Set(value As HashSet(Of ObjectId))
            _suboids = value
        End Set
    End Property
#End Region

#Region "AutoCAD waichman values"
    Private Sub readValuesDIC(ByRef obj As DBObject)
        ' propsToRead.Keys
        Dim keys As List(Of String) = propsToRead.Keys.ToList
        For Each key As String In keys
            ' A key that names no property on obj stores Nothing rather than failing.
            propsToRead(key) = GetPropertyValue(obj, key)
        Next
    End Sub
    Private Sub writeValuesDIC(ByRef obj As DBObject)
        ' Each pending value goes to the property of the same name on obj, converted to that
        ' property's type.
        For Each prop As KeyValuePair(Of String, Object) In propsToWrite
            SetPropertyValue(obj, prop.Key, prop.Value)
        Next
        ' Clearing after the loop means each queued value is applied once; a second call writes
        ' nothing unless new entries are queued.
        propsToWrite.Clear()
    End Sub
#End Region

#Region "elnebex waichman values"
    Private _erased As Boolean
    Property isErased As Boolean
        Get
            Return _erased
        End Get
        Set(value As Boolean)
            _erased = value
        End Set
    End Property

    Private _undoing As Boolean
    Property isUndoing As Boolean
        Get
            Return _undoing
        End Get
        Set(value As Boolean)
            _undoing = value
        End Set
    End Property

    Private _isNewXrec As Boolean
    Property isNewXrec As Boolean
        Get
            Return _isNewXrec
        End Get
        Set(value As Boolean)
            _isNewXrec = value
        End Set
    End Property

    Private _modifiedXrec As Boolean
    Property isModifiedXrec As Boolean
        Get
            Return _modifiedXrec
        End Get
        Set(value As Boolean)
            ' Works like isModified but with its own skip flag, so Xrecord changes and object
            ' changes are suppressed independently.
            If skip_1_reaction_to_modify_Xrec Then
                If value Then
                    skip_1_reaction_to_modify_Xrec = False
                End If
            Else
                _modifiedXrec = value
                If value Then isRequestingUpdateRead = True
            End If

        End Set
    End Property

    Private _modified As Boolean
    Property isModified As Boolean
        Get
            Return _modified
        End Get
        Set(value As Boolean)
            ' While the skip flag is set, one True assignment is swallowed and only clears the
            ' flag, and a False assignment is ignored entirely. With skip True, setting True twice
            ' leaves _modified False after the first set and True after the second, which also
            ' requests a read.
            If skip_1_reaction_to_modify Then
                If value Then
                    skip_1_reaction_to_modify = False
                End If
            Else
                _modified = value
                ' A read request is only raised here, never withdrawn; setting False leaves
                ' isRequestingUpdateRead as it was.
                If value Then isRequestingUpdateRead = True
            End If

        End Set
    End Property

    Private _selected As Boolean
    Property isSelected As Boolean
        Get
            Return _selected
        End Get
        Set(value As Boolean)
            _selected = value
        End Set
    End Property

    Private _expanded As Boolean
    Public Property isExpanded As Boolean
        Get
            Return _expanded
        End Get
        Set(value As Boolean)
            _expanded = value
        End Set
    End Property

    Private _write_initialised As Boolean
    Public Property isWriteInitialized As Boolean
        Get
            Return _write_initialised
        End Get
        Set(value As Boolean)
            _write_initialised = value
        End Set
    End Property

    Private _read_initialised As Boolean
    Public Property isReadInitialized As Boolean
        Get
            Return _read_initialised
        End Get
        Set(value As Boolean)
            _read_initialised = value
        End Set
    End Property

    Private _isRequestingUpdateRead As Boolean
    Public Property isRequestingUpdateRead As Boolean
        Get
            Return _isRequestingUpdateRead
        End Get
        Set(value As Boolean)
            Dim old As Boolean = _isRequestingUpdateRead
            _isRequestingUpdateRead = value
            ' The event fires only on a False to True change, so repeated True assignments notify
            ' once until something resets the flag to False. The PropertyName carries the
            ' RequestType value instead of this property's name.
            If value And Not old Then
                OnPropertyChanged(New PropertyChangedEventArgs(RequestType.Read))
            End If
        End Set
    End Property

    Private _isRequestingWrite As Boolean
    Public Property isRequestingWrite As Boolean
        Get
            Return _isRequestingWrite
        End Get
        Set(value As Boolean)
            Dim old As Boolean = _isRequestingWrite
            _isRequestingWrite = value
            ' Same edge rule as the read request: only a False to True change notifies listeners.
            If value And Not old Then
                OnPropertyChanged(New PropertyChangedEventArgs(RequestType.Write))
            End If
        End Set
    End Property

    Private _isNETmodified As Boolean
    Public Property isModifiedNET As Boolean
        Get
            Return _isNETmodified
        End Get
        Set(value As Boolean)
            _isNETmodified = value
        End Set
    End Property

#Region "UI update with incoming change from AutoCAD"
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#End Region

#Region "Readed finished"
    Event readIsFinished()
    ''' <summary>
    ''' Raises readIsFinished for whoever signals that a read has completed; nothing in this class
    ''' calls it.
    ''' </summary>
    Sub readFinished()
        RaiseEvent readIsFinished()
    End Sub
#End Region

#Region "compare"
    Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs)
        ' PropertyChangedEvent is the hidden backing field of the PropertyChanged event, so the
        ' check tests whether any handler is attached.
        If PropertyChangedEvent IsNot Nothing Then
            RaiseEvent PropertyChanged(Me, e)
        End If
    End Sub
    Public Overloads Function Equals(ByVal other As acNETbaseLIGHT) As Boolean Implements IEquatable(Of acNETbaseLIGHT).Equals
        ' Only the ObjectId is compared; every other field, flag and dictionary is ignored.
        If oid = other.oid Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The same identity for collections of a derived type, whose default comparer calls this.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return TypeOf obj Is acNETbaseLIGHT AndAlso Equals(DirectCast(obj, acNETbaseLIGHT))
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Matches Equals by hashing oid, so oid should not change while the instance sits in a
        ' hashed collection.
        Return oid.GetHashCode
    End Function
#End Region

#Region "elnebex dictionary"
    ''' <summary>
    ''' Keys are property names on the AutoCAD object and their values are filled by the read step.
    ''' XmlIgnore keeps both dictionaries out of XML serialization.
    ''' </summary>
    <XmlIgnore()> Public propsToRead As New Dictionary(Of String, Object)
    <XmlIgnore()> Public propsToWrite As New Dictionary(Of String, Object)
#End Region

#Region "get property when passing property name"
    Private Sub SetPropertyValue(ByVal model As Object, ByVal propertyName As String, ByVal value As Object)
        Dim prop As System.Reflection.PropertyInfo = model.[GetType]().GetProperty(propertyName)
        ' Convert.ChangeType adapts the stored value to the property's declared type, so an
        ' Integer 5 written to a Double property arrives as 5.0. A name with no matching property
        ' fails here instead of being skipped.
        model.[GetType]().GetProperty(propertyName).SetValue(model, Convert.ChangeType(value, prop.PropertyType), Nothing)
    End Sub

    Private Function GetPropertyValue(ByVal model As Object, ByVal propertyName As String) As Object
        Dim prop As System.Reflection.PropertyInfo = model.[GetType]().GetProperty(propertyName)
        ' A missing property is reported as Nothing so a read loop can continue over names the
        ' object lacks.
        If prop Is Nothing Then
            Return Nothing
        Else
            Return Convert.ChangeType(model.[GetType]().GetProperty(propertyName).GetValue(model, Nothing), prop.PropertyType)
        End If

    End Function

#End Region

#Region "helper property isModifiedNET"
    ''' <summary>
    ''' Setting one of these to True makes the next True assignment to isModified or isModifiedXrec,
    ''' respectively, be ignored once. The flag then clears itself.
    ''' </summary>
    Public skip_1_reaction_to_modify As Boolean
    Public skip_1_reaction_to_modify_Xrec As Boolean
#End Region
End Class
End Namespace
