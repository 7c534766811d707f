' Writes a list of measured objects (name, length, area and formula value) into an AutoCAD table,
' either a new one placed at a picked point or an existing one picked on screen. insertAcTable is
' the interactive entry point: it prompts for every option, keeps the answers in shared fields as
' defaults for the next run, and passes them to insertToNewAcTable or insertToExistingAcTable.
' Both routines first count the selected value columns and stop if there are none. They then
' write, inside a document lock and a single transaction, one table row per object with the chosen
' values packed left in the order name, length, area, formula. An optional sum row holds either
' precomputed cumulative totals or field expressions whose column letters come from
' ColumnFromNumber.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace helpers
Public Class acTable
    ''' <summary>
    ''' Defaults for the existing-table prompts, as 1-based column and row numbers; row 3 is where
    ''' insertToNewAcTable puts its first data row, after the title and header rows.
    ''' </summary>
    Private Shared startColNum As Integer = 1
    Private Shared startRowNum As Integer = 3
    ''' <summary>
    ''' Last answers to the source, title and sum prompts; being Shared, they persist between calls
    ''' for the life of the loaded assembly and are offered as prompt defaults.
    ''' </summary>
    Private Shared tablesource As String = "New"
    Private Shared titleLine As String = "Specification"
    Private Shared addSumRowText As String = "Yes"

    ''' <summary>
    ''' Turns a zero-based column index into spreadsheet-style letters for field formulas, e.g. 0
    ''' gives "A", 25 gives "Z", 26 gives "AA"; any index below 0 gives an empty string.
    ''' </summary>
    Public Shared Function ColumnFromNumber(ByVal column As Integer) As String
        Dim result As String = ""
        ' The loop works in 1-based bijective base 26: for 26 it takes v = 0 ("A"), then c = (27 -
        ' 1) / 26 = 1, then v = 0 again, giving "AA".
        Dim c = column + 1
        While c > 0
            Dim v = (c - 1) Mod 26
            result = Convert.ToChar(v + 65) & result
            ' c - (v + 1) is always a multiple of 26, so the division is exact and CInt does no
            ' rounding.
            c = CInt((c - (v + 1)) / 26)
        End While
        Return result
    End Function

    ''' <summary>
    ''' Cancelling any prompt exits without writing anything, and the stored defaults are only
    ''' updated once every prompt in the chosen branch has succeeded.
    ''' </summary>
    Public Shared Sub insertAcTable(objects As List(Of klase.LengthAreaObject), cumulative As klase.cumulativeLengthAreaObject, showN As Boolean, showL As Boolean, showA As Boolean, showF As Boolean, useFields As Boolean)
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        Dim acDoc As Document = Core.Application.DocumentManager.GetDocument(acCurDb)
        Dim edh As EditorHelper = New EditorHelper(acDoc)

        Dim sourceRes As PromptResult
        sourceRes = edh.PromptForKeywordSelection(vbLf & "Inserting table into: ", New List(Of String) From {"New", "Existing"}, False, tablesource)
        If sourceRes.Status <> PromptStatus.OK Then
            Exit Sub
        End If
        ' The two branches are separate If blocks keyed on the keyword text, so any other result
        ' string does nothing.
        If sourceRes.StringResult = "Existing" Then
            Dim tableRes As PromptEntityResult
            tableRes = edh.PromptForObject(vbCrLf & "Select table", GetType(Autodesk.AutoCAD.DatabaseServices.Table), True)
            If tableRes.Status <> PromptStatus.OK Then
                Exit Sub
            End If
            Dim colRes As PromptIntegerResult
            colRes = edh.PromptForInteger(vbCrLf & "Start at column: ", startColNum)
            If colRes.Status <> PromptStatus.OK Then
                Exit Sub
            End If
            Dim rowRes As PromptIntegerResult
            rowRes = edh.PromptForInteger(vbCrLf & "Start at row: ", startRowNum)
            If rowRes.Status <> PromptStatus.OK Then
                Exit Sub
            End If
            Dim sumRes As PromptResult
            sumRes = edh.PromptForKeywordSelection(vbCrLf & "Add Sum: ", {"Yes", "No"}, False, addSumRowText)
            If sumRes.Status <> PromptStatus.OK Then
                Exit Sub
            End If
            addSumRowText = sumRes.StringResult
            Dim addSum As Boolean = False
            If addSumRowText = "Yes" Then
                addSum = True
            End If
            ' Column and row are stored as typed, 1-based; insertToExistingAcTable subtracts 1
            ' when addressing cells.
            startColNum = colRes.Value
            startRowNum = rowRes.Value
            tablesource = sourceRes.StringResult
            insertToExistingAcTable(tableRes.ObjectId, startColNum, startRowNum, objects, cumulative, showN, showL, showA, showF, addSum, useFields)
        End If

        If sourceRes.StringResult = "New" Then
            Dim pointRes As PromptPointResult
            pointRes = edh.PromptForPoint(vbCrLf & "Select insert point for table:")
            If pointRes.Status <> PromptStatus.OK Then
                Exit Sub
            End If
            Dim titleRes As PromptResult
            titleRes = edh.PromptForText(vbCrLf & "Table title: ", titleLine)
            If titleRes.Status <> PromptStatus.OK Then
                Exit Sub
            End If

            Dim sumRes As PromptResult
            sumRes = edh.PromptForKeywordSelection(vbCrLf & "Add Sum: ", {"Yes", "No"}, False, addSumRowText)
            If sumRes.Status <> PromptStatus.OK Then
                Exit Sub
            End If
            addSumRowText = sumRes.StringResult
            Dim addSum As Boolean = False
            If addSumRowText = "Yes" Then
                addSum = True
            End If

            titleLine = titleRes.StringResult
            tablesource = sourceRes.StringResult
            insertToNewAcTable(pointRes.Value, objects, cumulative, showN, showL, showA, showF, addSum, useFields, titleLine)
        End If
    End Sub

    ''' <summary>
    ''' Writes the values into an existing table starting at 1-based startColNum/startRowNum,
    ''' growing the table with rows and columns copied from its last row or column whenever the data
    ''' runs past its edge; existing cell contents in the target range are overwritten.
    ''' </summary>
    Public Shared Sub insertToExistingAcTable(tableObjId As ObjectId, startColNum As Integer, startRowNum As Integer, objects As List(Of klase.LengthAreaObject), cumulative As klase.cumulativeLengthAreaObject, showN As Boolean, showL As Boolean, showA As Boolean, showF As Boolean, addSumRow As Boolean, useFields As Boolean)
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        Dim acDoc As Document = Core.Application.DocumentManager.GetDocument(acCurDb)
        Dim acCurEd As Editor = acDoc.Editor

        ' ticker is the number of value columns to write; with none selected nothing is opened or
        ' changed.
        Dim ticker As Integer = 0
        If showN Then
            ticker = ticker + 1
        End If
        If showL Then
            ticker = ticker + 1
        End If
        If showA Then
            ticker = ticker + 1
        End If
        If showF Then
            ticker = ticker + 1
        End If
        If ticker = 0 Then
            Exit Sub
        End If

        Using acDocLock As DocumentLock = acDoc.LockDocument()
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                Dim acBlkTbl As BlockTable
                acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)

                Dim acBlkTblRec As BlockTableRecord
                Dim acBlkRefMsId As ObjectId = acCurDb.CurrentSpaceId
                acBlkTblRec = acTrans.GetObject(acBlkRefMsId, OpenMode.ForWrite)

                Dim acTable As Table = acTrans.GetObject(tableObjId, OpenMode.ForWrite)

                ' row and col are 1-based here and converted to zero-based cell indices on each
                ' write.
                Dim row As Integer = startRowNum
                Dim col As Integer = startColNum

                ''create all line objects ==============================================
                For Each object1 As klase.LengthAreaObject In objects
                    ' Inserts at the end, copying formatting from the last row, exactly enough
                    ' rows for the 1-based row to exist: with 5 rows and row 7 it adds 2, so index
                    ' 6 becomes valid.
                    If row > acTable.Rows.Count Then
                        acTable.InsertRowsAndInherit(acTable.Rows.Count, acTable.Rows.Count - 1, row - acTable.Rows.Count)
                    End If
                    If showN Then
                        ' Columns are grown the same way as rows, one check per value so a run of
                        ' four values past the right edge adds columns one at a time.
                        If col > acTable.Columns.Count Then
                            acTable.InsertColumnsAndInherit(acTable.Columns.Count, acTable.Columns.Count - 1, col - acTable.Columns.Count)
                        End If
                        acTable.Cells(row - 1, col - 1).TextString = "-"
                        acTable.Cells(row - 1, col - 1).TextString = object1.name
                        col = col + 1
                    End If
                    If showL Then
                        If col > acTable.Columns.Count Then
                            acTable.InsertColumnsAndInherit(acTable.Columns.Count, acTable.Columns.Count - 1, col - acTable.Columns.Count)
                        End If
                        acTable.Cells(row - 1, col - 1).TextString = "-"
                        acTable.Cells(row - 1, col - 1).TextString = object1.lengthForCad
                        col = col + 1
                    End If
                    If showA Then
                        If col > acTable.Columns.Count Then
                            acTable.InsertColumnsAndInherit(acTable.Columns.Count, acTable.Columns.Count - 1, col - acTable.Columns.Count)
                        End If
                        acTable.Cells(row - 1, col - 1).TextString = "-"
                        acTable.Cells(row - 1, col - 1).TextString = object1.areaForCad
                        col = col + 1
                    End If
                    If showF Then
                        If col > acTable.Columns.Count Then
                            acTable.InsertColumnsAndInherit(acTable.Columns.Count, acTable.Columns.Count - 1, col - acTable.Columns.Count)
                        End If
                        acTable.Cells(row - 1, col - 1).TextString = "-"
                        acTable.Cells(row - 1, col - 1).TextString = object1.formulaForCad
                    End If
                    ' After the last object, row points one past the last data row, which is where
                    ' the sum row goes.
                    row = row + 1
                    col = startColNum
                Next
                ''create total row for sum =================================================
                If addSumRow Then
                    ' Makes sure the 1-based sum row exists before switching to zero-based
                    ' indices.
                    If row > acTable.Rows.Count Then
                        acTable.InsertRowsAndInherit(acTable.Rows.Count, acTable.Rows.Count - 1, row - acTable.Rows.Count)
                    End If
                    ' From here row and col are zero-based, so row is the sum row's index and also
                    ' the 1-based number of the last data row; with startRowNum 3 and two objects,
                    ' data sit in rows 3 and 4 and the sum goes to index 4.
                    col = startColNum - 1
                    row = row - 1
                    If showN Then
                        ' The name column of the sum row shows the object count.
                        acTable.Cells(row, col).TextString = objects.Count
                        acTable.Cells(row, col).Alignment = CellAlignment.[MiddleCenter]
                        col = col + 1
                    End If
                    If showL Then
                        If useFields Then
                            acTable.Cells(row, col).TextString = "-"
                            ' AutoCAD field expression summing the column from the first data row
                            ' to the last; with startColNum 1 and N and L shown, the length column
                            ' is index 1, giving Sum(B3:B4) in the example above.
                            acTable.Cells(row, col).TextString = "%<\AcExpr (Sum(" & ColumnFromNumber(col) & startRowNum & ":" & ColumnFromNumber(col) & row & ")) \f " & """%lu2""" & ">%"
                        Else
                            ' Without fields the total is the precomputed cumulative value and
                            ' will not follow later edits to the cells above.
                            acTable.Cells(row, col).TextString = cumulative.length
                        End If
                        col = col + 1
                    End If
                    If showA Then
                        If useFields Then
                            acTable.Cells(row, col).TextString = "-"
                            acTable.Cells(row, col).TextString = "%<\AcExpr (Sum(" & ColumnFromNumber(col) & startRowNum & ":" & ColumnFromNumber(col) & row & ")) \f " & """%lu2""" & ">%"
                        Else
                            acTable.Cells(row, col).TextString = cumulative.area
                        End If
                        col = col + 1
                    End If
                    If showF Then
                        If useFields Then
                            acTable.Cells(row, col).TextString = "-"
                            acTable.Cells(row, col).TextString = "%<\AcExpr (Sum(" & ColumnFromNumber(col) & startRowNum & ":" & ColumnFromNumber(col) & row & ")) \f " & """%lu2""" & ">%"
                        Else
                            acTable.Cells(row, col).TextString = cumulative.formulasum
                        End If
                    End If
                End If
                acTrans.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Builds a new table at insPoint with a title row at index 0, a header row at index 1, data
    ''' rows from index 2 and an optional sum row, then adds it to the current space.
    ''' </summary>
    Public Shared Sub insertToNewAcTable(insPoint As Point3d, objects As List(Of klase.LengthAreaObject), cumulative As klase.cumulativeLengthAreaObject, showN As Boolean, showL As Boolean, showA As Boolean, showF As Boolean, addSumRow As Boolean, useFields As Boolean, title As String)
        Dim acCurDb As Database = HostApplicationServices.WorkingDatabase
        Dim acDoc As Document = Core.Application.DocumentManager.GetDocument(acCurDb)
        Dim acCurEd As Editor = acDoc.Editor

        Dim ticker As Integer = 0
        If showN Then
            ticker = ticker + 1
        End If
        If showL Then
            ticker = ticker + 1
        End If
        If showA Then
            ticker = ticker + 1
        End If
        If showF Then
            ticker = ticker + 1
        End If
        If ticker = 0 Then
            Exit Sub
        End If

        Using acDocLock As DocumentLock = acDoc.LockDocument()
            Using acTrans As Transaction = acCurDb.TransactionManager.StartTransaction()
                Dim acBlkTbl As BlockTable
                acBlkTbl = acTrans.GetObject(acCurDb.BlockTableId, OpenMode.ForRead)

                Dim acBlkTblRec As BlockTableRecord
                Dim acBlkRefMsId As ObjectId = acCurDb.CurrentSpaceId
                acBlkTblRec = acTrans.GetObject(acBlkRefMsId, OpenMode.ForWrite)

                Dim style As Autodesk.AutoCAD.DatabaseServices.TableStyle = acTrans.GetObject(acCurDb.Tablestyle, OpenMode.ForRead)
                ' The data-row text height of the drawing's current table style is the unit for
                ' all row heights and column widths below.
                Dim rowHeight As Double = style.TextHeight(RowType.DataRow)

                Dim tst As Autodesk.AutoCAD.DatabaseServices.DBDictionary = CType(acTrans.GetObject(acCurDb.TableStyleDictionaryId, Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.DBDictionary)
                Dim tsfd As ObjectId
                ' A table style with this name is created once per drawing as a copy of the
                ' current style and reused afterwards; an existing one is used as is, while
                ' rowHeight still comes from the current style.
                If tst.Contains("elnebex3 table") Then
                    tsfd = tst.GetAt("elnebex3 table")
                Else
                    Dim tsn As New Autodesk.AutoCAD.DatabaseServices.TableStyle
                    tsn.CopyFrom(style)
                    ' The dictionary was opened for read, so it is upgraded just for SetAt and the
                    ' new style is registered with the transaction so it is saved on commit.
                    tst.UpgradeOpen()
                    tsfd = tst.SetAt("elnebex3 table", tsn)
                    acTrans.AddNewlyCreatedDBObject(tsn, True)
                    tst.DowngradeOpen()
                End If

                Dim acTable As New Autodesk.AutoCAD.DatabaseServices.Table()
                acTable.TableStyle = tsfd

                acTable.Position = insPoint
                ' Rows are inserted after index 0: one header row, one per object and one more for
                ' the sum row, e.g. three objects with a sum add five rows.
                If addSumRow Then
                    acTable.InsertRows(1, rowHeight * 2, objects.Count + 1 + 1)
                Else
                    acTable.InsertRows(1, rowHeight * 2, objects.Count + 1)
                End If
                ' Only the missing columns are added; their width is overwritten later when every
                ' column is set to 15 row heights.
                If acTable.Columns.Count < ticker Then
                    acTable.InsertColumns(1, rowHeight * 10, ticker - acTable.Columns.Count)
                End If

                ' Title, Header and Data are the standard cell style names of AutoCAD table
                ' styles.
                acTable.Cells(0, 0).Style = "Title"
                acTable.Cells(0, 0).TextString = title
                acTable.Rows(1).Style = "Header"
                Dim column As Integer = 0
                If showN Then
                    acTable.Cells(1, column).TextString = "tag"
                    column = column + 1
                End If
                If showL Then
                    acTable.Cells(1, column).TextString = "length"
                    column = column + 1
                End If
                If showA Then
                    acTable.Cells(1, column).TextString = "area"
                    column = column + 1
                End If
                If showF Then
                    ' The formula column header uses the cumulative formula name, or "fx" when
                    ' that name is empty.
                    acTable.Cells(1, column).TextString = If(cumulative.formulaName = "", "fx", cumulative.formulaName)
                    column = column + 1
                End If

                ' Data start at zero-based row 2, which is spreadsheet row 3 in the field
                ' formulas.
                Dim row As Integer = 2
                column = 0
                For Each object1 As klase.LengthAreaObject In objects
                    ' Each data row is right-aligned with 1.25 row heights; only the name cell is
                    ' re-centred.
                    acTable.Rows(row).Style = "Data"
                    acTable.Rows(row).Height = rowHeight * 1.25
                    acTable.Rows(row).Alignment = CellAlignment.[MiddleRight]
                    If showN Then
                        acTable.Cells(row, column).TextString = object1.name
                        acTable.Cells(row, column).Alignment = CellAlignment.[MiddleCenter]
                        column = column + 1
                    End If
                    If showL Then
                        acTable.Cells(row, column).TextString = object1.lengthForCad
                        column = column + 1
                    End If
                    If showA Then
                        acTable.Cells(row, column).TextString = object1.areaForCad
                        column = column + 1
                    End If
                    If showF Then
                        acTable.Cells(row, column).TextString = object1.formulaForCad
                    End If
                    row = row + 1
                    column = 0
                Next
                If addSumRow Then
                    ' The sum row reuses the Header cell style so it stands out from the data
                    ' rows.
                    acTable.Rows(row).Style = "Header"
                    acTable.Rows(row).Height = rowHeight * 1.25
                    acTable.Rows(row).Alignment = CellAlignment.[MiddleRight]

                    column = 0
                    If showN Then
                        ' The count is assigned to TextString through VB's implicit
                        ' number-to-string conversion.
                        acTable.Cells(row, column).TextString = objects.Count
                        acTable.Cells(row, column).Alignment = CellAlignment.[MiddleCenter]
                        column = column + 1
                    End If
                    If showL Then
                        If useFields Then
                            ' "3" is the fixed first data row and row, being zero-based, is the
                            ' 1-based number of the last data row; with two objects and N and L
                            ' shown this yields Sum(B3:B4).
                            acTable.Cells(row, column).TextString = "%<\AcExpr (Sum(" & ColumnFromNumber(column) & "3:" & ColumnFromNumber(column) & row & ")) \f " & """%lu2""" & ">%"
                        Else
                            acTable.Cells(row, column).TextString = cumulative.length
                        End If
                        column = column + 1
                    End If
                    If showA Then
                        If useFields Then
                            acTable.Cells(row, column).TextString = "%<\AcExpr (Sum(" & ColumnFromNumber(column) & "3:" & ColumnFromNumber(column) & row & ")) \f " & """%lu2""" & ">%"
                        Else
                            acTable.Cells(row, column).TextString = cumulative.area
                        End If
                        column = column + 1
                    End If
                    If showF Then
                        If useFields Then
                            acTable.Cells(row, column).TextString = "%<\AcExpr (Sum(" & ColumnFromNumber(column) & "3:" & ColumnFromNumber(column) & row & ")) \f " & """%lu2""" & ">%"
                        Else
                            acTable.Cells(row, column).TextString = cumulative.formulasum
                        End If
                    End If
                End If

                ' Every column, including any the new table started with, gets the same width of
                ' 15 row heights.
                For Each Col As Autodesk.AutoCAD.DatabaseServices.Column In acTable.Columns
                    Col.Width = rowHeight * 15
                Next

                ' Layout is generated before the table is appended and registered, and all changes
                ' become permanent only with the commit that follows.
                acTable.GenerateLayout()
                acBlkTblRec.AppendEntity(acTable)
                acTrans.AddNewlyCreatedDBObject(acTable, True)

                acTrans.Commit()
            End Using
        End Using
    End Sub
End Class
End Namespace
