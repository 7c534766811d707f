' Holds the list of measured CAD objects and turns it into cumulative length, area and formula
' results, which it then copies, inserts into the drawing or exports. The constructor hooks the
' tracked list's change and read-finished events to calcCum. Each list change therefore runs
' recalcBasic and then recalcFormula. recalcBasic must come first, because it builds fresh
' cumulative.varsNum and varsStr dictionaries that recalcFormula writes into by key. The selection
' flags recalcBasic stores in helper are read later by getcandidates, zoomto and the formula
' total. The scale and rounding setters go through recalcValues, which recalculates each item and
' then the totals.
Imports System.ComponentModel
#If nanoCAD Then
Imports ncadapp = Teigha.Runtime
Imports acrx = Teigha.Runtime
Imports ncaddb = Teigha.Runtime
#Else
Imports System.Runtime.Serialization.Formatters.Binary
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports acrx = Autodesk.AutoCAD.Runtime
Imports acadapp = Autodesk.AutoCAD.ApplicationServices.Application
Imports acad = Autodesk.AutoCAD.Applicationservices.Core
#End If
Imports acbrush
Imports System.IO
Imports System.Xml.Serialization
Imports elnebex.aplikacija_dll
Imports apprun
Imports elnebex.acklase
Imports elnebex.klase
Imports elnebex.helpers
Imports elnebex.math
Imports System.Collections.ObjectModel
Imports elnebex.exporter
Imports Microsoft.Win32

Namespace business
Public Class mydataholder1
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Attaches both handlers to the list created by the field initializer. A list assigned later
    ''' through lengthAreaList does not get these handlers or the auto-write and auto-remove flags
    ''' set here.
    ''' </summary>
    Public Sub New()
        AddHandler _lengthAreaLIST.CollectionChanged, AddressOf collchanged
        AddHandler _lengthAreaLIST.readFinished, AddressOf calcCum
        _lengthAreaLIST.isAutoWriteEnabled = True
        _lengthAreaLIST.autoRemoveErased = True
    End Sub

    ''' <summary>
    ''' Keeps helper.listhasitems in step with the list count and then recomputes the totals. The
    ''' read-error flag is cleared when the list empties because calcCum skips all work while no
    ''' document is selected, so recalcBasic would not reset it.
    ''' </summary>
    Private Sub collchanged()
        If _lengthAreaLIST.Count > 0 Then
            helper.listhasitems = True
        Else
            helper.listhasitems = False
            cumulative.hasReadError = False
        End If
        calcCum()
    End Sub

    ''' <summary>
    ''' The filter is materialised with ToList before RemoveRange, so the list is not enumerated
    ''' while it is being changed.
    ''' </summary>
    Public Sub removeNonPinned()
        lengthAreaList.RemoveRange(lengthAreaList.Where(Function(o)
                                                            Return Not o.pinned
                                                        End Function).ToList)
    End Sub
