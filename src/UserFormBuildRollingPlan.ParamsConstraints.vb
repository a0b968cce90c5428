' Writes bucket values into columns A and B of the parameter worksheet, pairing each bucket with
' the same constraint value and starting at row 3. BuildParamsConstraints writes every bucket.
' Add2ParamsConstraints appends only buckets not already listed. To find which buckets exist, it
' builds a temporary pivot table on a second scratch worksheet, reads the pivot's row labels into
' an array and checks each bucket against it with IsBucketInConstraints. When the sheet has too
' few filled cells in column A, it falls back to BuildParamsConstraints. Both clear any sheet
' filter before writing, autofit the columns and release their COM references.
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The whole list is skipped when its element at index 0 is Nothing, which treats that case as
    ''' an empty bucket list.
    ''' </summary>
    Public Sub BuildParamsConstraints(ByRef arrBuckets As Object, ByVal constr As Single)
        Try
            Dim xlApp As Excel.Application
            Dim xlWorkSheet As Excel.Worksheet
            ' Rows 1 and 2 are left alone; Add2ParamsConstraints reads row 2 as the header whose
            ' cell values name the pivot fields.
            Dim row = 3

            xlApp = AddinRollingPlan.CurrentInstance.ExcelApp
            If xlApp IsNot Nothing Then
                xlWorkSheet = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                If xlWorkSheet IsNot Nothing Then
                    If Not IsNothing(arrBuckets(0)) Then
                        With xlWorkSheet
                            ' Removes any active filter so that all rows are shown before new
                            ' values go into the cells.
                            If .FilterMode Then
                                .ShowAllData()
                            End If
                        End With
                        For bucketIndex = LBound(arrBuckets) To UBound(arrBuckets)
                            ' For example, buckets {"A","B"} with constr 0.5 give A3="A", B3=0.5,
                            ' A4="B", B4=0.5.
                            xlWorkSheet.Cells(row, 1) = arrBuckets(bucketIndex)
                            xlWorkSheet.Cells(row, 2) = constr
                            row = row + 1
                        Next
                    End If
                    xlWorkSheet.Cells.EntireColumn.AutoFit()
                    ReleaseComObject(xlWorkSheet)
                End If
                ReleaseComObject(xlApp)
            End If
        Catch ex As Exception
            ' On any failure the message is shown, and collection runs so that COM wrappers left
            ' unreleased by the early exit can be finalized.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Param Template")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Unlike BuildParamsConstraints, this keeps the rows already on the sheet and appends below
    ''' them only the buckets the sheet does not yet list.
    ''' </summary>
    Public Sub Add2ParamsConstraints(ByRef arrBuckets As Object, ByVal constr As Single)
        Try
            Dim xlApp As Excel.Application
            Dim xlWorkSheet As Excel.Worksheet
            Dim xlWorkSheet1 As Excel.Worksheet
            Dim arrRows(,) As Object
            Dim row = 3
            Dim col = 1
            xlApp = AddinRollingPlan.CurrentInstance.ExcelApp
            If xlApp IsNot Nothing Then
                xlWorkSheet = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                If xlWorkSheet IsNot Nothing Then
                    xlWorkSheet1 = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)
                    If xlWorkSheet1 IsNot Nothing Then
                        ' Empties the scratch sheet first, so the pivot placed at A4 and the
                        ' helper formulas in B3 and C3 start from a blank sheet.
                        xlWorkSheet1.Cells.Delete(XlDirection.xlUp)
                        If Not IsNothing(arrBuckets(0)) Then
                            With xlWorkSheet
                                If .FilterMode Then
                                    .ShowAllData()
                                End If
                            End With
                            Dim rng As Excel.Range = xlWorkSheet.Range(xlWorkSheet.Cells(1, 2), xlWorkSheet.Cells(1, 2))
                            If rng IsNot Nothing Then
                                'in cell b1 enter formula to calculate the range of known stocks
                                rng.Cells(1, 1).Formula = "=COUNTA(A:A)+1"
                                rng.Calculate()
                                ' lastRow is the count of filled cells in column A plus 1. For
                                ' example, with A2 to A5 filled, COUNTA is 4 and lastRow is 5.
                                Dim lastRow = rng.Cells(1, 1).value
                                If IsNumeric(lastRow) Then
                                    ' A count of at least two filled cells in column A is needed
                                    ' to build the pivot. With fewer, the sheet is rewritten from
                                    ' row 3 by BuildParamsConstraints.
                                    If lastRow > 2 Then
                                        'create cache pivot
                                        Dim rngSource1 As Excel.Range = xlWorkSheet.Range(xlWorkSheet.Cells(2, 1), xlWorkSheet.Cells(CLng(lastRow), 2))
                                        If rngSource1 IsNot Nothing Then
                                            ' The range is named so that PivotCaches.Add can take
                                            ' it as its source by name.
                                            rngSource1.Name = "rngChache1"
                                            Dim xlCache1 As Excel.PivotCache = xlApp.ActiveWorkbook.PivotCaches.Add(XlPivotTableSourceType.xlDatabase, "rngChache1")
                                            If xlCache1 IsNot Nothing Then
                                                'create target range
                                                Dim rngTarget As Excel.Range = xlWorkSheet1.Range(xlWorkSheet1.Cells(4, 1), xlWorkSheet1.Cells(4, 1))
                                                If rngTarget IsNot Nothing Then
                                                    rngTarget.Name = "TargetRange1"
                                                    Dim xlPivotTable As Excel.PivotTable = xlCache1.CreatePivotTable(rngTarget, "PivotTable3")
                                                    If xlPivotTable IsNot Nothing Then
                                                        Dim strVal1 = rngSource1.Cells(1, 1).value
                                                        Dim strVal2 = rngSource1.Cells(1, 2).Value
                                                        'add field 1
                                                        With xlPivotTable.PivotFields(strVal1)
                                                            ' Making the bucket column the row field gives one
                                                            ' pivot row per distinct bucket, and those labels
                                                            ' are what the lookup later searches.
                                                            .Orientation = XlPivotFieldOrientation.xlRowField
                                                            .Position = 1
                                                        End With
                                                        'add field 2
                                                        With xlPivotTable.PivotFields(strVal2)
                                                            ' The constraint column is only counted, which gives
                                                            ' the pivot the data field it needs; the counts
                                                            ' themselves are not used for the match.
                                                            .Orientation = XlPivotFieldOrientation.xlDataField
                                                            .function = XlConsolidationFunction.xlCount
                                                        End With
                                                        With xlPivotTable
                                                            .InGridDropZones = True
                                                            ' Tabular layout with automatic subtotals turned off
                                                            ' for every field keeps the labels in column A as
                                                            ' plain item rows with no subtotal rows between
                                                            ' them.
                                                            .RowAxisLayout(XlLayoutRowType.xlTabularRow)
                                                            For Each fld As Excel.PivotField In xlPivotTable.PivotFields
                                                                fld.Subtotals(1) = False
                                                            Next
                                                        End With
                                                        With xlWorkSheet1
                                                            Dim rngTmp1 As Excel.Range = .Range(.Cells(3, 2), .Cells(3, 2))
                                                            If rngTmp1 IsNot Nothing Then
                                                                Dim rngTmp2 As Excel.Range = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                If rngTmp2 IsNot Nothing Then
                                                                    ' B3 gives the last row to read (filled cells in
                                                                    ' column A plus 2), and C3 gives the last column
                                                                    ' (filled cells in row 5). For example, five filled
                                                                    ' cells in column A mean rows 5 through 7 are read.
                                                                    rngTmp1.Formula = "=COUNTA(A:A)+2"
                                                                    rngTmp2.Formula = "=COUNTA(5:5)"
                                                                    rngTmp1.Calculate()
                                                                    rngTmp2.Calculate()
                                                                    ' The values come back as a 2D array of the pivot
                                                                    ' item rows from row 5 down, and they are what
                                                                    ' IsBucketInConstraints checks each bucket against.
                                                                    arrRows = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(XlRangeValueDataType.xlRangeValueDefault)
                                                                    Dim r As Object
                                                                    ' Appended rows start at lastRow + 1. With lastRow
                                                                    ' 5, the first new bucket goes to row 6.
                                                                    r = lastRow + 1
                                                                    For bucketIndex = LBound(arrBuckets) To UBound(arrBuckets)
                                                                        ' arrRows is not updated as buckets are written, so
                                                                        ' a bucket repeated in arrBuckets is appended once
                                                                        ' for each time it appears.
                                                                        If Not (IsBucketInConstraints(arrBuckets(bucketIndex), arrRows)) Then
                                                                            xlWorkSheet.Cells(r, 1) = arrBuckets(bucketIndex)
                                                                            xlWorkSheet.Cells(r, 2) = constr
                                                                            r = r + 1
                                                                        End If
                                                                    Next
                                                                    ReleaseComObject(rngTmp2)
                                                                End If
                                                                ReleaseComObject(rngTmp1)
                                                            End If
                                                        End With
                                                        ReleaseComObject(xlPivotTable)
                                                    End If
                                                    ReleaseComObject(rngTarget)
                                                End If
                                                ReleaseComObject(xlCache1)
                                            End If
                                            ReleaseComObject(rngSource1)
                                        End If
                                    Else
                                        BuildParamsConstraints(arrBuckets, constr)
                                    End If
                                End If
                                ReleaseComObject(rng)
                            End If
                        End If
                        ' The scratch sheet is cleared again once the lookup is done, so the
                        ' temporary pivot and its helper formulas do not remain.
                        xlWorkSheet1.Cells.Delete()
                        ReleaseComObject(xlWorkSheet1)
                        arrRows = Nothing
                        ' Forcing a collection after dropping the array lets the released interop
                        ' wrappers be finalized before control returns to Excel.
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If
                    ' Autofit runs even when no bucket was appended, so column widths follow
                    ' whatever the sheet now holds.
                    xlWorkSheet.Cells.EntireColumn.AutoFit()
                    ReleaseComObject(xlWorkSheet)
                End If
                ReleaseComObject(xlApp)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Add Stocks")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
End Class
