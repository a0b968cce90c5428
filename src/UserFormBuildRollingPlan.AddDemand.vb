' Appends rows to the plan sheet for every bucket and operation pair that IsInConstraints does not
' report, using a scratch sheet for pivot-table summaries. Columns A:C of the plan sheet are first
' pivoted, with the header in A as rows and the header in B both as columns and counted, and the
' values are read into arrDemand. Columns A:G of the reference sheet are then pivoted by the
' headers in B and C, and the values are read into arrMatrix. Each bucket is crossed with every
' arrMatrix row, and the pairs that pass are written below the existing plan data. The scratch
' sheet is emptied before the first pivot, between the two pivots and at the end, so arrDemand
' must be read before the second clear.
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports System.Math
Imports System.Globalization 'for InvariantCulture
Imports Newtonsoft.Json

Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' arrBuckets is indexed late-bound with LBound/UBound, so any one-dimensional array of labels
    ''' works. constr is copied unchanged into column E of every row written. If the plan sheet
    ''' holds only a header, or nothing, in column B, the work goes to BuildDemand instead.
    ''' </summary>
    Public Sub Add2Demand(ByRef arrBuckets As Object, ByVal constr As Single)
        Dim app As Excel.Application
        Dim wkshFrom As Excel.Worksheet
        Dim wksh As Excel.Worksheet
        Dim wksh4Demand As Excel.Worksheet
        Dim arrMatrix(,) As Object
        Dim arrDemand(,) As Object
        Dim curRow, start_row As Integer
        Dim rng As Excel.Range
        Dim cellsCount As Object
        Dim rngCacheData As Excel.Range
        Dim pivotCaches As Excel.PivotCache
        Dim rngPivotTarget As Excel.Range
        Dim pivotTables As Excel.PivotTable
        Dim pivottblFields, pivottblFields2 As Object
        Dim pivotfield As Excel.PivotField
        Dim rngLastRow, rngLastCol, rng2 As Excel.Range
        Dim cellsCount2 As Object
        Dim rngCacheData2 As Excel.Range
        Dim pivotCaches3 As Excel.PivotCache
        Dim rngPivotTarget3 As Excel.Range
        Dim pivotTables3 As Excel.PivotTable
        Dim pivottblFields3 As Object
        Dim pivotfield3 As Excel.PivotField
        Dim rngLastRow3, rngLastCol3 As Excel.Range
        Dim row3 As Object
        Dim idx1, idx2 As Integer

        Try
            ' Each of the nested If blocks below hands its object to ReleaseComObject on the way
            ' out, in reverse order of acquisition. An exception skips those releases and goes
            ' straight to the Catch block.
            app = AddinRollingPlan.CurrentInstance.ExcelApp
            If Not app Is Nothing Then

                ' The reference sheet supplies the operations. wksh is the plan sheet that is both
                ' read and appended to. wksh4Demand is scratch space whose contents are thrown
                ' away.
                wkshFrom = app.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)
                If Not wkshFrom Is Nothing Then

                    wksh = app.ActiveWorkbook.Worksheets(_Worksheet_Name)
                    If Not wksh Is Nothing Then

                        wksh4Demand = app.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)
                        If Not wksh4Demand Is Nothing Then

                            start_row = 3
                            curRow = 1
                            ' The scratch sheet is emptied first so that A4 is free for the first
                            ' pivot and the count formulas in B3, C3 and rows 5 onward see only
                            ' pivot output.
                            wksh4Demand.Cells.Delete(Excel.XlDirection.xlUp)

                            ' An empty first bucket skips all the work, but the scratch clear,
                            ' autofit and releases below still run.
                            If Not IsNothing(arrBuckets(0)) Then
                                With wksh
                                    ' Rows hidden by a filter would be counted by COUNTA but left
                                    ' out of nothing else, so the filter is cleared to keep the
                                    ' row count and the pivot source in step.
                                    If .FilterMode = True Then .ShowAllData()
                                    rng = .Range(.Cells(1, 1), .Cells(1, 1))
                                    If Not rng Is Nothing Then
                                        ' Cell A1 is overwritten as a scratch counter. For a
                                        ' header in B2 and data in B3:B10, COUNTA gives 9, and
                                        ' adding 1 gives 10, the last used row.
                                        rng.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                        rng.Calculate()
                                        cellsCount = rng.Cells(1, 1).value
                                        If IsNumeric(cellsCount) Then
                                            ' A value of 2 or less means there is a header but no
                                            ' data row, or no header at all. Either case falls
                                            ' through to BuildDemand.
                                            If cellsCount > 2 Then
                                                ' The source starts at row 2, so the header row in
                                                ' row 2 supplies the pivot field names and column C
                                                ' is included in the cache.
                                                rngCacheData = .Range(.Cells(2, 1), .Cells(CLng(cellsCount), 3))
                                                If Not rngCacheData Is Nothing Then
                                                    rngCacheData.Name = "rngChache1"

                                                    ' The cache refers to the workbook name just set on
                                                    ' the range, so the name must be assigned before
                                                    ' this call.
                                                    pivotCaches = app.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, "rngChache1")
                                                    If Not pivotCaches Is Nothing Then

                                                        rngPivotTarget = wksh4Demand.Range(wksh4Demand.Cells(4, 1), wksh4Demand.Cells(4, 1))
                                                        If Not rngPivotTarget Is Nothing Then
                                                            rngPivotTarget.Name = "TargetRange1"

                                                            ' The table starts at A4, which places its field
                                                            ' header row at row 5. The reads below start at row
                                                            ' 5 for that reason.
                                                            pivotTables = pivotCaches.CreatePivotTable(rngPivotTarget, "PivotTable3")
                                                            If Not pivotTables Is Nothing Then

                                                                ' Field names are taken from the header cells in row
                                                                ' 2, so the pivot follows whatever headers columns A
                                                                ' and B carry.
                                                                pivottblFields = rngCacheData.Cells(1, 1).value
                                                                pivottblFields2 = rngCacheData.Cells(1, 2).Value

                                                                'Add pivottable's fields to row field
                                                                With pivotTables.PivotFields(pivottblFields)
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                    .Position = 1
                                                                End With

                                                                ' The same header field is placed across columns and
                                                                ' also counted, so each cell holds the count per row
                                                                ' item and column value.
                                                                With pivotTables.PivotFields(pivottblFields2)
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlColumnField
                                                                    .Position = 1
                                                                End With

                                                                With pivotTables.PivotFields(pivottblFields2)
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                    .function = Excel.XlConsolidationFunction.xlCount
                                                                End With

                                                                ' Tabular layout puts each row field in its own
                                                                ' column. Removing subtotals leaves only item rows
                                                                ' between the header and the grand total.
                                                                With pivotTables
                                                                    .InGridDropZones = True
                                                                    .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)
                                                                End With

                                                                For Each pivotfield In pivotTables.PivotFields()
                                                                    pivotfield.Subtotals(1) = False
                                                                Next

                                                                With wksh4Demand
                                                                    rngLastRow = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                    If Not rngLastRow Is Nothing Then
                                                                        rngLastCol = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                        If Not rngLastCol Is Nothing Then
                                                                            ' Both counters live in row 3, above the pivot. B3
                                                                            ' becomes the last row to read and C3 the number of
                                                                            ' filled cells in header row 5, which is used as the
                                                                            ' last column.
                                                                            rngLastRow.Formula = "=COUNTA(A:A)+2"
                                                                            rngLastCol.Formula = "=COUNTA(5:5)"
                                                                            rngLastRow.Calculate()
                                                                            rngLastCol.Calculate()
                                                                            ' The calculated values in B3 and C3 are used
                                                                            ' directly as row and column indexes. The returned
                                                                            ' array is 1-based, and its first row is the pivot
                                                                            ' header row.
                                                                            arrDemand = .Range(.Cells(5, 1), _
                                                                                                .Cells(.Cells(3, 2).value, _
                                                                                                        .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)

                                                                            'requirements on operation 1 & 2
                                                                            With wkshFrom
                                                                                If .FilterMode = True Then .ShowAllData()
                                                                                rng2 = .Range(.Cells(1, 1), .Cells(1, 1))
                                                                                If Not rng2 Is Nothing Then

                                                                                    ' This is the same A1 counter as on the plan sheet,
                                                                                    ' applied to the reference sheet, and it overwrites
                                                                                    ' that sheet's A1 too.
                                                                                    rng2.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                                                                    rng2.Calculate()
                                                                                    cellsCount2 = rng2.Cells(1, 1).value

                                                                                    If IsNumeric(cellsCount2) Then
                                                                                        If cellsCount2 > 2 Then

                                                                                            ' Columns A to G of the reference data form the
                                                                                            ' second cache. This cache is built from the Range
                                                                                            ' object rather than from the name assigned on the
                                                                                            ' next line.
                                                                                            rngCacheData2 = .Range(.Cells(2, 1), .Cells(CLng(cellsCount2), 7))
                                                                                            If Not rngCacheData2 Is Nothing Then
                                                                                                rngCacheData2.Name = "rngChache"

                                                                                                pivotCaches3 = app.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, rngCacheData2)
                                                                                                If Not pivotCaches3 Is Nothing Then

                                                                                                    ' This second clear removes the first pivot,
                                                                                                    ' including its name, so "PivotTable3" can be
                                                                                                    ' reused. From here the demand data exists only in
                                                                                                    ' arrDemand.
                                                                                                    wksh4Demand.Cells.Delete()
                                                                                                    rngPivotTarget3 = wksh4Demand.Range(wksh4Demand.Cells(4, 1), wksh4Demand.Cells(4, 1))
                                                                                                    If Not rngPivotTarget3 Is Nothing Then
                                                                                                        rngPivotTarget3.Name = "TargetRange"
                                                                                                        ' The table is placed at A4 again, so the layout
                                                                                                        ' assumptions about row 3 counters and row 5 headers
                                                                                                        ' hold here as well.
                                                                                                        pivotTables3 = pivotCaches3.CreatePivotTable("TargetRange", "PivotTable3")
                                                                                                        If Not pivotTables3 Is Nothing Then

                                                                                                            ' The header in B becomes the outer row field and
                                                                                                            ' the header in C the inner one, which become
                                                                                                            ' columns 1 and 2 of arrMatrix.
                                                                                                            pivottblFields2 = rngCacheData2.Cells(1, 2).value
                                                                                                            pivottblFields3 = rngCacheData2.Cells(1, 3).Value

                                                                                                            With pivotTables3.PivotFields(pivottblFields2)
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                                                                .Position = 1
                                                                                                            End With

                                                                                                            With pivotTables3.PivotFields(pivottblFields3)
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                                                                .Position = 2
                                                                                                            End With

                                                                                                            ' The outer field is counted as the data field. Only
                                                                                                            ' the two row-field columns of arrMatrix are used
                                                                                                            ' later.
                                                                                                            With pivotTables3.PivotFields(pivottblFields2)
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                                                                .function = Excel.XlConsolidationFunction.xlCount
                                                                                                            End With

                                                                                                            With pivotTables3
                                                                                                                .InGridDropZones = True
                                                                                                                .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)
                                                                                                            End With

                                                                                                            For Each pivotfield3 In pivotTables3.PivotFields()
                                                                                                                pivotfield3.Subtotals(1) = False
                                                                                                            Next

                                                                                                            With wksh4Demand
                                                                                                                rngLastRow3 = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                                                                If Not rngLastRow3 Is Nothing Then
                                                                                                                    rngLastCol3 = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                                                                    If Not rngLastCol3 Is Nothing Then
                                                                                                                        ' Column B shows the inner field on every pivot row
                                                                                                                        ' (column A an operation only on its first row), so
                                                                                                                        ' its count from row 6 plus 5 is the last row.
                                                                                                                        rngLastRow3.Formula = "=COUNTA(B6:B" & .Rows.Count & ")+5"
                                                                                                                        ' The width is measured from header row 5, as for
                                                                                                                        ' the first pivot.
                                                                                                                        rngLastCol3.Formula = "=COUNTA(5:5)"
                                                                                                                        rngLastRow3.Calculate()
                                                                                                                        rngLastCol3.Calculate()

                                                                                                                        ' Row 1 of arrMatrix is the header row. Column 1
                                                                                                                        ' holds the operation and column 2 the inner field
                                                                                                                        ' value.
                                                                                                                        arrMatrix = .Range(.Cells(5, 1), _
                                                                                                                                            .Cells(.Cells(3, 2).value, _
                                                                                                                                                    .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)

                                                                                                                        ' An upper bound of 1 would mean only the header row
                                                                                                                        ' was read, in which case nothing is appended.
                                                                                                                        If Not arrMatrix Is Nothing AndAlso arrMatrix.GetUpperBound(0) > 0 Then

                                                                                                                            ' cellsCount is the plan sheet's last used row, so
                                                                                                                            ' appending starts on the next row. For a last row
                                                                                                                            ' of 10, the first new row is 11.
                                                                                                                            row3 = cellsCount + 1

                                                                                                                            ' The outer loop is over buckets, so the output is
                                                                                                                            ' grouped by bucket. Within each bucket, the
                                                                                                                            ' operation rows follow pivot order.
                                                                                                                            For idx1 = LBound(arrBuckets) To UBound(arrBuckets)
                                                                                                                                ' The loop starts one past the lower bound to skip
                                                                                                                                ' the header row.
                                                                                                                                For idx2 = arrMatrix.GetLowerBound(0) + 1 To arrMatrix.GetUpperBound(0)
                                                                                                                                    ' A blank operation cell is a later row of the
                                                                                                                                    ' operation above, so it takes that operation.
                                                                                                                                    If IsNothing(arrMatrix(idx2, 1)) Then arrMatrix(idx2, 1) = arrMatrix(idx2 - 1, 1)
                                                                                                                                    ' The filling of blank operations happens during the
                                                                                                                                    ' first bucket's pass, working top-down so that row
                                                                                                                                    ' idx2-1 is already filled. Later passes see the
                                                                                                                                    ' filled values.
                                                                                                                                    If Not IsInConstraints(arrBuckets(idx1), arrMatrix(idx2, 1), arrDemand) Then
                                                                                                                                        ' Each row written pairs the bucket in column A with
                                                                                                                                        ' the operation in column B and the inner value in
                                                                                                                                        ' column C. Column D is left untouched.
                                                                                                                                        wksh.Cells(row3, 1) = arrBuckets(idx1)
                                                                                                                                        If Not IsNothing(arrMatrix(idx2, 1)) Then
                                                                                                                                            wksh.Cells(row3, 2) = arrMatrix(idx2, 1)
                                                                                                                                        Else
                                                                                                                                            ' Not reached now that a blank takes the operation
                                                                                                                                            ' above: a placeholder carrying its target row
                                                                                                                                            ' number so it can be found on the sheet.
                                                                                                                                            wksh.Cells(row3, 2) = "---Err-" & row3
                                                                                                                                        End If

                                                                                                                                        wksh.Cells(row3, 3) = arrMatrix(idx2, 2)
                                                                                                                                        ' The same constr value goes on every appended row,
                                                                                                                                        ' then row3 advances by exactly one per row written.
                                                                                                                                        wksh.Cells(row3, 5) = constr
                                                                                                                                        row3 = row3 + 1
                                                                                                                                    End If
                                                                                                                                Next
                                                                                                                            Next
                                                                                                                        End If
                                                                                                                        ReleaseComObject(rngLastCol3)
                                                                                                                    End If
                                                                                                                    ReleaseComObject(rngLastRow3)
                                                                                                                End If
                                                                                                            End With
                                                                                                            ReleaseComObject(pivotTables3)
                                                                                                        End If
                                                                                                        ReleaseComObject(rngPivotTarget3)
                                                                                                    End If
                                                                                                    ReleaseComObject(pivotCaches3)
                                                                                                End If
                                                                                                ReleaseComObject(rngCacheData2)
                                                                                            End If

                                                                                        End If
                                                                                    End If
                                                                                    ReleaseComObject(rng2)
                                                                                End If
                                                                            End With
                                                                            ReleaseComObject(rngLastCol)
                                                                        End If
                                                                        ReleaseComObject(rngLastRow)
                                                                    End If
                                                                End With
                                                                ReleaseComObject(pivotTables)
                                                            End If
                                                            ReleaseComObject(rngPivotTarget)
                                                        End If
                                                        ReleaseComObject(pivotCaches)
                                                    End If
                                                    ReleaseComObject(rngCacheData)
                                                End If
                                            Else 'No multitasking or groups or milestones or demand then build ordinary one-dimension table
                                                ' When the plan sheet has no data rows, the
                                                ' one-dimensional table is built instead, and no
                                                ' pivots are made.
                                                BuildDemand(arrBuckets, constr)
                                            End If
                                        End If
                                        ReleaseComObject(rng)
                                    End If
                                End With
                            End If

                            ' The scratch sheet is emptied again so that no pivot table or counter
                            ' remains after the method ends.
                            wksh4Demand.Cells.Delete()
                            ReleaseComObject(wksh4Demand)
                            arrDemand = Nothing
                            arrMatrix = Nothing

                            ' Collecting and waiting for finalizers lets the runtime wrappers of
                            ' the COM objects dropped above be finalized now rather than later.
                            GC.Collect()
                            GC.WaitForPendingFinalizers()

                        End If
                        ' The autofit runs even when no rows were appended, since it sits outside
                        ' the scratch-sheet block.
                        wksh.Cells.EntireColumn.AutoFit()
                        ReleaseComObject(wksh)
                    End If
                    ReleaseComObject(wkshFrom)
                End If
                ReleaseComObject(app)
            End If

        Catch ex As Exception
            ' Any failure is shown in a message box and is not rethrown. Rows already written to
            ' the plan sheet stay in place.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Add to Demand")

            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
End Class
