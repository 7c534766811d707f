' Carries the cumulative length and area display values for the active data set, together with the
' variable tables that formula evaluation reads. varsNum and varsStr are the dictionaries handed
' to the parser's getValue, and mathSingleF.EvaluateTestValues writes the current L and A values
' into varsNum before parsing. Display strings and flags raise PropertyChanged so a bound view
' refreshes, while the variable tables and result list are plain references that are replaced or
' mutated without notification. resetVisible clears only what is displayed.
Imports System.ComponentModel
Imports elnebex.business

Namespace klase
Public Class cumulativeLengthAreaObject
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _length As String = ""
    Private _area As String = ""
    Private _formula As String = ""
    Private _formulasum As String = ""
    Private _formulaName As String = ""

    Private _hasReadError As Boolean
    ''' <summary>
    ''' Each variable name maps to an array, so one name can hold one value or a series; code that
    ''' writes element 0 needs the key present with at least one slot.
    ''' </summary>
    Private _varsNum As System.Collections.Generic.Dictionary(Of String, Double())
    Private _varsStr As System.Collections.Generic.Dictionary(Of String, String())
    Private _hasTextResult As Boolean
    Private _listOfFormulaRes As System.Collections.Generic.List(Of formulaResItem)
    ''' <summary>
    ''' Holds the value of all formulas from param's box plus the cumulative
    ''' for 2 variables (length and area).
    ''' Also holds varables and list of function results
    ''' </summary>
    Public Property varsNum As System.Collections.Generic.Dictionary(Of String, Double())
        Get
            Return _varsNum
        End Get
        Set(ByVal value As System.Collections.Generic.Dictionary(Of String, Double()))
            _varsNum = value
        End Set
    End Property
    Public Property varsStr As System.Collections.Generic.Dictionary(Of String, String())
        Get
            Return _varsStr
        End Get
        Set(ByVal value As System.Collections.Generic.Dictionary(Of String, String()))
            _varsStr = value
        End Set
    End Property
    ''' <summary>
    ''' All three collections start empty; the L and A entries that mathSingleF.EvaluateTestValues
    ''' indexes into are not created here and must be added before that runs.
    ''' </summary>
    Public Sub New()

        varsNum = New Dictionary(Of String, Double())
        varsStr = New Dictionary(Of String, String())
        listOfFormulaRes = New System.Collections.Generic.List(Of formulaResItem)
    End Sub
    ''' <summary>
    ''' Blanks the displayed values and clears both flags, each raising its own PropertyChanged;
    ''' varsNum, varsStr, listOfFormulaRes and formulacalc keep their contents.
    ''' </summary>
    Public Sub resetVisible()
        length = ""
        area = ""
        formulasum = ""
        formulaName = ""
        hasReadError = False
        hasTextResult = False
    End Sub
    Public Property length As String
        Get
            Return _length
        End Get
        Set(ByVal value As String)
            _length = value
            OnPropertyChanged(New PropertyChangedEventArgs("length"))
        End Set
    End Property
    Public Property area As String
        Get
            Return _area
        End Get
        Set(ByVal value As String)
            _area = value
            OnPropertyChanged(New PropertyChangedEventArgs("area"))
        End Set
    End Property
    ''' <summary>
    ''' Backed by the _formula field; its notification uses the property name formulacalc, which
    ''' bindings must match.
    ''' </summary>
    Public Property formulacalc As String
        Get
            Return _formula
        End Get
        Set(ByVal value As String)
            _formula = value
            OnPropertyChanged(New PropertyChangedEventArgs("formulacalc"))
        End Set
    End Property
    Public Property formulasum As String
        Get
            Return _formulasum
        End Get
        Set(ByVal value As String)
            _formulasum = value
            OnPropertyChanged(New PropertyChangedEventArgs("formulasum"))
        End Set
    End Property
    Public Property hasReadError As Boolean
        Get
            Return _hasReadError
        End Get
        Set(ByVal value As Boolean)
            _hasReadError = value
            OnPropertyChanged(New PropertyChangedEventArgs("hasReadError"))
        End Set
    End Property
    Public Property hasTextResult As Boolean
        Get
            Return _hasTextResult
        End Get
        Set(ByVal value As Boolean)
            _hasTextResult = value
            OnPropertyChanged(New PropertyChangedEventArgs("hasTextResult"))
        End Set
    End Property
    Public Property formulaName As String
        Get
            Return _formulaName
        End Get
        Set(ByVal value As String)

            _formulaName = value
        End Set
    End Property
    Public Property listOfFormulaRes As System.Collections.Generic.List(Of formulaResItem)
        Get
            Return _listOfFormulaRes
        End Get
        Set(ByVal value As List(Of formulaResItem))
            _listOfFormulaRes = value
        End Set
    End Property
    ''' <summary>
    ''' Reads apprun.mydata1.activeData on every access, so it follows whichever data set is active
    ''' at that moment rather than the one active when this object was created.
    ''' </summary>
    Public ReadOnly Property bus As mydataholder1
        Get
            Return apprun.mydata1.activeData
        End Get
    End Property
    Private _isselected As Boolean
    ''' <summary>
    ''' Raises PropertyChanged on every assignment, including when the value is unchanged.
    ''' </summary>
    Public Property isSelectedinList As Boolean
        Get
            Return _isselected
        End Get
        Set(ByVal value As Boolean)
            _isselected = value
            OnPropertyChanged(New PropertyChangedEventArgs("isSelectedinList"))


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