#Region "MainData"
    Private _lengthAreaLIST As New acObjectTrackedList4(Of LengthAreaObject)(True, True)

    Public Property lengthAreaList As acObjectTrackedList4(Of LengthAreaObject)
        Get
            Return _lengthAreaLIST
        End Get
        Set(value As acObjectTrackedList4(Of LengthAreaObject))
            _lengthAreaLIST = value
        End Set
    End Property

    Private _cumulative As New cumulativeLengthAreaObject

    Public Property cumulative As cumulativeLengthAreaObject
        Get
            Return _cumulative
        End Get
        Set(value As cumulativeLengthAreaObject)
            _cumulative = value
        End Set
    End Property

    Private _liveLAO As New LengthAreaObjectLive

    Public Property live As LengthAreaObjectLive
        Get
            Return _liveLAO
        End Get
        Set(value As LengthAreaObjectLive)
            _liveLAO = value
        End Set
    End Property

    Private _helper As New helperList

    Public Property helper() As helperList
        Get
            Return _helper
        End Get
        Set(ByVal value As helperList)
            _helper = value
        End Set
    End Property
    'ShowBothLengthArea
    Private _showBothLengthArea As Integer = 1

    ''' <summary>
    ''' This counter is fed to formulas as the variable "cc" in recalcBasic, read through
    ''' mydata1.activeData rather than Me.
    ''' </summary>
    <XmlIgnore>
    Private _clickCountCumulative As Integer = 0

    Public Property clickCountCumulative() As Integer
        Get
            Return _clickCountCumulative
        End Get
        Set(ByVal value As Integer)
            _clickCountCumulative = value
            OnPropertyChanged(New PropertyChangedEventArgs("clickCountCumulative"))
        End Set
    End Property

    ''' <summary>
    ''' Describes which block and attributes receive formula results. The cumulative
    ''' recalcAllAndInsertAsBlock does nothing unless this map has a non-empty blockName.
    ''' </summary>
    Private _blockToFormulaMap As BlockFormulaMap

    <XmlIgnore>
    Public Property blockToFormulaMap As BlockFormulaMap
        Get
            Return _blockToFormulaMap
        End Get
        Set(value As BlockFormulaMap)
            _blockToFormulaMap = value
            OnPropertyChanged(New PropertyChangedEventArgs("blockToFormulaMap"))
        End Set
    End Property

    Private _blocknameSelected As String = ""

    <XmlIgnore>
    Public Property blockNameSelected As String
        Get
            Return _blocknameSelected
        End Get
        Set(value As String)
            _blocknameSelected = value
            OnPropertyChanged(New PropertyChangedEventArgs("blockNameSelected"))
        End Set
    End Property

    Private _blocknamelist As New ObservableCollection(Of String)

    <XmlIgnore>
    Public Property blockNameList As ObservableCollection(Of String)
        Get
            Return _blocknamelist
        End Get
        Set(value As ObservableCollection(Of String))
            _blocknamelist = value
            OnPropertyChanged(New PropertyChangedEventArgs("blockNameList"))
        End Set
    End Property

    Private _attribtoformula As New ObservableCollection(Of attribMapToFunction)

    <XmlIgnore>
    Public Property attribToFromula As ObservableCollection(Of attribMapToFunction)
        Get
            Return _attribtoformula
        End Get
        Set(value As ObservableCollection(Of attribMapToFunction))
            _attribtoformula = value
            OnPropertyChanged(New PropertyChangedEventArgs("attribToFromula"))
        End Set
    End Property

    ''' <summary>
    ''' Recalculates only while a document is selected. Lists under 30 items are always
    ''' recalculated. From 30 items up, the work runs only when the application is quiescent and is
    ''' otherwise skipped, not queued, so a 45-item list changed during a running command keeps its
    ''' previous totals until the next trigger.
    ''' </summary>
    Public Sub calcCum()
        If sve.ap.isAnyDocumentSelected Then
            If Me.lengthAreaList.Count < 30 Then
                recalcBasic()
                recalcFormula()
            Else
                If acad.Application.IsQuiescent Then
                    recalcBasic()
                    recalcFormula()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bypasses the size and quiescence check and passes calcAll, so every formula in the settings
    ''' list is evaluated, not just the selected one.
    ''' </summary>
    Private Sub calcAllFormula()
        If sve.ap.isAnyDocumentSelected Then
            recalcBasic()
            recalcFormula(True)
        End If
    End Sub

    ''' <summary>
    ''' Computes selection state, totals and the variable set that formulas are evaluated against.
    ''' </summary>
    Private Sub recalcBasic()
        Me.helper.listhasselecteditems = Me.lengthAreaList.Any(Function(x) x.isSelectedinList = True)
        Dim singleCandidates As List(Of LengthAreaObject)
        ' When any item is ticked, totals cover only ticked items, otherwise the whole list. For
        ' example, 10 items with 3 ticked give countofCumulativeObj 3, countofObjs 10 and
        ' listIsPartiallySelected True. With none ticked, the counts are 10 and 10 and the flag is
        ' False.
        If Me.helper.listhasselecteditems Then
            singleCandidates = Me.lengthAreaList.Where(Function(x) x.isSelectedinList = True).ToList
        Else
            singleCandidates = Me.lengthAreaList.ToList
        End If
        Me.helper.countofCumulativeObj = singleCandidates.Count
        Me.helper.countofObjs = Me.lengthAreaList.Count
        Me.helper.listIsPartiallySelected = Me.helper.countofCumulativeObj <> Me.helper.countofObjs
        ' Only candidates count here, so a read error on an unticked item does not mark the
        ' totals.
        Me.cumulative.hasReadError = singleCandidates.Any(Function(i) i.hasReadError)

        Dim lengths() As Double = {}
        Dim areas() As Double = {}

        ' The precisionAsDisplayed setting picks lengthRS/areaRS over lengthS/areaS. Per-item and
        ' cumulative values always come from the same pair.
        If apprun.mydata1.appSettings.precisionAsDisplayed Then
            lengths = singleCandidates.Select(Function(x) x.lengthRS).ToArray
            areas = singleCandidates.Select(Function(x) x.areaRS).ToArray
        Else
            lengths = singleCandidates.Select(Function(x) x.lengthS).ToArray
            areas = singleCandidates.Select(Function(x) x.areaS).ToArray
        End If
        cumulative.length = convertToString(lengths.Sum)
        cumulative.area = convertToString(areas.Sum)

        ' L, A and n are one-element slots that recalcFormula overwrites for each item. Ls and As
        ' hold the candidate values. Lt and At stay empty here and are filled with whole-list
        ' values by recalcFormula.
        Dim varsNum As New Dictionary(Of String, Double())
        varsNum.Add("L", New Double(0) {})
        varsNum.Add("A", New Double(0) {})
        varsNum.Add("n", New Double(0) {})
        varsNum.Add("cc", New Double() {mydata1.activeData.clickCountCumulative})
        varsNum.Add("Ls", lengths)
        varsNum.Add("Lt", New Double() {})
        varsNum.Add("As", areas)
        varsNum.Add("At", New Double() {})

        Dim varsStr As New Dictionary(Of String, String())
        varsStr.Add("tag", New String() {""})

        ' CAD parametric variables join the formula variables, using Item2 of each entry. A CAD
        ' variable whose key matches a built-in name, such as L, replaces that built-in's array
        ' with a new one-element array.
        If apprun.mydata1.appSettings.useCADParametricVars Then
            Dim paramVars = acVars.getVars
            If paramVars IsNot Nothing Then
                For Each itm In paramVars
                    If varsNum.ContainsKey(itm.Key) Then
                        varsNum(itm.Key) = {itm.Value.Item2}
                    Else
                        varsNum.Add(itm.Key, {itm.Value.Item2})
                    End If
                Next
            End If
        End If

        ' Whole new dictionaries are assigned, so earlier contents, including Lt, At and tag
        ' values, are discarded on every pass.
        cumulative.varsNum = varsNum
        cumulative.varsStr = varsStr
    End Sub

    Private Sub recalcFormula(Optional calcAll As Boolean = False)
        ' With no selected formula, nothing here runs. Per-item formula results and the cumulative
        ' formula fields keep their old values.
        Dim selectedF As mathSingleF = apprun.mydata1.mathformulasettings.selectedmathSingleF
        If selectedF Is Nothing Then
            Exit Sub
        End If

        ' Per-item evaluation always walks the whole list, whatever is ticked. Only the cumulative
        ' inputs Ls and As are limited to candidates.
        Dim lengths() As Double = {}
        Dim areas() As Double = {}

        If apprun.mydata1.appSettings.precisionAsDisplayed Then
            lengths = lengthAreaList.Select(Function(x) x.lengthRS).ToArray
            areas = lengthAreaList.Select(Function(x) x.areaRS).ToArray
        Else
            lengths = lengthAreaList.Select(Function(x) x.lengthS).ToArray
            areas = lengthAreaList.Select(Function(x) x.areaS).ToArray
        End If

        Dim names() As String = lengthAreaList.Select(Function(x) x.name).ToArray

        cumulative.varsNum("Lt") = lengths
        cumulative.varsNum("At") = areas
        cumulative.varsNum("n") = New Double(0) {}
        cumulative.varsStr("tag") = New String() {""}

        ' The test evaluation sets hasError before any real values are used. That flag is copied
        ' to every item, and only where it differs from the item's current flag.
        selectedF.EvaluateTestValues()

        For Each lao As LengthAreaObject In lengthAreaList
            If lao.hasFormulaError <> selectedF.hasError Then
                lao.hasFormulaError = selectedF.hasError
            End If
        Next

        ' These placeholders can be overwritten by the cumulative evaluation further down, which
        ' repeats the same hasError check afterwards.
        If selectedF.hasError Then
            cumulative.formulacalc = "--"
            cumulative.formulasum = "--"
        End If

        ' Caching stays enabled across the per-item loop and the calcAll loops. It is turned off
        ' again after the cumulative evaluation.
        selectedF.cachingEnabled = True

        ' l indexes Lt, At and names in step with the enumeration, so the list order must not
        ' change during the loop. n is 1-based, so the third item is evaluated with n = 3 and the
        ' tag names(2).
        Dim l As Integer = 0
        For Each lao As LengthAreaObject In lengthAreaList
            cumulative.varsNum("L")(0) = cumulative.varsNum("Lt")(l)
            cumulative.varsNum("A")(0) = cumulative.varsNum("At")(l)
            cumulative.varsNum("n")(0) = l + 1
            cumulative.varsStr("tag")(0) = names(l)

            selectedF.EvaluateValues(cumulative.varsNum, cumulative.varsStr)

            lao.formulaResN = selectedF.resultN
            lao.hasFormulaError = selectedF.hasError
            lao.formulaRes = selectedF.resultText
            lao.hasTextResult = selectedF.hasTextResult
            ' Each pass empties the per-formula result list. It is refilled only when calcAll is
            ' set.
            lao.listOfFormulaRes.Clear()
            l += 1
        Next

        ' For each formula in the settings list, every item is evaluated again and one result is
        ' appended to that item's listOfFormulaRes, in formula-list order. With 3 formulas and 4
        ' items, each item ends with 3 entries. The caching toggle acts on the formula used in the
        ' previous round, starting with the selected one.
        If calcAll Then
            For i = 0 To apprun.mydata1.mathformulasettings.listmathSingleF.Count - 1
                selectedF.cachingEnabled = False 'force eval
                selectedF.cachingEnabled = True 'clear cache
                selectedF = apprun.mydata1.mathformulasettings.listmathSingleF(i)
                selectedF.EvaluateTestValues()
                l = 0
                For Each lao As LengthAreaObject In lengthAreaList
                    cumulative.varsNum("L")(0) = cumulative.varsNum("Lt")(l)
                    cumulative.varsNum("A")(0) = cumulative.varsNum("At")(l)
                    cumulative.varsNum("n")(0) = l + 1
                    cumulative.varsStr("tag")(0) = names(l)

                    selectedF.EvaluateValues(cumulative.varsNum, cumulative.varsStr)
                    ' With useFields on, the stored text comes from lao.getAcFormula for this
                    ' formula and is marked as text. The numeric resN is still stored.
                    If apprun.mydata1.appSettings.useFields Then
                        Dim resItem As New formulaResItem With {.resText = lao.getAcFormula(selectedF), .hasError = selectedF.hasError, .isText = True, .resN = selectedF.resultN}
                        lao.listOfFormulaRes.Add(resItem)
                    Else
                        Dim resItem As New formulaResItem With {.resText = selectedF.resultText, .hasError = selectedF.hasError, .isText = selectedF.hasTextResult, .resN = selectedF.resultN}
                        lao.listOfFormulaRes.Add(resItem)
                    End If
                    l += 1
                Next
            Next
            selectedF.cachingEnabled = False
        End If

        ' The cumulative result evaluates the selected formula once with L and A set to the
        ' candidate sums, n reset to a zero slot and the tag "<tag>". Ticked lengths 2.5 and 4
        ' give L = 6.5. Lt and At still hold whole-list values.
        selectedF = apprun.mydata1.mathformulasettings.selectedmathSingleF
        cumulative.varsNum("L")(0) = (cumulative.varsNum("Ls")).Sum
        cumulative.varsNum("A")(0) = (cumulative.varsNum("As")).Sum
        cumulative.varsNum("n") = New Double(0) {}
        cumulative.varsStr("tag") = New String() {"<tag>"}
        selectedF.EvaluateValues(cumulative.varsNum, cumulative.varsStr)
        cumulative.formulacalc = selectedF.resultText
        cumulative.formulaName = selectedF.name
        cumulative.hasTextResult = selectedF.hasTextResult
        selectedF.cachingEnabled = False

        ' formulasum adds up the per-item results of the candidates, while formulacalc applies the
        ' formula to summed inputs. These differ for non-linear formulas: with L^2 and lengths 1
        ' and 2, formulasum is 5 and formulacalc is 9.
        Dim total As Double = 0

        If apprun.mydata1.appSettings.precisionAsDisplayed Then
            If Me.helper.listhasselecteditems Then
                total = Me.lengthAreaList.Where(Function(x) x.isSelectedinList = True).Sum(Function(x) x.formulaRS)
            Else
                total = lengthAreaList.Sum(Function(x) x.formulaRS)
            End If
        Else
            If Me.helper.listhasselecteditems Then
                total = Me.lengthAreaList.Where(Function(x) x.isSelectedinList = True).Sum(Function(x) x.formulaResN)
            Else
                total = lengthAreaList.Sum(Function(x) x.formulaResN)
            End If
        End If

        cumulative.formulasum = selectedF.getResultPrefixSufixRoundingTextForAnyNumber(total)

        If apprun.mydata1.appSettings.useCADParametricVars Then
            ' The cumulative numeric result is written to a CAD variable in G17 with the invariant
            ' culture, so the full double round-trips regardless of the user's number format.
            acVars.setVar("Elnebex_Rfx", selectedF.resultN.ToString("G17", Globalization.CultureInfo.InvariantCulture))
        End If

        ' An error in the selected formula overrides both texts set above.
        If selectedF.hasError Then
            cumulative.formulacalc = "--"
            cumulative.formulasum = "--"
        End If

        ' Fills one cumulative entry per formula, each evaluated with the same summed inputs as
        ' the selected formula.
        If calcAll Then
            cumulative.listOfFormulaRes.Clear()
            For i = 0 To apprun.mydata1.mathformulasettings.listmathSingleF.Count - 1
                selectedF = apprun.mydata1.mathformulasettings.listmathSingleF(i)
                selectedF.EvaluateTestValues()
                cumulative.varsNum("L")(0) = (cumulative.varsNum("Ls")).Sum
                cumulative.varsNum("A")(0) = (cumulative.varsNum("As")).Sum
                cumulative.varsNum("n") = New Double(0) {}
                cumulative.varsStr("tag") = New String() {"<tag>"}
                selectedF.EvaluateValues(cumulative.varsNum, cumulative.varsStr)
                Dim resItem As New formulaResItem With {.resText = selectedF.resultText, .hasError = selectedF.hasError, .isText = selectedF.hasTextResult, .resN = selectedF.resultN}
                cumulative.listOfFormulaRes.Add(resItem)
            Next
        End If
    End Sub

#End Region

#Region "CopyPaste"

    ''' <summary>
    ''' The ticked-item filter relies on listhasselecteditems from the last recalcBasic run, which
    ''' calcCum can skip for lists of 30 or more. useAllCandidates ignores ticks entirely.
    ''' </summary>
    Public Function getcandidates() As List(Of LengthAreaObject)
        Dim candidates As List(Of LengthAreaObject)
        If apprun.mydata1.appSettings.useAllCandidates Then
            candidates = Me.lengthAreaList.ToList
        Else
            If Me.helper.listhasselecteditems Then
                candidates = Me.lengthAreaList.Where(Function(i) i.isSelectedinList = True).ToList
            Else
                candidates = Me.lengthAreaList.ToList
            End If
        End If
        Return candidates
    End Function

    ''' <summary>
    ''' If any candidate has a name, every line uses the name-and-values form, so nameless items get
    ''' an empty name column when names are shown. Every line, including the last, ends with a
    ''' newline.
    ''' </summary>
    Public Function getCombinedCopyString() As String
        Dim candidates = getcandidates()
        Dim text As String = ""
        If candidates.Any(Function(i) i.hasName = True) Then
            For Each lao As LengthAreaObject In candidates
                text += getvaluesAndNameText(lao) + vbNewLine
            Next
        Else
            For Each lao As LengthAreaObject In candidates
                text += getvaluesText(lao) + vbNewLine
            Next
        End If
        'Return all string selected and assembled by user values.

        Return text
    End Function

    ''' <summary>
    ''' Builds "name&lt;tab&gt;values" and drops one leading tab. With showName on, name A1 and only
    ''' length 2.00 shown, the string "&lt;tab&gt;A1&lt;tab&gt;2.00" becomes "A1&lt;tab&gt;2.00".
    ''' With showName off, only the separator tab is left in front and it is stripped.
    ''' </summary>
    Public Function getvaluesAndNameText(lao As LengthAreaObject) As String
        Dim text As String
        text = getTabStringIfTrue(apprun.mydata1.appSettings.showName, lao.name) & vbTab & getvaluesText(lao)
        ' A one-character result is not trimmed, so a lone tab is returned as is.
        If text.Length > 1 Then
            If text.StartsWith(vbTab) Then
                text = text.Substring(1, text.Length - 1)
            End If
        End If
        Return text
    End Function

    ''' <summary>
    ''' Columns are emitted in the order length, area, formula result, each only when its setting is
    ''' on. The first column's tab is then removed.
    ''' </summary>
    Public Function getvaluesText(lao As LengthAreaObject) As String
        Dim text As String
        text = getTabStringIfTrue(apprun.mydata1.appSettings.showL, lao.length) & getTabStringIfTrue(apprun.mydata1.appSettings.showA, lao.area) & getTabStringIfTrue(apprun.mydata1.appSettings.showF, lao.formulaRes)
        If text.Length > 1 Then
            If text.StartsWith(vbTab) Then
                text = text.Substring(1, text.Length - 1)
            End If
        End If
        Return text
    End Function

    ''' <summary>
    ''' The cumulative variant adds the formula sum, switched by showSF, before the formula applied
    ''' to the totals.
    ''' </summary>
    Public Function getvaluesText(lao As cumulativeLengthAreaObject) As String
        Dim text As String
        text = getTabStringIfTrue(apprun.mydata1.appSettings.showL, lao.length) & getTabStringIfTrue(apprun.mydata1.appSettings.showA, lao.area) & getTabStringIfTrue(apprun.mydata1.appSettings.showSF, lao.formulasum) & getTabStringIfTrue(apprun.mydata1.appSettings.showF, lao.formulacalc)
        If text.Length > 1 Then
            If text.StartsWith(vbTab) Then
                text = text.Substring(1, text.Length - 1)
            End If
        End If
        Return text
    End Function

    ''' <summary>
    ''' Same layout as the tab version but separated by spaces, for text placed in the drawing.
    ''' </summary>
    Public Function getvaluesAndNameTextCAD(lao As LengthAreaObject) As String
        Dim text As String
        text = getSpaceStringIfTrue(apprun.mydata1.appSettings.showName, lao.name) & " " & getvaluesTextCAD(lao)
        If text.Length > 1 Then
            If text.StartsWith(" ") Then
                text = text.Substring(1, text.Length - 1)
            End If
        End If
        Return text
    End Function

    ''' <summary>
    ''' Uses the ForCad values instead of the display strings used for clipboard and file output.
    ''' </summary>
    Public Function getvaluesTextCAD(lao As LengthAreaObject) As String
        Dim text As String
        text = getSpaceStringIfTrue(apprun.mydata1.appSettings.showL, lao.lengthForCad) & getSpaceStringIfTrue(apprun.mydata1.appSettings.showA, lao.areaForCad) & getSpaceStringIfTrue(apprun.mydata1.appSettings.showF, lao.formulaForCad)
        If text.Length > 1 Then
            If text.StartsWith(" ") Then
                text = text.Substring(1, text.Length - 1)
            End If
        End If
        Return text
    End Function

    ''' <summary>
    ''' Prefixing each enabled column with a tab lets the columns be concatenated directly. The
    ''' callers then strip the single leading tab.
    ''' </summary>
    Private Function getTabStringIfTrue(condition As Boolean, text As String)
        If condition Then
            Return vbTab + text
        Else
            Return ""
        End If
    End Function

    Private Function getSpaceStringIfTrue(condition As Boolean, text As String)
        If condition Then
            Return " " + text
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Works on mydata1.activeData, not necessarily this instance. It copies only when that
    ''' holder's list has items.
    ''' </summary>
    Public Sub copytoClipboard()
        If mydata1.activeData.helper.listhasitems Then
            System.Windows.Clipboard.SetText(mydata1.activeData.getCombinedCopyString)
            sve.ap.writemessage(vbNewLine & "Copied to clipboard" & vbNewLine)
        Else
            sve.ap.writemessage(vbNewLine & "No selection. Please, select some objects." & vbNewLine)
        End If
    End Sub

    ''' <summary>
    ''' A single item gets the name form only when it has a name. The combined copy instead decides
    ''' by whether any candidate has one.
    ''' </summary>
    Public Sub copytoClipboard(singleItem As LengthAreaObject)
        If singleItem.hasName Then
            System.Windows.Clipboard.SetText(getvaluesAndNameText(singleItem))
        Else
            System.Windows.Clipboard.SetText(getvaluesText(singleItem))
        End If
        sve.ap.writemessage(vbNewLine & "Copied to clipboard" & vbNewLine)
    End Sub

    Public Sub copytoClipboard(singleItem As cumulativeLengthAreaObject)
        System.Windows.Clipboard.SetText(getvaluesText(singleItem))
        sve.ap.writemessage(vbNewLine & "Copied to clipboard" & vbNewLine)
    End Sub

#End Region

#Region "InsertObjects"

    ''' <summary>
    ''' The partial-selection flag comes from this instance's helper, but the object ids come from
    ''' mydata1.activeData's list. Returns True in every case.
    ''' </summary>
    Public Function zoomto() As Boolean
        If helper.listhasitems Then
            If helper.listIsPartiallySelected Then
                acTools.zoomto((From x In mydata1.activeData.lengthAreaList Where x.isSelectedinList Select x.oid).ToList)
            Else
                acTools.zoomto((From x In mydata1.activeData.lengthAreaList Select x.oid).ToList)
            End If
        End If
        Return True
    End Function

    Public Function zoomto(item As LengthAreaObject) As Boolean
        If item IsNot Nothing Then
            acTools.zoomto(item.oid)
        End If

        Return True
    End Function

    Public Sub insertText(item As LengthAreaObject)
        If item IsNot Nothing Then
            insertToObject.insertNextTo(New List(Of LengthAreaObject) From {item}, apprun.mydata1.appSettings.textRotationAndPosition, apprun.mydata1.appSettings.mostReadable, apprun.mydata1.appSettings.textAlignment)
            If apprun.mydata1.appSettings.clearSelectionAfterAction Then
                acTools.clearSelection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Places the cumulative values at a picked point. Returns True even when item is Nothing.
    ''' </summary>
    Public Function insertTextToPosition(item As cumulativeLengthAreaObject) As Boolean
        If item IsNot Nothing Then
            insertToObject.insertTextToPickPosition(item, apprun.mydata1.appSettings.textAlignment)
            If apprun.mydata1.appSettings.clearSelectionAfterAction Then
                acTools.clearSelection()
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' The list-has-items check reads mydata1.activeData, while the candidates come from this
    ''' instance.
    ''' </summary>
    Public Function insertText() As Boolean
        If mydata1.activeData.helper.listhasitems Then
            insertToObject.insertNextTo(Me.getcandidates, apprun.mydata1.appSettings.textRotationAndPosition, apprun.mydata1.appSettings.mostReadable, apprun.mydata1.appSettings.textAlignment)
            sve.ap.writemessage(vbNewLine & "Text inserted next to objects." & vbNewLine)
            If apprun.mydata1.appSettings.clearSelectionAfterAction Then
                acTools.clearSelection()
            End If
        Else
            sve.ap.writemessage(vbNewLine & "No selection. Please, select some objects." & vbNewLine)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Passes the cumulative object along with the candidates and the column and field settings.
    ''' </summary>
    Public Function insertTable() As Boolean
        If mydata1.activeData.helper.listhasitems Then
            sve.ap.writemessage(vbNewLine & "Inserting table." & vbNewLine)
            acTable.insertAcTable(Me.getcandidates, cumulative, apprun.mydata1.appSettings.showName, apprun.mydata1.appSettings.showL, apprun.mydata1.appSettings.showA, apprun.mydata1.appSettings.showF, apprun.mydata1.appSettings.useFields)
            If apprun.mydata1.appSettings.clearSelectionAfterAction Then
                acTools.clearSelection()
            End If
        Else
            sve.ap.writemessage(vbNewLine & "No selection. Please, select some objects." & vbNewLine)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs calcAllFormula first, so every formula's per-item and cumulative results are current
    ''' when the block is inserted.
    ''' </summary>
    Public Function recalcAllAndInsertAsBlock(item As cumulativeLengthAreaObject) As Boolean
        If item IsNot Nothing AndAlso mydata1.activeData.blockToFormulaMap IsNot Nothing AndAlso mydata1.activeData.blockToFormulaMap.blockName IsNot Nothing AndAlso mydata1.activeData.blockToFormulaMap.blockName <> "" Then
            calcAllFormula()
            insertToObject.insertBlockToPickPosition(item, mydata1.activeData.blockToFormulaMap)
            If apprun.mydata1.appSettings.clearSelectionAfterAction Then
                acTools.clearSelection()
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Unlike the cumulative overload, this does not check that a block map or block name is set.
    ''' </summary>
    Public Sub recalcAllAndInsertAsBlock(item As LengthAreaObject)
        If item IsNot Nothing Then
            Dim lList As New List(Of LengthAreaObject)
            lList.Add(item)
            calcAllFormula()
            insertToObject.insertBlockNextTo(lList, mydata1.activeData.blockToFormulaMap, apprun.mydata1.appSettings.textRotationAndPosition, apprun.mydata1.appSettings.mostReadable, apprun.mydata1.appSettings.textAlignment, False)
            If apprun.mydata1.appSettings.clearSelectionAfterAction Then
                acTools.clearSelection()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks activeData for items but inserts blocks for this instance's candidates.
    ''' </summary>
    Public Function recalcAllAndInsertAsBlock() As Boolean
        If mydata1.activeData.helper.listhasitems Then
            'recalc all formulas before insert
            calcAllFormula()
            insertToObject.insertBlockNextTo(Me.getcandidates, mydata1.activeData.blockToFormulaMap, apprun.mydata1.appSettings.textRotationAndPosition, apprun.mydata1.appSettings.mostReadable, apprun.mydata1.appSettings.textAlignment, False)
            If apprun.mydata1.appSettings.clearSelectionAfterAction Then
                acTools.clearSelection()
            End If
        Else
            sve.ap.writemessage("No selection. Please, select some objects." & vbNewLine)
        End If
        Return True
    End Function

#End Region

#Region "Export"

    ''' <summary>
    ''' FilterIndex is 1-based and follows the filter string's order: csv, txt, json, xml. Each
    ''' format writes the current candidates.
    ''' </summary>
    Public Sub export()
        Dim dialog As SaveFileDialog = New Microsoft.Win32.SaveFileDialog()
        dialog.FileName = "elnebex_export" ' Default file name
        dialog.Filter = "Comma separated file (*.csv)|*.csv|Plain text (*.txt)|*.txt|Json objects (*.json)|*.json|Xml objects (*.xml)|*.xml" ' Filter files by extension
        dialog.AddExtension = True
        ' Show save file dialog box
        Dim result As Boolean? = dialog.ShowDialog()
        ' Cancelling the dialog returns False, so nothing is written.
        If result.Value Then
            Select Case dialog.FilterIndex
                Case 1
                    exportCSV(dialog.FileName, Me.getcandidates)
                Case 2
                    exportTXT(dialog.FileName, Me.getcandidates)
                Case 3
                    exportJSON(dialog.FileName, Me.getcandidates)
                Case 4
                    exportXml2(dialog.FileName, Me.getcandidates)
            End Select
        End If
    End Sub

    Public Sub exportXml_NOT_USED(path As String, ByRef items As List(Of LengthAreaObject))
        Try
            Using xml As Xml.XmlWriter = System.Xml.XmlWriter.Create(path)
                xml.WriteStartDocument()
                xml.WriteStartElement("list")

                For Each item As LengthAreaObject In items
                    xml.WriteStartElement("object")
                    xml.WriteElementString("tag", item.name)
                    xml.WriteElementString("length", item.length)
                    xml.WriteElementString("area", item.area)
                    xml.WriteEndElement()
                Next

                xml.WriteEndElement()
                xml.WriteEndDocument()
            End Using
        Catch ex As System.Exception
            MsgBox("File write error" + vbNewLine + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Copies each item into an export object with the S values and formulaResN, and then
    ''' XML-serialises the list. Write errors are shown in a message box rather than rethrown.
    ''' </summary>
    Public Sub exportXml2(path As String, ByRef items As List(Of LengthAreaObject))
        Dim oexp As New List(Of LengthAreaObjectExport)
        For Each item As LengthAreaObject In items
            oexp.Add(New LengthAreaObjectExport(item.name, item.lengthS, item.areaS, item.formulaResN, item.formulaRes))
        Next

        Try
            Using fs As FileStream = New FileStream(path, FileMode.Create)
                Using sw = New System.IO.StreamWriter(fs)
                    Dim writer As XmlSerializer = New XmlSerializer(GetType(List(Of LengthAreaObjectExport)))
                    writer.Serialize(sw, oexp)
                    sw.Close()
                End Using
            End Using
        Catch ex As System.Exception
            MsgBox("File write error" + vbNewLine + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same export objects as the XML path but writes them with
    ''' DataContractJsonSerializer.
    ''' </summary>
    Public Sub exportJSON(path As String, ByRef items As List(Of LengthAreaObject))
        Dim oexp As New List(Of LengthAreaObjectExport)
        For Each item As LengthAreaObject In items
            oexp.Add(New LengthAreaObjectExport(item.name, item.lengthS, item.areaS, item.formulaResN, item.formulaRes))
        Next

        Try
            Using fs As FileStream = New FileStream(path, FileMode.Create)
                Dim ser As New Json.DataContractJsonSerializer(GetType(List(Of LengthAreaObjectExport)))
                ser.WriteObject(fs, oexp)
                fs.Close()
            End Using
        Catch ex As System.Exception
            MsgBox("File write error" + vbNewLine + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Every line uses the name-and-values form, whether or not any item has a name, unlike the
    ''' clipboard copy.
    ''' </summary>
    Public Sub exportTXT(path As String, ByRef items As List(Of LengthAreaObject))
        Try
            Using sw = New StreamWriter(path)
                For Each item As LengthAreaObject In items
                    sw.WriteLine(getvaluesAndNameText(item))
                Next
            End Using

        Catch ex As System.Exception
            MsgBox("File write error. " + vbNewLine + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The delimiter is the list separator of the configured number culture, for example a comma
    ''' for en-US and a semicolon for cultures that use a decimal comma. This keeps the separator
    ''' from clashing with the decimal mark.
    ''' </summary>
    Public Sub exportCSV(path As String, ByRef items As List(Of LengthAreaObject))
        Try
            Dim delimiter As String = apprun.mydata1.appSettings.cultureNum.TextInfo.ListSeparator
            Using sw = New StreamWriter(path)
                ' exportRoundValues picks the displayed strings. Otherwise lengthS and areaS go
                ' through convertToStringMax. The formula column is formulaRes in both cases.
                If apprun.mydata1.appSettings.exportRoundValues Then
                    For Each item As LengthAreaObject In items
                        sw.WriteLine(item.name + delimiter + item.length + delimiter + item.area + delimiter + item.formulaRes)
                    Next
                Else
                    For Each item As LengthAreaObject In items
                        sw.WriteLine(item.name + delimiter + mathCalc.convertToStringMax(item.lengthS) + delimiter + mathCalc.convertToStringMax(item.areaS) + delimiter + item.formulaRes)
                    Next
                End If

            End Using
        Catch ex As System.Exception
            MsgBox("File write error. " + vbNewLine + ex.Message)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Every item is recalculated before the totals, because the totals read the items' values.
    ''' </summary>
    Public Sub recalcValues()
        For Each lao As LengthAreaObject In lengthAreaList
            lao.recalc()
        Next
        calcCum()
    End Sub

#Region "blocks"

    Public Sub blockNamePick()
        mydata1.activeData.blockNameSelected = acBlock.getBlockNamePick()
    End Sub

    ''' <summary>
    ''' The map is rebuilt only when a block name has been chosen.
    ''' </summary>
    Public Sub getNewBlockAttributesName()
        If mydata1.activeData.blockNameSelected IsNot Nothing AndAlso mydata1.activeData.blockNameSelected IsNot "" Then
            mydata1.activeData.blockToFormulaMap = acBlock.getBlockMapWithAttributesByName(mydata1.activeData.blockNameSelected)
        End If
    End Sub

    Public Sub getBlockNames()
        mydata1.activeData.blockNameList = New ObservableCollection(Of String)(acBlock.getBlockNames)
    End Sub

