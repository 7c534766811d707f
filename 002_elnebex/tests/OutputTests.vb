Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Xml.Serialization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports elnebex.business
Imports elnebex.klase
Imports Xunit

''' <summary>
''' A drawing as the output jobs find it: a line of length 10, a 4 x 2 rectangle and a circle of
''' radius 1, selected, with the first formula set as the palette's formula box sets it.
''' </summary>
Public Module outputScene
    ''' <summary>
    ''' Line (0,0)-(6,8) has length 10, the rectangle has perimeter 12 and area 8, and the circle
    ''' gives 2π ≈ 6.28 and π ≈ 3.14, so the totals are 28.28 and 11.14. The formula goes to
    ''' whichever slot is selected, and recalcCurValues follows, so every listed item already
    ''' carries its result when the test starts.
    ''' </summary>
    Public Function drawScene(name As String, formula As String) As ObjectId()
        Dim doc As Document = openDrawing(name)
        Dim pline As New Polyline With {.Closed = True}
        For Each p In {New Point2d(10, 0), New Point2d(14, 0), New Point2d(14, 2), New Point2d(10, 2)}
            ' Appending at NumberOfVertices with bulge 0 gives straight sides in corner order;
            ' Closed adds the last side back to (10,0).
            pline.AddVertexAt(pline.NumberOfVertices, p, 0, 0, 0)
        Next
        Dim ids = addEntities(doc, New Line(New Point3d(0, 0, 0), New Point3d(6, 8, 0)), pline,
                              New Circle(New Point3d(30, 5, 0), Vector3d.ZAxis, 1))
        selectObjects(doc, ids)
        apprun.mydata1.mathformulasettings.selectedmathSingleF.formula = formula
        apprun.recalcCurValues()
        Return ids
    End Function

    ''' <summary>The user's answers to the prompts that follow, one a line.</summary>
    Public Sub answer(doc As Document, ParamArray lines As String())
        ' Each answer, the last one included, ends in a line feed, so every prompt reads one whole
        ' line from the replaced input.
        doc.Editor.Input = New StringReader(String.Join(vbLf, lines) & vbLf)
    End Sub

    Public Function entitiesOf(Of T As Entity)(doc As Document) As List(Of T)
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim space As BlockTableRecord = tr.GetObject(doc.Database.CurrentSpaceId, OpenMode.ForRead)
            ' The list is built inside the read transaction by filtering the current space by
            ' type; with Entity as T it returns everything in that space.
            Return (From id As ObjectId In space Let e = tr.GetObject(id, OpenMode.ForRead) Where TypeOf e Is T Select CType(e, T)).ToList
        End Using
    End Function

    ''' <summary>Settings are saved beside the add-in as they change: each test that started it leaves the defaults.</summary>
    Public Sub resetSettings()
        ' Without a started add-in there is nothing to reset; assigning a new appSettings is what
        ' saves the defaults, as the settings test checks in settings3.xml.
        If sve.ap Is Nothing Then Return
        apprun.mydata1.appSettings = New settings1
        apprun.mydata1.mathformulasettings = New mathformulasettings
    End Sub
End Module

