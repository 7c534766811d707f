' Wraps the AutoCAD Editor of one Document so that callers can prompt the user for entities,
' points, numbers, text, keywords and selections. Each method builds the matching prompt options
' object and returns the editor's raw result, so the caller checks its Status. The editor is
' captured once in the constructor, and every later call goes to that document.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry


Namespace helpers
Public Class EditorHelper
    ''' <summary>
    ''' Bound for the helper's whole lifetime to the editor of the Document given to the
    ''' constructor.
    ''' </summary>
    Dim _editor As Editor

    Public Sub New(document As Document)
        _editor = document.Editor
    End Sub

    Public Function PromptForObject(promptMessage As String, allowedType As Type, exactMatchOfAllowedType As Boolean) As PromptEntityResult
        Dim peo As New PromptEntityOptions(promptMessage)
        peo.SetRejectMessage("Entity is not of required type.")
        ' When the exact-match flag is False, subclasses of allowedType are accepted as well, and
        ' any other pick shows the reject message set above.
        peo.AddAllowedClass(allowedType, exactMatchOfAllowedType)
        Return _editor.GetEntity(peo)
    End Function

    Public Function PromptForPoint(promptMessage As String) As PromptPointResult
        Dim pno As New PromptPointOptions(promptMessage)
        Return _editor.GetPoint(pno)
    End Function

    Public Function PromptForPoint(promptPointOptions As PromptPointOptions) As PromptPointResult
        Return _editor.GetPoint(promptPointOptions)
    End Function

    Public Function PromptForDouble(promptMessage As String, Optional defaultValue As Double = Nothing) As PromptDoubleResult
        Dim pdo As New PromptDoubleOptions(promptMessage)

        ' Nothing as a Double is 0, so this tests whether defaultValue is nonzero: 2.5 sets a
        ' default, while 0 or an omitted argument offers none.
        If Math.Abs(defaultValue - Nothing) > Double.Epsilon Then
            pdo.UseDefaultValue = True
            pdo.DefaultValue = defaultValue
        End If

        Return _editor.GetDouble(pdo)
    End Function

    Public Function PromptForInteger(promptMessage As String, Optional defValue As Integer = Nothing) As PromptIntegerResult
        Dim pio As New PromptIntegerOptions(promptMessage)
        ' These settings accept only positive integers and forbid an empty reply.
        pio.AllowNegative = False
        pio.AllowZero = False
        pio.AllowNone = False
        pio.DefaultValue = defValue

        Return _editor.GetInteger(pio)
    End Function

    Public Function PromptForText(promptMessage As String, Optional defValue As String = "") As PromptResult
        Dim pso As New PromptStringOptions(promptMessage)
        ' Allowing spaces makes only Enter end the input, so the text may contain spaces.
        pso.AllowSpaces = True
        pso.DefaultValue = defValue
        Return _editor.GetString(pso)
    End Function

    Public Function PromptForKeywordSelection(promptMessage As String, keywords As IEnumerable(Of String), allowNone As Boolean, Optional defaultKeyword As String = "") As PromptResult
        Dim pko As New PromptKeywordOptions(promptMessage)

        For Each keyword As String In keywords
            pko.Keywords.Add(keyword)
        Next

        ' An empty defaultKeyword leaves the keyword list with no default.
        If defaultKeyword <> "" Then
            pko.Keywords.Default = defaultKeyword
        End If

        Return _editor.GetKeywords(pko)
    End Function

    Public Function PromptForSelection(promptSelectionOptions As PromptSelectionOptions, Optional filter As SelectionFilter = Nothing) As PromptSelectionResult
        ' A Nothing filter is passed through to the editor unchanged.
        Return _editor.GetSelection(promptSelectionOptions, filter)
    End Function

    Public Sub WriteMessage(message As String)
        _editor.WriteMessage(message)
    End Sub

    Public Sub DrawVector(frompoint As Point3d, towards As Point3d, color As Integer, drawHighlighted As Boolean)
        ' The color is an AutoCAD color index.
        _editor.DrawVector(frompoint, towards, color, drawHighlighted)
    End Sub
End Class
End Namespace
