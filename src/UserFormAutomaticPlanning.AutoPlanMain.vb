' Plans production quantities column by column on an in-memory copy of a worksheet grid, then
' writes them back to Excel. For each selected column, AutoPlanMain builds closing stocks from the
' sheet plus cumulative planned quantities, fills shortfalls row by row within capacity groups,
' and converts quantities into required times. It then trims or tops up each group against its own
' time capacity, and scales quantities down across work centers when a global time limit is
' exceeded. After each change to a row's closing stock, FillAllClosingStocks receives the row's
' column-2 value and the stock array. Only planned-column cells of the group rows are written
' back, between unprotecting and re-protecting the sheet.
Imports Microsoft.Office.Interop

Partial Public Class UserFormAutomaticPlanning
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works entirely on form-level state. arrRollingPlan1 is read and rewritten in place, and
    ''' arrPlannedCols1 picks which entries of _arrPlannedCols and _arrReqTimes are processed, and
    ''' in what order. Columns are handled in ascending position because the closing stock of a
    ''' later column sums the planned quantities of all earlier selected columns, so those must
    ''' already be final. An exception raised before the write-back means nothing reaches the sheet.
    ''' </summary>
    Private Sub AutoPlanMain()
        Try

            ' Planned columns and required-time columns are paired by position. When the two
            ' arrays differ in length, the whole run is skipped silently: nothing is planned,
            ' nothing is written and no message is shown.
            If UBound(_arrPlannedCols) = UBound(_arrReqTimes) Then

                ' ampIndex is the first planning row of the grid, and the global time limit is
                ' read three rows above it. countKey_Key is the grid column whose value,
                ' multiplied by a row's raw stock, gives the row's rollup time.
                Dim ampIndex As Integer = 5
                Dim countKey_Key As Integer = 4
                Dim k As Integer
                Dim objExcelApp As Excel.Application
                Dim excWorksheet As Object
                Dim paramClosingStock1 As Double
                Dim totHR As Single = 0
                Dim totProdTime As Single = 0
                Dim totalPlanningSteps As Single = 0
                Dim tmp_paramClosingStock1 As Single
                Dim checkExitLoop As Boolean
                Dim checkExitLoop1 As Boolean
                Dim checkTotalPlanningSteps As Boolean
                Dim totPlanningSteps1 As Single
                Dim workCenterRoll_Up_Row As Integer
                Dim workCenterRoll_Up_Row1 As Long
                Dim capacityCalculationLag As Long
                Dim workCenterFirst As Integer
                Dim workCenterLast As Integer
                Dim capacityLag As Integer
                Dim u As Integer
                Dim checkGlobalConstraint As Boolean ' check if global constraint already met

                Dim prodRowFrom As Long
                Dim prodRowTo As Long

                Dim tot_hr As Single
                Dim totHR1 As Single
                Dim globalExcessTime As Single
                Dim qtyBeforeCut As Single
                Dim finalCorrection As Long

                Dim lotCount As Object
                Dim groupReqTime As Single
                Dim diffQty As Object

                ' Each pass plans one selected column. The three working arrays are re-dimensioned
                ' without Preserve, which clears them to zero. Planning steps therefore never
                ' carry over from one column to the next; they carry over only between repeat
                ' passes of the Do loop below.
                For j = LBound(arrPlannedCols1) To UBound(arrPlannedCols1) ' collect sum of entered values for each column

                    k = 1
                    checkExitLoop = False
                    ReDim arrClosingStocks(UBound(arrRollingPlan1))

                    ReDim arrClosingStocks1(UBound(arrRollingPlan1))
                    ReDim arrPlanningSteps(UBound(arrRollingPlan1))

                    If j >= 0 Then   ' from 0 to UBound(arrPlannedCols1), fill closing stocks

                        ' The Do loop repeats the column, with k counting passes. It ends after
                        ' one pass in every branch except one: the global correction finds an
                        ' excess above precision but no planned time to spread it over. On passes
                        ' after the first, arrPlanningSteps keeps its values, and shortage rows
                        ' add them to the planned quantity instead of resetting it.
                        Do

                            checkTotalPlanningSteps = False

                            ' For the first selected column, the starting stock is the cell right
                            ' after the planned column, with no planned quantity added.
                            ' arrClosingStocks is the stock tested for planning; unless
                            ' noStockOuts is 1, it is reduced by stockConstraint times the target
                            ' in the column after the required-time column. arrClosingStocks1
                            ' keeps the raw value and feeds the rollup. Example: stock 40, target
                            ' 30 and stockConstraint 1 give 10 in arrClosingStocks and 40 in
                            ' arrClosingStocks1.
                            If j = 0 Then

                                For Row_ind = ampIndex To UBound(arrRollingPlan1)
                                    If noStockOuts <> 1 Then
                                        arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1) - (stockConstraint * arrRollingPlan1(Row_ind, _arrReqTimes(arrPlannedCols1(j)) + 1))
                                        arrClosingStocks1(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                    Else
                                        arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                        arrClosingStocks1(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                    End If
                                    If k = 1 Then
                                        arrPlanningSteps(Row_ind) = 0
                                    End If
                                Next
                            ElseIf j > 0 Then   ' for each planned column from 1 to number of planned columns 

                                ' For later columns, the stock is the sheet value after the
                                ' current planned column plus every planned quantity from the
                                ' first selected column up to and including this one. The quantity
                                ' already in the current column therefore counts toward its own
                                ' stock.
                                For Row_ind = ampIndex To UBound(arrRollingPlan1)

                                    paramClosingStock1 = 0


                                    ' CASE MULTILINE PROD
                                    If IsMultiLineProd(arrRollingPlan1(Row_ind, 2), maxIndxPivotSkusAndLines, arrPivotSkusAndLines) Then

                                        ' For rows that IsMultiLineProd flags, each column's
                                        ' contribution comes from SumAllProduction for the row's
                                        ' column-2 key rather than from the row's own planned
                                        ' cell.
                                        For r = LBound(arrPlannedCols1) To j
                                            paramClosingStock1 += SumAllProduction(arrRollingPlan1(Row_ind, 2), _arrPlannedCols(arrPlannedCols1(r)), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrRollingPlan1)
                                        Next

                                        arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1) + paramClosingStock1
                                        arrClosingStocks1(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1) + paramClosingStock1

                                    Else
                                        ' CASE SINGLE LINE PROD

                                        paramClosingStock1 = 0
                                        arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                        arrClosingStocks1(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                        ' Single-line rows sum their own planned cells. Example:
                                        ' planned 20 in the first column, 15 in the current one
                                        ' and a sheet value of 5 give a stock of 5 + 20 + 15 = 40.
                                        For r = LBound(arrPlannedCols1) To j
                                            paramClosingStock1 = paramClosingStock1 + arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(r)))
                                        Next
                                        arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1) + paramClosingStock1
                                        arrClosingStocks1(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1) + paramClosingStock1

                                    End If

                                    ' This is the same target deduction as for the first column,
                                    ' applied after the cumulative sum. arrClosingStocks1 keeps
                                    ' the value before the deduction, so the rollup sees the stock
                                    ' without the target.
                                    If noStockOuts <> 1 Then
                                        arrClosingStocks(Row_ind) = arrClosingStocks(Row_ind) - (stockConstraint * arrRollingPlan1(Row_ind, _arrReqTimes(arrPlannedCols1(j)) + 1))
                                        arrClosingStocks1(Row_ind) = arrClosingStocks1(Row_ind)
                                    End If

                                    If k = 1 Then
                                        arrPlanningSteps(Row_ind) = 0
                                    End If

                                Next


                            End If

                            '' Loop on the whole table: group by key (3-cols rows), check if cap constr each row, adjust steps if necessary
                            For Ind = LBound(arrCapacityRows) To UBound(arrCapacityRows) ' filter for required times / diffTime -> must be >0

                                ' Only groups flagged 1 or 3 in arrCapacityRowsSE are planned. A
                                ' group runs from its start row up to the row before the next
                                ' group's start, so that next entry must exist for every flagged
                                ' one. The next start row is also where this group's time total is
                                ' stored below.
                                If arrCapacityRowsSE(Ind) = 1 Or arrCapacityRowsSE(Ind) = 3 Then
                                    prodRowFrom = arrCapacityRows(Ind)
                                    prodRowTo = arrCapacityRows(Ind + 1) - 1
                                    checkExitLoop1 = False
                                    checkGlobalConstraint = False
                                    ' u counts passes over this group. checkGlobalConstraint
                                    ' records that the group has already been trimmed to its
                                    ' capacity, and checkExitLoop1 ends the pass loop.
                                    u = 1

                                    ' The group is re-planned until a branch below sets
                                    ' checkExitLoop1 or u exceeds ITERATION_LIMIT. The capacity
                                    ' trim asks for another pass on purpose: it stores negative
                                    ' steps, and the next row pass adds them to the planned
                                    ' quantities.
                                    Do
                                        For Row_ind = prodRowFrom To prodRowTo

                                            ' Only rows with numeric, positive values in both
                                            ' columns after _numCols can be planned, because these
                                            ' two values convert a quantity into required time.
                                            ' Every other row gets zero quantity and zero time for
                                            ' this column.
                                            If (IsNumeric(arrRollingPlan1(Row_ind, _numCols + 1)) And IsNumeric(arrRollingPlan1(Row_ind, _numCols + 2))) Then
                                                If arrRollingPlan1(Row_ind, _numCols + 1) > 0 And arrRollingPlan1(Row_ind, _numCols + 2) > 0 Then

                                                    ' do planning steps normally planing command and, in any case the one not planned (as diff in Storage is less than the min capacity lot)

                                                    If arrClosingStocks1(Row_ind) < 0 AndAlso k <= 1 AndAlso u = 1 Then
                                                        ' On the very first pass of a column, a negative raw
                                                        ' stock is recorded as a positive amount in column
                                                        ' _numCols + 6, and the raw stock is lifted to zero,
                                                        ' since abs(x) + x is 0 for negative x. Example: a
                                                        ' raw stock of -25 stores 25 and leaves 0. Later
                                                        ' passes write 0 there and keep the stock as it is.
                                                        arrRollingPlan1(Row_ind, _numCols + 6) = Math.Abs(arrClosingStocks1(Row_ind)) ' plan previous (including stock out) to the problem area src
                                                        arrClosingStocks1(Row_ind) = arrRollingPlan1(Row_ind, _numCols + 6) + arrClosingStocks1(Row_ind) ' if no planning is possible, adjustment on closing stocks for oee avoiding relative stocks uncorrected
                                                        FillAllClosingStocks(arrRollingPlan1(Row_ind, 2), arrClosingStocks1(Row_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks1)
                                                    Else
                                                        arrRollingPlan1(Row_ind, _numCols + 6) = 0
                                                        FillAllClosingStocks(arrRollingPlan1(Row_ind, 2), arrClosingStocks1(Row_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks1)
                                                    End If

                                                    ' A row is planned only while its target-adjusted
                                                    ' stock is negative. On the first pass of the first
                                                    ' k round, the quantity is the shortfall itself; on
                                                    ' other passes, the stored step is added to what is
                                                    ' already planned.
                                                    If arrClosingStocks(Row_ind) < 0 Then ' plan only if planned column closing stock is < 0 and consolidation constr not yet done
                                                        If k > 1 Then
                                                            arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) += arrPlanningSteps(Row_ind)
                                                        Else
                                                            If u = 1 Then
                                                                arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) = Math.Abs(arrClosingStocks(Row_ind))
                                                            Else
                                                                arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) += arrPlanningSteps(Row_ind)
                                                            End If
                                                        End If
                                                        ' With noStockOuts at 1, the plain shortfall
                                                        ' replaces whatever the pass logic chose, so stored
                                                        ' steps have no effect here in that mode.
                                                        If noStockOuts = 1 Then
                                                            arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) = Math.Abs(arrClosingStocks(Row_ind))
                                                        End If

                                                        ' Lot rounding applies when multiplicity is 1 and
                                                        ' the lot size in column _numCols + 5 is positive:
                                                        ' the quantity becomes a whole number of lots
                                                        ' through integer division. Example: 230 with lot 50
                                                        ' gives 230 \ 50 = 4 lots, so 200; for whole
                                                        ' quantities, any remainder below one lot is
                                                        ' dropped.
                                                        If multiplicity = 1 AndAlso IsNumeric(arrRollingPlan1(Row_ind, _numCols + 5)) AndAlso arrRollingPlan1(Row_ind, _numCols + 5) > 0 Then
                                                            lotCount = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) \ arrRollingPlan1(Row_ind, _numCols + 5)
                                                            arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) = arrRollingPlan1(Row_ind, _numCols + 5) * lotCount
                                                        End If

                                                        ' When rUp is 1, the quantity is rounded to a whole
                                                        ' number with Math.Round, which sends halves to the
                                                        ' even neighbour: 2.5 becomes 2 and 3.5 becomes 4.
                                                        If rUp = 1 Then
                                                            arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) = Math.Round(arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))), 0)
                                                        End If

                                                        ' The second divisor is capped at 1 in the grid
                                                        ' itself. Because of the cap, required time is never
                                                        ' shorter than the quantity divided by the first
                                                        ' divisor alone.
                                                        If arrRollingPlan1(Row_ind, _numCols + 2) > 1 Then arrRollingPlan1(Row_ind, _numCols + 2) = 1

                                                        ' Required time is the quantity divided by both
                                                        ' divisors. Example: 200 units with 50 in the first
                                                        ' column and 0.8 in the second give 200 / 50 / 0.8 =
                                                        ' 5.
                                                        arrRollingPlan1(Row_ind, _arrReqTimes(arrPlannedCols1(j))) = (arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) / arrRollingPlan1(Row_ind, _numCols + 1)) / arrRollingPlan1(Row_ind, _numCols + 2)

                                                        ' With capacityConstraint at 1 and noStockOuts other
                                                        ' than 1, the first pass leaves the stock unchanged,
                                                        ' so a capacity trim can still reduce the quantity
                                                        ' before it counts. Later passes, or noStockOuts at
                                                        ' 1, add the planned quantity to the stock and pass
                                                        ' the new value on.
                                                        If Not (capacityConstraint = 1 And u = 1) Then
                                                            arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) + arrClosingStocks(Row_ind)
                                                            FillAllClosingStocks(arrRollingPlan1(Row_ind, 2), arrClosingStocks(Row_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                                        ElseIf capacityConstraint = 1 And noStockOuts = 1 Then
                                                            arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) + arrClosingStocks(Row_ind)
                                                            FillAllClosingStocks(arrRollingPlan1(Row_ind, 2), arrClosingStocks(Row_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                                        End If

                                                    Else ' planning steps equal zero because planning diff Stock is  >0

                                                        ' A row not in shortage gets no quantity and no time
                                                        ' for this column. This also removes anything
                                                        ' planned for it on an earlier pass.
                                                        arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) = 0
                                                        arrRollingPlan1(Row_ind, _arrReqTimes(arrPlannedCols1(j))) = 0
                                                        FillAllClosingStocks(arrRollingPlan1(Row_ind, 2), arrClosingStocks(Row_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                                    End If

                                                Else
                                                    arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) = 0
                                                    arrRollingPlan1(Row_ind, _arrReqTimes(arrPlannedCols1(j))) = 0
                                                    FillAllClosingStocks(arrRollingPlan1(Row_ind, 2), arrClosingStocks(Row_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                                End If
                                            Else
                                                arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j))) = 0
                                                arrRollingPlan1(Row_ind, _arrReqTimes(arrPlannedCols1(j))) = 0
                                                ' A non-numeric row falls back to the untouched
                                                ' sheet stock, dropping both the target deduction
                                                ' and the cumulative planned quantities added above.
                                                arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                                FillAllClosingStocks(arrRollingPlan1(Row_ind, 2), arrClosingStocks(Row_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)
                                            End If


                                        Next ' end of for consolidation loop on group of rows with same key (min time lot)


                                        '' ROLLUP CAPACITY
                                        '' Loop for rollup work center time checking on leading ingredient

                                        ' Row to impute
                                        workCenterRoll_Up_Row = LBound(_arrWorkCenters)
                                        capacityCalculationLag = 0
                                        workCenterRoll_Up_Row1 = 0
                                        ' totHR is reset on every group pass, so the global check
                                        ' compares the limit with the current arrClosingStocks1
                                        ' values.
                                        totHR = 0

                                        '' Iteration for each work center RollUp Time calculation
                                        For row_wc = workCenterRoll_Up_Row To UBound(_arrWorkCenters)
                                            ' _arrWorkCenters holds boundary rows. The first work
                                            ' center spans from ampIndex to the row before its
                                            ' boundary, and each later one starts at the row after
                                            ' the previous boundary. Example: boundaries 12 and 20
                                            ' give rows 5 to 11 and rows 13 to 19.
                                            If row_wc = workCenterRoll_Up_Row Then
                                                capacityCalculationLag = ampIndex
                                                workCenterRoll_Up_Row1 = _arrWorkCenters(row_wc) - 1
                                            Else
                                                capacityCalculationLag = _arrWorkCenters(row_wc - 1) + 1
                                                workCenterRoll_Up_Row1 = _arrWorkCenters(row_wc) - 1
                                            End If
                                            tot_hr = 0

                                            ' Rollup time adds the countKey_Key value times the
                                            ' raw stock for rows where both are numeric and
                                            ' positive. Rows with no stock, or with a stock-out,
                                            ' add nothing.
                                            For rowCapacity_ind = capacityCalculationLag To workCenterRoll_Up_Row1
                                                If IsNumeric(arrRollingPlan1(rowCapacity_ind, countKey_Key)) AndAlso _
                                                    IsNumeric(arrClosingStocks1(rowCapacity_ind)) AndAlso _
                                                    arrRollingPlan1(rowCapacity_ind, countKey_Key) > 0 AndAlso _
                                                    arrClosingStocks1(rowCapacity_ind) > 0 Then

                                                    ' minimum lot hr value, calculates total hr
                                                    tot_hr += arrRollingPlan1(rowCapacity_ind, countKey_Key) * arrClosingStocks1(rowCapacity_ind)

                                                End If
                                            Next ' end capacity loop per work center

                                            ' Each work center's total goes into column _numCols +
                                            ' 4 of its boundary row. totHR collects the sum over
                                            ' all work centers for the global check.
                                            arrRollingPlan1(workCenterRoll_Up_Row1 + 1, _numCols + 4) = tot_hr ' ROLL UP LINE CELL VALUE
                                            totHR += tot_hr

                                        Next

                                        ' GLOBAL CAPACITY TOTAL CALCULATION
                                        totHR1 = 0
                                        ' The global limit for this column is the cell three rows
                                        ' above ampIndex, in the column after the planned one.
                                        ' Without globalConstraint at 1 or a positive numeric
                                        ' limit, totHR1 stays 0, and the check below passes
                                        ' whenever GlobalConstrPrec is at least 0.
                                        If globalConstraint = 1 AndAlso IsNumeric(arrRollingPlan1(ampIndex - 3, _arrPlannedCols(arrPlannedCols1(j)) + 1)) AndAlso
                                            arrRollingPlan1(ampIndex - 3, _arrPlannedCols(arrPlannedCols1(j)) + 1) > 0 Then
                                            totHR1 = totHR - arrRollingPlan1(ampIndex - 3, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                        End If


                                        '' STOPS CALCULATION ON GLOBAL CAPACITY CONSTRAINT WITH ROLL UP TIME < 0.09 as insert precision

                                        If totHR1 <= GlobalConstrPrec Then  ' if planned qty per bucket time is less than capacity constraint param col

                                            ' Inside the global limit, the noStockOuts setting
                                            ' picks the group policy. When it is other than 1,
                                            ' groups over their own capacity are trimmed; when it
                                            ' is 1, shortfalls to target are topped up within
                                            ' spare capacity.
                                            If noStockOuts <> 1 Then ' plan steps with >0 only if a no-stockout reference is invalid

                                                If capacityConstraint = 1 Then ' if capacity constraint planning for < 0 stock available branch off

                                                    ' VERIFY IF NO QTY NEEDED IN THE ROW -> GO BACK
                                                    groupReqTime = 0
                                                    ' The group's required times are summed and stored
                                                    ' on the group total row, which is the next group's
                                                    ' start row, in the required-time column. The column
                                                    ' after it on that row is read as the group's
                                                    ' capacity.
                                                    For rowTime_i = prodRowFrom To prodRowTo
                                                        groupReqTime += arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)))
                                                    Next

                                                    arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j))) = groupReqTime

                                                    If arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j))) > 0 Then


                                                        ' diffQty is the excess time above capacity. Only an
                                                        ' excess larger than CapConstrPrec triggers a trim,
                                                        ' so small overshoots are accepted.
                                                        diffQty = arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j))) - arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j)) + 1)
                                                        If diffQty > CapConstrPrec Then

                                                            For rowTime_i = prodRowFrom To prodRowTo
                                                                If IsNumeric(arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)))) Then
                                                                    If arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j))) > 0 Then

                                                                        ' Each row with time gets a negative step
                                                                        ' proportional to its share of the group time,
                                                                        ' converted from time back to quantity by
                                                                        ' multiplying by both divisors. Example: group time
                                                                        ' 10, capacity 8, excess 2. A row with time 4 has
                                                                        ' share 0.4, so 0.8 of time; with divisors 50 and
                                                                        ' 0.8, its step is -0.8 * 50 * 0.8 = -32 units.
                                                                        arrPlanningSteps(rowTime_i) = arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j))) / arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j)))

                                                                        arrPlanningSteps(rowTime_i) = -1 * arrPlanningSteps(rowTime_i) * diffQty * arrRollingPlan1(rowTime_i, _numCols + 1) * arrRollingPlan1(rowTime_i, _numCols + 2)

                                                                    End If
                                                                End If
                                                            Next

                                                            ' RE-FLAG THAT CAPACITY CONSTRAINT HAS BEEN MET
                                                            checkGlobalConstraint = True
                                                            ' RE-FLAG THAT PLANNING COHERENCE IS STILL TO BE MET
                                                            checkExitLoop1 = False

                                                        Else ' if required deviation is less than capacity rounding precision

                                                            ' when diff is less than precision we need to fill < 0 stock. If already planned the closing stock should be based on initial flagged closing stocks 

                                                            If stockConstraint = 1 And checkGlobalConstraint = False Then

                                                                ' This runs when stockConstraint is 1 and the group
                                                                ' was never trimmed. The group's stocks are raised
                                                                ' here by their planned quantities, because with
                                                                ' capacityConstraint at 1 the first row pass left
                                                                ' them unchanged. After a trim, the following row
                                                                ' pass has already added them, so adding them again
                                                                ' would count the quantity twice.
                                                                For rowTime_i = prodRowFrom To prodRowTo

                                                                    arrClosingStocks(rowTime_i) = arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) + arrClosingStocks(rowTime_i)

                                                                    ' and the tot closing stock val should be cumulative from the previous columns
                                                                    FillAllClosingStocks(arrRollingPlan1(rowTime_i, 2), arrClosingStocks(rowTime_i), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)

                                                                Next

                                                            End If

                                                            ' FLAG CAPACITY CONSTRAINT HAS BEEN MET
                                                            checkExitLoop1 = True

                                                        End If

                                                    Else

                                                        ' FLAG CAPACITY CONSTRAINT HAS BEEN MET
                                                        checkExitLoop1 = True
                                                    End If

                                                Else

                                                    ' With capacityConstraint other than 1 in this mode,
                                                    ' the first row pass is final for the group.
                                                    checkExitLoop1 = True

                                                End If

                                            Else

                                                ' With noStockOuts at 1, the planned quantities come
                                                ' straight from the shortage pass. When
                                                ' stockConstraint is 1, a top-up is then added so
                                                ' rows move toward the target held in the column
                                                ' after the required-time column.
                                                If stockConstraint = 1 Then

                                                    ''CHECK FOR QUANTITY TO BE ADJUSTED IF PLANNING COHERENCE (<param closing stocks)

                                                    If capacityConstraint <> 1 Then
                                                        '' conditional in case of end of projection plan. If closing stock is less than requirement, then check overproduction and
                                                        '' adjust planning steps and closing stocks
                                                        For rowTime_i = prodRowFrom To prodRowTo
                                                            ' Without a capacity constraint, each row with a
                                                            ' positive target simply gets the gap between target
                                                            ' and stock added. Example: a target of 60 and a
                                                            ' stock of 45 add 15, before the lot and rounding
                                                            ' rules.
                                                            If arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) > 0 Then

                                                                diffQty = arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowTime_i)

                                                                If diffQty > 0 Then
                                                                    arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) += diffQty ' if stockout 
                                                                    If multiplicity = 1 AndAlso IsNumeric(arrRollingPlan1(rowTime_i, _numCols + 5)) AndAlso arrRollingPlan1(rowTime_i, _numCols + 5) > 0 Then
                                                                        lotCount = arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) \ arrRollingPlan1(rowTime_i, _numCols + 5)
                                                                        arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) = arrRollingPlan1(rowTime_i, _numCols + 5) * lotCount
                                                                    End If

                                                                    If rUp = 1 Then
                                                                        arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) = Math.Round(arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))), 0)
                                                                    End If

                                                                End If
                                                            End If
                                                        Next

                                                        checkExitLoop1 = True

                                                    Else

                                                        ' VERIFY IF NO QTY NEEDED IN THE ROW -> GO BACK
                                                        groupReqTime = 0
                                                        For rowTime_i = prodRowFrom To prodRowTo
                                                            groupReqTime += arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)))
                                                        Next

                                                        ' As in the trim branch, the summed group time is
                                                        ' stored on the total row. Here the capacity on that
                                                        ' row must also be positive before anything is
                                                        ' added.
                                                        arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j))) = groupReqTime ' FLAG IN THE ROW NONE PLANNED (DATA NOT NEEDED) TOTAL QTY

                                                        ' IF DIFF > 0 -> THEN LOOP FOR EACH ROW IN REQ TIMES I,J TABLE

                                                        If arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j))) > 0 And arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j)) + 1) > 0 Then

                                                            '  NEED TO DO PLANNING ONLY IF qty steps would be consistent

                                                            diffQty = arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrRollingPlan1(prodRowTo + 1, _arrReqTimes(arrPlannedCols1(j)))


                                                            ' Here diffQty is the spare time, capacity minus
                                                            ' planned time. Top-ups happen only when it reaches
                                                            ' CapConstrPrec.
                                                            If diffQty >= CapConstrPrec Then ' CONDITIONED TO PLANNING COHERENCE

                                                                tmp_paramClosingStock1 = 0.0 ' tmp param used to calc steps - HERE UPDATE SPLIT OF TOTAL STEPS BASED ON DEMAND TIMES (REQ TIMES VALUE)

                                                                ' tmp_paramClosingStock1 collects the time needed to
                                                                ' close every row's gap to target, each gap
                                                                ' converted with the row's two divisors. Example: a
                                                                ' gap of 100 units with divisors 50 and 0.5 needs
                                                                ' 100 / 50 / 0.5 = 4 of time.
                                                                For rowTime_i = prodRowFrom To prodRowTo


                                                                    If IsNumeric(arrRollingPlan1(rowTime_i, _numCols + 1)) And _
                                                                        IsNumeric(arrRollingPlan1(rowTime_i, _numCols + 2)) Then
                                                                        If arrRollingPlan1(rowTime_i, _numCols + 1) > 0 And _
                                                                            arrRollingPlan1(rowTime_i, _numCols + 2) > 0 Then
                                                                            If arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowTime_i) > 0 Then

                                                                                tmp_paramClosingStock1 += (((arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowTime_i)) / arrRollingPlan1(rowTime_i, _numCols + 1)) / arrRollingPlan1(rowTime_i, _numCols + 2))

                                                                            End If
                                                                        End If
                                                                    End If

                                                                Next

                                                                checkExitLoop1 = True ' one fill pass ends the group, also when no row is below its stock target
                                                                ' With no gaps, nothing is added. When the needed
                                                                ' time fits within the spare time, every gap is
                                                                ' filled in full; otherwise each gap is scaled by
                                                                ' spare time over needed time.
                                                                If tmp_paramClosingStock1 > 0 Then

                                                                    If tmp_paramClosingStock1 < diffQty Then


                                                                        For rowTime_i = prodRowFrom To prodRowTo



                                                                            If IsNumeric(arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)) + 1)) And _
                                                                                IsNumeric(arrClosingStocks(rowTime_i)) Then
                                                                                If arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowTime_i) > 0 Then


                                                                                    ' Full fill: each row's step is its whole gap, added
                                                                                    ' to the planned quantity and then put through the
                                                                                    ' lot and rounding rules. The step is cleared
                                                                                    ' afterwards so a later shortage pass does not add
                                                                                    ' it again.
                                                                                    arrPlanningSteps(rowTime_i) = arrRollingPlan1(rowTime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowTime_i)

                                                                                    arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) += arrPlanningSteps(rowTime_i)
                                                                                    If multiplicity = 1 AndAlso IsNumeric(arrRollingPlan1(rowTime_i, _numCols + 5)) AndAlso arrRollingPlan1(rowTime_i, _numCols + 5) > 0 Then
                                                                                        lotCount = arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) \ arrRollingPlan1(rowTime_i, _numCols + 5)
                                                                                        arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) = arrRollingPlan1(rowTime_i, _numCols + 5) * lotCount
                                                                                    End If

                                                                                    If rUp = 1 Then
                                                                                        arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) = Math.Round(arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))), 0) ' ROLL UP CHECK
                                                                                    End If

                                                                                    arrPlanningSteps(rowTime_i) = 0

                                                                                End If
                                                                            End If

                                                                        Next

                                                                        checkExitLoop1 = True

                                                                    Else

                                                                        For rowtime_i = prodRowFrom To prodRowTo

                                                                            If IsNumeric(arrRollingPlan1(rowtime_i, _arrReqTimes(arrPlannedCols1(j)) + 1)) And _
                                                                            IsNumeric(arrClosingStocks(rowtime_i)) Then
                                                                                If arrRollingPlan1(rowtime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowtime_i) > 0 Then
                                                                                    If arrRollingPlan1(rowtime_i, _numCols + 1) > 0 And _
                                                                                        arrRollingPlan1(rowtime_i, _numCols + 2) > 0 Then
                                                                                        If arrRollingPlan1(rowtime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowtime_i) > 0 Then

                                                                                            If arrRollingPlan1(rowtime_i, _numCols + 2) > 1 Then arrRollingPlan1(rowtime_i, _numCols + 2) = 1

                                                                                            ' Partial fill: the gap is divided by both divisors
                                                                                            ' and by the total needed time, then multiplied back
                                                                                            ' by both divisors and the spare time. The step
                                                                                            ' therefore equals gap times spare over needed.
                                                                                            ' Example: a gap of 100, needed time 6 and spare
                                                                                            ' time 3 give a step of 50 units.
                                                                                            arrPlanningSteps(rowtime_i) = arrRollingPlan1(rowtime_i, _arrReqTimes(arrPlannedCols1(j)) + 1) - arrClosingStocks(rowtime_i)
                                                                                            arrPlanningSteps(rowtime_i) = arrPlanningSteps(rowtime_i) / arrRollingPlan1(rowtime_i, _numCols + 1) / arrRollingPlan1(rowtime_i, _numCols + 2) / tmp_paramClosingStock1
                                                                                            arrPlanningSteps(rowtime_i) = arrPlanningSteps(rowtime_i) * arrRollingPlan1(rowtime_i, _numCols + 1) * arrRollingPlan1(rowtime_i, _numCols + 2) * diffQty

                                                                                            arrRollingPlan1(rowtime_i, _arrPlannedCols(arrPlannedCols1(j))) += arrPlanningSteps(rowtime_i)
                                                                                            If multiplicity = 1 AndAlso IsNumeric(arrRollingPlan1(rowtime_i, _numCols + 5)) AndAlso arrRollingPlan1(rowtime_i, _numCols + 5) > 0 Then
                                                                                                lotCount = arrRollingPlan1(rowtime_i, _arrPlannedCols(arrPlannedCols1(j))) \ arrRollingPlan1(rowtime_i, _numCols + 5)
                                                                                                arrRollingPlan1(rowtime_i, _arrPlannedCols(arrPlannedCols1(j))) = arrRollingPlan1(rowtime_i, _numCols + 5) * lotCount
                                                                                            End If

                                                                                            If rUp = 1 Then
                                                                                                arrRollingPlan1(rowtime_i, _arrPlannedCols(arrPlannedCols1(j))) = Math.Round(arrRollingPlan1(rowtime_i, _arrPlannedCols(arrPlannedCols1(j))), 0) ' ROLL UP CHECK
                                                                                            End If

                                                                                            ' REMOVE PLANNING STEPS VAL AFTER TOT PLANNING ASSUMED FROM SKUS CALIBRATION COL
                                                                                            arrPlanningSteps(rowtime_i) = 0

                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        Next

                                                                        checkExitLoop1 = True
                                                                    End If
                                                                End If
                                                            Else
                                                                ' Spare time below CapConstrPrec ends the group with
                                                                ' no top-up.
                                                                checkExitLoop1 = True
                                                            End If

                                                        End If

                                                    End If

                                                Else
                                                    ' With stockConstraint other than 1, nothing is
                                                    ' topped up, but the stock realignment below still
                                                    ' runs.
                                                    checkExitLoop1 = True
                                                End If


                                                ''  REALIGN CLOSING STOCK VALUE PER PLANNED AMOUNT, IF VALID ADJUSTMENT

                                                For rowTime_i = prodRowFrom To prodRowTo

                                                    ' In the noStockOuts mode, each pass of the group
                                                    ' loop ends by adding every group row's planned
                                                    ' quantity to its stock and handing the result to
                                                    ' FillAllClosingStocks.
                                                    arrClosingStocks(rowTime_i) = arrRollingPlan1(rowTime_i, _arrPlannedCols(arrPlannedCols1(j))) + arrClosingStocks(rowTime_i)

                                                    ' REALIGN STOCKS BY EPCC GROUP
                                                    FillAllClosingStocks(arrRollingPlan1(rowTime_i, 2), arrClosingStocks(rowTime_i), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)

                                                Next

                                            End If


                                        Else ' global capacity constraint not satisfied

                                            ' Over the global limit, the group stops at once.
                                            ' checkTotalPlanningSteps then skips the global
                                            ' correction and ends the column after this pass.
                                            checkExitLoop1 = True
                                            checkTotalPlanningSteps = True

                                        End If

                                        ' u advances after each pass, so together with
                                        ' ITERATION_LIMIT it bounds the group loop even when no
                                        ' branch sets checkExitLoop1.
                                        u += 1

                                    Loop Until checkExitLoop1 = True Or u > ITERATION_LIMIT


                                End If

                            Next ' loop on groups

                            ' The global correction runs only if no group hit the global limit and
                            ' globalConstraint is 1. Every other path sets checkExitLoop and ends
                            ' the column.
                            If checkTotalPlanningSteps = False Then

                                ''' CHECK TOTAL PLANNING STEPS (IF THERE IS NO GLOBAL CAPACITY CONSTRAINT EXIT ###########
                                If globalConstraint = 1 Then

                                    ' build new adjusted data for the amount planned on the current column

                                    For Row_ind = ampIndex To UBound(arrRollingPlan1)

                                        ' Stocks are rebuilt from the sheet plus all planned
                                        ' quantities up to this column, now without the target
                                        ' deduction, so the correction works on stock after
                                        ' planning.
                                        paramClosingStock1 = 0
                                        If IsMultiLineProd(arrRollingPlan1(Row_ind, 2), maxIndxPivotSkusAndLines, arrPivotSkusAndLines) Then

                                            For r = LBound(arrPlannedCols1) To j
                                                paramClosingStock1 += SumAllProduction(arrRollingPlan1(Row_ind, 2), _arrPlannedCols(arrPlannedCols1(r)), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrRollingPlan1)
                                            Next
                                            arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1) + paramClosingStock1
                                        Else
                                            paramClosingStock1 = 0
                                            arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1)
                                            For r = LBound(arrPlannedCols1) To j
                                                paramClosingStock1 = paramClosingStock1 + arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(r)))
                                            Next
                                            arrClosingStocks(Row_ind) = arrRollingPlan1(Row_ind, _arrPlannedCols(arrPlannedCols1(j)) + 1) + paramClosingStock1
                                        End If

                                    Next


                                    workCenterFirst = LBound(_arrWorkCenters)


                                    '' CHECK GLOBAL CAPACITY CONSTRAINT#############
                                    ' GET TOTAL PRODUCTION TIME
                                    totProdTime = TotalParamClosingStock(ampIndex, countKey_Key)

                                    ' When the limit cell is not numeric or not positive, the
                                    ' column has no limit and is final.
                                    If IsNumeric(arrRollingPlan1(ampIndex - 3, _arrPlannedCols(arrPlannedCols1(j)) + 1)) Then
                                        ' globalExcessTime is the production time from
                                        ' TotalParamClosingStock minus the column's limit. Only an
                                        ' excess above dblGlobConstrPrecision is corrected.
                                        If arrRollingPlan1(ampIndex - 3, _arrPlannedCols(arrPlannedCols1(j)) + 1) > 0 Then
                                            globalExcessTime = totProdTime - arrRollingPlan1(ampIndex - 3, _arrPlannedCols(arrPlannedCols1(j)) + 1)

                                            If globalExcessTime > dblGlobConstrPrecision Then

                                                capacityLag = 0
                                                workCenterLast = 0
                                                totalPlanningSteps = 0

                                                ' First sweep: totalPlanningSteps sums planned
                                                ' quantity times the value in column _numCols + 3
                                                ' over rows with positive quantity and positive
                                                ' stock, across all work centers. Boundary rows fall
                                                ' outside the ranges and never count.
                                                For row_wc = workCenterFirst To UBound(_arrWorkCenters)
                                                    If row_wc = workCenterFirst Then
                                                        capacityLag = ampIndex
                                                        workCenterLast = _arrWorkCenters(row_wc) - 1
                                                    Else
                                                        capacityLag = _arrWorkCenters(row_wc - 1) + 1
                                                        workCenterLast = _arrWorkCenters(row_wc) - 1
                                                    End If
                                                    totPlanningSteps1 = 0
                                                    For rowCapacity_ind = capacityLag To workCenterLast
                                                        If IsNumeric(arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j)))) AndAlso
                                                            IsNumeric(arrClosingStocks(rowCapacity_ind)) AndAlso
                                                            arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) > 0 AndAlso
                                                            arrClosingStocks(rowCapacity_ind) > 0 AndAlso
                                                            IsNumeric(arrRollingPlan1(rowCapacity_ind, _numCols + 3)) Then

                                                            ' minimum lot hr value, calculates total hr

                                                            totPlanningSteps1 += arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) *
                                                                arrRollingPlan1(rowCapacity_ind, _numCols + 3)

                                                        End If
                                                    Next
                                                    totalPlanningSteps += totPlanningSteps1
                                                Next

                                                ' With no eligible time to spread the excess over,
                                                ' checkExitLoop stays False, and the whole column is
                                                ' planned again on the next pass of the k loop.
                                                If totalPlanningSteps > 0 Then ' CALCULATE FACTOR TO MULTIPLY ALL STEPS AND FILL CLOSING STOCK IN CASE THEY ARE NEGATIVE

                                                    ' STEPS DIVISION FOR EACH WORK CENTER ROWS

                                                    capacityLag = 0
                                                    workCenterLast = 0
                                                    For row_wc = workCenterFirst To UBound(_arrWorkCenters)
                                                        If row_wc = workCenterFirst Then
                                                            capacityLag = ampIndex
                                                            workCenterLast = _arrWorkCenters(row_wc) - 1
                                                        Else
                                                            capacityLag = _arrWorkCenters(row_wc - 1) + 1
                                                            workCenterLast = _arrWorkCenters(row_wc) - 1
                                                        End If
                                                        For rowCapacity_ind = capacityLag To workCenterLast
                                                            If IsNumeric(arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j)))) AndAlso
                                                                IsNumeric(arrClosingStocks(rowCapacity_ind)) AndAlso
                                                                arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) > 0 AndAlso
                                                                arrClosingStocks(rowCapacity_ind) > 0 AndAlso
                                                                IsNumeric(arrRollingPlan1(rowCapacity_ind, _numCols + 3)) Then

                                                                ' Each eligible row's share of the total is written
                                                                ' into column _numCols + 4, the same column that
                                                                ' holds rollup totals on boundary rows. Example: 20
                                                                ' units at 0.5 out of a total of 40 give a share of
                                                                ' 20 * 0.5 / 40 = 0.25.
                                                                arrRollingPlan1(rowCapacity_ind, _numCols + 4) =
                                                                    (arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) *
                                                                    arrRollingPlan1(rowCapacity_ind, _numCols + 3)) / totalPlanningSteps

                                                            End If
                                                        Next
                                                    Next

                                                    ' CORRECT VALUES FOR NEGATIVE STOCKS
                                                    finalCorrection = 1
                                                    ' The correction repeats until the excess falls to
                                                    ' dblGlobConstrPrecision or ITERATION_LIMIT rounds
                                                    ' have run. Shares stay as computed above; only the
                                                    ' excess is recomputed after each round.
                                                    Do While Not (globalExcessTime <= dblGlobConstrPrecision Or finalCorrection > ITERATION_LIMIT)
                                                        ' CORRECTION CALCULATION

                                                        capacityLag = 0
                                                        workCenterLast = 0
                                                        totalPlanningSteps = 0
                                                        For row_wc = workCenterFirst To UBound(_arrWorkCenters)
                                                            If row_wc = workCenterFirst Then
                                                                capacityLag = ampIndex
                                                                workCenterLast = _arrWorkCenters(row_wc) - 1
                                                            Else
                                                                capacityLag = _arrWorkCenters(row_wc - 1) + 1
                                                                workCenterLast = _arrWorkCenters(row_wc) - 1
                                                            End If
                                                            qtyBeforeCut = 0
                                                            For rowCapacity_ind = capacityLag To workCenterLast
                                                                ' in max hour column and check if closing stock is negative
                                                                If IsNumeric(arrRollingPlan1(rowCapacity_ind, _numCols + 4)) AndAlso
                                                                   IsNumeric(arrRollingPlan1(rowCapacity_ind, _numCols + 3)) Then

                                                                    If arrRollingPlan1(rowCapacity_ind, _numCols + 4) > 0 AndAlso
                                                                       arrRollingPlan1(rowCapacity_ind, _numCols + 3) > 0 AndAlso
                                                                        IsNumeric(arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j)))) Then

                                                                        If globalExcessTime > 0 Then

                                                                            qtyBeforeCut = arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j)))

                                                                            ' Each row with a positive share and a positive
                                                                            ' column _numCols + 3 value gives up its share of
                                                                            ' the excess, converted to quantity by dividing by
                                                                            ' that value. Example: excess 2, share 0.25 and 0.5
                                                                            ' per unit cut 2 * 0.25 / 0.5 = 1 unit.
                                                                            arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) =
                                                                                qtyBeforeCut - ((globalExcessTime * arrRollingPlan1(rowCapacity_ind, _numCols + 4)) /
                                                                                        arrRollingPlan1(rowCapacity_ind, _numCols + 3))

                                                                        End If

                                                                        ' The stock drops by the quantity just removed,
                                                                        ' qtyBeforeCut minus the new quantity, before the
                                                                        ' new stock is passed to FillAllClosingStocks.
                                                                        arrClosingStocks(rowCapacity_ind) = arrClosingStocks(rowCapacity_ind) - (qtyBeforeCut - arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))))

                                                                        ' REALIGN STOCKS BY EPCC GROUP
                                                                        FillAllClosingStocks(arrRollingPlan1(rowCapacity_ind, 2), arrClosingStocks(rowCapacity_ind), maxIndxPivotSkusAndLines, arrPivotSkusAndLines, arrClosingStocks)

                                                                    End If
                                                                End If

                                                            Next
                                                        Next

                                                        totProdTime = TotalParamClosingStock(ampIndex, countKey_Key)
                                                        ' The limit is read again without the numeric check,
                                                        ' which this column has already passed.
                                                        globalExcessTime = totProdTime - arrRollingPlan1(ampIndex - 3, _arrPlannedCols(arrPlannedCols1(j)) + 1)

                                                        finalCorrection += 1

                                                    Loop

                                                    capacityLag = 0
                                                    workCenterLast = 0
                                                    ' The final sweep over all work-center rows applies
                                                    ' the lot and rounding rules to every row, including
                                                    ' rows the correction did not touch.
                                                    For row_wc = workCenterFirst To UBound(_arrWorkCenters)
                                                        If row_wc = workCenterFirst Then
                                                            capacityLag = ampIndex
                                                            workCenterLast = _arrWorkCenters(row_wc) - 1
                                                        Else
                                                            capacityLag = _arrWorkCenters(row_wc - 1) + 1
                                                            workCenterLast = _arrWorkCenters(row_wc) - 1
                                                        End If
                                                        For rowCapacity_ind = capacityLag To workCenterLast
                                                            ' reverse check if planned amount is negative
                                                            If IsNumeric(arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j)))) AndAlso
                                                                IsNumeric(arrRollingPlan1(rowCapacity_ind, _numCols + 4)) AndAlso
                                                                arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) < 0 Then

                                                                ' A quantity pushed below zero by the correction is
                                                                ' lifted back to zero.
                                                                arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) = 0

                                                            End If

                                                            If multiplicity = 1 AndAlso IsNumeric(arrRollingPlan1(rowCapacity_ind, _numCols + 5)) AndAlso arrRollingPlan1(rowCapacity_ind, _numCols + 5) > 0 Then
                                                                lotCount = arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) \ arrRollingPlan1(rowCapacity_ind, _numCols + 5)
                                                                arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) = arrRollingPlan1(rowCapacity_ind, _numCols + 5) * lotCount
                                                            End If

                                                            If rUp = 1 Then
                                                                arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))) = Math.Round(arrRollingPlan1(rowCapacity_ind, _arrPlannedCols(arrPlannedCols1(j))), 0)
                                                            End If

                                                        Next
                                                    Next

                                                    ' A completed correction ends the column. The result
                                                    ' is not checked against the limit again after the
                                                    ' lot and rounding rules.
                                                    checkExitLoop = True

                                                End If

                                            Else
                                                checkExitLoop = True

                                            End If ' max cell time less than minimum change precision

                                        Else
                                            checkExitLoop = True
                                        End If
                                    Else
                                        checkExitLoop = True
                                    End If

                                Else
                                    checkExitLoop = True
                                End If


                            Else
                                checkExitLoop = True
                            End If

                            ' k counts passes of the column loop, which is bounded by
                            ' ITERATION_LIMIT.
                            k += 1

                        Loop Until checkExitLoop = True Or k > ITERATION_LIMIT

                    End If

                Next

                ' END OF PLANNING ALGO - LOGIC FOR PLANNING MAIN EXIT

                objExcelApp = AddinRollingPlan.CurrentInstance.ExcelApp

                ' The Excel instance comes from AddinRollingPlan.CurrentInstance. Without one, the
                ' planned values stay in the in-memory grid only.
                If Not objExcelApp Is Nothing Then

                    ' The target sheet is looked up by _Worksheet_Name in the active workbook.
                    excWorksheet = objExcelApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                    If Not excWorksheet Is Nothing Then

                        ' SCENARIO TAB
                        With excWorksheet

                            ' The sheet is unprotected for the write-back and protected again
                            ' after recalculation.
                            .unProtect("<worksheet-protection-password>")

                            '' LOOP TROUGH PLANNED COLS

                            For Col_Ind = LBound(arrPlannedCols1) To UBound(arrPlannedCols1) ' ONE LOOP FOR EACH CAPACITY GROUP
                                ' LOOP TROUGH THE PROD DATE ROWS

                                For t = LBound(arrCapacityRows) To UBound(arrCapacityRows)

                                    ' The write-back walks the same flagged groups as planning. A
                                    ' group's first row is not written unless it is ampIndex; for
                                    ' later groups, that row is also where the previous group's
                                    ' time total is stored.
                                    If arrCapacityRowsSE(t) = 1 Or arrCapacityRowsSE(t) = 3 Then ' for each conditioned line insert related quantity!
                                        If arrCapacityRows(t) = ampIndex Then
                                            prodRowFrom = arrCapacityRows(t)
                                        Else
                                            prodRowFrom = arrCapacityRows(t) + 1
                                        End If

                                        prodRowTo = arrCapacityRows(t + 1) - 1
                                        For prodRow_i = prodRowFrom To prodRowTo

                                            ' Array rows are one lower than sheet rows, hence the
                                            ' + 1, while column indexes are used unchanged. Only
                                            ' planned quantities are written, not times or stocks.
                                            .Cells(prodRow_i + 1, _arrPlannedCols(arrPlannedCols1(Col_Ind))).value = arrRollingPlan1(prodRow_i, _arrPlannedCols(arrPlannedCols1(Col_Ind)))

                                        Next

                                    End If

                                Next

                            Next

                            ' Recalculating lets sheet formulas pick up the new quantities before
                            ' protection is restored.
                            .Calculate()

                            ' The positional arguments of Protect set UserInterfaceOnly and allow
                            ' formatting of columns and rows and the use of filters, leaving the
                            ' other listed permissions off.
                            .Protect("<worksheet-protection-password>", , , , True, False, True, True, False, False, False, False, False, False, True, False)

                        End With

                        ' END OF AUTOPLANNING CODE

                        ReleaseComObject(excWorksheet)

                    End If


                    ' Both COM references are handed to ReleaseComObject once the write-back is
                    ' done, the worksheet before the application.
                    ReleaseComObject(objExcelApp)


                End If

            End If
        Catch ex As Exception
            'This code will be executed only if there is an error.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Automated Planning")
            'Forces the memory cleanup
            GC.Collect()
            ' Waiting for pending finalizers after the collection lets finalizers of unreferenced
            ' objects, including COM wrappers, run before the form closes.
            GC.WaitForPendingFinalizers()
            ' The form is closed after any error, whether it came from planning or from the
            ' write-back.
            Me.Close()

        End Try
    End Sub


End Class
