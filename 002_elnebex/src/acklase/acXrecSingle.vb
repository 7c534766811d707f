' Binds one object of type T to a single named Xrecord in an entity's extension dictionary and
' stores the object there as XML. connect_Xrecord must run first: it finds the record by name or,
' when asked, creates it. Until a record is connected, saves do nothing and reads return Nothing
' or an empty stream. Saving serializes T to a memory stream and converts the stream to the
' record's result buffer. Reading reverses those steps, and each read clears the isModified flag.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.IO
Imports System.Xml.Serialization
Imports elnebex.helpers


Namespace acklase


    Public Class acXrecSingle(Of T)

        ''' <summary>
        ''' Assigned by connect_Xrecord or the oid setter; stays a null ObjectId until then.
        ''' </summary>
        Private _oid As ObjectId
        Public oidIsConnectedToAcad As Boolean
        ''' <summary>
        ''' Default record name, replaced by the name passed to connect_Xrecord.
        ''' </summary>
        Private _name As String = thisAcApp.xrecAppName
        Private _isundoing As Boolean

        Public Event isUndoingEvent()

        Public Property oid() As Autodesk.AutoCAD.DatabaseServices.ObjectId
            Get
                Return _oid
            End Get
            Set(ByVal value As Autodesk.AutoCAD.DatabaseServices.ObjectId)
                _oid = value
            End Set
        End Property

        Public ReadOnly Property nameXrecord() As String
            Get
                Return _name
            End Get
        End Property
        ''' <summary>
        ''' Backed by _isundoing. Setting it True raises isUndoingEvent, while the reads below reset
        ''' it to False without an event.
        ''' </summary>
        Public Property isModified() As Boolean
            Get
                Return _isundoing
            End Get
            Set(ByVal value As Boolean)
                _isundoing = value
                If value = True Then
                    RaiseEvent isUndoingEvent()
                End If
            End Set
        End Property

        Public Sub connect_Xrecord(owners_oid As ObjectId, trans As Autodesk.AutoCAD.DatabaseServices.Transaction, forceNewIfNotExists As Boolean, newname As String)

            ' Once connected, later calls do nothing, even with another owner or name.
            If oidIsConnectedToAcad = False Then

                _name = newname
                Dim entOwner As Entity = trans.GetObject(owners_oid, OpenMode.ForRead)
                Dim oidcheckIfExists As ObjectId = checkIfExists(entOwner, trans)

                ' An existing record always wins. A new one is created only when
                ' forceNewIfNotExists is True, and otherwise the accessor stays unconnected.
                If oidcheckIfExists.IsValid Then
                    _oid = oidcheckIfExists
                    oidIsConnectedToAcad = True
                ElseIf forceNewIfNotExists Then
                    _oid = createXrecForEntity(entOwner, trans)

                    oidIsConnectedToAcad = True
                End If

            End If

        End Sub

        Private Function checkIfExists(ent As Entity, trans As Autodesk.AutoCAD.DatabaseServices.Transaction) As ObjectId

            ' Returns a null ObjectId when there is no dictionary or no entry, which the caller
            ' detects with IsValid. The lookup uses _name, so the name must be set first.
            checkIfExists = Nothing

            If ent.ExtensionDictionary.IsValid Then

                Dim extdict As DBDictionary = trans.GetObject(ent.ExtensionDictionary, OpenMode.ForRead)

                If extdict.Contains(_name) Then

                    ' Opening the entry as Xrecord makes the cast throw if an entry with this name
                    ' holds another object type.
                    checkIfExists = CType(trans.GetObject(extdict.GetAt(_name), OpenMode.ForRead), Xrecord).ObjectId

                End If

            End If

        End Function

        Private Function createXrecForEntity(ent As Entity, trans As Autodesk.AutoCAD.DatabaseServices.Transaction) As ObjectId

            ' Undo recording is off while the dictionary and record are created, so these
            ' additions are not recorded for undo.
            ent.Database.DisableUndoRecording(True)

            createXrecForEntity = Nothing
            Try

                If ent.ExtensionDictionary.IsNull Then
                    ' The owner arrives opened ForRead from connect_Xrecord, so it must be
                    ' upgraded before a dictionary can be created.
                    ent.UpgradeOpen()
                    ent.CreateExtensionDictionary()
                End If

                Dim extdict As DBDictionary = trans.GetObject(ent.ExtensionDictionary, OpenMode.ForWrite)

                ' The record is added to the dictionary and the transaction before disposal, and
                ' its ObjectId is read while the wrapper is still alive.
                Using acXrecord As New Xrecord

                    extdict.SetAt(_name, acXrecord)
                    trans.AddNewlyCreatedDBObject(acXrecord, True)

                    createXrecForEntity = acXrecord.ObjectId

                End Using

            Finally
                ' Recording is switched back on even when creating the record fails.
                ent.Database.DisableUndoRecording(False)
            End Try

        End Function

        Public Sub SaveDataToXrec(dataobject As T, trans As Autodesk.AutoCAD.DatabaseServices.Transaction)

            SaveStreamToXrec(DataToStream(dataobject), trans)

        End Sub

        Public Function GetDataFromXrec(trans As Autodesk.AutoCAD.DatabaseServices.Transaction) As T
            ' Returns Nothing when unconnected or when the record holds no data, so callers must
            ' substitute a default.
            GetDataFromXrec = Nothing

            If oidIsConnectedToAcad Then

                Dim sr As New XmlSerializer(GetType(T))
                Dim stream As MemoryStream = ReadStreamFromXrec(trans)

                ' A freshly created record has no data, and deserializing an empty stream would
                ' throw, so that case is skipped.
                If stream.Length > 0 Then

                    GetDataFromXrec = sr.Deserialize(stream)

                End If


            End If

        End Function

        ''' <summary>
        ''' Same as the transaction overload but reads from a record the caller already has open.
        ''' </summary>
        Public Function GetDataFromXrec(dbobject As Autodesk.AutoCAD.DatabaseServices.DBObject) As T
            GetDataFromXrec = Nothing

            If oidIsConnectedToAcad Then

                Dim sr As New XmlSerializer(GetType(T))
                Dim stream As MemoryStream = ReadStreamFromXrec(dbobject)

                If stream.Length > 0 Then

                    GetDataFromXrec = sr.Deserialize(stream)

                End If


            End If

        End Function

        Private Function DataToStream(objectToSerializate As T) As MemoryStream

            Dim memstream As New MemoryStream
            Dim xs As New XmlSerializer(GetType(T))

            xs.Serialize(memstream, objectToSerializate)
            ' Rewinds the stream so conversion reads from the first byte.
            memstream.Position = 0

            Return memstream

        End Function

        Public Sub SaveStreamToXrec(memstream As MemoryStream, trans As Autodesk.AutoCAD.DatabaseServices.Transaction)

            ' When unconnected the data is silently dropped. Otherwise the record's whole Data is
            ' replaced.
            If oidIsConnectedToAcad Then

                Dim xrec As Xrecord = trans.GetObject(_oid, OpenMode.ForWrite)
                xrec.Data = StreamToResBuf(memstream)

            End If


        End Sub

        Public Function ReadStreamFromXrec(trans As Autodesk.AutoCAD.DatabaseServices.Transaction) As MemoryStream
            ' Returns an empty stream when unconnected or when the record's Data is Nothing.
            ReadStreamFromXrec = New MemoryStream

            If oidIsConnectedToAcad Then

                Dim xrec As Xrecord = trans.GetObject(_oid, OpenMode.ForRead)
                Dim rb As ResultBuffer = Nothing
                rb = xrec.Data

                If Not rb Is Nothing Then

                    ReadStreamFromXrec = ResBufToStream(rb)

                End If

                isModified = False

            End If


        End Function

        Public Function ReadStreamFromXrec(xrec As Autodesk.AutoCAD.DatabaseServices.DBObject) As MemoryStream
            ReadStreamFromXrec = New MemoryStream

            If oidIsConnectedToAcad Then

                ' The implicit conversion throws if the given object is not an Xrecord.
                Dim xrecord As Xrecord = xrec
                Dim rb As ResultBuffer = Nothing
                rb = xrecord.Data

                If Not rb Is Nothing Then

                    ReadStreamFromXrec = ResBufToStream(rb)

                End If

                isModified = False

            End If


        End Function

    End Class

End Namespace
