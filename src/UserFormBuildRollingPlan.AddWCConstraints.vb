' Appends constraint rows to a destination worksheet for each pairing of a bucket with a reference
' row label for which IsInConstraints returns False. It first summarises the destination sheet's
' first three columns into a pivot table on a scratch constraints sheet, with the third column
' summed by the first and second, and reads that pivot back into arrValues. It then replaces that
' pivot with a second one over the reference sheet, counting the second column by the first, and
' reads it into arrValues_B. A nested loop writes each pair that is not found, with the given
' constraint value, below the destination's existing data. The scratch sheet is emptied before,
' between and after the pivots, and when the destination has no data rows the work goes to
' BuildWCConstraints instead.
Imports Microsoft.Office.Interop

Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' arrBuckets is indexed as a one-dimensional array whose first element must be set for any
    ''' rows to be added, and constr is the value written in column C of every appended row. Any
    ''' error in the body is shown in a message box and not rethrown, so the caller gets no signal
    ''' that the method failed.
    ''' </summary>
    Public Sub AddWCConstraints(ByRef arrBuckets As Object, ByVal constr As Single)
        Try

            ' Each nested check below guards one reference, and every branch that obtains one
            ' passes it to ReleaseComObject when its block ends, innermost first.
            Dim objExcel As Excel.Application = AddinRollingPlan.CurrentInstance.ExcelApp
            If Not (objExcel Is Nothing) Then
                'Retrieve reference worksheet
                Dim objWorksheet_f As Excel.Worksheet = objExcel.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)
                ' Worksheets(name) raises an error for a name that is not in the active workbook,
                ' and the Catch block reports it, so all three sheets must exist before this
                ' method runs.
                If Not (objWorksheet_f Is Nothing) Then
                    'Retrieve destination worksheet
                    Dim objWorksheet As Excel.Worksheet = objExcel.ActiveWorkbook.Worksheets(_Worksheet_Name)
                    If Not (objWorksheet Is Nothing) Then
                        ' The third sheet is scratch space: pivots are built here only so their
                        ' values can be read back, and it is wiped again before the method ends.
                        Dim objWorksheet_constr As Excel.Worksheet = objExcel.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)
                        If Not (objWorksheet_constr Is Nothing) Then
                            Dim rowStart As Integer = 3
                            Dim colStart As Integer = 1
                            ' arrValues receives the destination pivot and arrValues_B the
                            ' reference pivot, both as 1-based two-dimensional arrays from
                            ' Range.Value.
                            Dim arrValues(,) As Object
                            Dim arrValues_B(,) As Object
                            'Clear contents
                            objWorksheet_constr.Cells.Delete(Excel.XlDirection.xlUp)
                            ' When the first bucket is Nothing, no rows are added, but the scratch
                            ' sheet is still cleared and released below.
                            If Not IsNothing(arrBuckets(0)) Then
                                'copy to constraints spreadsheet
                                With objWorksheet
                                    ' Removing any active filter first means every row is shown
                                    ' before the source range is measured and summarised.
                                    If .FilterMode Then
                                        .ShowAllData()
                                    End If

                                    Dim objRange As Excel.Range = .Range(.Cells(1, 1), .Cells(1, 1))
                                    If Not (objRange Is Nothing) Then
                                        ' Cell A1 serves as a scratch formula cell and keeps this
                                        ' formula afterwards. COUNTA(B:B)+1 gives the last data
                                        ' row when B1 is blank and column B is filled without gaps
                                        ' from its header in row 2. For example, a header in B2
                                        ' and five entries in B3:B7 count 6, so num_resource is 7.
                                        objRange.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                        ' Calculate refreshes the result even when the workbook is
                                        ' set to manual calculation, so the value read next is
                                        ' current.
                                        objRange.Calculate()
                                        Dim num_resource = objRange.Cells(1, 1).value
                                        If IsNumeric(num_resource) Then
                                            ' A value of 2 or less means nothing lies below the
                                            ' header row, so no pivot can be built and
                                            ' BuildWCConstraints takes over. A non-numeric result,
                                            ' such as an error value, skips both paths.
                                            If num_resource > 2 Then
                                                ' The source covers rows 2 to num_resource in
                                                ' columns A to C, and row 2 supplies the field
                                                ' captions used below. For example, a num_resource
                                                ' of 7 gives A2:C7.
                                                Dim rngWCs As Excel.Range = .Range(.Cells(2, 1), .Cells(CLng(num_resource), 3))
                                                If Not (rngWCs Is Nothing) Then
                                                    ' The pivot cache takes its source by this workbook
                                                    ' name, so the name must be set before
                                                    ' PivotCaches.Add is called.
                                                    rngWCs.Name = "rngChache1"
                                                    'Build pivot table
                                                    Dim objPivotCacheTable As Excel.PivotCache = objExcel.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, "rngChache1")
                                                    If Not (objPivotCacheTable Is Nothing) Then
                                                        Dim rngTarget As Excel.Range = objWorksheet_constr.Range(objWorksheet_constr.Cells(4, 1), objWorksheet_constr.Cells(4, 1))
                                                        If Not (rngTarget Is Nothing) Then
                                                            ' CreatePivotTable receives its destination by this
                                                            ' name. Placing the pivot at A4 leaves row 3 free
                                                            ' for the size formulas written after it.
                                                            rngTarget.Name = "TargetRange1"
                                                            'Create the pivot table starting in cell A4
                                                            Dim objPivotTable As Excel.PivotTable = objPivotCacheTable.CreatePivotTable("TargetRange1", "PivotTable3")
                                                            If Not (objPivotTable Is Nothing) Then

                                                                Dim rowFieldName As Object
                                                                Dim dataFieldName As Object
                                                                Dim columnFieldName As Object

                                                                '* Populate variables with the field caption names.
                                                                rowFieldName = rngWCs.Cells(1, 1).value
                                                                ' The header cells in row 2 of columns A, B and C
                                                                ' are used as pivot field names, so PivotFields must
                                                                ' find each one as a caption.
                                                                columnFieldName = rngWCs.Cells(1, 2).Value
                                                                dataFieldName = rngWCs.Cells(1, 3).value

                                                                '* First column text field.
                                                                With objPivotTable.PivotFields(rowFieldName)
                                                                    ' The values of column A become the pivot's rows.
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                    .Position = 1
                                                                End With

                                                                '* Second column as column field.
                                                                With objPivotTable.PivotFields(columnFieldName)
                                                                    ' The distinct values of column B become pivot
                                                                    ' columns, so the width of the read-back grows with
                                                                    ' them.
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlColumnField
                                                                    .Position = 1
                                                                End With

                                                                '* Sum the values in column C
                                                                With objPivotTable.PivotFields(dataFieldName)
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                    ' Column C is summed for each row and column pair.
                                                                    .function = Excel.XlConsolidationFunction.xlSum
                                                                End With

                                                                With objWorksheet_constr
                                                                    Dim objRange1 As Excel.Range = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                    If Not (objRange1 Is Nothing) Then
                                                                        Dim objRange2 As Excel.Range = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                        If Not (objRange2 Is Nothing) Then
                                                                            ' B3 and C3 hold the size of the read-back area. The
                                                                            ' bottom row is the count of non-blank cells in
                                                                            ' column A plus 2, and the right-most column is the
                                                                            ' count of non-blank cells in row 5. These cells lie
                                                                            ' outside column A and row 5, so they do not inflate
                                                                            ' either count. For example, 8 filled cells in
                                                                            ' column A and 4 in row 5 give the range A5:D10.
                                                                            objRange1.Formula = "=COUNTA(A:A)+2"
                                                                            objRange2.Formula = "=COUNTA(5:5)"
                                                                            objRange1.Calculate()
                                                                            objRange2.Calculate()
                                                                            ' arrValues is captured here, before the scratch
                                                                            ' sheet is cleared for the second pivot, and is
                                                                            ' later passed to IsInConstraints for every pair.
                                                                            arrValues = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)

                                                                            With objWorksheet_f
                                                                                ' The reference sheet's filter is cleared in the
                                                                                ' same way, so all of its rows are shown before it
                                                                                ' is measured.
                                                                                If .FilterMode Then
                                                                                    .ShowAllData()
                                                                                End If

                                                                                Dim objRange_B As Excel.Range = .Range(.Cells(1, 1), .Cells(1, 1))
                                                                                If Not (objRange_B Is Nothing) Then
                                                                                    ' The same last-row rule is applied to the reference
                                                                                    ' sheet's column B, and this sheet's A1 is also left
                                                                                    ' holding the formula.
                                                                                    objRange_B.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                                                                    objRange_B.Calculate()
                                                                                    Dim num_resource_B = objRange_B.Cells(1, 1).value
                                                                                    If IsNumeric(num_resource_B) Then
                                                                                        If num_resource_B > 2 Then
                                                                                            ' The reference source spans columns A to G, but
                                                                                            ' only its first two columns become pivot fields.
                                                                                            Dim rngWCs_B As Excel.Range = .Range(.Cells(2, 1), .Cells(CLng(num_resource_B), 7))
                                                                                            If Not (rngWCs_B Is Nothing) Then
                                                                                                ' This workbook name is separate from the first
                                                                                                ' source's name, and the second cache is built from
                                                                                                ' it.
                                                                                                rngWCs_B.Name = "rngChache"
                                                                                                'Build pivot table
                                                                                                Dim objPivotCacheTable_B As Excel.PivotCache = objExcel.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, "rngChache")
                                                                                                If Not (objPivotCacheTable_B Is Nothing) Then
                                                                                                    ' The first pivot still occupies A4, where the
                                                                                                    ' second goes, and the second reuses the name
                                                                                                    ' PivotTable3, so the sheet is emptied first. Its
                                                                                                    ' values are not lost, because they are already held
                                                                                                    ' in arrValues.
                                                                                                    objWorksheet_constr.Cells.Delete()
                                                                                                    Dim rngTarget_B As Excel.Range = objWorksheet_constr.Range(objWorksheet_constr.Cells(4, 1), objWorksheet_constr.Cells(4, 1))
                                                                                                    If Not (rngTarget_B Is Nothing) Then
                                                                                                        rngTarget_B.Name = "TargetRange"
                                                                                                        'Create the pivot table starting in cell A4
                                                                                                        Dim objPivotTable_B As Excel.PivotTable = objPivotCacheTable_B.CreatePivotTable("TargetRange", "PivotTable3")
                                                                                                        If Not (objPivotTable_B Is Nothing) Then

                                                                                                            Dim rowFieldName_B As Object
                                                                                                            Dim dataFieldName_B As Object

                                                                                                            '* Populate variables with the field caption names.
                                                                                                            rowFieldName_B = rngWCs_B.Cells(1, 1).value
                                                                                                            dataFieldName_B = rngWCs_B.Cells(1, 2).Value

                                                                                                            '* First column text field.
                                                                                                            With objPivotTable_B.PivotFields(rowFieldName_B)
                                                                                                                ' The labels in the reference sheet's first column
                                                                                                                ' become the pivot's rows, and they are the values
                                                                                                                ' the loop below pairs with each bucket.
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                                                                .Position = 1
                                                                                                            End With

                                                                                                            '* Count the values in the second column.
                                                                                                            With objPivotTable_B.PivotFields(dataFieldName_B)
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                                                                ' The second column is counted per label. The loop
                                                                                                                ' reads only the labels in the first column of the
                                                                                                                ' result.
                                                                                                                .function = Excel.XlConsolidationFunction.xlCount
                                                                                                            End With

                                                                                                            With objWorksheet_constr
                                                                                                                Dim objRange1_B As Excel.Range = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                                                                If Not (objRange1_B Is Nothing) Then
                                                                                                                    Dim objRange2_B As Excel.Range = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                                                                    If Not (objRange2_B Is Nothing) Then
                                                                                                                        ' The read-back area is sized with the same rule as
                                                                                                                        ' the first pivot, now applied to the reference
                                                                                                                        ' pivot.
                                                                                                                        objRange1_B.Formula = "=COUNTA(A:A)+2"
                                                                                                                        objRange2_B.Formula = "=COUNTA(5:5)"
                                                                                                                        objRange1_B.Calculate()
                                                                                                                        objRange2_B.Calculate()
                                                                                                                        ' The first column of arrValues_B holds the
                                                                                                                        ' reference labels in pivot order.
                                                                                                                        arrValues_B = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)
                                                                                                                        If Not (arrValues_B Is Nothing) Then
                                                                                                                            ' Range.Value returns a 1-based array here, so this
                                                                                                                            ' test passes whenever at least one row was read.
                                                                                                                            If arrValues_B.GetUpperBound(0) > 0 Then
                                                                                                                                ' New rows start directly below the destination's
                                                                                                                                ' last data row. For example, a num_resource of 7
                                                                                                                                ' puts the first appended row in row 8.
                                                                                                                                Dim r = num_resource + 1
                                                                                                                                ' Buckets form the outer loop and labels the inner
                                                                                                                                ' one. For example, 2 buckets and 3 examined labels
                                                                                                                                ' write up to 6 rows, grouped by bucket.
                                                                                                                                For k = LBound(arrBuckets) To UBound(arrBuckets)
                                                                                                                                    ' Starting one past the lower bound skips the first
                                                                                                                                    ' read-back row, which is sheet row 5. For example,
                                                                                                                                    ' with array rows 1 to 6, rows 2 to 6 are examined.
                                                                                                                                    For i = arrValues_B.GetLowerBound(0) + 1 To arrValues_B.GetUpperBound(0)
                                                                                                                                        ' Each bucket and label pair is checked against the
                                                                                                                                        ' destination's summed pivot, and a row is appended
                                                                                                                                        ' only when IsInConstraints returns False.
                                                                                                                                        If Not IsInConstraints(arrBuckets(k), arrValues_B(i, 1), arrValues) Then
                                                                                                                                            ' The bucket, label and constraint go into columns
                                                                                                                                            ' A, B and C, the same columns the first pivot
                                                                                                                                            ' summarises, so a later call sees these rows as
                                                                                                                                            ' existing data.
                                                                                                                                            objWorksheet.Cells(r, 1) = arrBuckets(k)
                                                                                                                                            objWorksheet.Cells(r, 2) = arrValues_B(i, 1)
                                                                                                                                            objWorksheet.Cells(r, 3) = constr
                                                                                                                                            ' r advances only after a write, so the appended
                                                                                                                                            ' rows stay contiguous with no blank gaps.
                                                                                                                                            r = r + 1
                                                                                                                                        End If
                                                                                                                                    Next
                                                                                                                                Next
                                                                                                                            End If
                                                                                                                        End If
                                                                                                                        ' The references are released in reverse order of
                                                                                                                        ' acquisition, starting with the innermost range
                                                                                                                        ' cell.
                                                                                                                        ReleaseComObject(objRange2_B)
                                                                                                                    End If
                                                                                                                    ReleaseComObject(objRange1_B)
                                                                                                                End If
                                                                                                            End With
                                                                                                            ReleaseComObject(objPivotTable_B)
                                                                                                        End If
                                                                                                        ReleaseComObject(rngTarget_B)
                                                                                                    End If
                                                                                                    ReleaseComObject(objPivotCacheTable_B)
                                                                                                End If
                                                                                                ReleaseComObject(rngWCs_B)
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                    ReleaseComObject(objRange_B)
                                                                                End If
                                                                            End With
                                                                            ReleaseComObject(objRange2)
                                                                        End If
                                                                        ReleaseComObject(objRange1)
                                                                    End If
                                                                End With
                                                                ReleaseComObject(objPivotTable)
                                                            End If
                                                            ReleaseComObject(rngTarget)
                                                        End If
                                                        ReleaseComObject(objPivotCacheTable)
                                                    End If
                                                    ReleaseComObject(rngWCs)
                                                End If
                                            Else
                                                ' BuildWCConstraints receives the same arguments
                                                ' when the destination has no data rows below its
                                                ' header.
                                                BuildWCConstraints(arrBuckets, constr)
                                            End If
                                        End If
                                        ' The A1 helper range is released whichever branch ran for
                                        ' num_resource.
                                        ReleaseComObject(objRange)
                                    End If
                                End With
                            End If
                            ' Emptying the sheet again removes the last pivot, so the scratch
                            ' sheet ends empty on every path that reaches this point.
                            objWorksheet_constr.Cells.Delete()
                            ReleaseComObject(objWorksheet_constr)
                            ' Dropping the arrays and then forcing a collection and waiting for
                            ' finalizers lets the runtime finalise leftover COM wrappers before
                            ' the method returns.
                            arrValues_B = Nothing
                            arrValues = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End If
                        ' AutoFit runs after any appended rows are written so the columns fit the
                        ' new values, and it runs even when nothing was added.
                        objWorksheet.Cells.EntireColumn.AutoFit()
                        ReleaseComObject(objWorksheet)
                    End If
                    ReleaseComObject(objWorksheet_f)
                End If
                ' The Excel application reference is released last, after all the worksheets taken
                ' from it.
                ReleaseComObject(objExcel)
            End If
        Catch ex As Exception
            ' The message title names the operation, and the exception ends here without being
            ' passed on.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Add Work Centers' Constraints")
            ' Collection also runs on the failure path, because references obtained before the
            ' error skip their ReleaseComObject calls.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

End Class
