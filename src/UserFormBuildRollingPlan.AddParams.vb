' Appends rows to a data sheet by pairing each entry of a bucket list with the stock entries of a
' second sheet, using Excel pivot tables on a scratch sheet to gather both sides. Add2Params first
' pivots the data sheet's first two columns and reads the result into arrItems. It then clears the
' scratch sheet, pivots the second sheet's columns B and C, and reads that into arrStockItems.
' Finally it writes below the data sheet's last row each bucket and stock pair for which
' IsInConstraints returns False. Cell A1 of each source sheet and cells B3 and C3 of the scratch
' sheet hold COUNTA formulas that give the bounds of every range read. When the data sheet has no
' rows under its header, BuildStocks is called instead.
Imports Microsoft.VisualBasic.ControlChars
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Newtonsoft.Json


Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' arrBuckets is read by index from LBound to UBound, and its element 0 decides whether any
    ''' work happens; it is never reassigned here. Three worksheets of the active workbook are used,
    ''' named by _ref_Worksheet_Name (source of the second pivot), _Worksheet_Name (sheet that
    ''' receives the rows and sources the first pivot) and _Worksheet_Worksheet_Name (scratch sheet
    ''' holding the pivots and bound formulas). Any exception raised inside ends in a message box
    ''' titled Add Stocks.
    ''' </summary>
    Public Sub Add2Params(ByRef arrBuckets As Object)
        Try
            Dim xlApp As Excel.Application = AddinRollingPlan.CurrentInstance.ExcelApp
            If Not (xlApp Is Nothing) Then
                Dim wsStockExcel As Excel.Worksheet
                ' Worksheets(name) raises an error for a name that is not in the workbook, which
                ' lands in the Catch block; the Is Nothing checks only guard against a Nothing
                ' result.
                wsStockExcel = xlApp.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)
                If Not wsStockExcel Is Nothing Then
                    Dim wsStockDS As Excel.Worksheet
                    wsStockDS = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                    If Not wsStockDS Is Nothing Then
                        Dim wsCurrBucket As Excel.Worksheet
                        wsCurrBucket = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)
                        If Not wsCurrBucket Is Nothing Then
                            Dim arrItems(,) As Object
                            Dim arrStockItems(,) As Object
                            Dim c1 As Integer = 3
                            Dim c As Integer = 1
                            ' The scratch sheet is emptied before anything is placed at A4, so
                            ' leftovers from an earlier run cannot change the counts later read
                            ' from B3 and C3.
                            wsCurrBucket.Cells.Delete(Excel.XlDirection.xlUp)
                            ' Nothing is built when the first bucket entry is Nothing; the scratch
                            ' sheet is still cleared and the data sheet still autofitted below.
                            If Not IsNothing(arrBuckets(0)) Then
                                With wsStockDS
                                    ' The filter is cleared so the sheet is unfiltered before its
                                    ' rows are counted, pivoted and appended to.
                                    If .FilterMode = True Then .ShowAllData()
                                    Dim vLastRow As Object
                                    Dim rFormulaRow1 As Excel.Range
                                    rFormulaRow1 = .Range(.Cells(1, 1), .Cells(1, 1))
                                    If Not rFormulaRow1 Is Nothing Then
                                        ' A1 serves as a scratch cell: its content is replaced by
                                        ' the formula and left there, so the table must start at
                                        ' row 2. COUNTA(B:B)+1 gives the last row when column B is
                                        ' filled without gaps from a header in B2: a header in B2
                                        ' with values in B3 to B10 counts 9, plus 1 gives 10.
                                        rFormulaRow1.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                        rFormulaRow1.Calculate()
                                        vLastRow = rFormulaRow1.Cells(1, 1).value
                                        If IsNumeric(vLastRow) Then
                                            ' A result of 2 or less means column B holds at most
                                            ' its header (only B2 gives 1+1=2), so no pivot is
                                            ' built and BuildStocks takes the buckets instead.
                                            If vLastRow > 2 Then

                                                'Create a pivot table for stock list
                                                Dim rCache1 As Excel.Range
                                                ' Columns A to C, from the header row down to the
                                                ' counted last row, form the first pivot source; the
                                                ' range is named so PivotCaches.Add can take its
                                                ' source by that name.
                                                rCache1 = .Range(.Cells(2, 1), .Cells(CLng(vLastRow), 3))
                                                If Not rCache1 Is Nothing Then
                                                    rCache1.Name = "rngChache1"
                                                    Dim pCache1 As Excel.PivotCache
                                                    pCache1 = xlApp.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, "rngChache1")
                                                    If Not pCache1 Is Nothing Then
                                                        Dim rTarget1 As Excel.Range
                                                        ' The first pivot is anchored at A4, so rows 1 to 3
                                                        ' stay free for the bound formulas in B3 and C3.
                                                        rTarget1 = wsCurrBucket.Range(wsCurrBucket.Cells(4, 1), wsCurrBucket.Cells(4, 1))
                                                        If Not rTarget1 Is Nothing Then
                                                            rTarget1.Name = "TargetRange1"
                                                            Dim ptbl1 As Excel.PivotTable
                                                            ptbl1 = pCache1.CreatePivotTable(rTarget1, "PivotTable3")
                                                            If Not ptbl1 Is Nothing Then
                                                                Dim vRowField As Object
                                                                Dim vColField As Object
                                                                ' Pivot fields are picked by header text. The header
                                                                ' of column A becomes the row field. The header of
                                                                ' column B becomes the column field and is also
                                                                ' counted as the data field.
                                                                vRowField = rCache1.Cells(1, 1).value
                                                                vColField = rCache1.Cells(1, 2).Value
                                                                With ptbl1
                                                                    With .PivotFields(vRowField)
                                                                        .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                        .Position = 1
                                                                    End With
                                                                    With .PivotFields(vColField)
                                                                        .Orientation = Excel.XlPivotFieldOrientation.xlColumnField
                                                                        .Position = 1
                                                                    End With
                                                                    With .PivotFields(vColField)
                                                                        .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                        ' xlCount makes each data cell the number of source
                                                                        ' rows with that row and column item, not a sum of
                                                                        ' values.
                                                                        .function = Excel.XlConsolidationFunction.xlCount
                                                                    End With
                                                                    ' Tabular layout with in-grid drop zones and no
                                                                    ' subtotals keeps one value per cell in plain rows
                                                                    ' and columns, so the grid can be read back as a
                                                                    ' rectangular array.
                                                                    With ptbl1
                                                                        .InGridDropZones = True
                                                                        .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)
                                                                        For Each fld As Excel.PivotField In .PivotFields()
                                                                            ' Subtotals(1) is the Automatic subtotal slot;
                                                                            ' setting it False for every field drops subtotal
                                                                            ' rows from the grid.
                                                                            fld.Subtotals(1) = False
                                                                        Next fld
                                                                    End With
                                                                End With

                                                                'Create a pivot table for stocks by bucket
                                                                With wsCurrBucket
                                                                    Dim rFormulaRow2 As Excel.Range
                                                                    Dim rFormulaCol2 As Excel.Range
                                                                    rFormulaRow2 = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                    If Not rFormulaRow2 Is Nothing Then
                                                                        rFormulaCol2 = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                        If Not rFormulaCol2 Is Nothing Then
                                                                            ' B3 receives the row bound and C3 the column bound
                                                                            ' of the first pivot's grid. The row bound is column
                                                                            ' A's non-empty count plus 2; the column bound is
                                                                            ' the number of non-empty cells in row 5. For
                                                                            ' example, 10 filled cells in column A and 4 in row
                                                                            ' 5 make the read below cover A5 to D12.
                                                                            rFormulaRow2.Formula = "=COUNTA(A:A)+2"
                                                                            rFormulaCol2.Formula = "=COUNTA(5:5)"
                                                                            rFormulaRow2.Calculate()
                                                                            rFormulaCol2.Calculate()
                                                                            ' arrItems must be captured now, because the second
                                                                            ' pivot clears this sheet first. Range values come
                                                                            ' back as a 1-based two-dimensional array, which is
                                                                            ' only consumed by IsInConstraints below.
                                                                            arrItems = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)
                                                                            With wsStockExcel
                                                                                If .FilterMode = True Then .ShowAllData()
                                                                                Dim vLastRow1 As Object
                                                                                Dim rFormulaRow3 As Excel.Range
                                                                                rFormulaRow3 = .Range(.Cells(1, 1), .Cells(1, 1))
                                                                                If Not rFormulaRow3 Is Nothing Then
                                                                                    ' The same last-row rule as for the data sheet is
                                                                                    ' applied to column B of this sheet, again
                                                                                    ' overwriting its A1.
                                                                                    rFormulaRow3.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                                                                    rFormulaRow3.Calculate()
                                                                                    vLastRow1 = rFormulaRow3.Cells(1, 1).value
                                                                                    If IsNumeric(vLastRow1) Then
                                                                                        If vLastRow1 > 2 Then
                                                                                            Dim rCache As Excel.Range
                                                                                            ' Columns A to G form the second source, but only
                                                                                            ' the headers of columns B and C become pivot fields
                                                                                            ' below.
                                                                                            rCache = .Range(.Cells(2, 1), .Cells(CLng(vLastRow1), 7))
                                                                                            If Not rCache Is Nothing Then
                                                                                                rCache.Name = "rngChache"
                                                                                                Dim pCache As Excel.PivotCache
                                                                                                ' This cache takes the range object itself, whereas
                                                                                                ' the first cache takes the range name.
                                                                                                pCache = xlApp.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, rCache)

                                                                                                If Not pCache Is Nothing Then
                                                                                                    ' The second pivot reuses target A4 and the name
                                                                                                    ' PivotTable3, so the first pivot's cells are
                                                                                                    ' cleared here; arrItems already holds their values.
                                                                                                    wsCurrBucket.Cells.Delete()
                                                                                                    Dim rTarget As Excel.Range
                                                                                                    rTarget = wsCurrBucket.Range(wsCurrBucket.Cells(4, 1), wsCurrBucket.Cells(4, 1))
                                                                                                    If Not rTarget Is Nothing Then
                                                                                                        rTarget.Name = "TargetRange"
                                                                                                        Dim ptbl3 As Excel.PivotTable
                                                                                                        ptbl3 = pCache.CreatePivotTable("TargetRange", "PivotTable3")
                                                                                                        If Not ptbl3 Is Nothing Then
                                                                                                            Dim vRowField1 As Object
                                                                                                            ' vColField is reused for the header of column B,
                                                                                                            ' which becomes the first row field and the counted
                                                                                                            ' data field. The header of column C becomes the
                                                                                                            ' second row field, so each pivot row carries a
                                                                                                            ' stock entry and one value of that second field.
                                                                                                            vColField = rCache.Cells(1, 2).value
                                                                                                            vRowField1 = rCache.Cells(1, 3).Value
                                                                                                            With ptbl3
                                                                                                                With .PivotFields(vColField)
                                                                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                                                                    .Position = 1
                                                                                                                End With
                                                                                                                With .PivotFields(vRowField1)
                                                                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                                                                    .Position = 2
                                                                                                                End With
                                                                                                                With .PivotFields(vColField)
                                                                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                                                                    .function = Excel.XlConsolidationFunction.xlCount
                                                                                                                End With
                                                                                                                With ptbl3
                                                                                                                    .InGridDropZones = True
                                                                                                                    .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)
                                                                                                                    For Each fld As Excel.PivotField In .PivotFields()
                                                                                                                        fld.Subtotals(1) = False
                                                                                                                    Next fld
                                                                                                                End With
                                                                                                            End With

                                                                                                            'Ket xu bucket
                                                                                                            With wsCurrBucket
                                                                                                                Dim rFormulaRow As Excel.Range
                                                                                                                Dim rFormulaCol As Excel.Range
                                                                                                                rFormulaRow = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                                                                If Not rFormulaRow Is Nothing Then

                                                                                                                    rFormulaCol = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                                                                    If Not rFormulaCol Is Nothing Then
                                                                                                                        ' Column B shows the second row field on every pivot row
                                                                                                                        ' (column A an item only on its first row), so its count
                                                                                                                        ' from row 6 plus 5 is the last row.
                                                                                                                        rFormulaRow.Formula = "=COUNTA(B6:B" & .Rows.Count & ")+5"
                                                                                                                        ' As for the first pivot, the filled headers in row
                                                                                                                        ' 5 give the last column read.
                                                                                                                        rFormulaCol.Formula = "=COUNTA(5:5)"
                                                                                                                        rFormulaRow.Calculate()
                                                                                                                        rFormulaCol.Calculate()
                                                                                                                        ' Column 1 holds the item and column 2 holds the
                                                                                                                        ' second row field, with bounds taken from the B3/C3
                                                                                                                        ' formulas.
                                                                                                                        arrStockItems = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)
                                                                                                                        If Not arrStockItems Is Nothing Then
                                                                                                                            If arrStockItems.GetUpperBound(0) > 0 Then
                                                                                                                                Dim vCountRow1 As Object
                                                                                                                                ' Appended rows start just under the data sheet's
                                                                                                                                ' last row found before any pivot was built, and
                                                                                                                                ' vCountRow1 then moves down one row per write; with
                                                                                                                                ' vLastRow 10 the first new row is 11.
                                                                                                                                vCountRow1 = vLastRow + 1
                                                                                                                                ' Every bucket is paired with every stock row, one
                                                                                                                                ' bucket at a time, so written rows are grouped by
                                                                                                                                ' bucket. With 2 buckets and 3 stock rows, up to 6
                                                                                                                                ' rows are written, at vLastRow+1 onward.
                                                                                                                                For cnt = LBound(arrBuckets) To UBound(arrBuckets)
                                                                                                                                    ' Starting one past the lower bound skips the
                                                                                                                                    ' array's first row, taken from row 5 of the scratch
                                                                                                                                    ' sheet, where the pivot's field headers sit. Blank
                                                                                                                                    ' items filled on the first bucket pass stay filled
                                                                                                                                    ' for later passes, because the array itself is
                                                                                                                                    ' changed.
                                                                                                                                    For c2 = arrStockItems.GetLowerBound(0) + 1 To arrStockItems.GetUpperBound(0)
                                                                                                                                        ' A blank item cell is a later row of the item above, so it
                                                                                                                                        ' takes that item.
                                                                                                                                        If IsNothing(arrStockItems(c2, 1)) Then arrStockItems(c2, 1) = arrStockItems(c2 - 1, 1)
                                                                                                                                        ' A pair is written only when IsInConstraints
                                                                                                                                        ' returns False for this bucket, this stock item and
                                                                                                                                        ' the first pivot's grid in arrItems. The bucket
                                                                                                                                        ' goes to column A, the item to column B and the
                                                                                                                                        ' second field to column C.
                                                                                                                                        If IsInConstraints(arrBuckets(cnt), arrStockItems(c2, 1), arrItems) = False Then
                                                                                                                                            wsStockDS.Cells(vCountRow1, 1) = arrBuckets(cnt)
                                                                                                                                            If Not IsNothing(arrStockItems(c2, 1)) Then
                                                                                                                                                wsStockDS.Cells(vCountRow1, 2) = arrStockItems(c2, 1)
                                                                                                                                            Else
                                                                                                                                                ' Not reached now that a blank takes the item above:
                                                                                                                                                ' a marker that includes its target row, so the row
                                                                                                                                                ' can be found on the sheet.
                                                                                                                                                wsStockDS.Cells(vCountRow1, 2) = "---Err-" & vCountRow1
                                                                                                                                            End If
                                                                                                                                            ' The second array column holds the second row field
                                                                                                                                            ' for this pivot row.
                                                                                                                                            wsStockDS.Cells(vCountRow1, 3) = arrStockItems(c2, 2)
                                                                                                                                            ' The row counter moves only after a write, so
                                                                                                                                            ' appended rows stay contiguous with no gaps for
                                                                                                                                            ' skipped pairs.
                                                                                                                                            vCountRow1 = vCountRow1 + 1
                                                                                                                                        End If
                                                                                                                                    Next
                                                                                                                                Next
                                                                                                                            End If
                                                                                                                        End If
                                                                                                                        ' Each wrapper is handed to ReleaseComObject after
                                                                                                                        ' its last use, innermost first, reversing the order
                                                                                                                        ' in which they were obtained.
                                                                                                                        ReleaseComObject(rFormulaCol)
                                                                                                                    End If
                                                                                                                    ReleaseComObject(rFormulaRow)
                                                                                                                End If
                                                                                                            End With

                                                                                                            ReleaseComObject(ptbl3)

                                                                                                        End If
                                                                                                        ReleaseComObject(rTarget)
                                                                                                    End If
                                                                                                    ReleaseComObject(pCache)
                                                                                                End If
                                                                                                ReleaseComObject(rCache)

                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                    ReleaseComObject(rFormulaRow3)
                                                                                End If
                                                                            End With
                                                                            ReleaseComObject(rFormulaCol2)
                                                                        End If
                                                                        ReleaseComObject(rFormulaRow2)
                                                                    End If
                                                                End With
                                                                ReleaseComObject(ptbl1)
                                                            End If
                                                            ReleaseComObject(rTarget1)
                                                        End If
                                                        ReleaseComObject(pCache1)
                                                    End If
                                                    ReleaseComObject(rCache1)
                                                End If
                                            Else
                                                ' This branch is reached when the data sheet has at
                                                ' most its header row; BuildStocks receives the same
                                                ' bucket array.
                                                BuildStocks(arrBuckets)
                                            End If
                                        End If
                                        ReleaseComObject(rFormulaRow1)
                                    End If
                                End With
                            End If
                            ' The scratch sheet is emptied again, removing the remaining pivot and
                            ' the B3 and C3 formulas, whether or not any pivot was built.
                            wsCurrBucket.Cells.Delete()
                            ReleaseComObject(wsCurrBucket)
                            ' Both arrays are dropped, then a full collection runs and waits for
                            ' finalizers. Runtime wrappers for Excel objects that nothing
                            ' references any more are finalized now rather than at some later
                            ' collection.
                            arrStockItems = Nothing
                            arrItems = Nothing
                            System.GC.Collect()
                            System.GC.WaitForPendingFinalizers()
                        End If
                        ' The data sheet's column widths are fitted to the appended values; this
                        ' also runs when the first bucket was Nothing and nothing was added.
                        wsStockDS.Cells.EntireColumn.AutoFit()
                        ReleaseComObject(wsStockDS)
                    End If
                    ReleaseComObject(wsStockExcel)
                End If
                ReleaseComObject(xlApp)
            End If
        Catch ex As Exception
            ' The exception message is shown with a warning icon, and the same forced collection
            ' as on the normal path then runs before the method returns.
            MsgBox(ex.Message, vbExclamation, "Add Stocks")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Sub


End Class
