' Builds a parameter table on the worksheet named by _Worksheet_Name. For every entry in the
' bucket array, it writes one row per distinct combination of values in the second and third
' columns of the reference sheet. Those combinations come from a temporary pivot table that is
' built over the reference sheet on the scratch sheet named by _Worksheet_Worksheet_Name and read
' back into an array, after which the scratch sheet is emptied. Excel objects come from the
' add-in's shared application instance. Each one is passed to ReleaseComObject as its block
' closes, and garbage collection is then forced. Any exception is shown in a message box rather
' than passed to the caller.
Imports EXCEL = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' arrBuckets is walked from LBound to UBound, and its element 0 must exist. When that element
    ''' is Nothing, no rows are written, but the scratch sheet is still cleared and the output
    ''' columns are still autofitted. The array is only read here, although it is passed ByRef.
    ''' </summary>
    Sub BuildParams(ByRef arrBuckets As Object)
        Try
            Dim xlApp As EXCEL.Application
            ' Every later object is reached through this application, so when it is Nothing the
            ' method does nothing.
            xlApp = AddinRollingPlan.CurrentInstance.ExcelApp
            If Not xlApp Is Nothing Then
                Dim xlRefWorksheet As EXCEL.Worksheet
                ' Three sheets of the active workbook are looked up through the name fields. The
                ' reference sheet supplies the source data, the _Worksheet_Name sheet receives the
                ' output, and the _Worksheet_Worksheet_Name sheet holds the temporary pivot table.
                xlRefWorksheet = xlApp.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)
                If Not xlRefWorksheet Is Nothing Then
                    Dim xlWorksheet As EXCEL.Worksheet
                    xlWorksheet = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                    If Not xlWorksheet Is Nothing Then
                        Dim xlTempWorksheet As EXCEL.Worksheet
                        Dim val As Object
                        Dim xlRangeLastRow As EXCEL.Range
                        Dim arrPivotRows As Object(,)
                        Dim measRow As Integer
                        Dim measColumn As Integer

                        xlTempWorksheet = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)
                        If Not xlTempWorksheet Is Nothing Then
                            Dim xlRangeCache As EXCEL.Range
                            Dim xlTargetRange As EXCEL.Range
                            Dim xlSURange As EXCEL.Range
                            Dim xlSARange As EXCEL.Range
                            Dim xlPCache As EXCEL.PivotCache
                            Dim xlPTAllocation As EXCEL.PivotTable
                            Dim pivotFieldSU As Object
                            Dim pivotFieldBucket As Object
                            Dim pivotFieldSA As Object
                            Dim rowFieldName1 As Object
                            Dim cntOfCal As Integer
                            Dim rowFieldName2 As Object
                            Dim cntBucket As Integer
                            Dim cntSubCal As Integer

                            ' Output starts at row 3 of the target sheet. With measColumn at 1,
                            ' the outer item goes to column B and the inner item to column C,
                            ' leaving column A for the bucket.
                            measRow = 3
                            measColumn = 1
                            ' The scratch sheet is emptied first so that a pivot table or helper
                            ' formulas left from an earlier run cannot clash with the new table at
                            ' A4 or the counts in B3 and C3.
                            xlTempWorksheet.Cells.Delete(EXCEL.XlDirection.xlUp)
                            If Not IsNothing(arrBuckets(0)) Then

                                ' Any active AutoFilter on the output and reference sheets is
                                ' cleared before their cells are counted and written.
                                If xlWorksheet.FilterMode Then
                                    xlWorksheet.ShowAllData()
                                End If

                                If xlRefWorksheet.FilterMode Then
                                    xlRefWorksheet.ShowAllData()
                                End If

                                ' A1 of the reference sheet serves as a scratch cell. Its formula
                                ' counts the non-empty cells in column B and adds one, which gives
                                ' the last used row when the header is in B2 and the data runs
                                ' down from there without gaps. The formula stays in A1 afterward,
                                ' which is why the source range starts at row 2.
                                xlRangeLastRow = xlRefWorksheet.Range(xlRefWorksheet.Cells(1, 1), xlRefWorksheet.Cells(1, 1))
                                If Not xlRangeLastRow Is Nothing Then
                                    'find last record
                                    xlRangeLastRow.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                    ' Calculate makes the value current even when the workbook is
                                    ' in manual calculation mode.
                                    xlRangeLastRow.Calculate()
                                    val = xlRangeLastRow.Cells(1, 1).value

                                    ' val must exceed 2, which means at least one data row under
                                    ' the header in row 2. Example: a header in B2 and data in
                                    ' B3:B6 give a COUNTA of 5, so val is 6 and the source range
                                    ' becomes A2:G6.
                                    If IsNumeric(val) AndAlso val > 2 Then

                                        ' The source is always seven columns wide, A through G,
                                        ' and its first row (row 2) is the header row that
                                        ' supplies the pivot field names.
                                        xlRangeCache = xlRefWorksheet.Range(xlRefWorksheet.Cells(2, 1), xlRefWorksheet.Cells(CLng(val), 7))
                                        If Not xlRangeCache Is Nothing Then
                                            'name of created range for our pivotcache
                                            xlRangeCache.Name = "rngChache"

                                            ' The pivot cache takes the workbook name rngChache as
                                            ' its source, so that name must be assigned before
                                            ' this call.
                                            xlPCache = xlApp.ActiveWorkbook.PivotCaches().Add(EXCEL.XlPivotTableSourceType.xlDatabase, "rngChache")

                                            If Not xlPCache Is Nothing Then
                                                ' The pivot table is anchored at A4 of the scratch
                                                ' sheet. The read-back below relies on this
                                                ' placement, with headers in row 5 and data from row
                                                ' 6.
                                                xlTargetRange = xlTempWorksheet.Range(xlTempWorksheet.Cells(4, 1), xlTempWorksheet.Cells(4, 1))
                                                If Not xlTargetRange Is Nothing Then
                                                    xlTargetRange.Name = "TargetRange"
                                                    'Create PivotTables
                                                    xlPTAllocation = xlPCache.CreatePivotTable("TargetRange", "PivotTable3")

                                                    If Not xlPTAllocation Is Nothing Then
                                                        ' The field names are the header texts in B2 and C2
                                                        ' of the reference sheet, the second and third
                                                        ' columns of the source range.
                                                        rowFieldName1 = xlRangeCache.Cells(1, 2).value
                                                        rowFieldName2 = xlRangeCache.Cells(1, 3).Value

                                                        'definte Filed formatt data
                                                        pivotFieldSU = xlPTAllocation.PivotFields(rowFieldName1)
                                                        ' The column B field becomes the outer row field and
                                                        ' the column C field the inner one, so the pivot
                                                        ' lists each distinct pair of their values once.
                                                        With pivotFieldSU
                                                            .Orientation = EXCEL.XlPivotFieldOrientation.xlRowField
                                                            .Position = 1
                                                        End With
                                                        pivotFieldBucket = xlPTAllocation.PivotFields(rowFieldName2)
                                                        With pivotFieldBucket
                                                            .Orientation = EXCEL.XlPivotFieldOrientation.xlRowField
                                                            .Position = 2
                                                        End With

                                                        ' The column B field is also added as a count data
                                                        ' field, which gives the table a value column. Those
                                                        ' counts are not copied to the target sheet.
                                                        pivotFieldSA = xlPTAllocation.PivotFields(rowFieldName1)
                                                        With pivotFieldSA
                                                            .Orientation = EXCEL.XlPivotFieldOrientation.xlDataField
                                                            .function = EXCEL.XlConsolidationFunction.xlCount
                                                        End With

                                                        With xlPTAllocation
                                                            ' Classic drop zones with tabular layout put each
                                                            ' row field in its own column, the outer field in
                                                            ' column A and the inner field in column B. The
                                                            ' array indexes below depend on this.
                                                            .InGridDropZones = True
                                                            .RowAxisLayout(EXCEL.XlLayoutRowType.xlTabularRow)
                                                        End With

                                                        ' Turning off automatic subtotals for every field
                                                        ' keeps subtotal rows out of the block, so each data
                                                        ' row holds a plain pair of items.
                                                        For Each xlPivotField As EXCEL.PivotField In xlPTAllocation.PivotFields
                                                            xlPivotField.Subtotals(1) = False
                                                        Next

                                                        'get range of data from pivot table and place into target sheet
                                                        With xlTempWorksheet
                                                            ' B3 and C3 are helper cells above the pivot table.
                                                            ' Both are calculated before the read so that their
                                                            ' values can size the range taken on the next step.
                                                            xlSURange = .Range(.Cells(3, 2), .Cells(3, 2))
                                                            If Not xlSURange Is Nothing Then
                                                                xlSARange = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                If Not xlSARange Is Nothing Then
                                                                    ' B3 and C3 hold the last row and last column of the
                                                                    ' block read below; C3 is the number of filled cells
                                                                    ' in row 5. B3 counts the pivot rows from row 6 in
                                                                    ' column B, where the inner field shows on every row
                                                                    ' (column A shows an item only on its first row).
                                                                    xlSURange.Formula = "=COUNTA(B6:B" & .Rows.Count & ")+5"
                                                                    xlSARange.Formula = "=COUNTA(5:5)"
                                                                    xlSURange.Calculate()
                                                                    xlSARange.Calculate()

                                                                    ' The block runs from A5 to the row given by B3 and
                                                                    ' the column given by C3. It comes back as a 1-based
                                                                    ' two-dimensional array whose first row is the pivot
                                                                    ' header row. Example: pivot rows in B6:B8 give B3 =
                                                                    ' 8, and three headings in row 5 give C3 = 3, so
                                                                    ' A5:C8 is read into a 4 by 3 array.
                                                                    arrPivotRows = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(EXCEL.XlRangeValueDataType.xlRangeValueDefault)

                                                                    'list is not empty
                                                                    If Not arrPivotRows Is Nothing AndAlso _
                                                                       arrPivotRows.GetUpperBound(0) > 0 Then

                                                                        ' cntOfCal is the target row and keeps climbing
                                                                        ' across all buckets, so each bucket's block follows
                                                                        ' the previous one instead of overwriting it.
                                                                        cntOfCal = measRow

                                                                        ' Each bucket repeats the full pivot list. With 2
                                                                        ' buckets and 3 pivot rows, 6 rows are written, to
                                                                        ' rows 3 through 8 of the target sheet.
                                                                        For cntBucket = LBound(arrBuckets) To UBound(arrBuckets)

                                                                            ' Starting one past the lower bound skips the header
                                                                            ' row that came from row 5.
                                                                            For cntSubCal = arrPivotRows.GetLowerBound(0) + 1 To arrPivotRows.GetUpperBound(0)

                                                                                ' The bucket value is written to column A on every
                                                                                ' row of its block.
                                                                                xlWorksheet.Cells(cntOfCal, 1) = arrBuckets(cntBucket)

                                                                                ' A blank item cell is a later row of the item above,
                                                                                ' so it takes that item. The marker carrying the
                                                                                ' target row, e.g. "---Err-7" for row 7, is then not
                                                                                ' reached.
                                                                                If IsNothing(arrPivotRows(cntSubCal, 1)) Then arrPivotRows(cntSubCal, 1) = arrPivotRows(cntSubCal - 1, 1)
                                                                                If Not IsNothing(arrPivotRows(cntSubCal, 1)) Then
                                                                                    xlWorksheet.Cells(cntOfCal, measColumn + 1) = arrPivotRows(cntSubCal, 1)
                                                                                Else
                                                                                    xlWorksheet.Cells(cntOfCal, measColumn + 1) = "---Err-" + CStr(cntOfCal)
                                                                                End If
                                                                                ' Column C receives the inner item from the pivot's
                                                                                ' second column.
                                                                                xlWorksheet.Cells(cntOfCal, measColumn + 2) = arrPivotRows(cntSubCal, 2)

                                                                                cntOfCal = cntOfCal + 1
                                                                            Next
                                                                        Next
                                                                    End If

                                                                    ' COM objects are passed to ReleaseComObject in the
                                                                    ' reverse order of their acquisition, as each
                                                                    ' Nothing-check block closes.
                                                                    ReleaseComObject(xlSARange)
                                                                End If

                                                                ReleaseComObject(xlSURange)
                                                            End If
                                                        End With

                                                        ReleaseComObject(xlPTAllocation)
                                                    End If

                                                    ReleaseComObject(xlTargetRange)
                                                End If

                                                ReleaseComObject(xlPCache)
                                            End If

                                            ReleaseComObject(xlRangeCache)
                                        End If
                                    End If

                                    ReleaseComObject(xlRangeLastRow)
                                End If
                            End If

                            ' Clearing every cell of the scratch sheet removes the contents placed
                            ' there, including the pivot table at A4 and the B3 and C3 helpers.
                            xlTempWorksheet.Cells.Delete()

                            ReleaseComObject(xlTempWorksheet)
                            arrPivotRows = Nothing

                            ' The forced collection and the wait for finalizers let runtime
                            ' wrappers that were never passed to ReleaseComObject, such as the
                            ' pivot field objects, be finalized now.
                            GC.Collect()
                            GC.WaitForPendingFinalizers()

                        End If

                        ' Autofit runs whenever the output sheet was found, even if no rows were
                        ' written to it.
                        xlWorksheet.Cells.EntireColumn.AutoFit()

                        ReleaseComObject(xlWorksheet)

                    End If

                    ReleaseComObject(xlRefWorksheet)

                End If

                ReleaseComObject(xlApp)

            End If

        Catch ex As Exception
            ' Any failure ends up here, including a sheet name that does not exist in the
            ' workbook, since the Worksheets lookup throws for an unknown name. The message is
            ' shown and a collection is forced, and nothing is rethrown.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Param Template")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

End Class
