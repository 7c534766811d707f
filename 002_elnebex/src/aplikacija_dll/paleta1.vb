' Builds the AutoCAD palette set once, with an icon and three WPF tabs, and exposes its visibility
' as a property. The constructor creates the set first, then hooks tab activation and window state
' events, which need palset1 to exist. Hiding the palette turns object tracking off on the shared
' application object, and showing it turns tracking on again.
Imports Autodesk.AutoCAD.Windows
Imports System.IO
Imports System.Windows.Media

Namespace aplikacija_dll
Public Class paleta1

    Private Sub kreiraj_paletu1()
        ' The set is built only once, so a second call leaves the existing palette and its tabs as
        ' they are.
        If palset1 Is Nothing Then
            ' Name and GUID come from the settings, so the student variant gets its own palette
            ' identity.
            palset1 = New PaletteSet(sve.ap.aktivne_postavke.reg_ime_aplikacije, sve.ap.aktivne_postavke.myguidPAL)
            Me.palset1.MinimumSize = New System.Drawing.Size(220, 480)

            ' Icon 
        Dim codeb As String = System.Reflection.Assembly.GetExecutingAssembly().CodeBase
        ' CodeBase is a URI, so LocalPath turns it into a file path whose folder holds the icon
        ' and the toolkit DLL.
        Dim uri As New Uri(codeb)
        Dim filepath As String = Path.GetDirectoryName(uri.LocalPath)

        ' A missing or unreadable icon is ignored and the palette keeps its default icon. The
        ' bitmap is disposed, so the file is not kept locked; the icon has its own handle.
        Try
        Using myIcon_bmp As System.Drawing.Bitmap = New System.Drawing.Bitmap(filepath + "\icon_32.png")
        Me.palset1.Icon = System.Drawing.Icon.FromHandle(myIcon_bmp.GetHicon)
        End Using

        Catch
        End Try

            ' The toolkit is loaded from the add-in's own folder before the tabs are created.
            System.Reflection.Assembly.LoadFrom(filepath + "\Xceed.Wpf.Toolkit.dll")

            Dim elnebexTab As New proz1
            Dim settingsTab As New proz2
            Dim blockTab As New prozblok

        Me.palset1.AddVisual("Elnebex", elnebexTab)
        Me.palset1.AddVisual("Block", blockTab)
            Me.palset1.AddVisual("Settings", settingsTab)

        ' The tabs are kept in public fields so other code can reach their controls.
        con1 = elnebexTab
            con2 = settingsTab
            con4 = blockTab
        End If

    End Sub
    Private palset1 As PaletteSet = Nothing

    Public Property vidljivost As Boolean
        Get
            Return Me.palset1.Visible
        End Get
        Set(value As Boolean)
            ' Visible is written only when it differs from the requested value.
            If Me.palset1.Visible <> value Then
                Select Case value
                    Case True
                        Me.palset1.Visible = True
                    Case Else
                        Me.palset1.Visible = False
                End Select

            End If
        End Set
    End Property

    Public Sub New()
        Me.kreiraj_paletu1()

        ' Handlers are attached only after kreiraj_paletu1, because palset1 is Nothing until then.
        AddHandler palset1.PaletteActivated, New PaletteActivatedEventHandler(AddressOf Me.promjena_aktivnog_taba_palete)

        AddHandler palset1.StateChanged, New PaletteSetStateEventHandler(AddressOf Me.min_max_stanje_prozora_paletseta)

    End Sub
    Public aktivna_paleta_ime As String
   
    Public con1 As proz1
    Public con2 As proz2
    Public con4 As prozblok

    Public Sub refresh_palette()
        ' ponovno crtanje dijaloga
        Autodesk.AutoCAD.ApplicationServices.Core.Application.UpdateScreen()

        ' baguje startup na red
        If Me.palset1.Dock = DockSides.None Then
            ' A floating palette that is showing is hidden and shown again to repaint it; a hidden
            ' one stays hidden.
            If Me.vidljivost Then
                Me.vidljivost = False
                Me.vidljivost = True
            End If
        End If

    End Sub


#Region "EVENT HANDLER ROUTINES"
    Private Sub min_max_stanje_prozora_paletseta(sender As Object, e As PaletteSetStateEventArgs)
        If e.NewState = StateEventIndex.Hide Then ' PASSIVE DECTIVIATE
            ' Turning tracking on also reloads the selection through back_from_sleep.
            sve.ap.acTrackObjects = False
        End If

        If e.NewState = StateEventIndex.Show Then ' MAXIMIZE
            sve.ap.acTrackObjects = True
        End If
    End Sub

    Private Sub promjena_aktivnog_taba_palete(ByVal o As Object, ByVal e As PaletteActivatedEventArgs)
        Me.aktivna_paleta_ime = e.Activated.Name
    End Sub

#End Region


End Class
End Namespace
