Namespace mparserNonIL

    ''' <summary>
    ''' Formula engine. GetTokens splits a formula into tokens that are literal pieces of it (spaces
    ''' dropped); Parse evaluates them. Every numeric variable is an array: a scalar is element 0 of
    ''' a one-element array, a list (Ls, Lt, As, At) is meant for the aggregate functions. String
    ''' variables such as tag, string literals in double quotes and the operator &amp; give a text
    ''' result.
    ''' </summary>
    Public Class MathParser
        Private ReadOnly useRoundtripLogic As Boolean
        Private ReadOnly allowSpaceAfterFunctionName As Boolean

        ''' <summary>
        ''' Declared variables; a variable of the same name in the working set is read instead.
        ''' Names are case-sensitive (L, l and Ls are three variables).
        ''' </summary>
        Public ReadOnly Property LocalVariables As New Dictionary(Of String, Double())
        ''' <summary>
        ''' Variables read from the working set on every parse, even while caching is enabled.
        ''' </summary>
        Public ReadOnly Property NonCachingVars As New HashSet(Of String)
        ''' <summary>
        ''' Function names are not case-sensitive. Each function gets the values of all its
        ''' arguments in one array, a list variable contributing every element.
        ''' </summary>
        Public ReadOnly Property LocalFunctions As New Dictionary(Of String, Func(Of Double(), Double))(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' &amp; joins text; + joins text too when either side is text. Arguments are separated by ;
        ''' (or by , when the culture's decimal separator is not a comma).
        ''' </summary>
        Public ReadOnly Property OperatorList As New List(Of String) From {"+", "-", "*", "/", "^", "&", "(", ")", ";"}
        ''' <summary>
        ''' Formats the numbers written into a text result.
        ''' </summary>
        Public ReadOnly Property roundAndTrim As New Global.elnebex.mparserNonIL.RoundAndTrim

        Private _cultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        ''' <summary>
        ''' Culture of the numbers in formulas (decimal separator) and in text results.
        ''' </summary>
        Public Property cultureInfo As Globalization.CultureInfo
            Get
                Return _cultureInfo
            End Get
            Set(value As Globalization.CultureInfo)
                _cultureInfo = value
                roundAndTrim.cultureInfo = value
            End Set
        End Property

        Private _hasTextResult As Boolean
        Public ReadOnly Property hasTextResult As Boolean
            Get
                Return _hasTextResult
            End Get
        End Property
        Private _resultText As String = ""
        ''' <summary>
        ''' The text of the last parse; for a numeric result, the number as it would show in text.
        ''' </summary>
        Public ReadOnly Property resultText As String
            Get
                Return _resultText
            End Get
        End Property

        Private ReadOnly cache As New Dictionary(Of String, Object)
        Private _cachingEnabled As Boolean = False
        ''' <summary>
        ''' While enabled, a variable not in NonCachingVars is read once and its value (every
        ''' element) reused by later parses. Switching it off empties the cache.
        ''' </summary>
        Public Property cachingEnabled As Boolean
            Get
                Return _cachingEnabled
            End Get
            Set(value As Boolean)
                If Not value Then cache.Clear()
                _cachingEnabled = value
            End Set
        End Property

        Private workVars As Dictionary(Of String, Double())
        Private workVarsStr As Dictionary(Of String, String())
        Private tok As ObjectModel.ReadOnlyCollection(Of String)
        Private pos As Integer

        ''' <param name="useRoundtripLogic">With a negative roundAndTrim.roundToDecimals (raw
        ''' numbers), numbers in text are written with every digit (G17), so they parse back to the
        ''' same Double; otherwise with the shorter default format.</param>
        ''' <param name="allowSpaceAfterFunctionName">Allows "sin (x)"; when False GetTokens
        ''' throws on a space between a name and its bracket.</param>
        Public Sub New(useRoundtripLogic As Boolean, allowSpaceAfterFunctionName As Boolean)
            Me.useRoundtripLogic = useRoundtripLogic
            Me.allowSpaceAfterFunctionName = allowSpaceAfterFunctionName
            ' Aggregates take any number of values.
            LocalFunctions.Add("sum", Function(a) a.Sum())
            LocalFunctions.Add("min", Function(a) a.Min())
            LocalFunctions.Add("max", Function(a) a.Max())
            LocalFunctions.Add("avg", Function(a) a.Average())
            LocalFunctions.Add("average", Function(a) a.Average())
            LocalFunctions.Add("count", Function(a) a.Length)
            LocalFunctions.Add("median", Function(a) a.median())
            LocalFunctions.Add("mode", Function(a) a.mode())
            LocalFunctions.Add("stdev", Function(a) a.StdDev())
            LocalFunctions.Add("stdevp", Function(a) a.StdDevP())
            ' Scalar functions take one value; round takes an optional number of decimals and
            ' rounds midpoints by roundAndTrim.roundingPolicy.
            LocalFunctions.Add("abs", Function(a) Math.Abs(arity(a, 1, 1)(0)))
            LocalFunctions.Add("sqrt", Function(a) Math.Sqrt(arity(a, 1, 1)(0)))
            LocalFunctions.Add("round", Function(a) Math.Round(arity(a, 1, 2)(0), If(a.Length = 2, CInt(a(1)), 0), roundAndTrim.roundingPolicy))
            LocalFunctions.Add("floor", Function(a) Math.Floor(arity(a, 1, 1)(0)))
            LocalFunctions.Add("ceiling", Function(a) Math.Ceiling(arity(a, 1, 1)(0)))
            ' Trigonometry works in radians; radians(x) converts degrees. A CAD field expression
            ' takes degrees, so getAcFormula drops the token "radians" and keeps the bracket.
            LocalFunctions.Add("sin", Function(a) Math.Sin(arity(a, 1, 1)(0)))
            LocalFunctions.Add("cos", Function(a) Math.Cos(arity(a, 1, 1)(0)))
            LocalFunctions.Add("tan", Function(a) Math.Tan(arity(a, 1, 1)(0)))
            LocalFunctions.Add("radians", Function(a) arity(a, 1, 1)(0) * Math.PI / 180)
        End Sub

        Private Shared Function arity(a As Double(), min As Integer, max As Integer) As Double()
            If a.Length < min OrElse a.Length > max Then Throw New ArgumentException("Wrong number of values for the function.")
            Return a
        End Function

        ''' <summary>
        ''' The working set is read at parse time, so values written into its arrays in place are
        ''' seen. Nothing for either dictionary keeps that part of the previous working set.
        ''' </summary>
        Public Sub addWorkingSetOfVars(vars As Dictionary(Of String, Double()), varsStr As Dictionary(Of String, String()))
            If vars IsNot Nothing Then workVars = vars
            If varsStr IsNot Nothing Then workVarsStr = varsStr
        End Sub

#Region "tokens"
        ''' <summary>
        ''' Tokens are numbers in the culture ("1,5" in hr-HR), names, quoted strings ("" inside for
        ''' a quote) and one-character operators. A character it does not know, or a quote that is
        ''' never closed, is a token of its own, which Parse refuses.
        ''' </summary>
        Public Function GetTokens(formula As String) As ObjectModel.ReadOnlyCollection(Of String)
            Dim tokens As New List(Of String)
            Dim dec As String = cultureInfo.NumberFormat.NumberDecimalSeparator
            Dim i As Integer = 0
            Do While i < formula.Length
                Dim c As Char = formula(i)
                Dim start As Integer = i
                If Char.IsWhiteSpace(c) Then
                    i += 1
                    Continue Do
                ElseIf isDigit(formula, i) OrElse (isAt(formula, i, dec) AndAlso isDigit(formula, i + dec.Length)) Then
                    i = skipDigits(formula, i)
                    If isAt(formula, i, dec) AndAlso isDigit(formula, i + dec.Length) Then i = skipDigits(formula, i + dec.Length)
                    If i < formula.Length AndAlso Char.ToLower(formula(i)) = "e"c Then
                        Dim j As Integer = i + 1
                        If j < formula.Length AndAlso (formula(j) = "+"c OrElse formula(j) = "-"c) Then j += 1
                        If isDigit(formula, j) Then i = skipDigits(formula, j)
                    End If
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Do While i < formula.Length AndAlso (Char.IsLetterOrDigit(formula(i)) OrElse formula(i) = "_"c)
                        i += 1
                    Loop
                    Dim j As Integer = i
                    Do While j < formula.Length AndAlso Char.IsWhiteSpace(formula(j))
                        j += 1
                    Loop
                    If j > i AndAlso j < formula.Length AndAlso formula(j) = "("c AndAlso Not allowSpaceAfterFunctionName Then
                        Throw New FormatException("No space allowed between '" & formula.Substring(start, i - start) & "' and its bracket.")
                    End If
                ElseIf c = """"c Then
                    Do
                        i = formula.IndexOf(""""c, i + 1)
                        If i < 0 Then Exit Do
                        i += 1
                    Loop While i < formula.Length AndAlso formula(i) = """"c
                    If i < 0 Then i = start + 1
                ElseIf "+-*/^&();".IndexOf(c) >= 0 OrElse (c = ","c AndAlso dec <> ",") Then
                    i += 1
                Else
                    i += 1
                End If
                tokens.Add(formula.Substring(start, i - start))
            Loop
            Return tokens.AsReadOnly()
        End Function

        Private Shared Function isDigit(s As String, i As Integer) As Boolean
            Return i < s.Length AndAlso s(i) >= "0"c AndAlso s(i) <= "9"c
        End Function
        Private Shared Function isAt(s As String, i As Integer, part As String) As Boolean
            Return i + part.Length <= s.Length AndAlso String.CompareOrdinal(s, i, part, 0, part.Length) = 0
        End Function
        Private Shared Function skipDigits(s As String, i As Integer) As Integer
            Do While isDigit(s, i)
                i += 1
            Loop
            Return i
        End Function
#End Region

#Region "evaluation"
        ''' <summary>
        ''' Evaluates the tokens. Precedence from low to high: &amp;, + -, * /, unary minus, ^ (right
        ''' to left, so -2^2 = -4 and 2^3^2 = 512). A text result returns 0 and sets hasTextResult
        ''' and resultText. Throws on bad syntax, an unknown name, division by zero, text that is
        ''' not a number used in arithmetic, or a list used where one value is needed.
        ''' </summary>
        Public Function Parse(tokens As ObjectModel.ReadOnlyCollection(Of String)) As Double
            _hasTextResult = False
            _resultText = ""
            tok = tokens
            pos = 0
            If tok.Count = 0 Then Throw New FormatException("Empty formula.")
            Dim value As Object = parseConcat()
            If pos < tok.Count Then Throw New FormatException("Unexpected '" & tok(pos) & "'.")
            If TypeOf value Is String Then
                _hasTextResult = True
                _resultText = value
                Return 0
            End If
            Parse = toNumber(value)
            _resultText = numberToText(Parse)
        End Function

        Private Function accept(token As String) As Boolean
            If pos < tok.Count AndAlso tok(pos) = token Then
                pos += 1
                Return True
            End If
            Return False
        End Function

        Private Function parseConcat() As Object
            Dim left As Object = parseSum()
            Do While accept("&")
                left = toText(left) & toText(parseSum())
            Loop
            Return left
        End Function

        Private Function parseSum() As Object
            Dim left As Object = parseProduct()
            Do
                If accept("+") Then
                    Dim right As Object = parseProduct()
                    If TypeOf left Is String OrElse TypeOf right Is String Then
                        left = toText(left) & toText(right)
                    Else
                        left = {toNumber(left) + toNumber(right)}
                    End If
                ElseIf accept("-") Then
                    left = {toNumber(left) - toNumber(parseProduct())}
                Else
                    Return left
                End If
            Loop
        End Function

        Private Function parseProduct() As Object
            Dim left As Object = parseUnary()
            Do
                If accept("*") Then
                    left = {toNumber(left) * toNumber(parseUnary())}
                ElseIf accept("/") Then
                    Dim dividend As Double = toNumber(left)
                    Dim divisor As Double = toNumber(parseUnary())
                    If divisor = 0 Then Throw New DivideByZeroException()
                    left = {dividend / divisor}
                Else
                    Return left
                End If
            Loop
        End Function

        Private Function parseUnary() As Object
            If accept("-") Then Return {-toNumber(parseUnary())}
            If accept("+") Then Return {toNumber(parseUnary())}
            Dim base As Object = parsePrimary()
            If accept("^") Then Return {toNumber(base) ^ toNumber(parseUnary())}
            Return base
        End Function

        Private Function parsePrimary() As Object
            If pos >= tok.Count Then Throw New FormatException("The formula ends too early.")
            Dim t As String = tok(pos)
            pos += 1
            If t = "(" Then
                Dim inner As Object = parseConcat()
                If Not accept(")") Then Throw New FormatException("Missing ')'.")
                Return inner
            ElseIf t.StartsWith("""") AndAlso t.Length > 1 Then
                Return t.Substring(1, t.Length - 2).Replace("""""", """")
            ElseIf Char.IsLetter(t(0)) OrElse t(0) = "_"c Then
                If accept("(") Then Return {callFunction(t)}
                Return getVariable(t)
            ElseIf isDigit(t, 0) OrElse isAt(t, 0, cultureInfo.NumberFormat.NumberDecimalSeparator) Then
                Return {Double.Parse(t, Globalization.NumberStyles.Float, cultureInfo)}
            End If
            Throw New FormatException("Unexpected '" & t & "'.")
        End Function

        Private Function callFunction(name As String) As Double
            Dim f As Func(Of Double(), Double) = Nothing
            If Not LocalFunctions.TryGetValue(name, f) Then Throw New ArgumentException("Unknown function '" & name & "'.")
            Dim values As New List(Of Double)
            If Not accept(")") Then
                Do
                    Dim v As Object = parseConcat()
                    If TypeOf v Is String Then values.Add(toNumber(v)) Else values.AddRange(DirectCast(v, Double()))
                Loop While accept(";") OrElse accept(",")
                If Not accept(")") Then Throw New FormatException("Missing ')' after the arguments of '" & name & "'.")
            End If
            Return f(values.ToArray())
        End Function

        ''' <summary>
        ''' A string variable gives its element 0 as text; a numeric one its array. The string
        ''' working set comes first (tag is also declared as a number), then the numeric working
        ''' set, then LocalVariables.
        ''' </summary>
        Private Function getVariable(name As String) As Object
            Dim useCache As Boolean = cachingEnabled AndAlso Not NonCachingVars.Contains(name)
            Dim value As Object = Nothing
            If useCache AndAlso cache.TryGetValue(name, value) Then Return value
            Dim s As String() = Nothing
            Dim d As Double() = Nothing
            If workVarsStr IsNot Nothing AndAlso workVarsStr.TryGetValue(name, s) Then
                value = s(0)
            ElseIf (workVars IsNot Nothing AndAlso workVars.TryGetValue(name, d)) OrElse LocalVariables.TryGetValue(name, d) Then
                value = d.Clone()
            Else
                Throw New ArgumentException("Unknown variable '" & name & "'.")
            End If
            If useCache Then cache(name) = value
            Return value
        End Function

        ''' <summary>
        ''' Text is read as a number in the culture; a list must hold exactly one value.
        ''' </summary>
        Private Function toNumber(value As Object) As Double
            If TypeOf value Is String Then Return Double.Parse(value, Globalization.NumberStyles.Float, cultureInfo)
            Dim d As Double() = value
            If d.Length <> 1 Then Throw New ArgumentException("A list of " & d.Length & " values needs a function such as sum.")
            Return d(0)
        End Function

        Private Function toText(value As Object) As String
            If TypeOf value Is String Then Return value
            Return numberToText(toNumber(value))
        End Function

        Private Function numberToText(number As Double) As String
            If roundAndTrim.roundToDecimals < 0 Then
                Return If(useRoundtripLogic, roundAndTrim.convertToStringMax(number), number.ToString(cultureInfo))
            End If
            Return roundAndTrim.RoundNumberToString(number)
        End Function
#End Region

    End Class

End Namespace
