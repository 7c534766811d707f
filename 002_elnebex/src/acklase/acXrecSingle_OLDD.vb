' Keeps one object of type T as XML inside an Xrecord stored in an entity's extension dictionary
' under a given name. connect_Xrecord must be called first: it finds the record, or creates one
' when asked, and subscribes to the record's ModifyUndone. Until the record is connected,
' SaveDataToXrec does nothing, GetDataFromXrec returns Nothing and ReadStreamFromXrec returns an
' empty stream. An undo of the record sets isUndoing and raises isUndoingEvent. Reading the record
' clears the flag, so the next undo is reported again.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.GraphicsInterface
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Windows
Imports System.IO

Namespace acklase
Public Class acXrecSingle_OLDD(Of T)
    ''' <summary>
    ''' Id of the connected Xrecord; it has meaning only after connect_Xrecord has found or created
    ''' the record.
    ''' </summary>
    Private oid As ObjectId
    ''' <summary>
    ''' Guards both the event subscription and every read and write, so that no handler is attached
    ''' twice and no call touches an unknown id.
    ''' </summary>
    Public oidIsConnectedToAcad As Boolean
    ''' <summary>
    ''' Default key in the extension dictionary; connect_Xrecord replaces it with the name it is
    ''' given.
    ''' </summary>
    Private _name As String = thisAcApp.xrecAppName
    Private _isundoing As Boolean

#Region "events"
    Public Event isUndoingEvent()
#End Region

#Region "props"

    Public ReadOnly Property nameXrecord() As String
        Get
            Return _name
        End Get
    End Property

    Property isUndoing As Boolean
        Get
            Return _isundoing
        End Get
        Set(ByVal value As Boolean)
            _isundoing = value
            ' Raised each time True is assigned, but handler_objModifyUndone assigns True only when
            ' the flag is False.
            If value = True Then RaiseEvent isUndoingEvent()
        End Set
    End Property

#End Region

