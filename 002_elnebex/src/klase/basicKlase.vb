' Holds length, area and formula results for one drawing object and formats them either as rounded
' plain text or as AutoCAD field codes that stay linked to the object. LengthAreaObject takes raw
' values from its base class when the base raises readIsFinished. recalc then scales and rounds
' them into the values that the length and area strings read. Formula text, error, pinned and
' selection state raise OnPropertyChanged so bound views refresh. Settings and scales are read
' from the shared mydata1.appSettings and mydata1.activeData on each access. The other classes are
' plain holders: a field snapshot, an export record, and a self-notifying pair of formatted
' strings with an active flag.
Imports Autodesk.AutoCAD.ApplicationServices

Imports Autodesk.AutoCAD.DatabaseServices

Imports Autodesk.AutoCAD.Geometry
Imports rtz = elnebex.acklase.pomocno
Imports acadApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports System.ComponentModel
Imports elnebex.acklase
Imports elnebex.business
Imports elnebex.business.apprun
Imports Xceed.Wpf.Toolkit.PropertyGrid.Attributes

Namespace klase

    ''' <summary>
    ''' Plain field snapshot of one object's length, area, formula value and its formula-error,
    ''' selection and read-error flags. It is filled only through the constructor and holds no
    ''' reference back to the source object.
    ''' </summary>
    Public Class LAOCopyForMath
        Public lengthN As Double
        Public areaN As Double
        Public formulaN As Double
        Public hasFormulaError As Boolean
        Public isSelectedinList As Boolean
        Public hasReadError As Boolean

        Public Sub New(lengthN As Double, areaN As Double, formulaN As Double, hasFormulaError As Boolean, isSelectedinList As Boolean, hasReadError As Boolean)
            Me.lengthN = lengthN
            Me.areaN = areaN
            Me.formulaN = formulaN
            Me.hasFormulaError = hasFormulaError
            Me.isSelectedinList = isSelectedinList
            Me.hasReadError = hasReadError
        End Sub
    End Class

    ''' <summary>
    ''' Defaults are empty text, isText False, hasError False and resN zero, so a new item reads as
    ''' a plain numeric zero with no error.
    ''' </summary>
    Public Class formulaResItem
        Public Property resText As String = ""
        Public Property isText As Boolean = False
        Public Property hasError As Boolean = False
        Public Property resN As Double = 0

    End Class

    ''' <summary>
    ''' Values pass through three stages: NUM holds the raw values copied from the base read, S
    ''' holds them after scaling, and RS holds them after rounding. Only the RS values feed the
    ''' length and area display strings.
    ''' </summary>
    Public Class LengthAreaObject
        Inherits elnebex.acklase.jednostavne_povrsine2

        ''' <summary>
        ''' updatefromParent fills these from the base class values; they are stored unscaled.
        ''' </summary>
        Private _lengthNUM As Double
        Private _areaNUM As Double

        Private _lengthS As Double
        Private _areaS As Double

        Private _lengthRS As Double
        Private _areaRS As Double

        Private _formulaResN As Double

        Private _pinned As Boolean

        Private _formulaRes As String = ""

        ''' <summary>
        ''' The double-underscore field backs the private _formulaError property, which
        ''' hasFormulaError wraps to add change notifications.
        ''' </summary>
        Private __formulaError As Boolean

        Private _hasTextResult As Boolean

        Private _listOfFormulaRes As List(Of formulaResItem)

        Private _isselected As Boolean

        ''' <summary>
        ''' Assigning through the property makes listOfFormulaRes start as an empty list rather than
        ''' Nothing, although the setter itself still accepts Nothing.
        ''' </summary>
        Public Sub New()
            listOfFormulaRes = New List(Of formulaResItem)
        End Sub

        ''' <summary>
        ''' Returns "" when the base xrecName is Nothing, so hasName can read Length without a null
        ''' check. The setter also raises hasName because that flag is derived from the name.
        ''' </summary>
        Public Property name() As String
            Get
                If Me.xrecName Is Nothing Then
                    Return ""
                Else
                    Return Me.xrecName
                End If
            End Get
            Set(ByVal value As String)
                xrecName = value
                OnPropertyChanged(New PropertyChangedEventArgs("name"))
                OnPropertyChanged(New PropertyChangedEventArgs("hasName"))
            End Set
        End Property

        ''' <summary>
        ''' The S and RS setters raise no notification, so whoever changes them must raise "length"
        ''' or "area" itself, as recalc does.
        ''' </summary>
        Public Property lengthRS As Double
            Get
                Return _lengthRS
            End Get
            Set(ByVal value As Double)
                _lengthRS = value
            End Set
        End Property

        Public Property areaRS As Double
            Get
                Return _areaRS
            End Get
            Set(ByVal value As Double)
                _areaRS = value
            End Set
        End Property

        Public Property lengthS As Double
            Get
                Return _lengthS
            End Get
            Set(ByVal value As Double)
                _lengthS = value
            End Set
        End Property

        Public Property areaS As Double
            Get
                Return _areaS
            End Get
            Set(ByVal value As Double)
                _areaS = value
            End Set
        End Property

        ''' <summary>
        ''' Formats the already rounded lengthRS. Before the first recalc it formats zero.
        ''' </summary>
        Public ReadOnly Property length As String
            Get

                Return mathCalc.convertToString(lengthRS)
            End Get
        End Property

        Public ReadOnly Property area As String
            Get
                Return mathCalc.convertToString(areaRS)
            End Get
        End Property

        Public Property formulaResN As Double
            Get
                Return _formulaResN
            End Get
            Set(ByVal value As Double)
                _formulaResN = value
            End Set
        End Property

        ''' <summary>
        ''' While hasFormulaError is True the getter masks the stored text with "--". The stored
        ''' text is kept, so clearing the flag shows the previous text again without setting it
        ''' anew.
        ''' </summary>
        Public Property formulaRes As String
            Get
                If hasFormulaError Then
                    Return "--"
                Else
                    Return _formulaRes
                End If
            End Get
            Set(ByVal value As String)
                _formulaRes = value
                OnPropertyChanged(New PropertyChangedEventArgs("formulaRes"))
            End Set
        End Property

        ''' <summary>
        ''' Rounds on every read instead of caching the result, unlike lengthRS and areaRS.
        ''' </summary>
        Public ReadOnly Property formulaRS As Double
            Get
                Return mathCalc.RoundNumber(formulaResN)
            End Get
        End Property

        Private Property _formulaError As Boolean
            Get
                Return __formulaError
            End Get
            Set(ByVal value As Boolean)
                __formulaError = value
            End Set
        End Property

        ''' <summary>
        ''' The setter also raises "formulaRes" because that getter's output depends on this flag.
        ''' </summary>
        Public Property hasFormulaError As Boolean
            Get
                Return _formulaError
            End Get
            Set(ByVal value As Boolean)
                _formulaError = value
                OnPropertyChanged(New PropertyChangedEventArgs("hasFormulaError"))
                OnPropertyChanged(New PropertyChangedEventArgs("formulaRes"))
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


        Public Property lengthNUM As Double
            Get
                Return _lengthNUM
            End Get
            Set(ByVal value As Double)
                _lengthNUM = value
            End Set
        End Property

        Public Property areaNUM As Double
            Get
                Return _areaNUM
            End Get
            Set(ByVal value As Double)
                _areaNUM = value
            End Set
        End Property

        Public Property listOfFormulaRes As List(Of formulaResItem)
            Get
                Return _listOfFormulaRes
            End Get
            Set(ByVal value As List(Of formulaResItem))
                _listOfFormulaRes = value
            End Set
        End Property

        Public Property pinned As Boolean
            Get
                Return _pinned
            End Get
            Set(ByVal value As Boolean)
                _pinned = value

                OnPropertyChanged(New PropertyChangedEventArgs("pinned"))
            End Set
        End Property


        ''' <summary>
        ''' With useFields on, this builds a field that reads the object's length property through
        ''' its object id, so the text follows the geometry. %ct8[...] carries bus.globalScale as
        ''' the conversion factor. The scale is written in invariant culture, so 0.5 stays "0.5" and
        ''' not "0,5" under a comma culture. With useFields off, it returns the rounded length
        ''' string.
        ''' </summary>
        Public ReadOnly Property lengthForCad As String
            Get
                If mydata1.appSettings.useFields Then
                    Return "%<\AcObjProp Object(%<\_ObjId " & Me.oidString & ">%)." & getComLengthName() & " \f ""%lu2%ct8[" & bus.globalScale.ToString(Globalization.CultureInfo.InvariantCulture) & "]"">%"
                Else
                    Return length
                End If
            End Get
        End Property

        ''' <summary>
        ''' Works like lengthForCad but always reads the property Area and uses globalAreaScale,
        ''' with no per-class name lookup.
        ''' </summary>
        Public ReadOnly Property areaForCad As String
            Get
                If mydata1.appSettings.useFields Then

                    Return "%<\AcObjProp Object(%<\_ObjId " & Me.oidString & ">%).Area \f ""%lu2%ct8[" & bus.globalAreaScale.ToString(Globalization.CultureInfo.InvariantCulture) & "]"">%"
                Else
                    Return area
                End If
            End Get
        End Property

        ''' <summary>
        ''' Uses the formula currently selected in the shared settings, not a formula stored on this
        ''' object.
        ''' </summary>
        Public ReadOnly Property formulaForCad As String
            Get
                If mydata1.appSettings.useFields Then

                    Return getAcFormula(mydata1.mathformulasettings.selectedmathSingleF)
                Else
                    Return formulaRes
                End If
            End Get
        End Property

        ''' <summary>
        ''' Builds an %&lt;\AcExpr&gt; field. If the formula has an error, the expression is "(--)".
        ''' Otherwise each token is appended in order: L becomes the length field times the global
        ''' scale in parentheses, A becomes the matching area term, "radians" adds nothing, and
        ''' every other token is copied as is.
        ''' </summary>
        Public Function getAcFormula(workingFormula As mathSingleF) As String

            Dim prefix As String = workingFormula.prefix

            Dim sufix As String = workingFormula.sufix

            If workingFormula.hasError Then
                Return "%<\AcExpr (--) \f ""%lu2%ct8%ps[" & prefix & "," & sufix & "]"">%"
            Else
                Dim tokens As ObjectModel.ReadOnlyCollection(Of String) = workingFormula.tokenizedFormula
                Dim txtReplaceLength As String = "(%<\AcObjProp Object(%<\_ObjId " & Me.oidString & ">%)." & getComLengthName() & " \f ""%lu2"">%*" & bus.globalScale.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
                Dim txtReplaceArea As String = "(%<\AcObjProp Object(%<\_ObjId " & Me.oidString & ">%).Area \f ""%lu2"">%*" & bus.globalAreaScale.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
                Dim txtData As String = ""

                Dim temp As String

                For Each token In tokens

                    Select Case token
                        Case Is = "L"
                            temp = txtReplaceLength
                        Case Is = "A"
                            temp = txtReplaceArea
                        Case Is = "radians"
                            temp = ""
                        Case Else

                            temp = token
                            Dim parsedDouble As Double = 0
                            ' Numbers are parsed in the user's number culture and rewritten in
                            ' invariant G17, so the expression gets a dot separator and full
                            ' precision. For example, with a comma culture the tokens L * 2,5
                            ' become "(lengthfield*scale)*2.5". Tokens that do not parse, such as
                            ' operators or brackets, pass through unchanged.
                            If Double.TryParse(token, Globalization.NumberStyles.Any, mydata1.appSettings.cultureNum, parsedDouble) Then
                                temp = parsedDouble.ToString("G17", Globalization.CultureInfo.InvariantCulture)
                            End If

                    End Select

                    txtData = txtData & temp

                Next

                ' The prefix and suffix are wrapped around the result through %ps[prefix,sufix] in
                ' both branches.
                Return "%<\AcExpr (" & txtData & ") \f ""%lu2%ct8%ps[" & prefix & "," & sufix & "]"">%"
            End If

        End Function

        ''' <summary>
        ''' The COM property holding the length depends on the object class. A class found in the
        ''' lookup table gets its mapped name, and any other class, or an unmatched objClass, falls
        ''' back to "Length".
        ''' </summary>
        Private Function getComLengthName() As String

            Dim defaultName As String = "Length"

            Dim lengthName As String = ""

            If _replacementLengthNames.TryGetValue(objClass, lengthName) Then
                Return lengthName
            Else
                Return defaultName
            End If
        End Function

        ''' <summary>
        ''' One shared table is used for all instances. Keys must match the class string exactly,
        ''' because the default string comparer is case-sensitive.
        ''' </summary>
        Private Shared ReadOnly _replacementLengthNames As New Dictionary(Of String, String) From {
            {"AcDbCircle", "Circumference"}, {"AcDbArc", "ArcLength"}
        }

        ''' <summary>
        ''' Scaling runs before rounding, so rounding applies to the displayed scaled value. The two
        ''' events are raised at the end because the RS setters do not notify on their own.
        ''' </summary>
        Public Sub recalc()
            Me.lengthS = mathCalc.ScaleLength(Me.lengthNUM)
            Me.lengthRS = mathCalc.RoundNumber(Me.lengthS)

            Me.areaS = mathCalc.ScaleArea(Me.areaNUM)
            Me.areaRS = mathCalc.RoundNumber(Me.areaS)

            OnPropertyChanged(New PropertyChangedEventArgs("length"))
            OnPropertyChanged(New PropertyChangedEventArgs("area"))
        End Sub

        ''' <summary>
        ''' sett and bus read the shared mydata1 members on every access. They reflect whatever
        ''' settings and data are active at the time of the read, not at the time of construction.
        ''' </summary>
        Public ReadOnly Property sett As settings1
            Get
                Return mydata1.appSettings
            End Get
        End Property

        Public ReadOnly Property bus As mydataholder1
            Get
                Return mydata1.activeData
            End Get
        End Property

        ''' <summary>
        ''' True for any non-empty name. Because name never returns Nothing, the Length call cannot
        ''' throw here.
        ''' </summary>
        Public ReadOnly Property hasName As Boolean
            Get
                If Me.name.Length > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get

        End Property

        Public Property isSelectedinList As Boolean
            Get
                Return _isselected
            End Get
            Set(value As Boolean)
                _isselected = value
                OnPropertyChanged(New PropertyChangedEventArgs("isSelectedinList"))
            End Set
        End Property

        ''' <summary>
        ''' Runs when the base raises readIsFinished. name and hasName are re-raised because the
        ''' read can change xrecName without going through the name setter. The base duljina and
        ''' povrsina are then copied into the NUM values and recalc refreshes the scaled and rounded
        ''' values. Formula state is left untouched.
        ''' </summary>
        Private Sub updatefromParent() Handles MyBase.readIsFinished
            OnPropertyChanged(New PropertyChangedEventArgs("name"))
            OnPropertyChanged(New PropertyChangedEventArgs("hasName"))
            Me.lengthNUM = Me.duljina
            Me.areaNUM = Me.povrsina
            Me.recalc()
        End Sub

    End Class

    ''' <summary>
    ''' Record of plain values with no change notification. The parameterless constructor leaves the
    ''' tag and formula text Nothing and the numbers zero.
    ''' </summary>
    Public Class LengthAreaObjectExport
        Private _tag As String
        Private _length As Double
        Private _area As Double
        Private _formulaN As Double
        Private _formulaTXT As String


        Public Sub New()

        End Sub

        Public Sub New(taginit As String, lengthinit As Double, areainit As Double, formulaNinit As Double, formulaTXTinit As String)
            Me._tag = taginit
            Me._length = lengthinit
            Me._area = areainit
            Me._formulaN = formulaNinit
            Me._formulaTXT = formulaTXTinit
        End Sub

        Public Property tag() As String
            Get
                Return _tag
            End Get
            Set(ByVal value As String)
                _tag = value
            End Set
        End Property

        Public Property length As Double
            Get
                Return Me._length
            End Get
            Set(value As Double)
                Me._length = value
            End Set
        End Property

        Public Property area As Double
            Get
                Return Me._area
            End Get
            Set(value As Double)
                Me._area = value
            End Set
        End Property

        Public Property formulaN As Double
            Get
                Return Me._formulaN
            End Get
            Set(value As Double)
                Me._formulaN = value
            End Set
        End Property

        Public Property formulaTXT As String
            Get
                Return Me._formulaTXT
            End Get
            Set(value As String)
                Me._formulaTXT = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Keeps only preformatted strings and implements change notification itself instead of
    ''' inheriting it.
    ''' </summary>
    Public Class LengthAreaObjectLive
        Implements INotifyPropertyChanged

        Private _length As String

        Private _area As String

        Private _isActive As Boolean

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public Sub New()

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
                Return Me._area
            End Get
            Set(value As String)
                _area = value

                OnPropertyChanged(New PropertyChangedEventArgs("area"))
            End Set
        End Property

        ''' <summary>
        ''' Scales and rounds straight to text without keeping the numbers. Each setter raises its
        ''' own event, so one call raises two notifications.
        ''' </summary>
        Public Sub SetValues(lengthnum As Double, areanum As Double)
            Me.length = mathCalc.RoundNumberToString(mathCalc.ScaleLength(lengthnum))
            Me.area = mathCalc.RoundNumberToString(mathCalc.ScaleArea(areanum))
        End Sub

        Public Property isActive As Boolean
            Get
                Return _isActive
            End Get
            Set(value As Boolean)
                _isActive = value
                OnPropertyChanged(New PropertyChangedEventArgs("isActive"))
            End Set
        End Property

        Public ReadOnly Property sett As settings1
            Get
                Return mydata1.appSettings
            End Get
        End Property

        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached, so this is harmless before any
        ''' binding exists.
        ''' </summary>
        Private Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, e)
        End Sub
    End Class
End Namespace
