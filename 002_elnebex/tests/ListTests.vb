Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports elnebex.business
Imports elnebex.klase
Imports Xunit

''' <summary>
''' The palette's jobs on the list, each started where its WPF handler hands over to the data:
''' pinning and the list's own selection, tags, formulas, settings and the theme.
''' </summary>
Public Class ListTests
    ''' <summary>lista1's selection (Select all, Select none) hands each item over, then the totals.</summary>
    Private Shared Sub selectInList(ParamArray selected As Boolean())
        For i = 0 To selected.Length - 1
            data.lengthAreaList(i).isSelectedinList = selected(i)
        Next
        data.calcCum()
    End Sub

    <Fact>
    Public Sub TotalsFollowTheListSelectionAndPinnedItemsStay()
        Dim doc As Document = openDrawing("pin.dwg")
        Dim ids = TrackingTests.lineAndCircle(doc)
        selectObjects(doc, ids)
        selectInList(True, False)
        Assert.True(data.helper.listIsPartiallySelected)
        Assert.Equal(mathCalc.convertToString(5), data.cumulative.length)
        selectInList(True, True)
        Assert.False(data.helper.listIsPartiallySelected)
        Assert.Equal(mathCalc.convertToString(5 + 2 * Math.PI), data.cumulative.length)
        selectInList(False, False)
        Assert.Equal(mathCalc.convertToString(Math.PI), data.cumulative.area)

        For Each o In data.lengthAreaList
            o.pinned = True
        Next
        selectObjects(doc)
        Assert.Equal(ids, data.lengthAreaList.Select(Function(o) o.oid))
        For Each o In data.lengthAreaList
            o.pinned = False
        Next
        selectObjects(doc)
        Assert.Empty(data.lengthAreaList)
    End Sub

    ''' <summary>
    ''' A tag is written to the object's xrecord when the host goes idle, read back when the object is
    ''' listed again, and follows an undo of the xrecord.
    ''' </summary>
    <Fact>
    Public Sub TagIsStoredInTheObject()
        Dim doc As Document = openDrawing("tag.dwg")
        Dim ids = TrackingTests.lineAndCircle(doc)
        selectObjects(doc, ids)
        data.lengthAreaList(0).name = "W1"
        Core.Application.RaiseIdle()
        selectObjects(doc)
        selectObjects(doc, ids)
        Assert.Equal({"W1", ""}, data.lengthAreaList.Select(Function(o) o.name))

        Dim tagged = data.lengthAreaList(0)
        doc.ExecuteCommand("U", Sub()
                                    Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
                                        CType(tr.GetObject(tagged.oidXrec, OpenMode.ForWrite), Xrecord).Data = New ResultBuffer()
                                        tr.Commit()
                                    End Using
                                End Sub)
        Assert.Equal("", tagged.name)
    End Sub

    ''' <summary>
    ''' Formula slot 5 (as its radio button makes it) gets a name and an expression: each object and
    ''' the total are evaluated, both are saved and load again; a bad expression shows as an error.
    ''' </summary>
    <Fact>
    Public Sub FormulasAreEvaluatedSavedAndLoaded()
        Dim doc As Document = openDrawing("formula.dwg")
        selectObjects(doc, TrackingTests.lineAndCircle(doc))
        Dim fs As mathformulasettings = apprun.mydata1.mathformulasettings
        For j = fs.listmathSingleF.Count + 1 To 5
            fs.listmathSingleF.Add(New mathSingleF With {.name = "fn." & j})
        Next
        fs.selectedmathSingleF = fs.listmathSingleF(4)
        Dim f As mathSingleF = fs.selectedmathSingleF
        f.name = "twice"
        fs.saveSettings()
        f.formula = "L*2"
        apprun.recalcCurValues()
        fs.saveSettings()

        Assert.Equal({10, Math.Round(4 * Math.PI, 9)}, data.lengthAreaList.Select(Function(o) Math.Round(o.formulaResN, 9)))
        Assert.Equal(mathCalc.convertToString(10 + 4 * Math.PI), data.cumulative.formulacalc)
        Assert.Equal(mathCalc.convertToString(10 + 4 * Math.PI), data.cumulative.formulasum)
        Dim loaded As mathformulasettings = GetType(apprun).GetMethod("loadMathFormula", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, Nothing)
        Assert.Equal({"twice", "L*2"}, {loaded.listmathSingleF(4).name, loaded.listmathSingleF(4).formula})

        For Each bad In {"L*#", "L*(2"}
            f.formula = bad
            apprun.recalcCurValues()
            Assert.True(f.hasError)
            Assert.All(data.lengthAreaList, Sub(o) Assert.Equal("--", o.formulaRes))
            Assert.Equal("--", data.cumulative.formulacalc)
        Next
        f.formula = "L*2"
        fs.selectedmathSingleF = fs.listmathSingleF(0)
    End Sub

    ''' <summary>
    ''' Totals summed as displayed add the rounded values; Reset brings the defaults back and saves
    ''' them in settings3.xml.
    ''' </summary>
    <Fact>
    Public Sub SettingsAreResetAndSaved()
        Dim doc As Document = openDrawing("settings.dwg")
        selectObjects(doc, addEntities(doc, New Line(Point3d.Origin, New Point3d(1.004, 0, 0)), New Line(Point3d.Origin, New Point3d(0, 1.004, 0))))
        Dim changed As New List(Of String)
        AddHandler apprun.mydata1.appSettings.PropertyChanged, Sub(s, e) changed.Add(e.PropertyName)
        apprun.mydata1.appSettings.precisionAsDisplayed = True
        Assert.Equal({"precisionAsDisplayed"}, changed)
        Assert.Equal(mathCalc.convertToString(2), data.cumulative.length)

        apprun.mydata1.appSettings = New settings1()
        Assert.Equal(mathCalc.convertToString(2.008), data.cumulative.length)
        Dim file As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(settings1).Assembly.CodeBase).LocalPath), "settings3.xml")
        Assert.Contains("<precisionAsDisplayed>false</precisionAsDisplayed>", IO.File.ReadAllText(file))
    End Sub

    <Fact>
    Public Sub ThemeFollowsColorTheme()
        openDrawing("theme.dwg")
        Core.Application.SetSystemVariable("COLORTHEME", CShort(1))
        Assert.Equal("light", apprun.colors.active.colorsetName)
        Core.Application.SetSystemVariable("COLORTHEME", CShort(0))
        Assert.Equal("dark", apprun.colors.active.colorsetName)
    End Sub
End Class
