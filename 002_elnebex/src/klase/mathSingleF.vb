' Represents one user-defined formula with a name, prefix, suffix and test values for length and
' area, and evaluates it through mathCalc.mparser. Changing formula, length, area or sufix re-runs
' EvaluateTestValues, which loads the test values into the active data's cumulative variables,
' tokenizes the formula, evaluates it and stores a formatted preview in resultTEST. EvaluateValues
' later re-evaluates the stored tokens against caller-supplied variables and writes resultText.
' Properties marked XmlIgnore are left out of XML serialization, so only name, formula, length,
' area, prefix and sufix round-trip.
Imports System.ComponentModel
Imports elnebex.business
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization


Namespace klase
Public Class mathSingleF
    Implements System.ComponentModel.INotifyPropertyChanged
    Private _name As String = "n/a"
    Private _formula As String = ""


    Private _tokenizedformula As ReadOnlyCollection(Of String)
    ''' <summary>
    ''' The numeric literal is converted implicitly, so the default test length is the string "10"
    ''' and the default area is "5".
    ''' </summary>
    Private _length As String = 10
    Private _area As String = 5
    Private _hasError As Boolean
    Private _result As Double
    Private _prefix As String = ""
    Private _sufix As String = ""
    ''' <summary>
    ''' Assigning Nothing to a Double or Boolean gives 0 and False.
    ''' </summary>
    Private _resultN As Double = Nothing
    Private _hasTextResult As Boolean = Nothing
    Private _resulttext As String = ""
    Private _resultTEST As String = ""
    ''' <summary>
    ''' Raw text result captured from the parser; getResultText uses it instead of the number when
    ''' hasTextResult is set.
    ''' </summary>
    Private _resultTextIfThereWasTextInFormula As String
    Public Property name As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            OnPropertyChanged(New PropertyChangedEventArgs("name"))
        End Set
    End Property

    Public Property formula As String
        Get
            Return _formula
        End Get
        Set(ByVal value As String)
            _formula = value
            OnPropertyChanged(New PropertyChangedEventArgs("formula"))
            ' Runs after the notification, so listeners see the new formula before the result
            ' fields are recomputed.
            Me.EvaluateTestValues()
        End Set
    End Property
    <XmlIgnore()> _
    Public Property resultN As Double
        Get
            Return _resultN
        End Get
        Set(ByVal value As Double)
            _resultN = value

        End Set
    End Property
    Public Property length As String
        Get
            Return _length
        End Get
        Set(ByVal value As String)

            _length = value
            Me.OnPropertyChanged(New PropertyChangedEventArgs("length"))
            EvaluateTestValues()
        End Set
    End Property
    Public Property area As String
        Get
            Return _area
        End Get
        Set(ByVal value As String)

            _area = value
            Me.OnPropertyChanged(New PropertyChangedEventArgs("area"))
            EvaluateTestValues()
        End Set
    End Property
    <XmlIgnore()> _
    Public Property hasError As Boolean
        Get
            Return _hasError
        End Get
        Set(ByVal value As Boolean)
            _hasError = value
            OnPropertyChanged(New PropertyChangedEventArgs("hasError"))
        End Set
    End Property
    Public Property prefix As String
        Get
            Return _prefix
        End Get
        Set(ByVal value As String)
            _prefix = value
            OnPropertyChanged(New PropertyChangedEventArgs("prefix"))
        End Set
    End Property
    Public Property sufix As String
        Get
            Return _sufix
        End Get
        Set(ByVal value As String)
            _sufix = value
            OnPropertyChanged(New PropertyChangedEventArgs("sufix"))
            EvaluateTestValues()
        End Set
    End Property
    <XmlIgnore()> _
    Public Property hasTextResult As Boolean
        Get
            Return _hasTextResult
        End Get
        Set(ByVal value As Boolean)
            _hasTextResult = value
        End Set
    End Property
    <XmlIgnore()> _
    Public Property resultText As String
        Get
            Return _resulttext
        End Get
        Set(ByVal value As String)
            _resulttext = value
            OnPropertyChanged(New PropertyChangedEventArgs("resultText"))
        End Set
    End Property

    <XmlIgnore()> _
    Public Property resultTEST As String
        Get
            Return _resultTEST
        End Get
        Set(ByVal value As String)
            _resultTEST = value
            OnPropertyChanged(New PropertyChangedEventArgs("resultTEST"))
        End Set
    End Property
    <XmlIgnore()> _
    Public ReadOnly Property tokenizedFormula As ReadOnlyCollection(Of String)
        Get
            Return _tokenizedformula
        End Get
    End Property
    ''' <summary>
    ''' Tokenizes only when formula, length and area are all non-empty; otherwise it sets hasError
    ''' and keeps any earlier tokens, which EvaluateValues would then reuse.
    ''' </summary>
    Sub tokenize()
        If Not String.IsNullOrEmpty(formula) AndAlso Not String.IsNullOrEmpty(length) AndAlso Not String.IsNullOrEmpty(area) Then


            _tokenizedformula = mathCalc.mparser(formula)
            Me.hasError = False
        Else
            Me.hasError = True
        End If
    End Sub
    Sub EvaluateTestValues()
        '18.04.2015 ovo nisam znao zasto javlja gresku pri obrisati obe vrijednosti cumulative ( i length i area)
        ' na toj formuli klikom na kantu brisanje
        If Not String.IsNullOrEmpty(formula) Then
            ' Assigning through the property re-enters EvaluateTestValues. With both length and
            ' area empty, the nested call sets area to "0", which triggers a third call that
            ' evaluates fully, then the second and the outer call each evaluate too, giving three
            ' evaluations.
            If String.IsNullOrEmpty(length) Then length = "0"
            If String.IsNullOrEmpty(area) Then area = "0"

            ' Requires varsNum of the active data's cumulative object to contain L and A with at
            ' least one element each; element 0 is overwritten with the converted test values.
            Dim cumulative As klase.cumulativeLengthAreaObject = apprun.mydata1.activeData.cumulative
            cumulative.varsNum("L")(0) = mathCalc.convertToNum(length)
            cumulative.varsNum("A")(0) = mathCalc.convertToNum(area)
            ' Rounding and trimming settings are pushed onto the parser before every evaluation,
            ' so results follow the current active data and application settings.
            mathCalc.mparser.roundResultDecimals = apprun.mydata1.activeData.globalRound
            mathCalc.mparser.roundingPolicy = apprun.mydata1.appSettings.roundingPolicy
            mathCalc.mparser.trimResultTrailingZeros = apprun.mydata1.appSettings.trimTrailingZeros


            _tokenizedformula = mathCalc.mparser(formula)
            Me.resultN = mathCalc.mparser.getValue(_tokenizedformula, cumulative.varsNum, cumulative.varsStr)

            _resultTextIfThereWasTextInFormula = mathCalc.mparser.getText
            Me.hasError = mathCalc.mparser.hasError
            Me.hasTextResult = mathCalc.mparser.hasTextResult
            ' Updates only the test preview; resultText is left for EvaluateValues.
            resultTEST = Me.getResultText
        Else
            ' An empty formula sets only the error flag, and earlier tokens and results remain.
            Me.hasError = True
        End If
    End Sub
    ''' <summary>
    ''' Function uses only for cumulativeLengthArea, where formulas are already tokenised.
    ''' Don't need this function for pricecalculator
    ''' </summary>
    Sub EvaluateValues(ByVal vars As System.Collections.Generic.Dictionary(Of String, Double()), varsStr As System.Collections.Generic.Dictionary(Of String, String()))

        ' Uses the tokens from the last tokenize or EvaluateTestValues call, so one of them must
        ' have run first; the formula string is not re-parsed here.
        resultN = mathCalc.mparser.getValue(_tokenizedformula, vars, varsStr)
        hasError = mathCalc.mparser.hasError
        hasTextResult = mathCalc.mparser.hasTextResult
        _resultTextIfThereWasTextInFormula = mathCalc.mparser.getText
        Me.resultText = Me.getResultText
    End Sub
    <XmlIgnore()> _
    Public Property cachingEnabled As Boolean
        Get
            ' Reads and writes the setting on mathCalc.mparser and stores nothing on this
            ' instance.
            Return mathCalc.mparser.cachingEnabled
        End Get
        Set(ByVal value As Boolean)
            mathCalc.mparser.cachingEnabled = value
        End Set
    End Property
    ''' <summary>
    ''' Example: prefix "L=", sufix " m" and a numeric result of 12.5 give "L=" followed by
    ''' RoundNumberToString(12.5) and then " m"; with a text result, the parser's text replaces the
    ''' number.
    ''' </summary>
    Private Function getResultText() As String
        If Me.hasTextResult Then
            getResultText = prefix & _resultTextIfThereWasTextInFormula & sufix
        Else
            getResultText = prefix & mathCalc.RoundNumberToString(resultN) & sufix
        End If
    End Function
    ''' <summary>
    ''' Applies the same prefix, rounding and suffix formatting to any given number, independent of
    ''' this formula's result.
    ''' </summary>
    Public Function getResultPrefixSufixRoundingTextForAnyNumber(ByVal number As Double) As String
        getResultPrefixSufixRoundingTextForAnyNumber = prefix & mathCalc.RoundNumberToString((number)) & sufix

    End Function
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
