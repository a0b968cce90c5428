' Fills the production quantities of a rolling plan held in form-level arrays and writes them back
' to the active Excel worksheet. AutoPlanMain_Preproduction works through each planned period and
' first rebuilds closing stocks from the sheet figures and earlier planned production. It then
' places production on rows whose stock goes negative and, for capacity-constrained groups, cuts
' that production back over repeated passes. FillAllClosingStocks copies one row's closing stock
' to every row listed for the same SKU in the pivot table, so a product made on several lines
' shares one stock figure. TotalParamClosingStock sums a stock-weighted value per work center. All
' three methods use the shared arrRollingPlan1 and arrClosingStocks arrays, and on an error each
' shows a message and closes the form.
Imports AddinExpress.MSO
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class UserFormAutomaticPlanning
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Sums arrRollingPlan1(rw, FirstCl) * arrClosingStocks(rw) over the row ranges between
    ''' work-center boundary rows. It counts only rows where both values are numeric and positive.
    ''' The boundary rows stored in _arrWorkCenters are never part of any range. Example: firstRw 5
    ''' and boundaries {10, 20} give rows 5–9 and 11–19.
    ''' </summary>
    Private Function TotalParamClosingStock(ByVal firstRw As Long, ByVal FirstCl As Long) As Single
        Try
            Dim returnValue As Single = 0
            Dim workCenterStartIndex As Integer = LBound(_arrWorkCenters)
            Dim wcStartRow As Long = 0
            Dim wcLastRow As Long = 0
            For wcIndex As Integer = workCenterStartIndex To UBound(_arrWorkCenters)
                ' Only the first work center starts at firstRw. Each later one starts one row
                ' after the previous boundary.
                If wcIndex = workCenterStartIndex Then
                    wcStartRow = firstRw
                    wcLastRow = _arrWorkCenters(wcIndex) - 1
                Else
                    wcStartRow = _arrWorkCenters(wcIndex - 1) + 1
                    wcLastRow = _arrWorkCenters(wcIndex) - 1
                End If

                Dim partialParamClosingStock As Single = 0
                For rw As Long = wcStartRow To wcLastRow
                    ' Negative, zero or non-numeric entries in either array add nothing.
                    If IsNumeric(arrRollingPlan1(rw, FirstCl)) AndAlso IsNumeric(arrClosingStocks(rw)) AndAlso arrRollingPlan1(rw, FirstCl) > 0 AndAlso arrClosingStocks(rw) > 0 Then
                        partialParamClosingStock += (arrRollingPlan1(rw, FirstCl) * arrClosingStocks(rw))
                    End If
                Next
                returnValue += partialParamClosingStock
            Next
            Return returnValue
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Automated Planning")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Me.Close()

            Return Result
        End Try
    End Function

    ''' <summary>
    ''' Plans production period by period for the columns listed in arrPlannedCols1, then writes
    ''' every planned quantity back to the worksheet. Each element of arrPlannedCols1 is an index
    ''' into _arrPlannedCols (the quantity column) and into _arrReqTimes (the required-time column).
    ''' The column after each of these holds the matching stock or available-capacity figure.
    ''' </summary>
    Private Sub AutoPlanMain_Preproduction()
        Try
            ' The planned-column and required-time arrays are indexed in parallel. If their sizes
            ' differ, nothing is planned.
            If UBound(_arrPlannedCols) <> UBound(_arrReqTimes) Then
                Exit Sub
            End If

            Dim startRow As Long, globalReqRow As Long
            Dim FirstReqCol As Integer, FirstSppCol As Integer
            Dim productInc As Boolean
            Dim iterationNumber As Integer
            Dim soFullfilled As Boolean, wrongReqPlaced As Boolean
            Dim pianifDoneFlag As Boolean
            Dim globalConstraintMet As Boolean

            ' Despite its name, FirstSppCol is used as the first data row of arrRollingPlan1.
            FirstSppCol = 5
            FirstReqCol = 4

            productInc = True

            For arrRWIndex = LBound(arrPlannedCols1) To UBound(arrPlannedCols1)
                iterationNumber = 1
                pianifDoneFlag = False

                ' Closing stocks and planning steps are cleared for each period, so nothing
                ' carries over from the previous period except production already written into
                ' arrRollingPlan1.
                ReDim arrClosingStocks(UBound(arrRollingPlan1))
                ReDim arrPlanningSteps(UBound(arrRollingPlan1))

                Dim rw5 As Long
                Dim rw6 As Long
                Dim rw7 As Long
                Dim capReqMax As Double
                Dim col3 As Integer
                Dim colNumb As Integer
                Dim capReq As Single
                Dim capReqDiff As Object
                Dim rw0 As Long

                If arrRWIndex >= 0 Then
                    Do
                        globalConstraintMet = True

                        ' Period 0 takes the closing stock straight from the column after the
                        ' planned column. When noStockOuts is not 1, it also subtracts
                        ' stockConstraint times the value in the column after the required-time
                        ' column.
                        If arrRWIndex = 0 Then
                            For rw As Integer = FirstSppCol To UBound(arrRollingPlan1)
                                If Not noStockOuts = 1 Then
                                    arrClosingStocks(rw) = arrRollingPlan1(rw, _arrPlannedCols(arrPlannedCols1(arrRWIndex)) + 1) - (stockConstraint * arrRollingPlan1(rw, _arrReqTimes(arrPlannedCols1(arrRWIndex)) + 1))
                                Else
                                    arrClosingStocks(rw) = arrRollingPlan1(rw, _arrPlannedCols(arrPlannedCols1(arrRWIndex)) + 1)
                                End If

                                ' Planning steps are reset only on the first outer pass. Later
                                ' passes reuse the reductions computed in the capacity check
                                ' below.
                                If iterationNumber = 1 Then arrPlanningSteps(rw) = 0
                            Next

                            'flag begin: True indicates 1st SKU to be placed
                            productInc = False
                        ElseIf arrRWIndex > 0 Then
                            ' For later periods, production planned in every period up to and
                            ' including this one is added to the base stock.
                            For rw As Integer = FirstSppCol To UBound(arrRollingPlan1)
                                capReqMax = 0

                                ' A SKU made on several lines sums its production across all of
                                ' them through SumAllProduction. Any other SKU sums only its own
                                ' row.
                                If IsMultiLineProd(arrRollingPlan1(rw, 2), maxIndxPivotSkusAndLines, arrPivotSkusAndLines) Then
                                    For colNumb = LBound(arrPlannedCols1) To arrRWIndex
                                        capReqMax = capReqMax + SumAllProduction(arrRollingPlan1(rw, 2), _arrPlannedCols(arrPlannedCols1(colNumb)), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrRollingPlan1)
                                    Next

                                    arrClosingStocks(rw) = arrRollingPlan1(rw, _arrPlannedCols(arrPlannedCols1(arrRWIndex)) + 1) + capReqMax
                                Else
                                    capReqMax = 0
                                    arrClosingStocks(rw) = arrRollingPlan1(rw, _arrPlannedCols(arrPlannedCols1(arrRWIndex)) + 1)

                                    For col3 = LBound(arrPlannedCols1) To arrRWIndex
                                        capReqMax = capReqMax + arrRollingPlan1(rw, _arrPlannedCols(arrPlannedCols1(col3)))
                                    Next

                                    arrClosingStocks(rw) = arrRollingPlan1(rw, _arrPlannedCols(arrPlannedCols1(arrRWIndex)) + 1) + capReqMax
                                End If


                                ' The same stockConstraint deduction as in period 0 is applied
                                ' unless stock-outs are disallowed.
                                If Not noStockOuts = 1 Then
                                    arrClosingStocks(rw) = arrClosingStocks(rw) - (stockConstraint * arrRollingPlan1(rw, _arrReqTimes(arrPlannedCols1(arrRWIndex)) + 1))
                                End If

                                If iterationNumber = 1 Then arrPlanningSteps(rw) = 0
                            Next
                        End If

                        ' Only capacity groups flagged 1 or 3 are planned. A group runs from its
                        ' boundary row to the row before the next boundary. The row just after the
                        ' group (globalReqRow + 1) holds the group totals.
                        For idxRow2 = LBound(arrCapacityRows) To UBound(arrCapacityRows)
                            If arrCapacityRowsSE(idxRow2) = 1 Or arrCapacityRowsSE(idxRow2) = 3 Then
                                startRow = arrCapacityRows(idxRow2)
                                globalReqRow = arrCapacityRows(idxRow2 + 1) - 1

                                'New2min
                                soFullfilled = False
                                wrongReqPlaced = False
                                ' Counts the capacity passes for this group. The pass ends when
                                ' soFullfilled is set or when the count exceeds ITERATION_LIMIT.
                                ' When noStockOuts is 1, nothing in the pass sets soFullfilled, so
                                ' only the limit ends it.
                                Dim StocCapReqMaxNumb As Integer = 1
                                Do
                                    For rw0 = startRow To globalReqRow
                                        ' The two rate columns after _numCols must be numeric and
                                        ' positive for a row to be planned. They also divide the
                                        ' quantity into required time further down.
                                        If IsNumeric(arrRollingPlan1(rw0, _numCols + 1)) And IsNumeric(arrRollingPlan1(rw0, _numCols + 2)) Then
                                            If arrRollingPlan1(rw0, _numCols + 1) > 0 And arrRollingPlan1(rw0, _numCols + 2) > 0 Then
                                                ' Production is placed only when closing stock is
                                                ' negative.
                                                If arrClosingStocks(rw0) < 0 Then
                                                    ' On the very first pass, the shortfall itself
                                                    ' becomes the quantity. On later passes, the
                                                    ' negative planning step from the capacity check is
                                                    ' added to the quantity already placed, which lowers
                                                    ' it.
                                                    If iterationNumber > 1 Then
                                                        arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) + arrPlanningSteps(rw0)
                                                    Else
                                                        If StocCapReqMaxNumb = 1 Then
                                                            arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = Math.Abs(arrClosingStocks(rw0))
                                                        Else
                                                            arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) + arrPlanningSteps(rw0)
                                                        End If
                                                    End If

                                                    ' When stock-outs are not allowed, the quantity is
                                                    ' always reset to the full shortfall, which
                                                    ' overrides any capacity reduction.
                                                    If noStockOuts = 1 Then
                                                        arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = Math.Abs(arrClosingStocks(rw0))
                                                    End If

                                                    ' Rounds the quantity down to a whole multiple of
                                                    ' the lot size in column _numCols + 5. Example: 250
                                                    ' with lot size 100 gives 250 \ 100 = 2, then 2 *
                                                    ' 100 = 200.
                                                    If multiplicity = 1 Then
                                                        If IsNumeric(arrRollingPlan1(rw0, _numCols + 5)) Then
                                                            If arrRollingPlan1(rw0, _numCols + 5) > 0 Then
                                                                ''Production =Int(Zeta)*rMod5
                                                                Dim restInt As Object = arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) \ arrRollingPlan1(rw0, _numCols + 5)
                                                                arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = arrRollingPlan1(rw0, _numCols + 5) * restInt
                                                            End If
                                                        End If
                                                    End If

                                                    ' When rUp is 1, the quantity is rounded to a whole
                                                    ' unit before the time is derived. Example: quantity
                                                    ' 120 with rates 4 and 5 gives a required time of
                                                    ' 120 / 4 / 5 = 6.
                                                    If rUp = 1 Then arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = Math.Round(arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))), 0)

                                                    'Continuous_change
                                                    arrRollingPlan1(rw0, _arrReqTimes(arrPlannedCols1(arrRWIndex))) = arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) / arrRollingPlan1(rw0, _numCols + 1) / arrRollingPlan1(rw0, _numCols + 2)

                                                    'Update the closing Stocks
                                                    If capacityConstraint <> 1 Or StocCapReqMaxNumb <> 1 Then
                                                        ' The new stock is written to this row and, through
                                                        ' FillAllClosingStocks, to every row sharing the
                                                        ' SKU. With a capacity constraint on the first pass,
                                                        ' this happens only when noStockOuts is 1.
                                                        arrClosingStocks(rw0) = arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) + arrClosingStocks(rw0)
                                                        FillAllClosingStocks(arrRollingPlan1(rw0, 2), arrClosingStocks(rw0), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)


                                                    ElseIf capacityConstraint = 1 And noStockOuts = 1 Then
                                                        arrClosingStocks(rw0) = arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) + arrClosingStocks(rw0)
                                                        FillAllClosingStocks(arrRollingPlan1(rw0, 2), arrClosingStocks(rw0), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                                    End If

                                                Else
                                                    '100415grezzo3
                                                    arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = 0
                                                    ' Rows that are not short get no production and no
                                                    ' required time, but their current stock is still
                                                    ' propagated to the SKU's other lines.
                                                    arrRollingPlan1(rw0, _arrReqTimes(arrPlannedCols1(arrRWIndex))) = 0

                                                    'Update the closing Stocks
                                                    FillAllClosingStocks(arrRollingPlan1(rw0, 2), arrClosingStocks(rw0), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                                End If
                                            Else
                                                arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = 0
                                                arrRollingPlan1(rw0, _arrReqTimes(arrPlannedCols1(arrRWIndex))) = 0

                                                'Update the closing Stocks
                                                FillAllClosingStocks(arrRollingPlan1(rw0, 2), arrClosingStocks(rw0), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                            End If
                                        Else

                                            '130610-US
                                            arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) = 0
                                            ' Rows with unusable rates lose any quantity placed
                                            ' earlier. Their stock falls back to the base value in
                                            ' the next column, and that value is propagated.
                                            arrRollingPlan1(rw0, _arrReqTimes(arrPlannedCols1(arrRWIndex))) = 0

                                            'Update the closing Stocks
                                            arrClosingStocks(rw0) = arrRollingPlan1(rw0, _arrPlannedCols(arrPlannedCols1(arrRWIndex)) + 1)
                                            FillAllClosingStocks(arrRollingPlan1(rw0, 2), arrClosingStocks(rw0), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)

                                        End If
                                    Next

                                    ' The capacity check runs only when stock-outs are allowed and
                                    ' capacityConstraint is 1. Otherwise soFullfilled is set
                                    ' directly.
                                    If Not noStockOuts = 1 Then
                                        If capacityConstraint = 1 Then
                                            capReq = 0
                                            For rw5 = startRow To globalReqRow
                                                ' Totals the required times of the group and stores
                                                ' the total in the group's total row.
                                                capReq = capReq + arrRollingPlan1(rw5, _arrReqTimes(arrPlannedCols1(arrRWIndex)))
                                            Next

                                            arrRollingPlan1(globalReqRow + 1, _arrReqTimes(arrPlannedCols1(arrRWIndex))) = capReq

                                            If arrRollingPlan1(globalReqRow + 1, _arrReqTimes(arrPlannedCols1(arrRWIndex))) > 0 Then
                                                ' capReqDiff is the total required time minus the
                                                ' available capacity held in the next column of the
                                                ' total row.
                                                capReqDiff = arrRollingPlan1(globalReqRow + 1, _arrReqTimes(arrPlannedCols1(arrRWIndex))) - arrRollingPlan1(globalReqRow + 1, _arrReqTimes(arrPlannedCols1(arrRWIndex)) + 1)

                                                ' Capacity is exceeded by more than the tolerance
                                                ' CapConstrPrec, so every row with time gets a
                                                ' negative step for the next pass.
                                                If capReqDiff > CapConstrPrec Then
                                                    For rw7 = startRow To globalReqRow
                                                        If IsNumeric(arrRollingPlan1(rw7, _arrReqTimes(arrPlannedCols1(arrRWIndex)))) Then
                                                            If arrRollingPlan1(rw7, _arrReqTimes(arrPlannedCols1(arrRWIndex))) > 0 Then
                                                                ' Each row's step is its share of the total time,
                                                                ' multiplied by the excess and converted back to
                                                                ' quantity through the two rates. Example: a row
                                                                ' with 6 of 10 hours, excess 2 and rates 4 and 5
                                                                ' gets −0.6 * 2 * 4 * 5 = −24 units.
                                                                arrPlanningSteps(rw7) = arrRollingPlan1(rw7, _arrReqTimes(arrPlannedCols1(arrRWIndex))) / arrRollingPlan1(globalReqRow + 1, _arrReqTimes(arrPlannedCols1(arrRWIndex)))

                                                                arrPlanningSteps(rw7) = (-1 * arrPlanningSteps(rw7)) * capReqDiff * arrRollingPlan1(rw7, _numCols + 1) * arrRollingPlan1(rw7, _numCols + 2)
                                                            End If
                                                        End If
                                                    Next

                                                    ' Marks the group as having been scaled back, which
                                                    ' blocks the stock update in the else branch, and
                                                    ' forces another pass.
                                                    wrongReqPlaced = True
                                                    soFullfilled = False

                                                Else
                                                    ' Capacity fits. If stockConstraint is 1 and no
                                                    ' cut-back happened, placed production is added to
                                                    ' closing stocks for the group's rows after its
                                                    ' first row.
                                                    If stockConstraint = 1 And Not wrongReqPlaced Then
                                                        For rw6 = startRow + 1 To globalReqRow
                                                            arrClosingStocks(rw6) = arrRollingPlan1(rw6, _arrPlannedCols(arrPlannedCols1(arrRWIndex))) + arrClosingStocks(rw6)
                                                            FillAllClosingStocks(arrRollingPlan1(rw6, 2), arrClosingStocks(rw6), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                                        Next
                                                    End If
                                                    soFullfilled = True
                                                End If
                                            Else
                                                soFullfilled = True
                                            End If
                                        Else
                                            soFullfilled = True
                                        End If
                                    End If
                                    'NEW2MIN
                                    StocCapReqMaxNumb = StocCapReqMaxNumb + 1
                                Loop Until soFullfilled Or (StocCapReqMaxNumb > ITERATION_LIMIT)

                            End If
                        Next

                        ' If Stocks produced then global constraint OK
                        If Not globalConstraint = 1 Then pianifDoneFlag = True

                        ' When globalConstraint is not 1, one outer pass finishes the period.
                        ' Otherwise the period repeats with the stored steps until
                        ' ITERATION_LIMIT.
                        iterationNumber = iterationNumber + 1
                    Loop Until pianifDoneFlag Or (iterationNumber > ITERATION_LIMIT)
                End If
            Next

            Dim xlApp As Excel.Application
            Dim ExcelSheet As Object
            Dim rw4Int As Long

            ' Results are written into the worksheet named _Worksheet_Name in the active workbook
            ' of the add-in's Excel instance.
            xlApp = AddinRollingPlan.CurrentInstance.ExcelApp

            If Not xlApp Is Nothing Then

                ExcelSheet = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)

                If Not ExcelSheet Is Nothing Then
                    With ExcelSheet
                        Dim colInd As Integer

                        For colInd = LBound(arrPlannedCols1) To UBound(arrPlannedCols1)
                            For idxRow4 = LBound(arrCapacityRows) To UBound(arrCapacityRows)
                                If arrCapacityRowsSE(idxRow4) = 1 Or arrCapacityRowsSE(idxRow4) = 3 Then

                                    ' The group that starts at the first data row includes its
                                    ' boundary row. Every other group skips its boundary row.
                                    If arrCapacityRows(idxRow4) = FirstSppCol Then
                                        startRow = arrCapacityRows(idxRow4)
                                    Else
                                        startRow = arrCapacityRows(idxRow4) + 1
                                    End If

                                    globalReqRow = arrCapacityRows(idxRow4 + 1) - 1
                                    For rw4Int = startRow To globalReqRow
                                        ' Array row rw4Int maps to sheet row rw4Int + 1. Only
                                        ' planned quantities are written; required times are left
                                        ' to the sheet's formulas.
                                        .Cells(rw4Int + 1, _arrPlannedCols(arrPlannedCols1(colInd))).value = arrRollingPlan1(rw4Int, _arrPlannedCols(arrPlannedCols1(colInd)))
                                    Next
                                End If
                            Next
                        Next
                        ' Recalculates the sheet so formulas based on the new quantities are
                        ' updated.
                        .Calculate()
                    End With

                    ' Both COM references are released explicitly so Excel is not kept alive by
                    ' this form.
                    ReleaseComObject(ExcelSheet)
                End If

                ReleaseComObject(xlApp)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Automated Planning")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Looks up skuID in the first column of arrPivot, among rows LBound + 1 to maxIndex. It writes
    ''' ClosingStockValue into arr at each positive row index listed on that pivot row. Callers pass
    ''' arrClosingStocks as arr, so every line producing the SKU gets the same stock.
    ''' </summary>
    Sub FillAllClosingStocks(ByVal skuID As Object, ByVal ClosingStockValue As Single, ByVal maxIndex As Long, ByRef arrPivot(,) As Object, ByRef arr() As Single)
        Try
            ' An empty pivot table or a zero maxIndex leaves arr unchanged.
            If UBound(arrPivot) > 0 And UBound(arrPivot, 2) > 0 And maxIndex > 0 Then
                Dim pivotSku As String = ""
                Dim skuInput As String = ""

                ' Numeric IDs are converted to whole numbers before comparison, so a numeric 123
                ' in the plan matches "123" in the pivot. CLng rounds any fractional part.
                If IsNumeric(skuID) Then
                    skuInput = CStr(CLng(skuID))
                Else
                    skuInput = CStr(skuID)
                End If

                For i = LBound(arrPivot) + 1 To maxIndex
                    If IsNumeric(arrPivot(i, 1)) Then
                        pivotSku = CStr(CLng(arrPivot(i, 1)))
                    Else
                        pivotSku = CStr(arrPivot(i, 1))
                    End If

                    If pivotSku = skuInput Then
                        ' The last pivot column is excluded from the scan of row indices.
                        For j = LBound(arrPivot, 2) + 1 To UBound(arrPivot, 2) - 1
                            If Not IsNothing(arrPivot(i, j)) Then
                                If arrPivot(i, j) > 0 Then
                                    ' Each cell holds a row index of arr. Zero, negative and
                                    ' Nothing entries are skipped.
                                    arr(CInt(arrPivot(i, j))) = ClosingStockValue
                                End If
                            End If
                        Next
                        ' Only the first matching pivot row is used, so a duplicated SKU's later
                        ' rows are ignored.
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Automated Planning")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub
End Class
