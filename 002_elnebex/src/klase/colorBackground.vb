' Offers a fixed set of two named colour themes and tracks which one is active, raising
' PropertyChanged for "active" so bound views can restyle. The constructor builds the list and
' selects the first entry, and activeIs switches by name. Each colorset is a read-only record of a
' name and three colour strings, kept exactly as given.
Imports System.ComponentModel
Imports elnebex.business
Namespace klase
Public Class colorBackground
    Implements INotifyPropertyChanged
    Private _active As colorset
    Private _list As List(Of colorset)
    Public Sub New()
        _list = New List(Of colorset)

        _list.Add(New colorset("light", "#FFF0F0F0", "#FFF0F0F0", "White"))
        _list.Add(New colorset("dark", "Transparent", "#FFD1D1D1", "WhiteSmoke"))
        ' Defaults to the "light" set, the first one added.
        _active = _list(0)
    End Sub
    ''' <summary>
    ''' Scans every set and assigns each one whose name matches exactly, comparing case-sensitively.
    ''' An unknown name leaves active unchanged, and a match raises PropertyChanged even if that set
    ''' is already active.
    ''' </summary>
    Public Sub activeIs(ByVal theme As String)
        For Each item In _list
            If item.colorsetName = theme Then
                active = item
            End If
        Next
    End Sub
    Public Property active As colorset
        Get
            Return _active
        End Get
        Set(ByVal value As colorset)
            _active = value
            OnPropertyChanged(New PropertyChangedEventArgs("active"))
        End Set
    End Property
    Public Class colorset
        Private _name As String = ""
        Private _color1 As String = ""
        Private _color2 As String = ""
        Private _color3 As String = ""
        ''' <summary>
        ''' Leaves the name and all three colours as empty strings.
        ''' </summary>
        Public Sub New()

        End Sub
        Public Sub New(ByVal colorsetName As String, ByVal color1 As String, ByVal color2 As String, ByVal color3 As String)
            _name = colorsetName
            _color1 = color1
            _color2 = color2
            _color3 = color3
        End Sub
        Public ReadOnly Property colorsetName As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property color1 As String
            Get
                Return _color1
            End Get
        End Property
        Public ReadOnly Property color2 As String
            Get
                Return _color2
            End Get
        End Property
        Public ReadOnly Property color3 As String
            Get
                Return _color3
            End Get
        End Property

    End Class
#Region "event public"
    Event PropertyChanged As PropertyChangedEventHandler _
       Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
        'Raise the PropertyChanged event 
        RaiseEvent PropertyChanged(Me, e)
    End Sub
#End Region
End Class
End Namespace
