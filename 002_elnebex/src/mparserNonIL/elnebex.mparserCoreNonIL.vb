' Holds number-display helpers and statistics extensions. RoundAndTrim keeps rounding and
' formatting settings, and its setters rebuild a cached format string, so reads always match the
' latest decimals and trimming choice. Rounding to a value and formatting to a string are kept
' separate, so a string can be made with or without the midpoint policy. IEnumerableExtension adds
' median, mode and two standard deviations to Double sequences; the deviations share one routine
' that differs only by the divisor's correction.
Namespace mparserNonIL

    Public Class RoundAndTrim
        ''' <summary>
        ''' Invariant by default, so output uses "." for decimals and "," for grouping on any
        ''' machine.
        ''' </summary>
        Property cultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Private _trimTrailingZeros As Boolean = False
        Property trimTrailingZeros As Boolean
            Get
                Return _trimTrailingZeros
            End Get
            Set(value As Boolean)
                _trimTrailingZeros = value
                setFormatSpecifier()
            End Set
        End Property
        Private _roundToDecimals As Integer = 2
        Property roundToDecimals As Integer
            Get
                Return _roundToDecimals
            End Get
            Set(value As Integer)
                _roundToDecimals = value
                setFormatSpecifier()
            End Set
        End Property
        ''' <summary>
        ''' Changing this or cultureInfo does not rebuild formatSpecifier; only the policy for
        ''' RoundNumber changes.
        ''' </summary>
        Private _roundingPolicy As MidpointRounding = MidpointRounding.AwayFromZero
        Property roundingPolicy As MidpointRounding
            Get
                Return _roundingPolicy
            End Get
            Set(value As MidpointRounding)
                _roundingPolicy = value
            End Set
        End Property
        ''' <summary>
        ''' This stays in use until either setter rebuilds it; it is what setFormatSpecifier makes of
        ''' the defaults (two decimals, zeros kept).
        ''' </summary>
        Private formatSpecifier As String = "N2" 'default value
        ReadOnly Property getFormatSpecifier As String
            Get
                Return formatSpecifier
            End Get
        End Property

        Private Sub setFormatSpecifier()
            If trimTrailingZeros Then
                ' For 2 decimals this gives "###,##0.##", so 1234.5 prints as "1,234.5" rather
                ' than "1,234.50".
                formatSpecifier = "###,##0." + New String("#"c, roundToDecimals)
            Else
                formatSpecifier = "N" + roundToDecimals.ToString()
            End If
        End Sub
        Public Function RoundNumber(number As Double) As Double
            Return Math.Round(number, roundToDecimals, roundingPolicy)
        End Function
        ''' <summary>
        ''' Rounding first makes the midpoint policy decide: 0.125 at 2 decimals gives "0.13" with
        ''' AwayFromZero and "0.12" with ToEven.
        ''' </summary>
        Public Function RoundNumberToString(number As Double) As String
            Return convertToString(RoundNumber(number))
        End Function
        Public Function convertToString(number As Double) As String
            Return number.ToString(formatSpecifier, cultureInfo)
        End Function
        Public Function convertToStringMax(number As Double) As String
            ' Ignores rounding and trimming settings; G17 gives enough digits to round-trip the
            ' Double.
            Return number.ToString("G17", cultureInfo)
        End Function

    End Class

    Public Module IEnumerableExtension

        'Functions used for Enuerablee;First Order statistics
        <System.Runtime.CompilerServices.Extension()>
        Public Function median(vars As IEnumerable(Of Double)) As Double
            ' Sorting a new array leaves the caller's sequence in its own order. {4,1,3,2} sorts
            ' to {1,2,3,4}, half is 2, result (2+3)/2 = 2.5.
            vars = vars.ToArray()
            Array.Sort(vars)
            If vars.Count() = 0 Then Return 0
            Dim half As Integer = vars.Count() \ 2
            If vars.Count() Mod 2 = 0 Then
                Return (vars(half - 1) + vars(half)) / 2
            Else
                Return (vars(half))
            End If
        End Function
        <System.Runtime.CompilerServices.Extension()>
        Public Function mode(numbers As IEnumerable(Of Double)) As Double
            If numbers.Count() = 0 Then Return 0
            ' Ties keep first-seen order because OrderByDescending is stable, so {1,2,2,1} returns
            ' 1. Empty input returns 0.
            Return numbers.GroupBy(Function(n) n).OrderByDescending(Function(g) g.Count()).Select(Function(g) g.Key).FirstOrDefault
        End Function

        'Functions used for Enuerablee;Standard Daviations, local functions
        <System.Runtime.CompilerServices.Extension()>
        Public Function StdDevP(data As IEnumerable(Of Double)) As Double
            ' Correction 0 divides by the count (population); StdDev below uses count minus 1
            ' (sample).
            Return StdDevLogic(data, 0)
        End Function
        <System.Runtime.CompilerServices.Extension()>
        Public Function StdDev(data As IEnumerable(Of Double)) As Double
            Return StdDevLogic(data, 1)
        End Function
        Private Function StdDevLogic(data As IEnumerable(Of Double), correction As Integer) As Double
            If data Is Nothing Then Throw New ArgumentNullException("empty set")
            ' Non-null empty data makes Average throw InvalidOperationException.
            Dim MathMean As Double = data.Average()
            Dim squaresOfDeviations As List(Of Double) = data.Select(Function(u) (MathMean - u) ^ 2).ToList
            ' For {2,4}: mean 3, sum of squares 2, so correction 0 gives 1 and correction 1 gives about
            ' 1.414. A single value with correction 1 divides 0 by 0 and gives NaN.
            Return Math.Sqrt(squaresOfDeviations.Sum / (squaresOfDeviations.Count - correction))
        End Function

    End Module

End Namespace
