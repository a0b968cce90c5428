' Fills the rolling plan worksheet with formulas for the work centers and time buckets picked in
' the form's list boxes, then captures the calculated values. It reads the sheet into planValues
' and turns the selected work centers into row blocks: boundary rows go in arrCapacityRows, with
' start/end markers in arrCapacityRowsSE. The selected buckets go into arrPlannedCols1. A seed
' value is written in the first cell, pasted down each block in the first bucket column, then
' copied across to the other selected bucket columns. Five SUMIFS lookups are then written into
' temporary columns right of the plan and copied down, the result is stored in arrRollingPlan1,
' and those columns are cleared before the sheet is protected again. The form fields it reads
' (_numRows, _numCols, _arrWorkCenters, _arrPlannedCols and the sheet names) must be filled before
' it is called.
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Public Class UserFormAutomaticPlanning
    Inherits Form

    'send the matrix of the formulas on Excel's Rolling Plan Worksheet
    Private Sub PrepareRollingPlan()
        ' Any COM or array failure below lands in the Catch, which reports the message and closes
        ' the form.
        Try
            ' Text of the five SUMIFS lookups written into the helper columns to the right of the
            ' plan.
            Dim rateFormula As String, minLotFormula As String
            Dim indexFormula As String
            Dim paramFormula As String
            Dim efficiencyFormula As String
            ' Value written into the first cell of the first block and then spread by copy and
            ' paste.
            Dim seedFormula As String

            Dim excelApp As Excel.Application
            Dim objWorkSheet As Object
            Dim planValues(,) As Object
            ' These flags mark the first match in each selection loop, where slot 0 is overwritten
            ' instead of a new slot being appended.
            Dim isFirstWorkCenter As Boolean
            Dim isFirstBucket As Boolean
            Dim isFirstBlock As Boolean

            ' Slot returned by IsInVarArr1; a non-negative value is used as the position of a
            ' boundary row already in arrCapacityRows.
            Dim boundarySlot As Long
            Dim rrp As Long

            ' Boundary row above the first row that receives formulas, so with 5 that first row is
            ' 6; it also serves as the start boundary of a block that begins at the first work
            ' center.
            Dim topPadding As Integer = 5
            ' Used only to choose the cell selected at the end, column 6.
            Dim leftPadding As Integer = 4

            ' At least 5 columns and 4 rows of plan are needed; otherwise the sub returns before
            ' any Excel object is touched.
            If Not (_numCols > 4 AndAlso _numRows > 3) Then
                Exit Sub
            Else
            End If

            LD = ""

            ' LD joins the SUMIFS arguments, and Range.Formula takes formulas in comma-separated
            ' syntax.
            LD = ","

            ' With an empty delimiter the SUMIFS strings would have no separators, so the form
            ' warns, forces a collection to drop COM wrappers and closes.
            If LD = "" Then
                MsgBox("Roling Plan cannot be loaded as Formula List Delimiter is not correctly specified!", MsgBoxStyle.Exclamation, "Rolling Plan")
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                Close()
                Exit Sub
            End If

            ' Excel is reached through the add-in's current instance; without one nothing is done.
            excelApp = CType(AddinRollingPlan.CurrentInstance.ExcelApp, Excel.Application)
            If excelApp Is Nothing Then Exit Sub
            ' The sheet is looked up by _Worksheet_Name in the active workbook, so that workbook
            ' must hold the plan.
            objWorkSheet = excelApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
            If objWorkSheet IsNot Nothing Then

                With objWorkSheet

                    'clean up the worksheet to make the manipulations possible
                    .unProtect("SHEET_PROTECTION_PASSWORD")

                    ' Clearing an active filter makes every row visible before rows are read,
                    ' copied and pasted.
                    If .FilterMode = True Then
                        .ShowAllData()
                    End If


                    If _numRows > 0 AndAlso _numCols > 0 Then

                        ' Range.Value returns a 1-based array that starts at sheet row 2.
                        ' planValues(i, j) is therefore sheet row i+1, column j, and planValues(1,
                        ' j) is the time bucket header row.
                        planValues = .Range(.Cells(2, 1), .Cells(_numRows, _numCols)).Value

                        ' If the read gave no array the plan columns are skipped, but the helper
                        ' columns further down are still processed.
                        If planValues IsNot Nothing Then

                            'Select listbox selected picklist items 
                            ReDim Preserve arrCapacityRowsIndx(0)
                            ' arrCapacityRowsIndx gathers, in ascending order, the positions in
                            ' _arrWorkCenters whose name in column 1 of planValues is selected;
                            ' because of Preserve, slot 0 keeps its earlier contents until the
                            ' first match overwrites it.
                            isFirstWorkCenter = True
                            For rr As Integer = LBound(_arrWorkCenters) To UBound(_arrWorkCenters)
                                If ListBoxWorkCenters.SelectedItems.Contains(planValues(_arrWorkCenters(rr), 1)) Then
                                    If isFirstWorkCenter Then
                                        arrCapacityRowsIndx(0) = rr
                                        isFirstWorkCenter = False
                                    Else
                                        ' Each later match grows the array by one slot.
                                        ReDim Preserve arrCapacityRowsIndx(UBound(arrCapacityRowsIndx) + 1)
                                        arrCapacityRowsIndx(UBound(arrCapacityRowsIndx)) = rr
                                    End If
                                Else
                                End If
                            Next rr

                            ' arrCapacityRows lists boundary rows of the selected blocks and
                            ' arrCapacityRowsSE marks each one: 1 starts a block, 2 ends one, 3
                            ' ends one block and starts the next.
                            ReDim Preserve arrCapacityRows(0)
                            ReDim Preserve arrCapacityRowsSE(0)
                            isFirstBlock = True
                            ' Example: _arrWorkCenters {10,20,30,40} with positions 0, 1 and 3
                            ' selected gives rows {5,10,20,30,40} and markers {1,3,2,1,2}, so the
                            ' blocks are 5-10, 10-20 and 30-40.
                            For rrp = LBound(arrCapacityRowsIndx) To UBound(arrCapacityRowsIndx)
                                ' Position 0 has no earlier work center row, so its block starts
                                ' at topPadding.
                                If arrCapacityRowsIndx(rrp) = 0 Then
                                    arrCapacityRows(0) = topPadding
                                    arrCapacityRowsSE(0) = 1
                                    ReDim Preserve arrCapacityRows(UBound(arrCapacityRows) + 1)
                                    arrCapacityRows(UBound(arrCapacityRows)) = _arrWorkCenters(arrCapacityRowsIndx(rrp))
                                    ReDim Preserve arrCapacityRowsSE(UBound(arrCapacityRowsSE) + 1)
                                    arrCapacityRowsSE(UBound(arrCapacityRowsSE)) = 2
                                    isFirstBlock = False
                                Else
                                    If isFirstBlock Then
                                        ' A block for position p runs from the row of work center
                                        ' p-1 to the row of work center p.
                                        arrCapacityRows(0) = _arrWorkCenters(arrCapacityRowsIndx(rrp) - 1)
                                        arrCapacityRowsSE(0) = 1
                                        ReDim Preserve arrCapacityRows(UBound(arrCapacityRows) + 1)
                                        arrCapacityRows(UBound(arrCapacityRows)) = _arrWorkCenters(arrCapacityRowsIndx(rrp))
                                        ReDim Preserve arrCapacityRowsSE(UBound(arrCapacityRowsSE) + 1)
                                        arrCapacityRowsSE(UBound(arrCapacityRowsSE)) = 2
                                        isFirstBlock = False
                                    Else
                                        ' If an earlier block already ended at this start row, the
                                        ' two blocks touch, so that slot is marked 3 instead of
                                        ' the row being added twice.
                                        boundarySlot = IsInVarArr1(arrCapacityRows, _arrWorkCenters(arrCapacityRowsIndx(rrp) - 1))
                                        If boundarySlot >= 0 Then
                                            arrCapacityRowsSE(boundarySlot) = 3
                                        Else
                                            ReDim Preserve arrCapacityRows(UBound(arrCapacityRows) + 1)
                                            arrCapacityRows(UBound(arrCapacityRows)) = _arrWorkCenters(arrCapacityRowsIndx(rrp) - 1)
                                            ReDim Preserve arrCapacityRowsSE(UBound(arrCapacityRowsSE) + 1)
                                            arrCapacityRowsSE(UBound(arrCapacityRowsSE)) = 1
                                        End If
                                        ' The end row is normally new and appended as 2; if it is
                                        ' already present it becomes 3.
                                        boundarySlot = IsInVarArr1(arrCapacityRows, _arrWorkCenters(arrCapacityRowsIndx(rrp)))
                                        If boundarySlot >= 0 Then
                                            arrCapacityRowsSE(boundarySlot) = 3
                                        Else
                                            ReDim Preserve arrCapacityRows(UBound(arrCapacityRows) + 1)
                                            arrCapacityRows(UBound(arrCapacityRows)) = _arrWorkCenters(arrCapacityRowsIndx(rrp))
                                            ReDim Preserve arrCapacityRowsSE(UBound(arrCapacityRowsSE) + 1)
                                            arrCapacityRowsSE(UBound(arrCapacityRowsSE)) = 2
                                        End If
                                    End If

                                End If

                            Next rrp

                            ' arrPlannedCols1 keeps positions in _arrPlannedCols whose header in
                            ' row 1 of planValues is selected; its slot 0 is the bucket that gets
                            ' the first formulas, and the other slots are copied from it.
                            isFirstBucket = True
                            ReDim Preserve arrPlannedCols1(0)
                            For rrm As Integer = LBound(_arrPlannedCols) To UBound(_arrPlannedCols)
                                If ListBoxTimeBuckets.SelectedItems.Contains(planValues(1, _arrPlannedCols(rrm))) Then
                                    If isFirstBucket Then
                                        arrPlannedCols1(0) = rrm
                                        isFirstBucket = False
                                    Else
                                        ReDim Preserve arrPlannedCols1(UBound(arrPlannedCols1) + 1)
                                        arrPlannedCols1(UBound(arrPlannedCols1)) = rrm
                                    End If
                                Else
                                End If
                            Next rrm

                            ' The seed is the constant 0, so every pasted cell ends up holding 0.
                            seedFormula = "0"

                            'write formulas with first formula
                            If arrCapacityRows(LBound(arrCapacityRows)) = topPadding Then
                                ' A block starting at topPadding has its first row at
                                ' topPadding+1; any other block's first row is two below its start
                                ' boundary.
                                .Range(.Cells((arrCapacityRows(0) + 1), _arrPlannedCols(arrPlannedCols1(0))), _
                                        .Cells((arrCapacityRows(0) + 1), _arrPlannedCols(arrPlannedCols1(0)))).Formula = seedFormula
                                ' The seeded cell stays on the clipboard for the PasteSpecial
                                ' calls in the next loop.
                                .Range(.Cells((arrCapacityRows(0) + 1), _arrPlannedCols(arrPlannedCols1(0))), _
                                        .Cells((arrCapacityRows(0) + 1), _arrPlannedCols(arrPlannedCols1(0)))).copy()
                            Else
                                .Range(.Cells((arrCapacityRows(0) + 2), _arrPlannedCols(arrPlannedCols1(0))), _
                                              .Cells((arrCapacityRows(0) + 2), _arrPlannedCols(arrPlannedCols1(0)))).Formula = seedFormula
                                .Range(.Cells((arrCapacityRows(0) + 2), _arrPlannedCols(arrPlannedCols1(0))), _
                                              .Cells((arrCapacityRows(0) + 2), _arrPlannedCols(arrPlannedCols1(0)))).copy()
                            End If

                            'Selection of range to paste (contiguous picklist items)
                            For rr As Integer = LBound(arrCapacityRows) To UBound(arrCapacityRows) - 1
                                ' Only slots marked 1 or 3 open a block, and the paste runs from
                                ' two rows below the start to the next boundary; in a topPadding
                                ' block this begins just after the seeded row. The loop stops one
                                ' slot early because rr+1 is read.
                                If arrCapacityRowsSE(rr) = 1 Or arrCapacityRowsSE(rr) = 3 Then
                                    'write formulas first picklistitem only
                                    .Range(.Cells(arrCapacityRows(rr) + 2, _arrPlannedCols(arrPlannedCols1(0))), _
                                            .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(0)))). _
                                            PasteSpecial(Excel.XlPasteType.xlPasteFormulas, _
                                            Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, _
                                            False, False)

                                    'write formulas for all picklistitems (first and other following items)
                                    .Range(.Cells(arrCapacityRows(rr) + 2, _arrPlannedCols(arrPlannedCols1(0))), _
                                            .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(0)))). _
                                           Calculate()
                                Else
                                End If
                            Next rr
                            'End formulas first formula

                            If UBound(arrPlannedCols1) > 0 Then
                                'write formulas
                                isFirstBlock = True
                                ' For each block, the first bucket's column range is copied, then
                                ' pasted as formulas into every other selected bucket column over
                                ' the same rows.
                                For rr As Integer = LBound(arrCapacityRows) To UBound(arrCapacityRows) - 1

                                    'Selection of range to copy formulas (contiguous picklist items)
                                    If arrCapacityRowsSE(rr) = 1 Or arrCapacityRowsSE(rr) = 3 Then
                                        'Selection of range to copy formulas (first picklistitem)
                                        If arrCapacityRows(LBound(arrCapacityRows)) = topPadding Then
                                            ' Only the block that starts at topPadding includes
                                            ' row topPadding+1 in its range, matching where the
                                            ' seed was placed.
                                            If arrCapacityRows(rr) = topPadding Then
                                                .Range(.Cells((arrCapacityRows(rr) + 1), _arrPlannedCols(arrPlannedCols1(0))), _
                                                         .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(0)))).Copy()
                                            Else
                                                'Selection of range to copy formulas for all picklistitems (first and other following items)
                                                .Range(.Cells((arrCapacityRows(rr) + 2), _arrPlannedCols(arrPlannedCols1(0))), _
                                                         .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(0)))).Copy()
                                            End If


                                        Else
                                            'Selection of range to copy formulas for all picklistitems (first and other following items)
                                            .Range(.Cells((arrCapacityRows(rr) + 2), _arrPlannedCols(arrPlannedCols1(0))), _
                                                     .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(0)))).Copy()
                                        End If

                                        'Selection of range to paste formulas
                                        For rrm As Integer = LBound(arrPlannedCols1) + 1 To UBound(arrPlannedCols1)
                                            ' These tests mirror the copy branch so that each
                                            ' paste covers exactly the rows that were copied.
                                            If arrCapacityRows(LBound(arrCapacityRows)) = topPadding Then
                                                If arrCapacityRows(rr) = topPadding Then
                                                    'paste formulas for first picklistitem (selected time bucket) in second time bucket
                                                    .Range(.Cells((arrCapacityRows(rr) + 1), _arrPlannedCols(arrPlannedCols1(rrm))), _
                                                            .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(rrm)))). _
                                                            PasteSpecial(Excel.XlPasteType.xlPasteFormulas, _
                                                            Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, _
                                                            False, False)

                                                    ' Each pasted range is recalculated on its own
                                                    ' before the next bucket column is filled.
                                                    .Range(.Cells((arrCapacityRows(rr) + 1), _arrPlannedCols(arrPlannedCols1(rrm))), _
                                                            .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(rrm)))).Calculate()

                                                Else
                                                    'paste formulas for all picklistitems (selected time bucket) in second time bucket
                                                    .Range(.Cells((arrCapacityRows(rr) + 2), _arrPlannedCols(arrPlannedCols1(rrm))), _
                                                            .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(rrm)))). _
                                                            PasteSpecial(Excel.XlPasteType.xlPasteFormulas, _
                                                            Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, _
                                                            False, False)

                                                    .Range(.Cells((arrCapacityRows(rr) + 2), _arrPlannedCols(arrPlannedCols1(rrm))), _
                                                            .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(rrm)))).Calculate()
                                                End If

                                            Else
                                                'paste formulas for all picklistitems (selected time bucket) in second time bucket
                                                .Range(.Cells((arrCapacityRows(rr) + 2), _arrPlannedCols(arrPlannedCols1(rrm))), _
                                                        .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(rrm)))). _
                                                        PasteSpecial(Excel.XlPasteType.xlPasteFormulas, _
                                                        Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, _
                                                        False, False)

                                                .Range(.Cells((arrCapacityRows(rr) + 2), _arrPlannedCols(arrPlannedCols1(rrm))), _
                                                        .Cells(arrCapacityRows(rr + 1), _arrPlannedCols(arrPlannedCols1(rrm)))).Calculate()
                                            End If

                                        Next rrm
                                    Else
                                    End If

                                Next rr
                                'End write formulas second formula

                            End If

                            ' A full recalculation of the sheet follows once all block pastes are
                            ' done.
                            objWorkSheet.Calculate()

                        End If

                        'then free too the mem used
                        planValues = Nothing
                        ' Collecting and waiting for finalizers lets runtime wrappers of the COM
                        ' ranges used above be released.
                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()

                    End If

                    'hide the 5 columns used to write sums
                    .Range(.Cells(topPadding + 1, _numCols + 1), .Cells(_numRows, _numCols + 5)).EntireColumn.Hidden = True

                    'put formulas for Inventory per kg with Density in the 4th column after Packs columns
                    rateFormula = "=SUMIFS(" & _ref_Worksheet_Name & "!$D:$D" & _
                                 LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & _
                                 "!$A" & topPadding + 1 & LD & _ref_Worksheet_Name & "!$B:$B" & _
                                 LD & _Worksheet_Name & "!$B" & topPadding + 1 & ")"


                    ' Each lookup sums one reference-sheet column over rows whose columns A and B
                    ' equal this sheet's A and B on row topPadding+1. The row has no $, so it
                    ' shifts when pasted down. With topPadding 5 and a comma, row 6 gets
                    ' =SUMIFS(R!$E:$E,R!$A:$A,S!$A6,R!$B:$B,S!$B6), where R is the reference sheet
                    ' and S is this sheet.
                    efficiencyFormula = "=SUMIFS(" & _ref_Worksheet_Name & "!$E:$E" & _
                                   LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & _
                                   "!$A" & topPadding + 1 & LD & _ref_Worksheet_Name & "!$B:$B" & _
                                   LD & _Worksheet_Name & "!$B" & topPadding + 1 & ")"

                    ' This lookup reads the parameter sheet and matches its column A against the
                    ' fixed cell $F$2 instead of the row's column A, so only the column B key
                    ' moves from row to row.
                    paramFormula = "=SUMIFS(" & _Param_Worksheet_Name & "!$D:$D" & _
                                 LD & _Param_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & _
                                 "!$F$2" & LD & _
                                 _Param_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & _
                                 "!$B" & topPadding + 1 & ")"

                    'put formulas for Inventory per litre with Density in the 4th column after Packs columns
                    indexFormula = "=SUMIFS(" & _ref_Worksheet_Name & "!$F:$F" & _
                                      LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & _
                                      "!$A" & topPadding + 1 & LD & _ref_Worksheet_Name & "!$B:$B" & _
                                      LD & _Worksheet_Name & "!$B" & topPadding + 1 & ")"

                    'put formulas for Inventory per MT with Density in the 5th column after Packs columns
                    minLotFormula = "=SUMIFS(" & _ref_Worksheet_Name & "!$G:$G" & _
                                 LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & _
                                 "!$A" & topPadding + 1 & LD & _ref_Worksheet_Name & "!$B:$B" & _
                                 LD & _Worksheet_Name & "!$B" & topPadding + 1 & ")"

                    ' The five lookups go into row topPadding+1 of the five hidden columns just
                    ' right of the plan.
                    .Cells(topPadding + 1, _numCols + 1).Formula = rateFormula

                    .Cells(topPadding + 1, _numCols + 2).Formula = efficiencyFormula

                    .Cells(topPadding + 1, _numCols + 3).Formula = paramFormula

                    .Cells(topPadding + 1, _numCols + 4).Formula = indexFormula

                    .Cells(topPadding + 1, _numCols + 5).Formula = minLotFormula


                    'paste first formulas
                    .Range(.Cells((topPadding + 1), _numCols + 1), .Cells((topPadding + 1), _numCols + 5)). _
                                    Copy()

                    ' Pasting formulas over rows topPadding+2 to _numRows rewrites the relative
                    ' row numbers, so row 7 reads $A7 and $B7.
                    .Range(.Cells((topPadding + 2), _numCols + 1), .Cells(_numRows, _numCols + 5)).PasteSpecial( _
                                        Excel.XlPasteType.xlPasteFormulas, _
                                        Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, _
                                        False, False)

                    ' Recalculates from row topPadding-2 to the last plan row across the plan and
                    ' helper columns, so the values read next are current.
                    .Range(.Cells((topPadding - 2), 1), .Cells(_numRows, _numCols + 5)).Calculate()

                    ' arrRollingPlan1 takes values from row 2 to _numRows over _numCols+6 columns,
                    ' which includes the five helper columns; this read must come before those
                    ' columns are cleared below.
                    arrRollingPlan1 = .Range(.Cells(2, 1), .Cells(_numRows, _numCols + 6)).Value

                    'Clean the copied range
                    .Range(.Cells((topPadding + 1), _numCols + 1), .Cells(_numRows, _numCols + 5)). _
                                       EntireColumn.Clear()

                    'Show the copied range
                    .Range(.Cells((topPadding + 1), _numCols + 1), .Cells(_numRows, _numCols + 5)). _
                                       EntireColumn.Hidden = False

                    ' Leaves the selection on row 6, column 6.
                    .Cells(topPadding + 1, leftPadding + 2).Select()

                    'protect worksheet
                    .Protect("SHEET_PROTECTION_PASSWORD", , , , True, False, True, True, False, False, False, False, False, False, True, False)

                End With

                ' The worksheet reference is released inside the If, while excelApp is released
                ' after it, whether or not the sheet was found.
                ReleaseComObject(objWorkSheet)
            End If

            ReleaseComObject(excelApp)

        Catch ex As Exception
            ' The Protect call is not reached on this path, so the sheet keeps whatever state it
            ' had when the error occurred; the message is shown and COM wrappers are collected.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Automated Planning")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            ' The form closes after any failure, just as it does when the delimiter is empty.
            Me.Close()
        End Try

    End Sub

End Class
