Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports elnebex.business
Imports elnebex.helpers
Imports elnebex.klase
Imports Xunit

''' <summary>What the palette inserts into the drawing: tables, text labels and blocks.</summary>
Public Class InsertTests
    Implements IDisposable

    Private ReadOnly Property doc As Document
        Get
            Return Core.Application.DocumentManager.MdiActiveDocument
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        resetSettings()
    End Sub

    Private Function rowsOf(table As Table) As String()
        Return Enumerable.Range(0, table.Rows.Count).Select(
            Function(r) String.Join("|", Enumerable.Range(0, table.Columns.Count).Select(Function(c) table.Cells(r, c).TextString))).ToArray
    End Function

    ''' <summary>Block LABEL: attributes LEN and AREA, a real dynamic property Width and a short Count of 1, 20 or 24; one reference at (100,100).</summary>
    Private Function defineBlock() As ObjectId
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim table As BlockTable = tr.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite)
            Dim block As New BlockTableRecord With {.Name = "LABEL"}
            table.Add(block)
            tr.AddNewlyCreatedDBObject(block, True)
            For Each tag In {"LEN", "AREA"}
                Dim att As New AttributeDefinition With {.Tag = tag, .TextString = "?"}
                block.AppendEntity(att)
                tr.AddNewlyCreatedDBObject(att, True)
            Next
            block.DynamicPropertyDefinitions.Add(New DynamicBlockReferenceProperty("Width", 1, 1.0, False))
            block.DynamicPropertyDefinitions.Add(New DynamicBlockReferenceProperty("Count", 3, 1S, False, 1S, 20S, 24S))
            tr.Commit()
            Return addEntities(doc, New BlockReference(New Point3d(100, 100, 0), block.ObjectId))(0)
        End Using
    End Function

    <Fact>
    Public Sub TableIsInsertedWithTitleHeaderValuesAndSum()
        drawScene("table.dwg", "L*2")
        answer(doc, "New", "50,50", "Lengths", "Yes")
        data.insertTable()

        Dim table = entitiesOf(Of Table)(doc).Single()
        Assert.Equal(New Point3d(50, 50, 0), table.Position)
        Assert.Equal({"Lengths||", "length|area|fn.1", "10.00|0.00|20.00", "12.00|8.00|24.00", "6.28|3.14|12.57", "28.28|11.14|56.57"}, rowsOf(table))
    End Sub

    ''' <summary>
    ''' Appended from a chosen cell of an existing table: the table grows, and with fields the cells
    ''' read the objects and the sums add up the column above.
    ''' </summary>
    <Fact>
    Public Sub TableIsAppendedToAnExistingOneWithFieldSums()
        drawScene("table2.dwg", "L*2")
        answer(doc, "New", "0,0", "", "No")
        data.insertTable()
        Dim tableId = entitiesOf(Of Table)(doc).Single().ObjectId
        apprun.mydata1.appSettings.useFields = True
        apprun.mydata1.appSettings.showName = True
        apprun.mydata1.appSettings.showF = False

        answer(doc, "Existing", tableId.ToString(), "2", "6", "Yes")
        data.insertTable()

        Dim rows = rowsOf(entitiesOf(Of Table)(doc).Single())
        Dim lao = data.lengthAreaList(1)
        Assert.Equal(9, rows.Length)
        Assert.Equal("12.00|8.00|24.00|", rows(3))
        Assert.Equal("||" & lao.lengthForCad & "|" & lao.areaForCad, rows(6))
        Assert.Equal("%<\AcObjProp Object(%<\_ObjId " & lao.oidString & ">%).Length \f ""%lu2%ct8[1]"">%", lao.lengthForCad)
        Assert.Equal("|3|%<\AcExpr (Sum(C6:C8)) \f ""%lu2"">%|%<\AcExpr (Sum(D6:D8)) \f ""%lu2"">%", rows(8))
    End Sub

    ''' <summary>
    ''' At the centroid setting a label sits at a line's midpoint, a closed polyline's centroid and a
    ''' circle's centre, attached as the alignment setting says; one item gets one label.
    ''' </summary>
    <Fact>
    Public Sub TextLabelsGoNextToEachObject()
        drawScene("text.dwg", "L*2")
        apprun.mydata1.appSettings.textRotationAndPosition = insertToObject.rotate2d.Centroid
        apprun.mydata1.appSettings.textAlignment = insertToObject.textPoint.Top
        data.insertText()

        Dim labels = entitiesOf(Of MText)(doc)
        Assert.Equal({"(3,4,0)", "(12,1,0)", "(30,5,0)"}, labels.Select(Function(t) t.Location.ToString()))
        Assert.Equal({"10.00 0.00 20.00", "12.00 8.00 24.00", "6.28 3.14 12.57"}, labels.Select(Function(t) t.Contents))
        Assert.All(labels, Sub(t) Assert.Equal(AttachmentPoint.TopCenter, t.Attachment))

        apprun.mydata1.appSettings.textRotationAndPosition = insertToObject.rotate2d.Aligned
        data.insertText(data.lengthAreaList(0))
        Dim aligned = entitiesOf(Of MText)(doc).Last()
        Assert.Equal(4, entitiesOf(Of MText)(doc).Count)
        Assert.Equal(Math.Atan2(8, 6), aligned.Rotation, 9)
    End Sub

    ''' <summary>A label turned to read along its object is never upside down, whatever the UCS.</summary>
    <Theory>
    <InlineData(53, 0)>
    <InlineData(200, 0)>
    <InlineData(53, 150)>
    <InlineData(10, 300)>
    Public Sub MostReadableLabelsPointRightInTheUcs(angle As Double, ucsAngle As Double)
        Dim ucs As CoordinateSystem3d = Matrix3d.Rotation(ucsAngle * Math.PI / 180, Vector3d.ZAxis, Point3d.Origin).CoordinateSystem3d
        Assert.True(Math.Cos(insertToObject.toMostReadable(angle * Math.PI / 180, ucs, True)) > 0)
    End Sub

    ''' <summary>Labels as fields show, once evaluated, the values the list shows, at any scale.</summary>
    <Fact>
    Public Sub FieldLabelsEvaluateToTheListedValues()
        drawScene("fields.dwg", "A/L")
        data.globalscaleSlider = 1
        apprun.mydata1.appSettings.useFields = True
        data.insertText()

        Dim rect = data.lengthAreaList(1)
        Assert.Equal({"120.00", "800.00", "6.67"}, {rect.length, rect.area, rect.formulaRes})
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim label = entitiesOf(Of MText)(doc)(1)
            Assert.Equal("120.0000 800.0000 6.6667", CType(tr.GetObject(label.GetField(), OpenMode.ForRead), Field).Value)
        End Using
    End Sub

    ''' <summary>The Block tab: Pick refreshes the names and takes the picked reference's block; Populate maps its attributes.</summary>
    <Fact>
    Public Sub BlockTabPicksABlockAndMapsItsAttributes()
        drawScene("blocktab.dwg", "L")
        Dim refId = defineBlock()
        answer(doc, refId.ToString())
        data.getBlockNames() ' Pick (prozblok.Bclick): refresh, then pick
        data.blockNamePick()
        data.getNewBlockAttributesName() ' Populate

        Assert.Equal({"LABEL"}, data.blockNameList)
        Assert.Equal("LABEL", data.blockNameSelected)
        Assert.Equal("LABEL", data.blockToFormulaMap.blockName)
        Assert.Equal({"LEN False True", "AREA False True", "Width True False", "Count True False"},
                     data.blockToFormulaMap.attnameToFormulaList.Select(Function(m) m.attribName & " " & m.isDynamic & " " & m.isChecked))
    End Sub

    ''' <summary>
    ''' Blocks next to each object take every formula's result: attributes by their chosen formula,
    ''' dynamic properties where the value is allowed; the cumulative one goes to a picked point.
    ''' </summary>
    <Fact>
    Public Sub BlocksAreInsertedWithFormulaResults()
        drawScene("blocks.dwg", "L*2")
        Dim formulas = apprun.mydata1.mathformulasettings.listmathSingleF
        formulas.Add(New mathSingleF With {.name = "fn.2", .formula = "A"})
        answer(doc, defineBlock().ToString())
        data.blockNamePick()
        data.getNewBlockAttributesName()
        Dim map = data.blockToFormulaMap.attnameToFormulaList
        map(1).indexOfFunction = 1
        map(2).isChecked = True
        map(3).isChecked = True

        Assert.True(data.recalcAllAndInsertAsBlock())
        answer(doc, "200,200")
        data.recalcAllAndInsertAsBlock(data.cumulative)

        Dim inserted = entitiesOf(Of BlockReference)(doc).Skip(1).ToList
        Assert.Equal({New Point3d(3, 4, 0), New Point3d(12, 0, 0), New Point3d(31, 5, 0), New Point3d(200, 200, 0)}, inserted.Select(Function(b) b.Position))
        Using tr As Transaction = doc.Database.TransactionManager.StartTransaction()
            Dim shown = inserted.Select(Function(b) String.Join(" ",
                Enumerable.Range(0, b.AttributeCollection.Count).Select(Function(a) CType(tr.GetObject(b.AttributeCollection(a), OpenMode.ForRead), AttributeReference).TextString).Concat(
                b.DynamicBlockReferencePropertyCollection.Cast(Of DynamicBlockReferenceProperty).Select(Function(p) Math.Round(CDbl(p.Value), 2).ToString(Globalization.CultureInfo.InvariantCulture)))))
            ' The circle's 12.57 is no allowed Count, so Count keeps its 1.
            Assert.Equal({"20.00 0.00 20 20", "24.00 8.00 24 24", "12.57 3.14 12.57 1", "56.57 11.14 56.57 1"}, shown)
        End Using

        ' A checked dynamic property whose formula was unset keeps its value.
        map(2).indexOfFunction = -1
        Assert.True(data.recalcAllAndInsertAsBlock())
        Dim widths = entitiesOf(Of BlockReference)(doc).Skip(5).Select(Function(b) b.DynamicBlockReferencePropertyCollection(0).Value)
        Assert.Equal({1.0, 1.0, 1.0}, widths)
    End Sub

    ''' <summary>A cancelled prompt or a pick of the wrong kind of object ends each job with the drawing as it was.</summary>
    <Fact>
    Public Sub CancelledPromptsAndWrongPicksChangeNothing()
        Dim ids = drawScene("cancel.dwg", "L")
        Dim refId = defineBlock()
        answer(doc, "New", "0,0", "*Cancel*")
        data.insertTable()
        answer(doc, "Existing", ids(0).ToString(), refId.ToString(), "*Cancel*")
        data.insertTable()
        answer(doc, "*Cancel*")
        data.insertTextToPosition(data.cumulative)
        answer(doc, ids(0).ToString(), "*Cancel*")
        data.blockNamePick()
        data.getNewBlockAttributesName()
        data.recalcAllAndInsertAsBlock()

        Assert.Equal(3, doc.Editor.Output.ToString().Split({"Entity is not of required type."}, StringSplitOptions.None).Length - 1)
        Assert.Equal("", data.blockNameSelected)
        Assert.Null(data.blockToFormulaMap)
        Assert.Equal(4, entitiesOf(Of Entity)(doc).Count)
    End Sub
End Class
