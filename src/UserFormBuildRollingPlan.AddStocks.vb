' Appends to the bottom of the main sheet, for each bucket, the reference records that the stock
' rows already there do not cover. The single method runs two pivot-table passes on the scratch
' sheet held by _Worksheet_Worksheet_Name. First it pivots columns A to C of the main sheet and
' reads the result into arrStocks. Then it clears the scratch sheet, pivots the reference sheet by
' its second and third columns, and reads that into arrRecords. Each bucket is then paired with
' each record row, and IsInConstraints, given arrStocks, decides which pairs are written out; a
' main sheet with no data rows goes to BuildStocks instead.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class UserFormBuildRollingPlan
    Inherits Form

    ''' <summary>
    ''' Builds two pivot tables on the scratch sheet. The first comes from the main sheet (columns A
    ''' to C) and is read into arrStocks. The second comes from the reference sheet (columns A to G)
    ''' and is read into arrRecords. Then, for each bucket and each record that IsInConstraints
    ''' reports as not covered, it appends a row of bucket, key and value to the main sheet.
    ''' </summary>
    Public Sub Add2Stocks(ByRef arrBuckets As Object)
        ' Any error in the chain below, such as a field caption that is not found, is shown in the
        ' message box in the Catch. On that path the ReleaseComObject calls are skipped.
        Try
            Dim xlApp As Excel.Application
            Dim xlWorksheet As Excel.Worksheet
            Dim xlWorksheet_ref As Excel.Worksheet
            Dim xlWorksheet_stock As Excel.Worksheet
            Dim arrStocks(,) As Object
            Dim arrRecords(,) As Object
            Dim RowId As Integer
            Dim Row As Integer
            Dim rngResult As Excel.Range
            Dim fieldCaption1 As Object
            Dim keyCount As Object
            Dim xlRange As Excel.Range
            Dim xlRange_ref As Excel.Range
            Dim xlPivotCache As Excel.PivotCache
            Dim xlPivotCell As Excel.Range
            Dim xlPivot As Excel.PivotTable
            Dim xlPivotField As Excel.PivotField
            Dim rngResult_ref As Excel.Range
            Dim keyCount_ref As Object
            Dim fieldCaption2 As Object
            Dim fieldCaption3 As Object
            Dim xlPivotCache_pv As Excel.PivotCache
            Dim xlPivotCell_pv As Excel.Range
            Dim xlPivot_pv As Excel.PivotTable
            Dim xlPivotField_pv As Excel.PivotField

            ' Every later step hangs off this instance, so without a running Excel application
            ' nothing is read, written or cleared.
            xlApp = AddinRollingPlan.CurrentInstance.ExcelApp
            If xlApp Is Nothing = False Then
                ' Worksheets indexed by a name that is not in the active workbook raises an error
                ' rather than returning Nothing, so a missing sheet lands in the Catch.
                xlWorksheet_ref = xlApp.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)
                If xlWorksheet_ref Is Nothing = False Then
                    xlWorksheet = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                    If xlWorksheet Is Nothing = False Then
                        xlWorksheet_stock = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)
                        If xlWorksheet_stock Is Nothing = False Then
                            ' Row and RowId are set here and not read again in this method.
                            Row = 3
                            RowId = 1
                            ' Empties the scratch sheet first, so the first pivot table is
                            ' anchored on blank cells and the count formulas in B3 and C3 see
                            ' nothing left from an earlier run.
                            xlWorksheet_stock.Cells.Delete(Excel.XlDirection.xlUp)

                            ' arrBuckets must be indexable from 0; when its first element is
                            ' Nothing, none of the pivots are built and only the clean-up at the
                            ' end runs.
                            If IsNothing(arrBuckets(0)) = False Then
                                With xlWorksheet
                                    ' Clears any active filter on the main sheet before it is
                                    ' counted and pivoted.
                                    If .FilterMode Then .ShowAllData()
                                    rngResult = .Range(.Cells(1, 1), .Cells(1, 1))
                                    If rngResult Is Nothing = False Then
                                        ' A1 of the main sheet is used as a scratch cell. Row 2
                                        ' holds the headers and column B must have no gaps, so the
                                        ' count plus one is the last data row. For example, a
                                        ' header in B2 and data in B3 to B10 gives COUNTA 9 and
                                        ' keyCount 10.
                                        rngResult.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                        rngResult.Calculate()
                                        keyCount = rngResult.Cells(1, 1).value
                                        If IsNumeric(keyCount) Then
                                            ' A value of 2 means only the header row is present,
                                            ' so at least one data row is needed to build a pivot;
                                            ' otherwise the Else branch hands the buckets to
                                            ' BuildStocks.
                                            If keyCount > 2 Then
                                                ' The source is A2 to C at keyCount, so its first
                                                ' row is the header row that supplies the pivot
                                                ' field names.
                                                xlRange = .Range(.Cells(2, 1), .Cells(CLng(keyCount), 3))
                                                If xlRange Is Nothing = False Then
                                                    xlRange.Name = "rngChache1"
                                                    ' The cache reads the data through the name just
                                                    ' assigned.
                                                    xlPivotCache = xlApp.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, "rngChache1")
                                                    If xlPivotCache Is Nothing = False Then
                                                        ' A4 leaves rows 1 to 3 of the scratch sheet free;
                                                        ' B3 and C3 are later used for the formulas that
                                                        ' size the read.
                                                        xlPivotCell = xlWorksheet_stock.Range(xlWorksheet_stock.Cells(4, 1), xlWorksheet_stock.Cells(4, 1))
                                                        If xlPivotCell Is Nothing = False Then
                                                            xlPivotCell.Name = "TargetRange1"
                                                            xlPivot = xlPivotCache.CreatePivotTable(xlPivotCell,
                                                                                                   "PivotTable3")
                                                            If xlPivot Is Nothing = False Then
                                                                ' The pivot fields are looked up by these header
                                                                ' texts, so the headers in A2 and B2 must match
                                                                ' field names in the cache exactly.
                                                                fieldCaption1 = xlRange.Cells(1, 1).value
                                                                fieldCaption2 = xlRange.Cells(1, 2).Value
                                                                ' The column A values become the pivot rows, one row
                                                                ' per distinct key.
                                                                With xlPivot.PivotFields(fieldCaption1)
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                    .Position = 1
                                                                End With

                                                                ' The column B values are spread across the pivot
                                                                ' columns and also counted as the data field, so
                                                                ' each cell of arrStocks holds how many main-sheet
                                                                ' rows share that key and column value.
                                                                With xlPivot.PivotFields(fieldCaption2)
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlColumnField
                                                                    .Position = 1
                                                                End With

                                                                With xlPivot.PivotFields(fieldCaption2)
                                                                    .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                    .function = Excel.XlConsolidationFunction.xlCount
                                                                End With

                                                                With xlPivot
                                                                    ' Tabular layout puts each row field in its own
                                                                    ' column, so arrRecords column 1 holds the first row
                                                                    ' field and column 2 the second.
                                                                    .InGridDropZones = True
                                                                    .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)
                                                                    ' Subtotals(1) is the automatic subtotal. Turning it
                                                                    ' off for every field leaves only item rows between
                                                                    ' the header and the grand total, so the read rows
                                                                    ' line up with the keys.
                                                                    For Each xlPivotField In xlPivot.PivotFields()
                                                                        xlPivotField.Subtotals(1) = False
                                                                    Next
                                                                End With
                                                                With xlWorksheet_stock
                                                                    Dim rngLastRow As Excel.Range
                                                                    Dim rngLastCol As Excel.Range
                                                                    ' B3 and C3 sit above the pivot anchored at A4, so
                                                                    ' formulas placed there do not collide with the
                                                                    ' table.
                                                                    rngLastRow = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                    If rngLastRow Is Nothing = False Then
                                                                        rngLastCol = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                        If rngLastCol Is Nothing = False Then
                                                                            ' The row count comes from the non-blank cells of
                                                                            ' column A plus 2. For example, 8 filled cells in
                                                                            ' column A gives last row 10, and the read spans
                                                                            ' rows 5 to 10.
                                                                            rngLastRow.Formula = "=COUNTA(A:A)+2" 'rows calculate formula
                                                                            ' The column count is the number of filled cells in
                                                                            ' row 5, which is the first row read into arrStocks.
                                                                            rngLastCol.Formula = "=COUNTA(5:5)" 'column calculate formula
                                                                            rngLastRow.Calculate() 'calculate rows count
                                                                            rngLastCol.Calculate() 'calculate column count
                                                                            ' The two calculated values are used directly as the
                                                                            ' last row and last column. The Range value comes
                                                                            ' back as a 1-based two-dimensional array, so
                                                                            ' arrStocks row 1 is sheet row 5.
                                                                            arrStocks = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).value(Excel.XlRangeValueDataType.xlRangeValueDefault)

                                                                            With xlWorksheet_ref
                                                                                If .FilterMode Then .ShowAllData()
                                                                                ' The same A1 counting rule as on the main sheet
                                                                                ' applies to the reference sheet: headers in row 2,
                                                                                ' column B without gaps, and the result is its last
                                                                                ' data row.
                                                                                rngResult_ref = .Range(.Cells(1, 1), .Cells(1, 1))
                                                                                If rngResult_ref Is Nothing = False Then
                                                                                    rngResult_ref.Cells(1, 1).Formula = "=COUNTA(B:B)+1"
                                                                                    rngResult_ref.Calculate()
                                                                                    keyCount_ref = rngResult_ref.Cells(1, 1).value
                                                                                    If IsNumeric(keyCount_ref) Then
                                                                                        ' As on the main sheet, a value of 2 or less means
                                                                                        ' there are no data rows; here nothing is added and
                                                                                        ' the method goes straight to clean-up.
                                                                                        If keyCount_ref > 2 Then
                                                                                            ' The reference source spans seven columns, but only
                                                                                            ' its second and third columns become pivot fields.
                                                                                            xlRange_ref = .Range(.Cells(2, 1), .Cells(CLng(keyCount_ref), 7))
                                                                                            If xlRange_ref Is Nothing = False Then
                                                                                                xlRange_ref.Name = "rngChache"
                                                                                                ' This cache is given the Range object itself, so
                                                                                                ' unlike the first cache it does not depend on the
                                                                                                ' name assigned just above.
                                                                                                xlPivotCache_pv = xlApp.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, xlRange_ref)
                                                                                                If xlPivotCache_pv Is Nothing = False Then
                                                                                                    ' Deletes the first pivot table, which is already
                                                                                                    ' copied into arrStocks. This frees anchor cell A4
                                                                                                    ' and the name "PivotTable3" for the second table.
                                                                                                    xlWorksheet_stock.Cells.Delete()
                                                                                                    xlPivotCell_pv = xlWorksheet_stock.Range(xlWorksheet_stock.Cells(4, 1), xlWorksheet_stock.Cells(4, 1))
                                                                                                    If xlPivotCell_pv Is Nothing = False Then
                                                                                                        xlPivotCell_pv.Name = "TargetRange"
                                                                                                        ' The destination is passed as the name
                                                                                                        ' "TargetRange", which must be on A4 of the scratch
                                                                                                        ' sheet at this point.
                                                                                                        xlPivot_pv = xlPivotCache_pv.CreatePivotTable("TargetRange",
                                                                                                                                               "PivotTable3")
                                                                                                        If xlPivot_pv Is Nothing = False Then
                                                                                                            ' Reuses fieldCaption2, dropping the main sheet
                                                                                                            ' header it held before.
                                                                                                            fieldCaption2 = xlRange_ref.Cells(1, 2).value 'rows field
                                                                                                            ' The header in the reference sheet's third column
                                                                                                            ' becomes the inner row field, so arrRecords column
                                                                                                            ' 2 holds its values.
                                                                                                            fieldCaption3 = xlRange_ref.Cells(1, 3).Value

                                                                                                            ' Column B keys of the reference sheet form the
                                                                                                            ' outer row field, so arrRecords column 1 holds the
                                                                                                            ' key that IsInConstraints checks and that is
                                                                                                            ' written to the main sheet.
                                                                                                            With xlPivot_pv.PivotFields(fieldCaption2)
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                                                                .Position = 1
                                                                                                            End With

                                                                                                            With xlPivot_pv.PivotFields(fieldCaption3)
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                                                                .Position = 2
                                                                                                            End With


                                                                                                            ' The outer field is also counted as the data field,
                                                                                                            ' so a third column of counts follows the two
                                                                                                            ' row-field columns.
                                                                                                            With xlPivot_pv.PivotFields(fieldCaption2)
                                                                                                                .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                                                                .function = Excel.XlConsolidationFunction.xlCount
                                                                                                            End With


                                                                                                            With xlPivot_pv
                                                                                                                .InGridDropZones = True
                                                                                                                ' Tabular layout with subtotals off gives one sheet
                                                                                                                ' row per key and value pair, and each pair becomes
                                                                                                                ' one candidate row.
                                                                                                                .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)
                                                                                                                For Each xlPivotField_pv In xlPivot_pv.PivotFields()
                                                                                                                    xlPivotField_pv.Subtotals(1) = False
                                                                                                                Next
                                                                                                            End With


                                                                                                            With xlWorksheet_stock
                                                                                                                Dim rngLastRow_pv As Excel.Range
                                                                                                                Dim rngLastCol_pv As Excel.Range
                                                                                                                ' The same B3 and C3 cells are reused; they were
                                                                                                                ' cleared together with the first pivot table.
                                                                                                                rngLastRow_pv = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                                                                If rngLastRow_pv Is Nothing = False Then
                                                                                                                    rngLastCol_pv = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                                                                    If rngLastCol_pv Is Nothing = False Then
                                                                                                                        ' Column B shows the inner field on every pivot row
                                                                                                                        ' (column A a key only on its first row), so its
                                                                                                                        ' count from row 6 plus 5 is the last row read and
                                                                                                                        ' the grand-total row is left out.
                                                                                                                        rngLastRow_pv.Formula = "=COUNTA(B6:B" & .Rows.Count & ")+5" 'rows
                                                                                                                        ' The width again comes from row 5, the header row
                                                                                                                        ' of the second pivot table.
                                                                                                                        rngLastCol_pv.Formula = "=COUNTA(5:5)"  'columns
                                                                                                                        rngLastRow_pv.Calculate()
                                                                                                                        rngLastCol_pv.Calculate()

                                                                                                                        ' arrRecords row 1 is the pivot header row on sheet
                                                                                                                        ' row 5, so record data starts at array row 2.
                                                                                                                        arrRecords = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).value(Excel.XlRangeValueDataType.xlRangeValueDefault)

                                                                                                                        If arrRecords Is Nothing = False Then
                                                                                                                            If arrRecords.GetUpperBound(0) > 0 Then
                                                                                                                                Dim startPosition As Object
                                                                                                                                ' keyCount is still the last data row of the main
                                                                                                                                ' sheet, so appending starts on the first row below
                                                                                                                                ' it. For example, keyCount 10 gives a first write
                                                                                                                                ' to row 11.
                                                                                                                                startPosition = keyCount + 1
                                                                                                                                Dim i As Integer

                                                                                                                                ' Every bucket is tried against every record row, so
                                                                                                                                ' one record can be appended several times, once for
                                                                                                                                ' each bucket it is missing from.
                                                                                                                                For i = LBound(arrBuckets) To UBound(arrBuckets)
                                                                                                                                    Dim j As Integer
                                                                                                                                    ' The loop starts one row past the lower bound to
                                                                                                                                    ' skip the pivot header row.
                                                                                                                                    For j = arrRecords.GetLowerBound(0) + 1 To arrRecords.GetUpperBound(0)
                                                                                                                                        ' A blank key cell is a later row of the key above,
                                                                                                                                        ' so it takes that key.
                                                                                                                                        If IsNothing(arrRecords(j, 1)) Then arrRecords(j, 1) = arrRecords(j - 1, 1)
                                                                                                                                        ' The decision comes entirely from IsInConstraints,
                                                                                                                                        ' given the bucket, the record key and the first
                                                                                                                                        ' pivot copied into arrStocks; only a False result
                                                                                                                                        ' adds a row.
                                                                                                                                        If IsInConstraints(arrBuckets(i), arrRecords(j, 1), arrStocks) = False Then
                                                                                                                                            ' The bucket goes in column A, matching column A of
                                                                                                                                            ' the main sheet that the first pivot used as its
                                                                                                                                            ' row field.
                                                                                                                                            xlWorksheet.Cells(startPosition, 1) = arrBuckets(i)
                                                                                                                                            ' A blank key was taken from the row above, so the
                                                                                                                                            ' marker holding the row number in place of the key,
                                                                                                                                            ' e.g. "---Err-15", is not reached.
                                                                                                                                            If Not IsNothing(arrRecords(j, 1)) Then
                                                                                                                                                xlWorksheet.Cells(startPosition, 2) = arrRecords(j, 1)
                                                                                                                                            Else
                                                                                                                                                xlWorksheet.Cells(startPosition, 2) = "---Err-" & startPosition
                                                                                                                                            End If
                                                                                                                                            ' The inner row value goes in column C; the count
                                                                                                                                            ' column of arrRecords is not written.
                                                                                                                                            xlWorksheet.Cells(startPosition, 3) = arrRecords(j, 2)
                                                                                                                                            ' Moves to the next empty row, so the appended rows
                                                                                                                                            ' stay contiguous across all buckets and records.
                                                                                                                                            startPosition += 1
                                                                                                                                        End If
                                                                                                                                    Next
                                                                                                                                Next

                                                                                                                            End If
                                                                                                                        End If
                                                                                                                        ' Each ReleaseComObject call sits inside the same If
                                                                                                                        ' that obtained its object, so an object is released
                                                                                                                        ' only after it was actually obtained, in the
                                                                                                                        ' reverse order of acquisition.
                                                                                                                        ReleaseComObject(rngLastCol_pv)
                                                                                                                    End If

                                                                                                                    ReleaseComObject(rngLastRow_pv)

                                                                                                                End If
                                                                                                            End With

                                                                                                            ReleaseComObject(xlPivot_pv)
                                                                                                        End If

                                                                                                        ReleaseComObject(xlPivotCell_pv)
                                                                                                    End If

                                                                                                    ReleaseComObject(xlPivotCache_pv)
                                                                                                End If

                                                                                                ReleaseComObject(xlRange_ref)
                                                                                            End If
                                                                                        End If
                                                                                    End If

                                                                                    ReleaseComObject(rngResult_ref)
                                                                                End If
                                                                            End With

                                                                            ReleaseComObject(rngLastCol)
                                                                        End If

                                                                        ReleaseComObject(rngLastRow)
                                                                    End If
                                                                End With

                                                                ReleaseComObject(xlPivot)
                                                            End If

                                                            ReleaseComObject(xlPivotCell)
                                                        End If

                                                        ReleaseComObject(xlPivotCache)
                                                    End If

                                                    ReleaseComObject(xlRange)
                                                End If
                                            Else
                                                ' A numeric keyCount of 2 or less means the main
                                                ' sheet has no data rows to pivot, so the buckets
                                                ' are handed to BuildStocks.
                                                BuildStocks(arrBuckets)
                                            End If
                                        End If

                                        ReleaseComObject(rngResult)

                                    End If
                                End With
                            End If

                            ' Clears the scratch sheet again, removing the second pivot table and
                            ' the count formulas, so nothing is left on it after the method
                            ' returns.
                            xlWorksheet_stock.Cells.Delete()
                            ReleaseComObject(xlWorksheet_stock)
                            ' The arrays are dropped and a collection is forced with a wait for
                            ' finalizers, so the runtime wrappers for Excel objects that were not
                            ' released explicitly are finalized now rather than later.
                            arrRecords = Nothing
                            arrStocks = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()
                        End If

                        ' The main sheet's columns are autofitted even when the scratch sheet was
                        ' not found, so this also runs on the paths that added nothing.
                        xlWorksheet.Cells.EntireColumn.AutoFit()
                        ReleaseComObject(xlWorksheet)
                    End If

                    ReleaseComObject(xlWorksheet_ref)
                End If

                ReleaseComObject(xlApp)
            End If

        Catch ex As Exception
            ' The exception text is shown under the "Add Stocks" title; execution then continues
            ' after the Try, and nothing is retried.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Add Stocks")
            ' On this path the forced collection is the only clean-up of the Excel objects
            ' obtained before the error.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try


    End Sub

End Class