#End Region


#Region "ZOOMSCALE"
    ''' <summary>
    ''' Setting the scale also sets the area scale to its square before recalcValues, so items are
    ''' recalculated with both factors. A scale of 0.1 gives an area scale of 0.01.
    ''' </summary>
    Private _globalscale As Double = 1

    Public Property globalScale() As Double
        Get
            Return _globalscale
        End Get
        Set(ByVal value As Double)
            _globalscale = value
            _globalscaleArea = _globalscale ^ 2
            OnPropertyChanged(New PropertyChangedEventArgs("globalScale"))
            recalcValues()
        End Set
    End Property

    Private _globalscaleArea As Double = 1
    Public ReadOnly Property globalAreaScale() As Double
        Get
            Return _globalscaleArea
        End Get
    End Property

    Private _globalscaleSlider As Integer

    ''' <summary>
    ''' The slider is an exponent of ten: a value of 2 gives a scale of 100 and an area scale of
    ''' 10000, and -1 gives 0.1.
    ''' </summary>
    Public Property globalscaleSlider() As Integer
        Get
            Return _globalscaleSlider
        End Get
        Set(ByVal value As Integer)
            _globalscaleSlider = value
            OnPropertyChanged(New PropertyChangedEventArgs("globalscaleSlider"))
            globalScale = 10 ^ value
        End Set
    End Property
