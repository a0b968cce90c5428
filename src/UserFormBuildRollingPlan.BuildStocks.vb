' Builds open-stock rows on the plan worksheet by pivoting the reference sheet and repeating the
' pivot's rows once per bucket. BuildStocks counts the reference rows with a helper formula and
' names that range. It then builds a pivot table from it on a scratch sheet, reads the pivot back
' as an array, and writes bucket, name and value columns on the plan sheet from row 3 down. The
' scratch sheet is cleared before and after, so it holds the pivot only while it is read. Most
' Excel objects it keeps are handed to ReleaseComObject in reverse order of acquisition, and any
' error ends in a message box.
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.Excel
Imports AddinExpress.MSO
Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' arrBuckets is late-bound and indexed from LBound to UBound; if its first element is Nothing,
    ''' no rows are written, but the scratch sheet is still cleared and the plan columns are still
    ''' autofitted.
    ''' </summary>
    Public Sub BuildStocks(ByRef arrBuckets)
        Try
            Dim xlApp As Excel.Application = AddinRollingPlan.CurrentInstance.ExcelApp
            If xlApp IsNot Nothing Then
                ' Looking up a sheet by a name the workbook lacks raises a COM error instead of
                ' returning Nothing, so a missing sheet lands in the Catch block below.
                Dim wsReference = CType(xlApp.ActiveWorkbook.Worksheets(_ref_Worksheet_Name), Excel.Worksheet)
                If wsReference IsNot Nothing Then
                    Dim ws = CType(xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name), Excel.Worksheet)
                    If ws IsNot Nothing Then
                        Dim wsStock = CType(xlApp.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name), Excel.Worksheet)
                        If wsStock IsNot Nothing Then
                            Dim rtnArray() As Object
                            Dim iRow As Int32 = 3
                            Dim vRow As Int32 = 1

                            ' Clears the scratch sheet first, so an earlier pivot at A4 cannot
                            ' collide with the new one created at the same spot.
                            wsStock.Cells.Delete(Excel.XlDeleteShiftDirection.xlShiftUp)

                            If Not IsNothing(arrBuckets(0)) Then
                                ' Filters are cleared on both sheets so the row count and the
                                ' pivot source see every row, not only the visible ones.
                                If ws.FilterMode Then ws.ShowAllData()
                                If wsReference.FilterMode Then wsReference.ShowAllData()
                                ''-- Skriver ut lovlige buckets fra targetlayer, til generated sheet--------------------
                                Dim rngLayerTarget As Excel.Range = wsReference.Range(wsReference.Cells(1, 1), wsReference.Cells(1, 1))
                                If rngLayerTarget IsNot Nothing Then
                                    ' Overwrites A1 of the reference sheet with a counting
                                    ' formula. A1 lies in column A, so it does not count itself.
                                    ' With a header in B2 and four data rows in B3:B6, COUNTA
                                    ' gives 5, +1 gives 6, and the source becomes A2:G6. Column B
                                    ' must have no gaps, or rows past a gap are dropped.
                                    rngLayerTarget.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                    rngLayerTarget.Calculate()
                                    Dim iRows = rngLayerTarget.Cells(1, 1).value
                                    If IsNumeric(iRows) = True Then
                                        ' A value of 2 means column B holds only the header, so at
                                        ' least one data row is required before a pivot is built.
                                        If iRows > 2 Then
                                            Dim rng As Excel.Range = wsReference.Range(wsReference.Cells(2, 1), wsReference.Cells(iRows, 7))
                                            If rng IsNot Nothing Then
                                                ' The source is given a workbook name, and the pivot
                                                ' cache is fed that name as its source string.
                                                rng.Name = "rngChache"
                                                Dim PivotCache1 As Excel.PivotCache
                                                PivotCache1 = xlApp.ActiveWorkbook.PivotCaches.Add( _
                                                SourceType:=Excel.XlPivotTableSourceType.xlDatabase, _
                                                    SourceData:="rngChache")
                                                If PivotCache1 IsNot Nothing Then
                                                    Dim rngLayerTargetRange As Excel.Range = wsStock.Range(wsStock.Cells(4, 1), wsStock.Cells(4, 1))
                                                    If rngLayerTargetRange IsNot Nothing Then
                                                        ' The pivot destination is passed by name as well,
                                                        ' anchoring the table at A4 of the scratch sheet.
                                                        rngLayerTargetRange.Name = "TargetRange"
                                                        Dim pvt As Excel.PivotTable
                                                        pvt = PivotCache1.CreatePivotTable( _
                                                            TableDestination:="TargetRange", _
                                                            TableName:="PivotTable3")
                                                        If pvt IsNot Nothing Then

                                                            ' Field names come from the header row of the source
                                                            ' (row 2, columns B and C), so the pivot follows
                                                            ' whatever headers the reference sheet carries.
                                                            Dim pivotFieldName As Object = rng.Cells(1, 2).value
                                                            Dim pivotFieldBucket As Object = rng.Cells(1, 3).Value

                                                            With pvt.PivotFields(pivotFieldName)
                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                .Position = 1
                                                            End With
                                                            With pvt.PivotFields(pivotFieldBucket)
                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                .Position = 2
                                                            End With
                                                            ' The bucket field, already a row field, is set to
                                                            ' the data orientation here, which adds a summed
                                                            ' data field on top of the row field.
                                                            With pvt.PivotFields(pivotFieldBucket)
                                                                .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                .Function = Excel.XlConsolidationFunction.xlSum
                                                            End With

                                                            With pvt
                                                                ' Classic in-grid layout with tabular rows puts each
                                                                ' row field in its own column: the name in A, the
                                                                ' bucket in B, and the sum after them.
                                                                .InGridDropZones = True
                                                                .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)
                                                            End With
                                                            ''Fjerner subtotaler.
                                                            Dim pf As PivotField
                                                            ' Turning off the automatic subtotal of every field
                                                            ' stops subtotal lines from being interleaved with
                                                            ' the data rows that are read below.
                                                            For Each pf In pvt.PivotFields
                                                                pf.Subtotals(1) = False
                                                            Next pf

                                                            Dim rngTemp As Excel.Range = wsStock.Range(wsStock.Cells(3, 2), wsStock.Cells(3, 2))

                                                            If rngTemp IsNot Nothing Then
                                                                Dim rngTempBuckets As Excel.Range = wsStock.Range(wsStock.Cells(3, 3), wsStock.Cells(3, 3))
                                                                If rngTempBuckets IsNot Nothing Then
                                                                    ''rangetemp from pvttable!!!!!!!!!-------------------------------------------------------------
                                                                    ' Column B shows the bucket field on every pivot row (column A
                                                                    ' a name only on its first row), so its count from row 6 plus 5
                                                                    ' is the last row.
                                                                    rngTemp.Formula = "=COUNTA(B6:B" & wsStock.Rows.Count & ")+5"
                                                                    ' Counts the filled cells of row 5, the pivot header
                                                                    ' row the read starts from. Name, bucket and sum
                                                                    ' give 3, so the read spans A5 to column C.
                                                                    rngTempBuckets.Formula = "=COUNTA(5:5)"
                                                                    rngTemp.Calculate()
                                                                    rngTempBuckets.Calculate()
                                                                    ' Reads A5 to (row in B3, column in C3) as one
                                                                    ' 1-based 2D array. Element row 1 is the header, so
                                                                    ' the loops below start one past the lower bound.
                                                                    Dim arrObjects(,) As Object = wsStock.Range(wsStock.Cells(5, 1), wsStock.Cells(wsStock.Cells(3, 2).value, wsStock.Cells(3, 3).value)).Value(XlRangeValueDataType.xlRangeValueDefault)

                                                                    If (arrObjects IsNot Nothing) AndAlso (arrObjects.GetUpperBound(0) > 0) Then
                                                                        Dim i As Int32
                                                                        Dim j As Int32
                                                                        Dim u As Int32
                                                                        ' Output starts at plan row 3 and runs on without
                                                                        ' resetting, so buckets are stacked one after
                                                                        ' another.
                                                                        j = iRow
                                                                        ' Each bucket gets a full copy of the pivot rows.
                                                                        ' With 2 buckets and a pivot of header plus 3 rows,
                                                                        ' bucket 0 fills rows 3 to 5 and bucket 1 fills rows
                                                                        ' 6 to 8.
                                                                        For i = LBound(arrBuckets, 1) To UBound(arrBuckets, 1)
                                                                            For u = arrObjects.GetLowerBound(0) + 1 To arrObjects.GetUpperBound(0)
                                                                                ws.Cells(j, 1) = arrBuckets(i)
                                                                                ' An empty cell is a later row of the name above, so it takes
                                                                                ' that name. The marker with its plan row number, e.g.
                                                                                ' "---Err-7", is then not reached.
                                                                                If IsNothing(arrObjects(u, 1)) Then arrObjects(u, 1) = arrObjects(u - 1, 1)
                                                                                If Not IsNothing(arrObjects(u, 1)) Then
                                                                                    ws.Cells(j, 2) = arrObjects(u, 1)
                                                                                Else
                                                                                    ws.Cells(j, 2) = "---Err-" & j
                                                                                End If
                                                                                ' Column C of the plan takes the second array
                                                                                ' column, which sits next to the name in the tabular
                                                                                ' layout.
                                                                                ws.Cells(j, 3) = arrObjects(u, 2)
                                                                                j = j + 1
                                                                            Next u
                                                                        Next i
                                                                    End If
                                                                    ReleaseComObject(rngTempBuckets)
                                                                End If
                                                                ReleaseComObject(rngTemp)
                                                            End If
                                                            ReleaseComObject(pvt)
                                                        End If
                                                        ReleaseComObject(rngLayerTargetRange)
                                                    End If
                                                    ReleaseComObject(PivotCache1)
                                                End If
                                                ReleaseComObject(rng)
                                            End If
                                        End If
                                    End If
                                    ReleaseComObject(rngLayerTarget)
                                End If
                            End If
                            ' Wipes the scratch sheet again, pivot and helper formulas included,
                            ' once its values have been copied to the plan sheet.
                            wsStock.Cells.Delete()
                            ReleaseComObject(wsStock)
                            rtnArray = Nothing
                            ' Forcing a collection and waiting for finalizers lets any COM
                            ' wrappers not released by hand be finalized now, rather than at some
                            ' later collection.
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End If
                        ' Autofit runs whether or not rows were written, so the plan columns are
                        ' resized on every successful pass.
                        ws.Cells.EntireColumn.AutoFit()
                        ReleaseComObject(ws)
                    End If
                    ReleaseComObject(wsReference)
                End If
                ReleaseComObject(xlApp)
                xlApp = Nothing
            End If
        Catch ex As Exception
            ' The message box is the only error report. The release calls above are skipped on
            ' this path, so the forced collection that follows is what finalizes the leftover
            ' wrappers.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, title:="Build Open Stocks Template")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

End Class
