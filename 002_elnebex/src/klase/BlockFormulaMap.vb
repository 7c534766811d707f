' Pairs a block name with a list of attribute-to-formula mappings, and exposes the application's
' formula list so each mapping can pick one of those formulas. The constructor reads
' apprun.mydata1.mathformulasettings.listmathSingleF, so that settings object must exist before
' any instance is created. Replacing attnameToFormulaList as a whole raises PropertyChanged, while
' adding or removing items is reported by the ObservableCollection itself.
Imports System.ComponentModel

Imports System.Collections.ObjectModel
Imports elnebex.business

Namespace klase
Public Class BlockFormulaMap
    Implements INotifyPropertyChanged
    Private _blockName As String
    Public Property blockName As String
        Get
            Return _blockName
        End Get
        Set(ByVal value As String)
            _blockName = value
        End Set
    End Property
    Private _attnametoformula As ObservableCollection(Of attribMapToFunction)
    Public Property attnameToFormulaList As ObservableCollection(Of attribMapToFunction)
        Get
            Return _attnametoformula
        End Get
        Set(ByVal value As ObservableCollection(Of attribMapToFunction))
            _attnametoformula = value
            OnPropertyChanged(New PropertyChangedEventArgs("attnameToFormulaList"))
        End Set
    End Property
    Public Sub New()
        blockName = ""
        _attnametoformula = New ObservableCollection(Of attribMapToFunction)
        ' Stores a reference to the shared settings collection, not a copy, so edits to the global
        ' formula list show up here.
        formulas = apprun.mydata1.mathformulasettings.listmathSingleF

    End Sub
    Private _formulas As ObservableCollection(Of mathSingleF)
    Public Property formulas As ObservableCollection(Of mathSingleF)
        Get
            Return _formulas
        End Get
        Set(ByVal value As ObservableCollection(Of mathSingleF))
            _formulas = value
        End Set
    End Property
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