Public Class OutputTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds and disposes a new instance for each test, so every test here ends with
    ''' resetSettings, even one that fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        resetSettings()
    End Sub

    <Fact>
    Public Sub CopyGivesTheValuesOfAllItemsOfOneAndOfTheTotal()
        drawScene("copy.dwg", "L*2")
        apprun.mydata1.appSettings.showName = True
        data.lengthAreaList(0).name = "W1"

        ' With one name, every line keeps a name column so that the columns line up.
        Assert.Equal("W1" & vbTab & "10.00" & vbTab & "0.00" & vbTab & "20.00" & vbNewLine &
                     vbTab & "12.00" & vbTab & "8.00" & vbTab & "24.00" & vbNewLine &
                     vbTab & "6.28" & vbTab & "3.14" & vbTab & "12.57" & vbNewLine, data.getCombinedCopyString())
        ' A single item's text carries only length, area and formula, with no name column: here
        ' 12, 8 and 12*2.
        Assert.Equal("12.00" & vbTab & "8.00" & vbTab & "24.00", data.getvaluesText(data.lengthAreaList(1)))
        ' The total has four columns: length 10+12+6.28, area 0+8+3.14, the formula on the total
        ' length (28.28*2 = 56.57) and the sum of the item results (20+24+12.57); with a linear
        ' formula the last two agree.
        Assert.Equal("28.28" & vbTab & "11.14" & vbTab & "56.57" & vbTab & "56.57", data.getvaluesText(data.cumulative))
    End Sub

    <Fact>
    Public Sub ZoomShowsAllItemsTheSelectedOnesOrOne()
        drawScene("zoom.dwg", "L")
        Dim ed = Core.Application.DocumentManager.MdiActiveDocument.Editor
        Dim viewIs = Sub(x As Double, y As Double, w As Double, h As Double)
                         Dim v = ed.GetCurrentView()
                         Assert.Equal({x, y, w, h}, {v.CenterPoint.X, v.CenterPoint.Y, v.Width, v.Height})
                     End Sub

        Assert.True(data.zoomto())
        ' With nothing selected in the list, zoom covers all three objects: x from 0 to the
        ' circle's edge at 31, y from 0 to the line's end at 8, centre (15.5, 4).
        viewIs(15.5, 4, 31, 8)
        data.lengthAreaList(2).isSelectedinList = True
        data.calcCum()
        data.zoomto()
        ' With only the circle selected in the list, zoom fits its box 29..31 by 4..6.
        viewIs(30, 5, 2, 2)
        data.zoomto(data.lengthAreaList(0))
        ' A passed item is used even though the circle is selected: the line's box is 0..6 by
        ' 0..8.
        viewIs(3, 4, 6, 8)
    End Sub

    <Fact>
    Public Sub ExportWritesCsvTxtJsonAndXml()
        drawScene("export.dwg", "L*2")
        ' With en-US the CSV uses a point for decimals and a comma between fields; showName with
        ' one tag gives every row a name column.
        apprun.mydata1.appSettings.displaycultureUnits = "en-US"
        apprun.mydata1.appSettings.showName = True
        data.lengthAreaList(0).name = "W1"
        ' A random folder keeps runs apart, and Finally deletes it with its contents whether or
        ' not an assert fails.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Try
            Dim file = Function(ext As String) Path.Combine(folder, "elnebex_export." & ext)
            data.exportCSV(file("csv"), data.getcandidates)
            data.exportTXT(file("txt"), data.getcandidates)
            data.exportJSON(file("json"), data.getcandidates)
            data.exportXml2(file("xml"), data.getcandidates)

            Assert.Equal({"W1,10.00,0.00,20.00", ",12.00,8.00,24.00", ",6.28,3.14,12.57"}, IO.File.ReadAllLines(file("csv")))
            Assert.Equal({"W1" & vbTab & "10.00" & vbTab & "0.00" & vbTab & "20.00", vbTab & "12.00" & vbTab & "8.00" & vbTab & "24.00",
                          vbTab & "6.28" & vbTab & "3.14" & vbTab & "12.57"}, IO.File.ReadAllLines(file("txt")))
            Dim fromJson As List(Of LengthAreaObjectExport)
            Using s = IO.File.OpenRead(file("json"))
                fromJson = New DataContractJsonSerializer(GetType(List(Of LengthAreaObjectExport))).ReadObject(s)
            End Using
            Dim fromXml As List(Of LengthAreaObjectExport)
            Using s = IO.File.OpenRead(file("xml"))
                fromXml = New XmlSerializer(GetType(List(Of LengthAreaObjectExport))).Deserialize(s)
            End Using
            ' JSON and XML carry unrounded doubles, compared to 9 places (2π as 6.283185307), next
            ' to formulaTXT, the formula already formatted to two decimals.
            For Each rows In {fromJson, fromXml}
                Assert.Equal({"W1", "", ""}, rows.Select(Function(r) r.tag))
                Assert.Equal({10, 12, 6.283185307}, rows.Select(Function(r) Math.Round(r.length, 9)))
                Assert.Equal({0, 8, 3.141592654}, rows.Select(Function(r) Math.Round(r.area, 9)))
                Assert.Equal({20, 24, 12.566370614}, rows.Select(Function(r) Math.Round(r.formulaN, 9)))
                Assert.Equal({"20.00", "24.00", "12.57"}, rows.Select(Function(r) r.formulaTXT))
            Next
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' The cumulative button as its handler runs it: the default action on the totals (here Text, at a
    ''' picked point), then the counter cc goes up and the values are recalculated; Reset sets it to 0.
    ''' </summary>
    <Fact>
    Public Sub CumulativeButtonActsOnTheTotalAndCountsItsClicks()
        ' cc is the click counter, which is 0 here, so the formula gives L+0 until a click is
        ' counted.
        drawScene("cumulative.dwg", "L+cc")
        Dim doc = Core.Application.DocumentManager.MdiActiveDocument
        answer(doc, "40,40")
        Assert.True(data.insertTextToPosition(data.cumulative))
        data.clickCountCumulative += 1
        data.recalcValues()

        Dim label = entitiesOf(Of MText)(doc).Single()
        ' The label is written before the counter goes up, so both formula columns still show
        ' 28.28+0.
        Assert.Equal("28.28" & vbTab & "11.14" & vbTab & "28.28" & vbTab & "28.28", label.Contents)
        Assert.Equal(New Point3d(40, 40, 0), label.Location)
        ' After one click cc is 1: the total gives 28.28+1 = 29.28 and the line gives 10+1 =
        ' 11.00.
        Assert.Equal("29.28", data.cumulative.formulacalc)
        Assert.Equal("11.00", data.lengthAreaList(0).formulaRes)

        data.clickCountCumulative = 0
        data.recalcValues()
        Assert.Equal("28.28", data.cumulative.formulacalc)
    End Sub

    <Fact>
    Public Sub CsvFollowsTheNumberCultureAndTheRoundingSetting()
        ' L/3 gives 10/3 = 3.33 for the line; de-DE turns the decimal into a comma and the
        ' separator into a semicolon, and the first field is empty because no item is tagged.
        drawScene("csv.dwg", "L/3")
        apprun.mydata1.appSettings.displaycultureUnits = "de-DE"
        Dim file = Path.GetTempFileName()
        Try
            data.exportCSV(file, data.getcandidates)
            Assert.Equal(";10,00;0,00;3,33", IO.File.ReadLines(file).First())
            apprun.mydata1.appSettings.exportRoundValues = False
            data.exportCSV(file, data.getcandidates)
            ' With rounding off, length and area are written as raw values, 12 and 8 for the
            ' rectangle, while the formula keeps its two-decimal text, 12/3 = 4,00.
            Assert.Equal(";12;8;4,00", IO.File.ReadLines(file)(1))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ''' <summary>
    ''' With nothing listed, text, table and block say so and touch neither the prompts nor the drawing;
    ''' zoom leaves the view. (Copy says so too, but its method needs WPF's clipboard to load.)
    ''' </summary>
    <Fact>
    Public Sub JobsWithNoItemsEndWithAMessage()
        Dim doc = openDrawing("empty.dwg")
        selectObjects(doc)
        ' A cancel is queued so that any prompt would consume it; reading it back afterwards shows
        ' that none was shown.
        answer(doc, "*Cancel*")
        Dim before = doc.Editor.GetCurrentView()

        Assert.True(data.zoomto())
        Assert.True(data.insertText())
        Assert.True(data.insertTable())
        Assert.True(data.recalcAllAndInsertAsBlock())

        ' Splitting on the message and subtracting one counts how often it appears: three times,
        ' for text, table and block, and none for zoom.
        Assert.Equal(3, doc.Editor.Output.ToString().Split({"No selection. Please, select some objects."}, StringSplitOptions.None).Length - 1)
        Assert.Equal("*Cancel*", doc.Editor.Input.ReadLine())
        Assert.Equal(before.CenterPoint, doc.Editor.GetCurrentView().CenterPoint)
        Assert.Empty(entitiesOf(Of Entity)(doc))
    End Sub
End Class