#Region "funcs"

    ''' <summary>
    ''' Opens the record with erased objects allowed and changes the subscription only when the flag
    ''' differs from the request. Calling it twice with True therefore still attaches one handler.
    ''' </summary>
    Private Sub register_oid_events(trans As Transaction, on_off As Boolean)
        Dim dbobj As DBObject = trans.GetObject(oid, OpenMode.ForRead, True)

        Select Case on_off
            Case True
                If oidIsConnectedToAcad = False Then
                    AddHandler dbobj.ModifyUndone, AddressOf handler_objModifyUndone
                    oidIsConnectedToAcad = True
                End If
            Case False
                If oidIsConnectedToAcad = True Then
                    RemoveHandler dbobj.ModifyUndone, AddressOf handler_objModifyUndone
                    oidIsConnectedToAcad = False
                End If
        End Select
    End Sub

    Public Sub disconnect_Xrecord(trans As Transaction)
        If oidIsConnectedToAcad = False Then Exit Sub
        register_oid_events(trans, False)
    End Sub

    ''' <summary>
    ''' The first undo sets the flag and raises isUndoingEvent. Further undos are ignored until
    ''' ReadStreamFromXrec sets the flag back to False.
    ''' </summary>
    Private Sub handler_objModifyUndone(o As Object, e As EventArgs)
        If isUndoing = True Then
            Exit Sub
        Else
            isUndoing = True
        End If
    End Sub

    ''' <summary>
    ''' If the record does not exist and forceNewIfNotExists is False, the object stays disconnected
    ''' and oid keeps its old value. The name is set before the lookup, so the search uses newname.
    ''' </summary>
    Sub connect_Xrecord(owners_oid As ObjectId, trans As Transaction, forceNewIfNotExists As Boolean, newname As String)
        If oidIsConnectedToAcad = True Then Exit Sub
        _name = newname

        Dim existingId As ObjectId
        Dim ent As Entity = trans.GetObject(owners_oid, OpenMode.ForRead)

        existingId = checkIfExists(ent, trans)
        If existingId.IsValid = True Then
            oid = existingId

            register_oid_events(trans, True)

            Exit Sub
        End If

        If forceNewIfNotExists = True Then
            oid = createXrecForEntity(ent, trans)
            register_oid_events(trans, True)
        End If

    End Sub

    ''' <summary>
    ''' Returns a null id when the entity has no extension dictionary or no entry under _name; the
    ''' caller checks IsValid. An entry under that name that is not an Xrecord makes the cast throw.
    ''' </summary>
    Private Function checkIfExists(ent As Entity, trans As Transaction) As ObjectId
        checkIfExists = Nothing

        If ent.ExtensionDictionary.IsValid = False Then Exit Function
        Dim dic As DBDictionary = trans.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)

        If dic.Contains(_name) = False Then
            Return Nothing
        Else
            Return CType(trans.GetObject(dic.GetAt(_name), OpenMode.ForRead), Xrecord).ObjectId
        End If
    End Function

    ''' <summary>
    ''' Undo recording is off while the dictionary and record are created, so an undo does not
    ''' remove them. The entity comes in open for read, so UpgradeOpen is needed before the
    ''' dictionary can be created.
    ''' </summary>
    Private Function createXrecForEntity(ent As Entity, trans As Transaction) As ObjectId
        ent.Database.DisableUndoRecording(True)
        Dim return_objid As ObjectId = Nothing
        Try
            If ent.ExtensionDictionary.IsNull = True Then
                ent.UpgradeOpen()
                ent.CreateExtensionDictionary()
            End If

            Dim dic As DBDictionary = trans.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)
            Using xr As New Xrecord
                dic.SetAt(_name, xr)
                trans.AddNewlyCreatedDBObject(xr, True)

                return_objid = xr.ObjectId
            End Using
        Finally
            ' Recording is switched back on even when creating the record fails.
            ent.Database.DisableUndoRecording(False)
        End Try

        Return return_objid
    End Function

    Public Sub SaveDataToXrec(dataobject As T, trans As Transaction)
        SaveStreamToXrec(DataToStream(dataobject), trans)
    End Sub

    ''' <summary>
    ''' An empty stream, meaning the record has no data, leaves data at its default, so Nothing is
    ''' returned. Reading also clears isUndoing through ReadStreamFromXrec.
    ''' </summary>
    Public Function GetDataFromXrec(trans As Transaction) As T
        If oidIsConnectedToAcad = False Then Return Nothing

        Dim serializator As New XmlSerializer(GetType(T))
        Dim objstream As MemoryStream = ReadStreamFromXrec(trans)
        Dim data As T

        If objstream.Length > 0 Then
            data = serializator.Deserialize(objstream)
        End If

        Return data

    End Function

    Private Function DataToStream(objectToSerializate As T) As MemoryStream
        Dim memstr As New MemoryStream
        Dim serializator As New XmlSerializer(GetType(T))
        serializator.Serialize(memstr, objectToSerializate)
        ' Rewound so that whatever reads it next starts at the first byte of the XML.
        memstr.Position = 0

        Return memstr
    End Function

    ''' <summary>
    ''' Replaces the record's whole Data with the contents of the stream, and opens the record for
    ''' write inside the caller's transaction.
    ''' </summary>
    Public Sub SaveStreamToXrec(ByVal memstream As MemoryStream, trans As Transaction)

        If oidIsConnectedToAcad = False Then Exit Sub

        With CType(trans.GetObject(oid, OpenMode.ForWrite), Xrecord)
            .Data = helpers.acTools.StreamToResBuf(memstream)
        End With
    End Sub

    Function ReadStreamFromXrec(trans As Transaction) As MemoryStream
        Dim memstream As New MemoryStream

        If oidIsConnectedToAcad = True Then
            With CType(trans.GetObject(oid, OpenMode.ForRead), Xrecord)
                Dim rbuf As ResultBuffer = Nothing
                rbuf = .Data

                If rbuf Is Nothing = False Then memstream = helpers.acTools.ResBufToStream(rbuf)
            End With

            ' Clearing the flag only after a successful read re-arms handler_objModifyUndone for
            ' the next undo.
            isUndoing = False
        End If

        Return memstream

    End Function

#End Region

End Class

End Namespace
