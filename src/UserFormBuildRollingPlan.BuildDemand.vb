' Builds a demand template on the supply sheet by summarising the records sheet through a
' temporary pivot table and repeating each summarised row once per bucket. It also offers two
' lookups over a constraint grid whose first row holds headers and whose first column holds bucket
' IDs. BuildDemand counts the records with a COUNTA formula, names that range, pivots it onto the
' scratch demand sheet, reads the flat pivot back as an array, writes the rows to the supply sheet
' from row 3, and then empties the scratch sheet. Excel objects are taken in nested order and
' released in reverse, followed by a forced garbage collection. Each method catches its own
' exceptions and shows them in a message box instead of rethrowing.
Imports Excel = Microsoft.Office.Interop.Excel
Imports Newtonsoft.Json
Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

   
    ''' <summary>
    ''' Returns True only when the column whose row-1 header equals wcName has a value above zero on
    ''' the row whose column-1 ID equals BucketID. constrArr is read as a 1-based grid, as from a
    ''' range's Value. A Nothing grid, no matching header or no matching row all give False.
    ''' </summary>
    Private Function IsInConstraints(ByVal BucketID As Object, ByVal wcName As Object, ByRef constrArr As Object) As Boolean
        Dim i, j As Object
        Dim headerName As String
        Dim BucketId_str As String
        Dim found As Boolean
        Dim wcEntry_0, wcEntry_1, lb, ub As Object

        Try
            found = False
            BucketId_str = ""
            headerName = ""

            If Not constrArr Is Nothing Then

                wcEntry_0 = constrArr.GetLowerBound(1)
                wcEntry_1 = constrArr.GetUpperBound(1)
                ' The first and last columns are skipped, so a header in either of them never
                ' matches. Column 1 holds the bucket IDs.
                For i = constrArr.GetLowerBound(1) + 1 To constrArr.GetUpperBound(1) - 1

                    If Not IsNothing(constrArr(1, i)) Then

                        ' Numeric headers are turned into whole-number text so that a cell holding
                        ' 12.0 compares as "12". CLng also rounds, so 12.6 would become "13".
                        If IsNumeric(constrArr(1, i)) Then
                            headerName = CStr(CLng(constrArr(1, i)))

                        Else
                            headerName = CStr(constrArr(1, i))
                        End If

                        If headerName = wcName Then

                            'Count number of columns ("Group 01,...) in contraints area 
                            lb = constrArr.GetLowerBound(0)
                            ub = constrArr.GetUpperBound(0)


                            ' The scan starts on the row after the header row and checks every
                            ' bucket row in the matched column.
                            For j = constrArr.GetLowerBound(0) + 1 To constrArr.GetUpperBound(0)  'Vendor, LongName, Group1, ....

                                If Not IsNothing(constrArr(j, 1)) Then

                                    If IsNumeric(constrArr(j, 1)) Then
                                        BucketId_str = CStr(CLng(constrArr(j, 1)))
                                    Else
                                        BucketId_str = CStr(constrArr(j, 1))
                                    End If


                                    ' Bucket IDs are made into text the same way as the headers,
                                    ' so a numeric ID cell matches its text form.
                                    If BucketId_str = BucketID Then
                                        If Not IsNothing(constrArr(j, i)) Then
                                            ' Only a strictly positive value counts, so zero or a
                                            ' blank cell leaves found False. Text that cannot be
                                            ' compared with a number throws, and the Catch then
                                            ' returns False.
                                            If constrArr(j, i) > 0 Then
                                                found = True
                                                Exit For
                                            End If
                                        End If

                                    End If


                                End If

                            Next


                            ' Leaves the column loop after the first matching header whether or
                            ' not a value was found. A later duplicate header is never checked.
                            Exit For  'for i guaranteed only one header per constraint
                        End If
                    End If

                Next
            End If

            IsInConstraints = found


        Catch ex As Exception
            ' Any failure is shown to the user and reported as "not in constraints" rather than
            ' passed to the caller.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Add Constraints")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns True when any row below the header row has BucketID in column 1, using the same
    ''' whole-number text form as IsInConstraints. Unlike that method it has no Nothing guard. A
    ''' Nothing grid fails on the bound lookup and ends in the Catch, which returns False.
    ''' </summary>
    Private Function IsBucketInConstraints(ByVal BucketID As Object, ByRef constrArr As Object) As Boolean
        Dim i As Object
        Dim BucketId_str As String
        Dim found As Boolean

        Try
            found = False

            BucketId_str = ""


            For i = constrArr.GetLowerBound(0) + 1 To constrArr.GetUpperBound(0)
                If Not IsNothing(constrArr(i, 1)) Then

                    ' For example, an ID cell of 7.0 becomes "7", so it matches a BucketID of "7".
                    If IsNumeric(constrArr(i, 1)) Then
                        BucketId_str = CStr(CLng(constrArr(i, 1)))
                    Else
                        BucketId_str = CStr(constrArr(i, 1))
                    End If


                    If BucketId_str = BucketID Then
                        found = True
                        Exit For
                    End If

                End If

            Next

            IsBucketInConstraints = found

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Add Constraints")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the supply sheet with one row per bucket and per pivot row: the bucket in column 1,
    ''' the region in column 2, the order in column 3, and constr in column 5. Column 4 is not
    ''' written.
    ''' </summary>
    Public Sub BuildDemand(ByRef arrBuckets As Object, ByVal constr As Single)
        Dim objXL As Excel.Application = Nothing
        Dim objWB As Excel.Workbook = Nothing
        Dim wsDemand As Excel.Worksheet = Nothing
        Dim wsSupply As Excel.Worksheet = Nothing
        Dim wsCjandADJ As Excel.Worksheet = Nothing
        Dim wsDemandRecords As Excel.Worksheet = Nothing
        Dim wsAdj As Excel.Worksheet = Nothing

        Dim Supply_lastRow As Object
        Dim demand_lastCol As Long
        Dim rngLastRowInDemand As Excel.Range = Nothing
        Dim rngLastColInDemand As Excel.Range = Nothing

        Dim rngLastRowInSupply As Excel.Range = Nothing
        Dim rngSupplyTable As Excel.Range = Nothing

        Dim rngDemandTargetCell As Excel.Range = Nothing
        Dim pvtTable As Excel.PivotTable = Nothing
        Dim objPivotCache As Excel.PivotCache = Nothing

        Dim rngCJplusAdjColumnNames As Excel.Range = Nothing

        Dim pivotfield As Excel.PivotField

        Dim arrNewDemandData As Object(,)
        Dim newDemand_lastRow, nOfdate_Cols As Long
        Dim newDemand_date_col As Object, newDemand_row As Integer
        Dim constraintColStr As String
        Dim rngDemand_lastRow, rngDemand_lastCol As Excel.Range
        Dim thesePivotFields As Object
        Dim demand_last_row, i, j As Integer
        Dim constr_Start_Col_index_minusOne As Integer
        Try


            ' Each sheet below is fetched only when the one before it exists, and each is released
            ' in reverse order at the end of its own block.
            objXL = AddinRollingPlan.CurrentInstance.ExcelApp

            If Not objXL Is Nothing Then
                wsDemandRecords = objXL.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)

                If Not wsDemandRecords Is Nothing Then

                    wsSupply = objXL.ActiveWorkbook.Worksheets(_Worksheet_Name)

                    If Not wsSupply Is Nothing Then

                        wsDemand = objXL.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)

                        If Not wsDemand Is Nothing Then
                            ' Output rows start on row 3 of the supply sheet.
                            demand_last_row = 3
                            constr_Start_Col_index_minusOne = 1


                            ' Empties the scratch sheet so that no earlier pivot or formula is in
                            ' the way of the new pivot at A4.
                            wsDemand.Cells.Delete(Excel.XlDirection.xlUp)


                            ' With no first bucket nothing is built, though the scratch sheet is
                            ' still cleared and the supply columns autofitted below. An empty
                            ' bucket array fails on this index and ends in the Catch.
                            If Not IsNothing(arrBuckets(0)) Then

                                wsCjandADJ = wsSupply

                                ' ShowAllData is called only when a filter is active, so that
                                ' hidden rows are neither skipped by COUNTA nor left out of the
                                ' pivot source.
                                If wsCjandADJ.FilterMode = True Then
                                    wsCjandADJ.ShowAllData()
                                End If


                                wsAdj = wsDemandRecords
                                If wsAdj.FilterMode = True Then
                                    wsAdj.ShowAllData()
                                End If

                                ' A1 of the records sheet lies outside both column B, which the
                                ' formula counts, and the A2:G table below, so the helper formula
                                ' does not count or pivot itself. The formula stays in A1
                                ' afterwards.
                                rngLastRowInSupply = wsAdj.Range(wsAdj.Cells(1, 1), wsAdj.Cells(1, 1))

                                If Not rngLastRowInSupply Is Nothing Then

                                    ' The table's header sits in row 2, so the last row is the
                                    ' non-blank count of column B plus the empty row 1. For
                                    ' example, a header plus 10 records in B2:B12 gives 11 + 1 =
                                    ' 12.
                                    rngLastRowInSupply.Cells(1, 1).Formula = "=COUNTA(B:B)+1"

                                    rngLastRowInSupply.Calculate()

                                    Supply_lastRow = rngLastRowInSupply.Cells(1, 1).value

                                    If IsNumeric(Supply_lastRow) Then
                                        ' A value above 2 means at least one record lies below the
                                        ' header row.
                                        If Supply_lastRow > 2 Then


                                            ' The pivot source is columns A to G, from the header
                                            ' row down to the computed last row.
                                            rngSupplyTable = wsAdj.Range(wsAdj.Cells(2, 1), wsAdj.Cells(CLng(Supply_lastRow), 7))
                                            If Not rngSupplyTable Is Nothing Then

                                                ' The range is named so that the pivot cache can
                                                ' take the name as its source.
                                                rngSupplyTable.Name = "rngChache"

                                                objPivotCache = objXL.ActiveWorkbook.PivotCaches.Add(Excel.XlPivotTableSourceType.xlDatabase, "rngChache")

                                                If Not objPivotCache Is Nothing Then
                                                    ' The pivot is placed at A4, which leaves rows 1 to
                                                    ' 3 free for the count formulas written into B3 and
                                                    ' C3 below.
                                                    rngDemandTargetCell = wsDemand.Range(wsDemand.Cells(4, 1), wsDemand.Cells(4, 1))

                                                    If Not rngDemandTargetCell Is Nothing Then

                                                        rngDemandTargetCell.Name = "TargetRange"

                                                        pvtTable = objPivotCache.CreatePivotTable("TargetRange", "PivotTable3")
                                                        If Not pvtTable Is Nothing Then


                                                            ' Set the rowfieldss
                                                            Dim rowFieldName1 = rngSupplyTable.Cells(1, 2).value
                                                            Dim rowFieldName2 = rngSupplyTable.Cells(1, 3).Value

                                                            ' The source headers in columns B and C become the
                                                            ' first and second row fields, in that order. They
                                                            ' form pivot columns A and B, which are read back
                                                            ' below as region and order.
                                                            thesePivotFields = pvtTable.PivotFields(rowFieldName1)
                                                            With thesePivotFields
                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                .Position = 1
                                                            End With
                                                            thesePivotFields = Nothing

                                                            thesePivotFields = pvtTable.PivotFields(rowFieldName2)
                                                            With thesePivotFields
                                                                .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                                .Position = 2
                                                            End With
                                                            thesePivotFields = Nothing


                                                            ' The first row field is also set as a summed data
                                                            ' field.
                                                            thesePivotFields = pvtTable.PivotFields(rowFieldName1)
                                                            With thesePivotFields
                                                                .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                                .function = Excel.XlConsolidationFunction.xlSum
                                                            End With
                                                            thesePivotFields = Nothing
                                                            ' Tabular layout with no subtotals gives one flat
                                                            ' line per row-field pair, so the array read back
                                                            ' has no subtotal rows mixed in.
                                                            With pvtTable
                                                                .InGridDropZones = True
                                                                .RowAxisLayout(Excel.XlLayoutRowType.xlTabularRow)

                                                                ' Hide subtotals
                                                                For Each pivotfield In pvtTable.PivotFields
                                                                    pivotfield.Subtotals(1) = False
                                                                Next

                                                            End With

                                                            With wsDemand


                                                                rngDemand_lastRow = .Range(.Cells(3, 2), .Cells(3, 2))


                                                                If Not rngDemand_lastRow Is Nothing Then

                                                                    rngDemand_lastCol = .Range(.Cells(3, 3), .Cells(3, 3))

                                                                    If Not rngDemand_lastCol Is Nothing Then

                                                                        ' B3 and C3 lie outside the cells they count, so
                                                                        ' neither formula counts its own cell. The last row
                                                                        ' to read is the non-blank count of column B from row
                                                                        ' 6 plus 5 (column B shows the order on every pivot
                                                                        ' row, column A a region only on its first row), and
                                                                        ' the column count is the non-blank count of row 5.
                                                                        rngDemand_lastRow.Formula = "=COUNTA(B6:B" & .Rows.Count & ")+5"
                                                                        rngDemand_lastCol.Formula = "=COUNTA(5:5)"

                                                                        rngDemand_lastRow.Calculate()
                                                                        rngDemand_lastCol.Calculate()

                                                                        ' Reads from the pivot's header row 5 down to the
                                                                        ' row computed in B3 and across the number of
                                                                        ' columns computed in C3. The array is 1-based, so
                                                                        ' its first row is that header row.
                                                                        arrNewDemandData = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)

                                                                        If Not arrNewDemandData Is Nothing Then

                                                                            ' A read of a single cell gives no two-dimensional
                                                                            ' array. Reaching this check means the pivot has at
                                                                            ' least its header row.
                                                                            If arrNewDemandData.GetUpperBound(0) > 0 Then

                                                                                newDemand_row = demand_last_row 'last record ( blank row)

                                                                                ' The outer loop runs over buckets and the inner one
                                                                                ' over pivot rows, so every pivot row is repeated
                                                                                ' for each bucket. For example, 2 buckets and 3
                                                                                ' pivot rows write supply rows 3 to 8.
                                                                                For j = LBound(arrBuckets) To UBound(arrBuckets)

                                                                                    For i = arrNewDemandData.GetLowerBound(0) + 1 To arrNewDemandData.GetUpperBound(0)

                                                                                        ' constr_Start_Col_index_minusOne is 1, so it serves
                                                                                        ' both as the region's array column and as the
                                                                                        ' bucket's sheet column.
                                                                                        wsSupply.Cells(newDemand_row, constr_Start_Col_index_minusOne) = arrBuckets(j)

                                                                                        ' A blank region cell is a later row of the region
                                                                                        ' above, so it takes that region.
                                                                                        If IsNothing(arrNewDemandData(i, constr_Start_Col_index_minusOne)) Then arrNewDemandData(i, constr_Start_Col_index_minusOne) = arrNewDemandData(i - 1, constr_Start_Col_index_minusOne)
                                                                                        If Not IsNothing(arrNewDemandData(i, constr_Start_Col_index_minusOne)) Then
                                                                                            wsSupply.Cells(newDemand_row, constr_Start_Col_index_minusOne + 1) = arrNewDemandData(i, constr_Start_Col_index_minusOne)
                                                                                        Else
                                                                                            ' Not reached now that a blank takes the region above:
                                                                                            ' a marker carrying the supply row number, e.g.
                                                                                            ' ---Err-7 on row 7.
                                                                                            wsSupply.Cells(newDemand_row, constr_Start_Col_index_minusOne + 1) = "---Err-" & CStr(newDemand_row)
                                                                                        End If

                                                                                        ' The order comes from pivot column B (array column
                                                                                        ' 2) and goes to supply column 3.
                                                                                        wsSupply.Cells(newDemand_row, constr_Start_Col_index_minusOne + 2) = arrNewDemandData(i, constr_Start_Col_index_minusOne + 1)

                                                                                        ' Every written row gets the same constr value
                                                                                        ' passed in by the caller.
                                                                                        wsSupply.Cells(newDemand_row, 5) = constr

                                                                                        ' The region filled in above stays in the array, so
                                                                                        ' later buckets read the already filled value.
                                                                                        newDemand_row = newDemand_row + 1

                                                                                    Next



                                                                                Next


                                                                            End If

                                                                        End If

                                                                        ReleaseComObject(rngDemand_lastCol)

                                                                    End If

                                                                    ReleaseComObject(rngDemand_lastRow)

                                                                End If

                                                            End With


                                                            ReleaseComObject(pvtTable)

                                                        End If

                                                        ReleaseComObject(rngDemandTargetCell)

                                                    End If

                                                    ReleaseComObject(objPivotCache)

                                                End If

                                                ReleaseComObject(rngSupplyTable)

                                            End If

                                        End If

                                    End If


                                    ReleaseComObject(rngLastRowInSupply)

                                End If

                                wsAdj = Nothing


                                wsCjandADJ = Nothing

                            End If


                            ' Deletes the scratch sheet's cells again, removing the pivot and the
                            ' B3 and C3 formulas once their data has been copied to the supply
                            ' sheet.
                            wsDemand.Cells.Delete()

                            ReleaseComObject(wsDemand)

                            arrNewDemandData = Nothing

                            ' Forces a collection and waits for finalizers so that the released
                            ' Excel wrappers are finalised now rather than at some later
                            ' collection.
                            System.GC.Collect()
                            System.GC.WaitForPendingFinalizers()

                        End If

                        ' Resizes the supply sheet's columns to fit the values just written.
                        wsSupply.Cells.EntireColumn.AutoFit()

                        ReleaseComObject(wsSupply)

                    End If

                    ReleaseComObject(wsDemandRecords)

                End If

                ReleaseComObject(objXL)

            End If

        Catch ex As Exception
            ' Any failure inside the build is shown to the user. Sheets already released are not
            ' touched again, and the pending Excel references are left to the collection that
            ' follows.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Demand Template")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Sub

End Class
