Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Text.RegularExpressions

Namespace htb
''' <summary>
''' Shows a formula with its known words (functions, operators, variables) in bold.
''' </summary>
Public Class HighlightedTextBlock
    Inherits TextBlock

    ''' <summary>
    ''' Each new Formula rebuilds the runs through rebuild, and the empty default gives a block with
    ''' no runs.
    ''' </summary>
    Public Shared ReadOnly FormulaProperty As DependencyProperty = DependencyProperty.Register("Formula", GetType(String),
        GetType(HighlightedTextBlock), New PropertyMetadata("", AddressOf rebuild))
    ''' <summary>
    ''' The callback fires only when the property is set to another collection, so words added to
    ''' the same collection in place do not bold anything until the property is set again.
    ''' </summary>
    Public Shared ReadOnly HighlightWordsProperty As DependencyProperty = DependencyProperty.Register("HighlightWords",
        GetType(IEnumerable(Of String)), GetType(HighlightedTextBlock), New PropertyMetadata(Nothing, AddressOf rebuild))

    Public Property Formula As String
        Get
            Return GetValue(FormulaProperty)
        End Get
        Set(value As String)
            SetValue(FormulaProperty, value)
        End Set
    End Property

    Public Property HighlightWords As IEnumerable(Of String)
        Get
            Return GetValue(HighlightWordsProperty)
        End Get
        Set(value As IEnumerable(Of String))
            SetValue(HighlightWordsProperty, value)
        End Set
    End Property

    Private Shared Sub rebuild(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim tb As HighlightedTextBlock = d
        ' With no word list the set is empty and nothing is bold. The set's default comparer is
        ' case-sensitive, so "SUM" does not match "sum".
        Dim words As New HashSet(Of String)(If(tb.HighlightWords, New List(Of String)))
        ' Without clearing, each rebuild would append its runs after the old ones.
        tb.Inlines.Clear()
        ' Words, numbers and single signs in turn; the spaces stay with the sign before them.
        For Each m As Match In Regex.Matches(If(tb.Formula, ""), "[\w.]+\s*|[^\w.]\s*")
            Dim r As New Run(m.Value)
            ' The regex keeps trailing spaces with the token before them, so "sum(Ls) + 2" splits
            ' into "sum", "(", "Ls", ") ", "+ " and "2". Trim lets "sum" or "+ " match a listed
            ' word.
            If words.Contains(m.Value.Trim()) Then r.FontWeight = FontWeights.Bold
            tb.Inlines.Add(r)
        Next
    End Sub
End Class
End Namespace
