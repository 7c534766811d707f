' Holds flags and counts that describe a list's state for the user interface: whether it has
' items, has selected items or is partially selected, and how many objects and cumulative objects
' it holds. Every setter stores the value and raises PropertyChanged with the property's own name
' so bindings refresh. The two count properties take text, convert it to an integer and store it
' as reformatted by mathCalc.getIntToString.
Imports System.ComponentModel
Imports elnebex.business

Namespace klase
Public Class helperList
    Implements INotifyPropertyChanged
    Private _listhasitems As Boolean
    Public Property listhasitems As Boolean
        Get
            Return _listhasitems
        End Get
        Set(ByVal value As Boolean)
            _listhasitems = value
            OnPropertyChanged(New PropertyChangedEventArgs("listhasitems"))
        End Set
    End Property

    Private _listhasselecteditems As Boolean
    Public Property listhasselecteditems As Boolean
        Get
            Return _listhasselecteditems
        End Get
        Set(ByVal value As Boolean)
            _listhasselecteditems = value
            OnPropertyChanged(New PropertyChangedEventArgs("listhasselecteditems"))
        End Set
    End Property

    Private _listIsPartiallySelected As Boolean
    Public Property listIsPartiallySelected As Boolean
        Get
            Return _listIsPartiallySelected
        End Get
        Set(ByVal value As Boolean)
            _listIsPartiallySelected = value
            OnPropertyChanged(New PropertyChangedEventArgs("listIsPartiallySelected"))
        End Set
    End Property


    Private _countofCumulativeObj As String
    Public Property countofCumulativeObj As String
        Get
            Return _countofCumulativeObj
        End Get
        Set(ByVal value As String)
            ' value must be convertible by CInt, which throws InvalidCastException for non-numeric
            ' text and rounds fractional text to the nearest integer, halves to even, so "2.5"
            ' becomes 2 before formatting.
            _countofCumulativeObj = mathCalc.getIntToString(CInt(value))
            OnPropertyChanged(New PropertyChangedEventArgs("countofCumulativeObj"))
        End Set
    End Property

    Private _countofObjs As String
    Public Property countofObjs As String
        Get
            Return _countofObjs
        End Get
        Set(ByVal value As String)
            ' Uses the same CInt conversion and formatting as countofCumulativeObj.
            _countofObjs = mathCalc.getIntToString(CInt(value))
            OnPropertyChanged(New PropertyChangedEventArgs("countofObjs"))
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