#End Region

#Region "Round"

    ''' <summary>
    ''' The setter recalculates all values before it notifies bindings.
    ''' </summary>
    Private _globalRound As Integer = 2

    Public Property globalRound As Integer
        Get
            Return _globalRound
        End Get
        Set(value As Integer)
            _globalRound = value
            recalcValues()
            OnPropertyChanged(New PropertyChangedEventArgs("globalRound"))
        End Set
    End Property
#End Region

#Region "Math"

    Private _mathSingleFunctions As New List(Of String)

    Public ReadOnly Property mathSingleFunctions() As List(Of String)
        Get
            Return mathCalc.mparser.ListOfFunctions
        End Get
    End Property

    ''' <summary>
    ''' Returns a new list on each read, with the functions first and then the operators.
    ''' </summary>
    Public ReadOnly Property mathSingleFunctionsAndOperators() As List(Of String)
        Get
            Dim fo As New List(Of String)
            fo.AddRange(mathCalc.mparser.ListOfFunctions)
            fo.AddRange(mathCalc.mparser.ListOfOperators)
            Return fo
        End Get
    End Property

    Public ReadOnly Property mathSingleVars() As List(Of String)
        Get
            Return mathCalc.mparser.ListOfVars
        End Get
    End Property

#End Region

#Region "observer"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' OnPropertyChanged - observer for every change
    ''' </summary>
    ''' <param name="e">PropertyChangedEventArgs</param>
    ''' <remarks></remarks>
    Private Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)

        ' Raised by property setters so bound views refresh. Setters that do not call this, such
        ' as the main list and cumulative, do not notify.
        RaiseEvent PropertyChanged(Me, e)

    End Sub
#End Region

End Class
End Namespace
