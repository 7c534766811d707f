Imports Autodesk.AutoCAD.Windows
Imports System.IO
Imports System.Collections.ObjectModel
Imports Autodesk.AutoCAD.ApplicationServices

Namespace aplikacija_dll
''' <summary>
''' Keeps one acSingleDoc per open drawing and points aktivni_podatci at the active drawing's data,
''' so the controls always show the data of the drawing in front.
''' </summary>
Public Class aplikacija

    Public aktivni_podatci As podaci
    Public aktivne_postavke As New postavke


    Private files As New Dictionary(Of Document, acSingleDoc)
    Public acOpenFiles As New ObservableCollection(Of String)
    Private _acObjTrack As Boolean

    ''' <summary>
    ''' Shared, so ids never repeat within one session even across instances. The first id issued is
    ''' 51, then 52, and so on. Zero stays free to mean "never scanned".
    ''' </summary>
    Private Shared lastIssuedDataId As Long = 50 ' id je hash da se ne ponavlja unutar jedne sesije, za cache

    Private Shared Function generateNewDataId() As Long
        ' id je hash za cache, prosti je da broji a ne generira random, je UIDovi nisu potrebni.
        lastIssuedDataId += 1
        Return lastIssuedDataId
    End Function

    ''' <summary>
    ''' Handlers are attached before the existing drawings are listed. doc_rotation is called by
    ''' hand because no DocumentActivated event comes for a drawing that is already active.
    ''' </summary>
    Private Sub start()
        ' stvarno pokretanje aplikacije

        AddHandler Application.DocumentManager.DocumentActivated, New DocumentCollectionEventHandler(AddressOf active_doc_changed)
        AddHandler Application.DocumentManager.DocumentToBeDestroyed, New DocumentCollectionEventHandler(AddressOf one_doc_removed)


        AddHandler Application.SystemVariableChanged, AddressOf variableChanged

        initAddAllDocs()
        checkTheme()

        If Application.DocumentManager.MdiActiveDocument IsNot Nothing Then doc_rotation(Application.DocumentManager.MdiActiveDocument)

        ' All overrules are started but tracking is switched off at once, which matches
        ' _acObjTrack starting False. The palette's Show state turns tracking on.
        acObjModifyOverruleTracker.overruledriver.startOverruleAll()
        acObjModifyOverruleTracker.overruledriver.stopOverruleTrack()
        Me.isLoaded = True
    End Sub

    Public Sub show()
        ' ulazna tocka na zapocinjanje aplikacije i aktivaciju palete
        If Not Me.isLoaded Then
            ' The palette reads its title and id from aktivne_postavke when it is built, so isFree
            ' must be set before the first show.
            sve.pal = New paleta1 ' napravi paletu

            start() ' pokreni program

        End If

        ' Runs on every show, not only the first.
        elnebex.business.apprun.start()

        sve.pal.vidljivost = True
    End Sub

    Public Sub writemessage(text As String)
        If Application.DocumentManager.MdiActiveDocument IsNot Nothing Then Application.DocumentManager.MdiActiveDocument.Editor.WriteMessage(text)
    End Sub

    Private Sub refresh_display_controls()
        ' prikazi novi sadrzaj na kontrolama za nove klase/aktivne podatke
        elnebex.business.apprun.reconnect(sve.ap.aktivni_podatci.data)
        back_to_doc()
    End Sub

    'OPEN FILES LIST-------------------------------------------------------------------------------
    Private Sub initAddAllDocs()
        ' Drawings are only registered here, not scanned. Each one is scanned when it is first
        ' activated. A second call would throw on the duplicate key, which is why show guards
        ' start with isLoaded.
        For Each doc As Document In Application.DocumentManager
            Dim d As New acSingleDoc(doc)
            files.Add(doc, d)

            ' dodaj u listu aktivnijh datoteka za win prozor
            Me.acOpenFiles.Add(doc.Name)
        Next

    End Sub

    Private Sub active_doc_changed(o As Object, d As DocumentCollectionEventArgs)
        doc_rotation(d.Document)
    End Sub

    ''' <summary>
    ''' aktivni_podatci is replaced first, so with no active drawing the controls reconnect to empty
    ''' data.
    ''' </summary>
    Private Sub doc_rotation(ByVal d As Document)
        ' novi file je promjenjen, ucitaj value ovog, pazi na novi

        Dim contained As Boolean = True
        aktivni_podatci = New podaci

        If d Is Nothing Then
            ' nema aktivnog crteza
            Me.isAnyDocumentSelected = False

        Else

            ' postoji crtez


            ' postoji li u listu od prije? ako ne, onda napravi odbrojavanje
            ' ali ga napravi modelless, ne cekaj sve do isteka. Inace napravi ucitavanje bloka tek kad su svi dijalozi zatvoreni a to nije ni OK
            contained = files.ContainsKey(d)

            If contained Then
                ' file je vec ucitavan i pamti se, najbolje je ako je nije poremetio koji drugi program, to jest:
                ' nula brojaca, podrska za UNDO, block def iste

                ' set za podatke

                Select Case contained
                    Case True
                        ' nastavak rada s tim podacima
                        aktivni_podatci = files.Item(d).podaci ' u aktivni podatak stavi vrijednosti od prije

                        ' ako nije full tracked, onda skeniraj crtez uz daljnji TRACK 
                        If files.Item(d).isFullTracked = False Then
                            files.Item(d).initScanDoc()
                        End If

                    Case False

                End Select
            Else
                ' novi iscrtez, napravi acSingleDoc
                Dim newdata As New acSingleDoc(d)
                ' The fresh podaci made above replaces the one built by the constructor. This
                ' makes aktivni_podatci and the drawing's stored data the same object, so the id
                ' set by initScanDoc is seen by both.
                newdata.podaci = aktivni_podatci
                files.Add(d, newdata)

                ' napravi full block scan
                newdata.initScanDoc()

                ' dodaj novo otvorene u listu aktivnijh datoteka za win prozor
                Me.acOpenFiles.Add(d.Name)
            End If

            Me.isAnyDocumentSelected = True

        End If

        ' Runs in every branch. back_to_doc then picks up any selection change flagged while this
        ' drawing was in the background.
        refresh_display_controls()
    End Sub

    Private Sub one_doc_removed(o As Object, dca As DocumentCollectionEventArgs)
        ' na zatvaranju crteza

        ' A drawing that was never activated was never registered, so there is nothing to drop.
        If Not files.ContainsKey(dca.Document) Then Exit Sub
        Dim wasShown As Boolean = aktivni_podatci Is files.Item(dca.Document).podaci

        If files.Item(dca.Document).isFullTracked Then
            acbusiness.docCloseClean()


        End If

        ' The handlers are detached before the entry is dropped; otherwise the drawing's events
        ' would still reach this acSingleDoc.
        files.Item(dca.Document).closeHandlers()

        ' makni closed
        files.Remove(dca.Document)
        ' The names are read anew first, as a drawing saved under a new name is listed by its old one.
        provjeri_SAVEAS(dca.Document)
        Me.acOpenFiles.Remove(dca.Document.Name)

        ' When the closed drawing's data was shown, the controls are reset to empty data until the
        ' next activation loads real data; a drawing closed in the background leaves the active
        ' one's data shown.
        If wasShown Then
            aktivni_podatci = New podaci ' kontrole su se reconnectale sa null
            refresh_display_controls()
        End If

        ' The palette is hidden only when the name list, read anew above, is empty: no drawing is
        ' left open.
        If Me.acOpenFiles.Count = 0 Then lastDocClosed()

    End Sub

    ''' <summary>
    ''' The setter acts only on a real change, so repeated sets do nothing.
    ''' </summary>
    Public Property acTrackObjects As Boolean
        Get
            Return _acObjTrack
        End Get
        Set(value As Boolean)
            ' modifiyng user interaction events to add control for groups that overlap
            Select Case value
                Case True
                    If _acObjTrack <> True Then
                        ' The flag is set before back_from_sleep, because back_from_sleep only
                        ' refreshes when acTrackObjects is already True.
                        _acObjTrack = True
                        acObjModifyOverruleTracker.overruledriver.startOverruleTrack()
                        Me.back_from_sleep()
                    End If
                Case Else
                    If _acObjTrack <> False Then
                        acObjModifyOverruleTracker.overruledriver.stopOverruleTrack()
                        _acObjTrack = False ' ne pokrecem nista i mice ga u nulu
                    End If
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the name list from scratch so renamed drawings show their current names. The files
    ''' dictionary is left untouched.
    ''' </summary>
    Private Sub provjeri_SAVEAS(ByRef doc As Document)
        ' postoji glita gdje se ne odreaguje na file save as pa se ne updataju podaci na control
        ' možda je dobar događaj promjena opening file ako nema komande?

        acOpenFiles.Clear()
        For Each d As Document In Application.DocumentManager
            Me.acOpenFiles.Add(d.Name)
        Next

    End Sub

    '--------------------------------------------------------------------------------------------
    Public Property isLoaded As Object = False
    Public Property isAnyDocumentSelected As Boolean = False

    'SYSTEM VARIABLE IS CHANGED EVENT HANDLING SYSTEM------------------------------------------------------------------
    Private Sub variableChanged(o As Object, e As Autodesk.AutoCAD.ApplicationServices.SystemVariableChangedEventArgs)
        If e.Name = "COLORTHEME" Then
            If e.Changed Then checkTheme()
        End If
    End Sub

    Private Sub checkTheme()
        ' COLORTHEME is read only when the major version is above 19; below that the colours are
        ' never set here.
        If Application.Version.Major > 19 Then
            Dim theme As Short = CShort(Application.GetSystemVariable("COLORTHEME"))
            ' Only 1 selects light; every other value selects dark.
            If theme = 1 Then elnebex.business.apprun.colors.activeIs("light") Else elnebex.business.apprun.colors.activeIs("dark")

        End If
    End Sub

    Private Sub lastDocClosed()
        sve.pal.vidljivost = False

        acbusiness.docLastOneClosed() ' brise recorde, nog treba
    End Sub

    Private Sub Application_Idle(sender As Object, e As EventArgs)
        ' ovo je prosti event koji je aktivni kad server miruje
        ' pa mozes stavljati cuvat oznake unutar nacrta
        RemoveHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf Me.Application_Idle

        back_to_doc()

    End Sub

    Private Sub back_to_doc()
        ' treba top source aktivnog dokumenta:
        ' postav event za dogodit se kad bude aktivan document

        ' update samo kad se crta posebnog objekta nije vec dogodilo...
        If sve.ap.aktivni_podatci.isSelectionChanged Then
            If Application.DocumentManager.MdiActiveDocument IsNot Nothing Then

                ' The flag is cleared only when a drawing is active, otherwise the check repeats
                ' next time. It is cleared even while tracking is off; back_from_sleep covers that
                ' case when tracking resumes.
                sve.ap.aktivni_podatci.isSelectionChanged = False
                If Me.acTrackObjects Then
                    acbusiness.selectionChanged()
                End If
            End If
        End If

    End Sub

    Public Sub requestCheckSelectionChanged()
        AddHandler Autodesk.AutoCAD.ApplicationServices.Core.Application.Idle, AddressOf Me.Application_Idle
    End Sub

    ''' <summary>
    ''' Refreshes whether or not a selection change was flagged.
    ''' </summary>
    Public Sub back_from_sleep()
        ' is aktivan uzmi treba nove podatke o objektima
        If sve.ap.acTrackObjects Then acbusiness.selectionChanged()
    End Sub

    ''' <summary>
    ''' Holds one drawing's command and selection handlers. closeHandlers must be called before the
    ''' object is dropped.
    ''' </summary>
    Public Class acSingleDoc

        Private _doc As Document
        Private _dbFullTracked As Boolean

        Public Property podaci As podaci

        Public ReadOnly Property isFullTracked As Boolean
            Get
                Return _dbFullTracked
            End Get
        End Property

        Sub New(ByVal document As Document)
            _podaci = New podaci()

            _doc = document
            Me.register_doc_handlers(True)
        End Sub

        Public Sub closeHandlers()
            Me.register_doc_handlers(False)
        End Sub

        Private Sub register_doc_handlers(on_off As Boolean)

            Select Case on_off
                Case True
                    AddHandler _doc.CommandWillStart, New CommandEventHandler(AddressOf cmdWillStart)
                    AddHandler _doc.CommandEnded, New CommandEventHandler(AddressOf cmdEnded)
                    AddHandler _doc.CommandCancelled, New CommandEventHandler(AddressOf cmdCanceled)
                    ' A failed command takes the same path as a cancelled one, so the tracking
                    ' flags are reset on every way a command can finish.
                    AddHandler _doc.CommandFailed, New CommandEventHandler(AddressOf cmdCanceled)

                    AddHandler _doc.ImpliedSelectionChanged, New EventHandler(AddressOf promjenila_se_selekcija)

                Case False
                    ' Removing through a new delegate works because delegates to the same method
                    ' and target compare equal.
                    RemoveHandler _doc.CommandWillStart, New CommandEventHandler(AddressOf cmdWillStart)
                    RemoveHandler _doc.CommandEnded, New CommandEventHandler(AddressOf cmdEnded)
                    RemoveHandler _doc.CommandCancelled, New CommandEventHandler(AddressOf cmdCanceled)
                    RemoveHandler _doc.CommandFailed, New CommandEventHandler(AddressOf cmdCanceled)

                    RemoveHandler _doc.ImpliedSelectionChanged, New EventHandler(AddressOf promjenila_se_selekcija)

            End Select

        End Sub

        ''' <summary>
        ''' The handlers are Shared and the tracker state is global, so a command in any drawing
        ''' resets it.
        ''' </summary>
        Private Shared Sub cmdCanceled(ByVal o As Object, e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
            stopTrack()
        End Sub

        Private Shared Sub cmdWillStart(ByVal o As Object, e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
            ' Only the listed drawing commands turn on trackThisCommand; the other cases leave it
            ' off.
            Select Case e.GlobalCommandName

                Case "ERASE" ' izmjena koja niti poziva CommandEnded
                Case "UNDO" ' izmjena koja niti poziva CommandEnded

                    ' treba postaviti kad ne zna koje je undo polje izmjenjeno
                Case "REDO" ' izmjena koja niti poziva CommandEnded

                    ' treba postaviti kad ne zna koje je REDO polje izmjenjeno
                Case "PASTECLIP" ' izmjena koja niti poziva CommandEnded

                Case "LAYOUT_CONTROL"
                    promjenaLayouta() ' na promjenu tab layouta ispraznu recordset
                Case "LINE"
                    acObjModifyOverruleTracker.trackThisCommand = True
                Case "PLINE"
                    acObjModifyOverruleTracker.trackThisCommand = True
                Case "CIRCLE"
                    acObjModifyOverruleTracker.trackThisCommand = True
                Case "ARC"
                    acObjModifyOverruleTracker.trackThisCommand = True
                Case "SPLINE"
                    acObjModifyOverruleTracker.trackThisCommand = True
                Case "RECTANG"
                    acObjModifyOverruleTracker.trackThisCommand = True
            End Select
            ' Cleared at the start of every command, including commands not listed.
            acObjModifyOverruleTracker.clonedOid = Nothing ' ništa nije isOwnerInStack za klonirati...
        End Sub

        Private Shared Sub cmdEnded(ByVal o As Object, e As Autodesk.AutoCAD.ApplicationServices.CommandEventArgs)
            Select Case e.GlobalCommandName
                Case "ERASE" ' izmjena koja nije toliko bita

                Case "UNDO" ' izmjena koja nije toliko bita

                Case "U" ' izmjena koja nije toliko bita

                Case "REDO" ' izmjena koja niti poziva CommandEnded


                Case "OPEN"

                Case "SAVEAS"

                Case "SAVE"

                Case "PASTECLIP" ' izmjena koja niti poziva CommandEnded

            End Select

            ' The flags are reset before the business layer is told the command ended.
            stopTrack()
            acbusiness.CommandEnded(e.GlobalCommandName)
        End Sub

        Private Shared Sub stopTrack()
            acObjModifyOverruleTracker.trackThisCommand = False ' ovo je inače default, ali ajmo za svaki slučaj
            acObjModifyOverruleTracker.clonedOid = Nothing ' ništa nije isOwnerInStack za klonirati...
            acbusiness.isDirectlyModifyingUnknown(False) ' ovo je inače default, ali ajmo za svaki slučaj
        End Sub

        ''' <summary>
        ''' Each scan gets a new id, so cached data tied to an earlier id is not reused.
        ''' </summary>
        Public Sub initScanDoc()
            acbusiness.docInitDataConnect()
            Me.podaci.myDataId = aplikacija.generateNewDataId()

            _dbFullTracked = True
        End Sub

        Private Shared Sub promjenaLayouta()
            ' postav da pri promjeni layouta praznis
            acbusiness.clearList()
        End Sub

        ''' <summary>
        ''' Only a flag is set here and the work is put off to idle, so a burst of selection events
        ''' leads to one business call. For a background drawing the flag waits in its own podaci
        ''' until that drawing is activated.
        ''' </summary>
        Private Sub promjenila_se_selekcija(ByVal o As Object, ByVal e As EventArgs)
            ' promjena je selekcija, bilo koja prije enter naredbe, nije vezana za CommandEnded

            ' podaci su u ovom obliku su dead ako je se pokrene neko drugo druge naredbe pa napravi podmenu
            ' moram ovdje spremuti to sve

            Me.podaci.isSelectionChanged = True
            sve.ap.requestCheckSelectionChanged()

        End Sub

    End Class

End Class


End Namespace
