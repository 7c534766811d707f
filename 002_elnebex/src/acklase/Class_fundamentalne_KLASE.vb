' Reads the area and length of a drawing entity and keeps a small serialized record in an Xrecord
' attached to that entity. jednostavne_povrsine2 first sorts the entity's runtime class into
' curve, hatch, region or surface. That class then decides how readAreaLength or readUpdateValues
' gets the numbers. The LocalStorage record is loaded through an acXrecSingle during the initial
' read, but that read never creates a record. writeInitializations creates the record on first
' write, and writeValues then serializes the record into it. curveExtraInfo intersects a curve
' with itself and with its start-to-end chord, and the resulting counts decide whether the curve's
' enclosed area or a region built from it is meaningful.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices
Imports System.ComponentModel
Imports elnebex.helpers
Imports System.Xml.Serialization
Imports elnebex.acklase
Imports Autodesk.AutoCAD.Geometry


Namespace acklase

    ''' <summary>
    ''' The starting class for calculations of length and area; substitutes jednostavne_površine
    ''' </summary>
    ''' <remarks>You can assume that most of thi class is copied from jednostavne_površine acad free object. </remarks>
    Public Class jednostavne_povrsine2
        Inherits acNETbaseLIGHT
        Implements System.IEquatable(Of elnebex.acklase.jednostavne_povrsine2)

        ''' <summary>
        ''' Length read from the entity; stays 0 after a failed read and is exposed through duljina.
        ''' </summary>
        Public _duljina As Double
        Public _area As Double
        Private _entityclass As Integer
        Private _hasReadError As Boolean
        Private _areaNotDirectlyRead As Boolean

        ''' <summary>
        ''' Replaced as a whole on every Xrecord read, and set to a fresh instance when the record
        ''' is absent or empty, so it is not Nothing after any read.
        ''' </summary>
        Private localDataStorage1 As New LocalStorage
        Public Class LocalStorage
            Public probni As String
            Public probni2 As String
        End Class
        ''' <summary>
        ''' One accessor per object; it stays unconnected until readInitialValues or
        ''' writeInitializations calls connect_Xrecord.
        ''' </summary>
        Private xrec As New acXrecSingle(Of LocalStorage)

        Public Property xrecName() As String
            Get
                Return localDataStorage1.probni
            End Get
            Set(ByVal value As String)
                ' Changing the stored name flags isRequestingWrite so the next writeValues
                ' persists the record.
                localDataStorage1.probni = value
                Me.isRequestingWrite = True
            End Set
        End Property
        Public Property entityclass As Integer
            Get
                Return _entityclass
            End Get
            Set(value As Integer)
                _entityclass = value
            End Set
        End Property
        Public ReadOnly Property objClass As String
            Get
                ' Uses the runtime class carried by the ObjectId, so no transaction is needed.
                Return oid.ObjectClass.Name
            End Get
        End Property
        Public Property hasReadError() As Boolean
            Get
                Return _hasReadError
            End Get
            Set(ByVal value As Boolean)
                _hasReadError = value
                ' readAreaLength clears _hasReadError through the field, so only changes made
                ' through this setter raise PropertyChanged.
                Me.OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("hasReadError"))
            End Set
        End Property
        Public Property areaNotDirectlyRead() As Boolean
            Get
                Return _areaNotDirectlyRead
            End Get
            Set(ByVal value As Boolean)
                _areaNotDirectlyRead = value
                Me.OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("areaNotDirectlyRead"))
            End Set
        End Property
        Public ReadOnly Property duljina() As Double
            Get
                Return _duljina
            End Get
        End Property
        Public ReadOnly Property povrsina() As Double
            Get
                Return _area
            End Get
        End Property

        Public Overrides Sub readInitialValues(ByVal trans As Transaction)

            ' Nothing for an Integer is 0, so the entity is classified only while no class has
            ' been assigned. If a class matches several checks below, the last match wins.
            If entityclass = Nothing Then
                If oid.ObjectClass.IsDerivedFrom(acbusiness.curveType) Then
                    entityclass = entClass.curve
                End If
                If oid.ObjectClass.IsDerivedFrom(acbusiness.hatchType) Then
                    entityclass = entClass.hatch
                End If
                If oid.ObjectClass.IsDerivedFrom(acbusiness.regionType) Then
                    entityclass = entClass.region
                End If
                If oid.ObjectClass.IsDerivedFrom(acbusiness.surfaceType) Then
                    entityclass = entClass.surface
                End If
            End If

            ' If the entity cannot be opened, only a message is shown, and isReadInitialized stays
            ' False.
            Dim ent As Entity = trans.GetObject(oid, OpenMode.ForRead)

            If ent Is Nothing Then
                MsgBox("ent is nothing on init")
            End If

            If Not ent Is Nothing Then

                readAreaLength(ent)

                ' forceNewIfNotExists is False, so reading never adds an Xrecord to the drawing,
                ' and the storage keeps its defaults when none exists.
                xrec.connect_Xrecord(oid, trans, False, thisAcApp.xrecAppName)
                localDataStorage1 = xrec.GetDataFromXrec(trans)
                If localDataStorage1 Is Nothing Then
                    localDataStorage1 = New LocalStorage
                Else
                    ' The Xrecord id is taken only when stored data was actually found.
                    oidXrec = xrec.oid
                End If

                ' The flag is set before readFinished so handlers run with the object already
                ' marked initialized.
                isReadInitialized = True
                Me.readFinished()
            End If

        End Sub
        Public Overrides Sub readUpdateValues(trans As OpenCloseTransaction)

            ' Geometry is reread only when a modification was flagged. The flags below are reset
            ' either way, so a call with nothing modified just signals readFinished.
            If Me.isModified Then

                If Me.isUndoing Then
                    Me.isUndoing = False
                End If

                If hasReadError Then
                    hasReadError = False
                End If

                Dim ent As Entity = trans.GetObject(oid, OpenMode.ForRead)

                readAreaLength(ent)

            End If

            isModified = False
            Me.isRequestingUpdateRead = False
            readFinished()

        End Sub
        Public Overrides Sub readUpdateValues(dbobjectAC As DBObject)

            ' Reads from an object the caller already has open. Both error flags are cleared
            ' first, so they reflect only this read.
            Try
                If hasReadError Then
                    hasReadError = False
                End If
                If areaNotDirectlyRead Then
                    areaNotDirectlyRead = False
                End If

                ' A non-Entity object makes this cast throw, and the Catch then zeroes both
                ' values.
                Dim ent As Entity = CType(dbobjectAC, Entity)

                Select Case entityclass

                    Case = entClass.curve

                        Dim crvent As Curve = ent

                        ' Here an unusable curve area becomes 0 and the object is flagged
                        ' modified. readAreaLength calls GetAreaCom instead.
                        If isAreaOK(crvent) Then
                            _area = crvent.Area
                        Else
                            hasReadError = True

                            _area = 0
                            isModified = True
                        End If

                        ' Length is the distance between the start and end parameters. For
                        ' example, distances of 0 and 12.5 give 12.5, which also covers curves
                        ' whose start parameter is not at distance 0.
                        _duljina = crvent.GetDistanceAtParameter(crvent.EndParam) - crvent.GetDistanceAtParameter(crvent.StartParam)

                    Case = entClass.hatch

                        Dim hatch As Hatch = ent
                        _area = hatch.Area
                        hasReadError = True
                        isModified = True

                    Case = entClass.region

                        Dim reg As Region = ent

                        _area = reg.Area
                        _duljina = reg.Perimeter

                        ' A zero area is treated as a failed read for regions and surfaces.
                        If _area = 0 Then
                            hasReadError = True
                        End If

                    Case = entClass.surface

                        Dim surf As Autodesk.AutoCAD.DatabaseServices.Surface = ent

                        _area = surf.GetArea
                        _duljina = surf.Perimeter
                        If _area = 0 Then
                            hasReadError = True
                        End If

                End Select

            Catch ex As System.Exception

                ' Any exception leaves both measures at 0 with the error flag set, so consumers
                ' never see half-updated values.
                _area = 0
                _duljina = 0
                hasReadError = True

            End Try

            readFinished()

        End Sub
        ''' <summary>
        ''' Path for a cloned entity; it shares readAreaLength with the initial read.
        ''' </summary>
        Public Overrides Sub readUpdateValuesClone(ByVal dbobjectAC As Entity)

            If Me.hasReadError Then
                Me.hasReadError = False
            End If

            readAreaLength(dbobjectAC)
            readFinished()

        End Sub
        ''' <param name="entToRead">That is closed.</param>
        ''' <remarks>Surface,Hatch,Region--> rely on their implementation - additnonal check for zero area?</remarks>
        Private Sub readAreaLength(ByRef entToRead As Entity)

            ' Shared by the initial and clone reads. The error flag is cleared silently at the
            ' start, and only a new error raises PropertyChanged.
            Try
                _hasReadError = False

                Select Case entityclass

                    Case = entClass.curve

                        Dim crvent As Curve = entToRead


                        If isAreaOK(crvent) Then
                            _area = crvent.Area
                        Else
                            hasReadError = True
                            ' When the curve's own area is not trusted, GetAreaCom supplies the
                            ' value and the error flag stays set.
                            _area = GetAreaCom(crvent)
                        End If

                        _duljina = crvent.GetDistanceAtParameter(crvent.EndParam) - crvent.GetDistanceAtParameter(crvent.StartParam)

                    Case = entClass.hatch

                        Dim hatch As Hatch = entToRead
                        ' A zero hatch area counts as a read error, as it does for regions and
                        ' surfaces.
                        _area = hatch.Area
                        If _area = 0 Then
                            hasReadError = True
                        End If

                    Case = entClass.region

                        Dim reg As Region = entToRead

                        _area = reg.Area
                        _duljina = reg.Perimeter

                        If _area = 0 Then
                            hasReadError = True
                        End If

                    Case = entClass.surface

                        Dim surf As Autodesk.AutoCAD.DatabaseServices.Surface = entToRead

                        _area = surf.GetArea
                        _duljina = surf.Perimeter
                        If _area = 0 Then
                            hasReadError = True
                        End If

                End Select

            Catch ex As System.Exception

                _area = 0
                _duljina = 0
                hasReadError = True

            End Try


        End Sub

        'WRITE
        Public Overrides Sub writeInitializations(trans As Transaction)

            ' Only the first write creates or binds the Xrecord. The skip flags make the object
            ' ignore the modify notifications caused by adding the record to its own entity.
            If xrec.oidIsConnectedToAcad = False Then
                skip_1_reaction_to_modify = True
                skip_1_reaction_to_modify_Xrec = True
                xrec.connect_Xrecord(oid, trans, True, thisAcApp.xrecAppName)
                ' isNewXrec marks that the bound record differs from the one known before, such as
                ' a record just created.
                If oidXrec <> xrec.oid Then

                    oidXrec = xrec.oid
                    isNewXrec = True

                End If

            End If

            isWriteInitialized = True

        End Sub
        Public Overrides Sub writeValues(ByVal trans As Transaction)

            ' The skip flags are set before saving so the Xrecord write does not trigger a reread
            ' of this object.
            skip_1_reaction_to_modify = True

            If isWriteInitialized = False Then
                ' Writing without initialization first binds or creates the Xrecord, because
                ' SaveDataToXrec does nothing while unconnected.
                writeInitializations(trans)
            End If

            If isModifiedNET Then
                isModifiedNET = False
            End If

            skip_1_reaction_to_modify_Xrec = True
            ' Serializes the whole LocalStorage and replaces the record's previous contents.
            xrec.SaveDataToXrec(Me.localDataStorage1, trans)
            isModifiedNET = False

            isRequestingWrite = False

        End Sub

        ''' <summary>
        ''' Identity depends only on the entity's ObjectId, matching GetHashCode below, so two
        ''' wrappers of the same entity are equal in hashed collections.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As jednostavne_povrsine2) As Boolean Implements IEquatable(Of jednostavne_povrsine2).Equals

            If other Is Nothing Then

                Equals = False

            Else
                If Me.oid = other.oid Then
                    Equals = True
                Else
                    Equals = False
                End If

            End If

        End Function


        Public Overrides Function GetHashCode() As Integer
            Return Me.oid.GetHashCode
        End Function

        Public Overrides Sub readUpdateValuesXrec(ByVal dbXrec As DBObject)

            ' Reloads storage from an Xrecord object already open, for example after it was
            ' changed in the drawing. An empty record falls back to a fresh LocalStorage.
            localDataStorage1 = xrec.GetDataFromXrec(dbXrec)

            If localDataStorage1 Is Nothing Then
                localDataStorage1 = New LocalStorage
            End If

            isModifiedXrec = False
            readFinished()

        End Sub

    End Class

    ''' <summary>
    ''' Extra data for curves
    ''' </summary>
    ''' <remarks></remarks>
    Public Class curveExtraInfo
        ''' <summary>
        ''' Counts are filled by testcurve and stay 0 until it runs.
        ''' </summary>
        Public Property selfintersections As Integer
        Public Property selfoverlaps As Integer
        Public Property startEndIntersections As Integer
        Public ReadOnly Property isAreaOK As Boolean
            Get
                ' Any overlap rules the area out. Otherwise the chord must meet the curve 0 or 2
                ' times with no self-intersections. For example, counts of 0, 0 and 2 give True,
                ' and 0, 0 and 3 give False.
                If selfoverlaps > 0 Then
                    Return False
                Else
                    If (startEndIntersections = 2 Or startEndIntersections = 0) AndAlso selfintersections = 0 Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End Get
        End Property
        Public ReadOnly Property isLine As Boolean
            Get
                ' True only when all three counts are 0.
                Return startEndIntersections = 0 AndAlso selfintersections = 0 AndAlso selfoverlaps = 0
            End Get
        End Property
        Public ReadOnly Property isRegionOK As Boolean
            Get
                ' Combining the two rules leaves overlaps 0, self-intersections 0 and
                ' startEndIntersections exactly 2.
                Return isAreaOK AndAlso Not isLine
            End Get
        End Property
        ''' <summary>
        ''' Set only when testcurve finds coinciding start and end points, and never reset
        ''' afterwards.
        ''' </summary>
        Private _isEndOnStart As Boolean
        ReadOnly Property isEndOnStart As Boolean
            Get
                Return _isEndOnStart
            End Get
        End Property
        ''' <summary>
        ''' Atomic extension of Curve
        ''' </summary>
        ''' <param name="testcurve">intentionally Curve - base class</param>
        ''' <remarks></remarks>
        Public Sub testcurve(ByVal testcurve As Curve)

            ' Xlines and curves with zero length at the end parameter are skipped, and their
            ' counts keep earlier values.
            If Not testcurve.GetRXClass.IsDerivedFrom(acbusiness.xlineType) Then
                If testcurve.GetDistanceAtParameter(testcurve.EndParam) > 0 Then

                    Dim curveGE As Curve3d = testcurve.GetGeCurve()
                    ' Intersecting the geometric curve with itself, in the curve's plane, counts
                    ' the self-intersections and overlaps.
                    Dim inters As New CurveCurveIntersector3d(curveGE, curveGE, testcurve.GetPlane.Normal)

                    Me.selfintersections = inters.NumberOfIntersectionPoints
                    Me.selfoverlaps = inters.OverlapCount()
                    ' Stays 2 when the start and end points coincide, so a closed curve passes the
                    ' chord test in isAreaOK.
                    Me.startEndIntersections = 2    'def value

                    If testcurve.StartPoint <> testcurve.EndPoint Then
                        ' A temporary Line, never added to the database, supplies the chord
                        ' between the endpoints. It is disposed right after counting.
                        Dim tmpLine As New Line(testcurve.StartPoint, testcurve.EndPoint)
                        Dim tmpLineGE As Curve3d = tmpLine.GetGeCurve()
                        Dim intersectStartEnd As New CurveCurveIntersector3d(curveGE, tmpLineGE, testcurve.GetPlane.Normal)
                        Me.startEndIntersections = intersectStartEnd.NumberOfIntersectionPoints
                        tmpLine.Dispose()
                        tmpLineGE.Dispose()
                        intersectStartEnd.Dispose()
                    Else
                        _isEndOnStart = True
                    End If

                    ' The geometric copies and the intersector are disposed explicitly because
                    ' they are not database-resident.
                    curveGE.Dispose()
                    inters.Dispose()


                End If
            End If

        End Sub
    End Class
End Namespace
