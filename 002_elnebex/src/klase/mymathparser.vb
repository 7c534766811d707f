Imports System.Collections.ObjectModel
Imports elnebex.mparserNonIL.MathParser

Namespace klase


''' <summary>
''' Wraps one parser instance whose settings and last result are shared by every caller, so read
''' result properties right after the call that produced them.
''' </summary>
Public Class mymathparser
    Dim myparser As elnebex.mparserNonIL.MathParser
    Private _hasError As Boolean
    Public Sub New()
        '[useRoundtripLogic=true] This flag determines whether the parsers setting for parsing and generating numbers is optimized for maximum accuracy or for full backwards full compatibility. (see Setting useRoundtripLogic=true will ensure that you won't encounter any 'double calculation errors' when mixing Text to Number convertions. When used at maximum precision you will however lose some backwards compatibility.)
        '[allowSpaceAfterFunctionName=true] This flag tells the parser if a space is allowed between functions and the opening bracket. ("sin (x-0)" ==> true, "sin (x-0)" ==> false)
        myparser = New elnebex.mparserNonIL.MathParser(True, True)


        '//Also you can set roundResultDecimals = -1 to get the raw result. Raw however still means that it will round every intermediate value like '(1.999999999999999999*1.999999999999999999)' to '4' since we are working with limited accuracy data types. You should therefore use an arbitrary precision types like frCalc to get a full raw result. But this should only be neccasary in very rare cases.
        '//setup the parser to our specific need


        '//In case of an array variable, make sure the array was allocated with the correct number of elements
        myparser.LocalVariables.Add("L", New Double(0) {})
        ' Like "L", each scalar variable is a one-element array, New Double(0) {}; its value lives
        ' at index 0.
        myparser.LocalVariables.Add("A", New Double(0) {})
        myparser.LocalVariables.Add("n", New Double(0) {})
        myparser.LocalVariables.Add("tag", New Double(0) {})
        myparser.LocalVariables.Add("cc", New Double(0) {})

        ' New Double(-1) {} creates an empty array; these list variables hold no elements until a
        ' larger array is supplied.
        myparser.LocalVariables.Add("Ls", New Double(-1) {}) ', 0 to length -1
        myparser.LocalVariables.Add("Lt", New Double(-1) {}) ', 0 to length -1
        myparser.LocalVariables.Add("As", New Double(-1) {}) ', 0 to length -1
        myparser.LocalVariables.Add("At", New Double(-1) {}) ', 0 to length -1
        '//NonCachingVars tells the parser that these variables mustn't be cached. (If an array variable
        '//is cached than *every* of its elements will not be re-evalutated.)
        myparser.NonCachingVars.Add("L")
        ' cc and the list variables Ls, Lt, As and At are left out, so with caching enabled they
        ' follow the parser's caching.
        myparser.NonCachingVars.Add("A")
        myparser.NonCachingVars.Add("n")
        myparser.NonCachingVars.Add("tag")


    End Sub
    ''' <summary>
    ''' Changes the culture for all later calls on this parser.
    ''' </summary>
    Public Sub setCulture(ByVal culture As System.Globalization.CultureInfo)
        myparser.cultureInfo = culture
    End Sub
    Public ReadOnly Property ListOfFunctions As List(Of String)
        Get
            Return myparser.LocalFunctions.Keys.ToList
        End Get
    End Property
    Public ReadOnly Property ListOfVars As List(Of String)
        Get
            Return myparser.LocalVariables.Keys.ToList
        End Get
    End Property
    Public ReadOnly Property ListOfOperators As List(Of String)
        Get
            Return myparser.OperatorList
        End Get
    End Property

    ''' <summary>
    ''' Reflects only the most recent parse.
    ''' </summary>
    Public ReadOnly Property hasTextResult As Boolean
        Get
            Return myparser.hasTextResult
        End Get
    End Property
    Public ReadOnly Property getText As String
        Get
            Return myparser.resultText
        End Get
    End Property
    ''' <summary>
    ''' Used as instance(formula); it resets hasError but does not catch exceptions from tokenizing.
    ''' </summary>
    Default Public ReadOnly Property getTokenizedFormula(ByVal formula As String) As ReadOnlyCollection(Of String)
        Get
            hasError = False
            Return myparser.GetTokens(formula)
        End Get
    End Property
    ''' <summary>
    ''' Read values from tokenized formula
    ''' </summary>
    ''' <param name="tokenizedformula">cached formula</param>
    ''' <param name="vars">Vars Should be cumulative.varsNum</param>
    ''' <returns>number and text value</returns>
    Public Function getValue(ByVal tokenizedformula As ReadOnlyCollection(Of String), vars As System.Collections.Generic.Dictionary(Of String, Double()), varsStr As System.Collections.Generic.Dictionary(Of String, String())) As Double
        ' Any exception is swallowed: the result becomes 0 and hasError is set, so a 0 result is
        ' only meaningful when hasError is False. The variable dictionaries are supplied again on
        ' every call.
        Try
            hasError = False
            myparser.addWorkingSetOfVars(vars, varsStr)
            getValue = myparser.Parse(tokenizedformula)
        Catch ex As Exception
            getValue = Nothing
            hasError = True
        End Try
    End Function
    ''' <summary>
    ''' Rounding and trimming settings stay on the shared parser and apply to every later call until
    ''' changed.
    ''' </summary>
    Public Property roundResultDecimals As Integer
        Set(ByVal value As Integer)
            myparser.roundAndTrim.roundToDecimals = value
        End Set
        Get
            Return myparser.roundAndTrim.roundToDecimals
        End Get
    End Property
    Public Property trimResultTrailingZeros As Boolean
        Get
            Return myparser.roundAndTrim.trimTrailingZeros
        End Get
        Set(ByVal value As Boolean)
            myparser.roundAndTrim.trimTrailingZeros = value
        End Set
    End Property
    Public Property roundingPolicy As MidpointRounding
        Get
            Return myparser.roundAndTrim.roundingPolicy
        End Get
        Set(ByVal value As MidpointRounding)
            myparser.roundAndTrim.roundingPolicy = value
        End Set
    End Property
    Public Property cachingEnabled As Boolean
        Get
            Return myparser.cachingEnabled
        End Get
        Set(ByVal value As Boolean)
            myparser.cachingEnabled = value
        End Set
    End Property

    Public Property hasError As Boolean
        Get
            Return _hasError
        End Get
        Set(ByVal value As Boolean)
            _hasError = value
        End Set
    End Property
End Class
End Namespace
