Imports System.Globalization
Imports elnebex.klase
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The formula engine as the palette uses it: tokenize once, then evaluate with the variables
''' that recalcBasic builds (scalars in element 0, lists whole, tag as text).
''' </summary>
Public Class FormulaTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each test, so every test starts from the
    ''' parser's default settings.
    ''' </summary>
    Private ReadOnly parser As New mymathparser
    ''' <summary>
    ''' Ls sums to 12 over 4 values. Lt and At are empty lists.
    ''' </summary>
    Private ReadOnly vars As New Dictionary(Of String, Double()) From {
        {"L", {2.5}}, {"A", {4}}, {"n", {1}}, {"cc", {0}}, {"Ls", {1, 2, 3, 6}}, {"As", {4}}, {"Lt", {}}, {"At", {}}}
    Private ReadOnly varsStr As New Dictionary(Of String, String()) From {{"tag", {"W1"}}}

    Private Function eval(formula As String) As Double
        Return parser.getValue(parser(formula), vars, varsStr)
    End Function

    <Fact>
    Public Sub NumbersFollowPrecedenceBracketsListFunctionsAndCulture()
        ' 4^2 = 16, times 3 is 48, plus 2 is 50.
        Assert.Equal(50.0, eval("2+3*4^2"))
        Assert.Equal(18.0, eval("(L+2)*A"))
        Assert.Equal(3.0, eval("sum(Ls)/count(Ls)"))
        ' max(Ls) = 6, plus L = 2.5, gives 8.5.
        Assert.Equal(8.5, eval("max(Ls)+L"))
        Assert.False(parser.hasError)

        parser.setCulture(CultureInfo.GetCultureInfo("de-DE"))
        ' In de-DE the comma is the decimal separator, so "1,5" is 1.5 and 2.5 * 1.5 = 3.75.
        Assert.Equal(3.75, eval("L*1,5"))
        ' With the comma taken as a decimal separator, ";" separates the arguments: max(1;2;3;6;2)
        ' = 6.
        Assert.Equal(6.0, eval("max(Ls;2)"))
    End Sub

    <Fact>
    Public Sub NumbersInTextTakeTheDefaultTwoDecimalsBeforeAnySetting()
        eval("tag & "" "" & L & "" "" & (L-L)")
        Assert.Equal("W1 2.50 0.00", parser.getText)
    End Sub

    <Fact>
    Public Sub TextResultWithTagAndBadFormula()
        parser.roundResultDecimals = 2
        parser.trimResultTrailingZeros = True
        eval("tag & "": "" & L*2")
        Assert.False(parser.hasError)
        Assert.True(parser.hasTextResult)
        ' L*2 = 5, rounded to "5.00", and trimming its zeros gives "5".
        Assert.Equal("W1: 5", parser.getText)

        eval("2*(L+")
        Assert.True(parser.hasError)
        eval("sqrt(Ls)")
        ' sqrt takes one value, so the four-element Ls is refused as well.
        Assert.True(parser.hasError)
    End Sub
End Class
