' Builds a table of which production lines each SKU appears on, using a reference sheet of
' line/SKU rows, and passes each rolling-plan row to MarkCurrentSKU with that table. The reference
' rows are first de-duplicated on their first two columns. They are then pivoted on a scratch
' sheet, with SKUs down the side, lines across the top and a count in each cell. The pivot is
' copied as values, sorted by each SKU's line total in descending order and read into
' arrPivotSkusAndLines, and maxIndxPivotSkusAndLines marks where SKUs on fewer than two lines
' begin. Any error shows a message and closes the form.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Partial Public Class UserFormAutomaticPlanning
    Inherits System.Windows.Forms.Form

    Private Sub Build_arrPivotSkusandLines()
        Try
            Dim maxCol As Long, maxRow As Long
            Dim skusCol As String, workCentersCol As String, linesCol As String, ref_Worksheet As Excel.Worksheet, scratchSheet As Excel.Worksheet
            Dim rngCount As Excel.Range, rngCache As Excel.Range, pvtCache As Excel.PivotCache
            Dim rngTarget As Excel.Range, pvtTable As Excel.PivotTable
            Dim row As Object, col As Object, rngSort As Excel.Range

            Dim app As Excel.Application = AddinRollingPlan.CurrentInstance.ExcelApp
            If app IsNot Nothing Then
                ref_Worksheet = app.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)
                If ref_Worksheet IsNot Nothing Then
                    ' Clearing an active filter lets the de-duplication and the pivot source work
                    ' on every row, not just the visible ones.
                    If ref_Worksheet.FilterMode Then
                        ref_Worksheet.ShowAllData()
                    End If
                    scratchSheet = app.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)
                    If scratchSheet IsNot Nothing Then
                        ' The scratch sheet must start empty because the pivot and the cells that
                        ' measure it sit at fixed addresses there.
                        scratchSheet.Cells.Delete()
                        rngCount = ref_Worksheet.Range(ref_Worksheet.Cells(1, 1), ref_Worksheet.Cells(1, 1))
                        If rngCount IsNot Nothing Then
                            With rngCount
                                ' Column B holds a header in row 2 followed by SKUs, so with B1
                                ' blank and no gaps the count plus one is the last data row. For
                                ' example, a header and 10 SKUs give 11 + 1 = 12. The formula is
                                ' written into A1 of the reference sheet itself.
                                .Formula = "=COUNTA(B:B)+1"
                                .Calculate()
                                maxRow = .Cells(1, 1).value
                            End With
                            ReleaseComObject(rngCount)
                        End If

                        ' A value above 2 means there is at least one data row below the header in
                        ' row 2.
                        If IsNumeric(maxRow) AndAlso maxRow > 2 Then
                            With ref_Worksheet
                                .Unprotect("SHEET_PROTECTION_PASSWORD")

                                ' Rows 2 to maxRow, header included, are reduced to one row per
                                ' distinct pair of columns 1 and 2, so each line/SKU combination
                                ' is counted once in the pivot.
                                .Range(.Cells(2, 1), .Cells(maxRow, 7)).RemoveDuplicates(Columns:=New Object() {1, 2}, Header:=Excel.XlYesNoGuess.xlYes)
                                ' The last row is counted again because removing duplicates can
                                ' shorten the list.
                                .Range(.Cells(1, 1), .Cells(1, 1)).Formula = "=COUNTA(B:B)+1"
                                .Range(.Cells(1, 1), .Cells(1, 1)).Calculate()

                                maxRow = .Cells(1, 1).Value

                                ' UserInterfaceOnly protection blocks user edits while still
                                ' letting code change the sheet.
                                .Protect("SHEET_PROTECTION_PASSWORD", UserInterfaceOnly:=True, AllowFormattingCells:=True, AllowFormattingColumns:=True, AllowFormattingRows:=False,
                                         AllowInsertingColumns:=False, AllowInsertingRows:=False, AllowInsertingHyperlinks:=False, AllowDeletingColumns:=False,
                                         AllowDeletingRows:=True, AllowSorting:=True, AllowFiltering:=True, AllowUsingPivotTables:=False)
                            End With
                        End If

                        If IsNumeric(maxRow) AndAlso maxRow > 2 Then
                            ' Rows past SKUS_AND_LINES_LIMIT are left out of the pivot source.
                            If maxRow > SKUS_AND_LINES_LIMIT Then maxRow = SKUS_AND_LINES_LIMIT
                            ' The row 2 headers are the pivot field names: column B for SKUs and
                            ' column A for lines.
                            workCentersCol = ref_Worksheet.Cells(2, 3).value : skusCol = ref_Worksheet.Cells(2, 2).value : linesCol = ref_Worksheet.Cells(2, 1).value
                            scratchSheet.Cells.Delete()
                            rngCache = ref_Worksheet.Range(ref_Worksheet.Cells(2, 1), ref_Worksheet.Cells(maxRow, 7))
                            If rngCache IsNot Nothing Then
                                ' The source and destination ranges are named so that
                                ' PivotCaches.Add and CreatePivotTable can refer to them by name.
                                rngCache.Name = "rngChache"
                                pvtCache = app.ActiveWorkbook.PivotCaches.Add(SourceType:=Excel.XlPivotTableSourceType.xlDatabase, SourceData:="rngChache")
                                If pvtCache IsNot Nothing Then
                                    rngTarget = scratchSheet.Range(scratchSheet.Cells(4, 1), scratchSheet.Cells(4, 1))
                                    If rngTarget IsNot Nothing Then
                                        rngTarget.Name = "TargetRange"
                                        pvtTable = pvtCache.CreatePivotTable(tableDestination:="TargetRange", TableName:="PivotTable3")
                                        If pvtTable IsNot Nothing Then
                                            pvtTable.EnableFieldList = False
                                            ' SKU is both the row field and a count data field.
                                            ' Because each line/SKU pair is unique after
                                            ' de-duplication, each cell is 1 or empty, and the
                                            ' pivot's Grand Total column gives the number of lines
                                            ' per SKU.
                                            With pvtTable.PivotFields(skusCol)
                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                .Position = 1
                                            End With
                                            With pvtTable.PivotFields(linesCol)
                                                .Orientation = Excel.XlPivotFieldOrientation.xlColumnField
                                                .Position = 1
                                            End With
                                            With pvtTable.PivotFields(skusCol)
                                                .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                .Function = Excel.XlConsolidationFunction.xlCount
                                            End With
                                            With scratchSheet
                                                ' With the pivot at A4, column A holds the
                                                ' data-field caption, the row header in row 5, one
                                                ' SKU per row and a Grand Total row. So 20 SKUs give
                                                ' a COUNTA of 23 and a row of 25, which is the last
                                                ' SKU row and leaves the total row out. Row 5 holds
                                                ' the row header, one cell per line and Grand Total,
                                                ' so 4 lines give a col of 6, the Grand Total
                                                ' column.
                                                .Range(.Cells(3, 2), .Cells(3, 2)).Formula = "=COUNTA(A:A)+2"
                                                .Range(.Cells(3, 3), .Cells(3, 3)).Formula = "=COUNTA(5:5)"
                                                .Range(.Cells(3, 2), .Cells(3, 3)).Calculate()

                                                row = .Cells(3, 2).Value
                                                col = .Cells(3, 3).Value

                                                If IsNumeric(row) AndAlso IsNumeric(col) Then
                                                    .Range(.Cells(5, 1), .Cells(CLng(row), CLng(col))).Copy()
                                                    rngSort = .Range(.Cells(5, col + 3), .Cells(row, col + col + 2))
                                                    If rngSort IsNot Nothing Then
                                                        rngSort.PasteSpecial(Paste:=Excel.XlPasteType.xlPasteValues, Operation:=Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                        ' Sorting on the block's last column, the per-SKU
                                                        ' total, puts the SKUs found on the most lines first
                                                        ' while the header row stays on top.
                                                        rngSort.Sort(Key1:=.Cells(5, col + col + 2), Order1:=Excel.XlSortOrder.xlDescending, Header:=Excel.XlYesNoGuess.xlYes,
                                                                     Orientation:=Excel.XlSortOrientation.xlSortColumns, SortMethod:=Excel.XlSortMethod.xlPinYin)
                                                        ' The array keeps the header as its first row, so
                                                        ' row 2 of the 1-based array is the first SKU.
                                                        arrPivotSkusAndLines = rngSort.Value(Excel.XlRangeValueDataType.xlRangeValueDefault)
                                                        ReleaseComObject(rngSort)
                                                    End If
                                                End If
                                            End With
                                            ReleaseComObject(pvtTable)
                                        End If
                                        ReleaseComObject(rngTarget)
                                    End If
                                    ReleaseComObject(pvtCache)
                                End If
                                ReleaseComObject(rngCache)
                            End If
                            scratchSheet.Cells.Delete()
                            If Not arrPivotSkusAndLines Is Nothing Then
                                maxIndxPivotSkusAndLines = UBound(arrPivotSkusAndLines, 1) : maxCol = UBound(arrPivotSkusAndLines, 2)
                                ' Rows are sorted by descending totals, so the first row with a
                                ' total below 2 ends the SKUs that run on two or more lines. For
                                ' example, totals 3, 2, 2, 1 in rows 2 to 5 stop the loop at row 5
                                ' and set the index to 4. If every total is 2 or more, the index
                                ' stays at the last row, and rows with an empty total are skipped.
                                For pvtRow As Integer = LBound(arrPivotSkusAndLines, 1) + 1 To UBound(arrPivotSkusAndLines, 1)
                                    If Not arrPivotSkusAndLines(pvtRow, maxCol) Is Nothing Then
                                        If arrPivotSkusAndLines(pvtRow, maxCol) < 2 Then maxIndxPivotSkusAndLines = pvtRow - 1 : Exit For
                                    End If
                                Next
                                ' Planning rows start four past the array's lower bound. Each
                                ' row's columns 2 and 1 and its own index are passed along with
                                ' the sorted array and the cut-off index.
                                For planRow As Integer = LBound(arrRollingPlan1, 1) + 4 To UBound(arrRollingPlan1, 1)
                                    MarkCurrentSKU(arrPivotSkusAndLines, arrRollingPlan1(planRow, 2), arrRollingPlan1(planRow, 1), maxIndxPivotSkusAndLines, planRow)
                                Next
                            End If
                        End If
                        ' COM references are released in reverse order of acquisition, innermost
                        ' first.
                        ReleaseComObject(scratchSheet)
                    End If
                    ReleaseComObject(ref_Worksheet)
                End If
                ReleaseComObject(app)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Automated Planning")
            ' Forcing a collection and waiting for finalizers lets released interop wrappers be
            ' cleaned up before the form closes.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Close()
        End Try
    End Sub
End Class
