' Builds the rolling-plan worksheet of the active workbook from the reference list of work-center
' and SKU lines and from a list of bucket headers. The reference list is deduplicated and pivoted
' on a scratch sheet to find SKUs that sit under more than one work center. The lines are then
' written grouped by work center, each group closed by a subtotal row whose row number is kept in
' arrRows. Formulas, links between shared SKUs and template formats from the dictionary sheet are
' set up for the first bucket's columns, then copied two columns per further bucket, followed by a
' second column-pair block built the same way.
Option Explicit On
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Takes BucketType, written as a label into C3, and arrBuckets, a zero-based array of bucket
    ''' headers. Element 0 heads the first pair F:G, and each element j heads the pair at columns
    ''' 2j+6 and 2j+7. arrBuckets is only read here, never reassigned. Nothing is built when the
    ''' add-in has no Excel application or when arrBuckets is Nothing. Any exception ends the build
    ''' with a message box instead of reaching the caller.
    ''' </summary>
    Public Sub BuildRollingPlanMain(ByVal BucketType As String, ByRef arrBuckets As Object)
        ' Declared outside the Try so the Catch block can reach the reference sheet and protect it
        ' again if a step fails while it is unprotected.
        Dim objRefsheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try

            Dim objApplication As Microsoft.Office.Interop.Excel.Application

            ' The Excel application comes from the add-in's current instance; when it is Nothing
            ' the whole method does nothing.
            objApplication = AddinRollingPlan.CurrentInstance.ExcelApp

            If objApplication IsNot Nothing Then

                If arrBuckets IsNot Nothing Then

                    ' arrFormula holds formula texts by slot number. Several slots are filled only
                    ' once the rows and columns they refer to are known, just before they are
                    ' written.
                    Dim arrFormula(15) As String
                    Dim arrRows() As Long = Nothing
                    Dim arrOthers(,) As Object = Nothing
                    Dim arrMappedLines(,) As Object = Nothing
                    Dim arrCurrentSKUsCurrentRows(,) As Object = Nothing
                    ' Layout used throughout: row FirstRow (5) holds the column headers, lines
                    ' start at row 6, and rows 2 to 4 carry the bucket header, a constraint sum
                    ' and a total. fcol 4 is column D, so A:C hold work center, SKU and
                    ' description, D the parameter sum, E the open-stocks sum, and each bucket
                    ' takes two columns starting at F.
                    Dim FirstRow As Long = 5
                    Dim fcol As Long = 4
                    ' lcol and ncol are read from helper cells on the scratch sheet: the row of
                    ' the last SKU in the pivot table and the number of filled cells in its header
                    ' row.
                    Dim lcol As Long
                    Dim ncol As Long
                    ' LD is the argument separator spliced between every function argument in the
                    ' formula strings built below; the build runs only when it is not empty.
                    LD = ""
                    LD = ","

                    If LD <> "" Then

                        ' Manual calculation keeps Excel from recalculating the workbook after
                        ' each of the many cell writes. Any cell whose value is needed during the
                        ' build is therefore calculated explicitly with Calculate, and automatic
                        ' mode is set again at the end of the normal path.
                        objApplication.Calculation = XlCalculation.xlCalculationManual

                        ' The dictionary sheet serves as a template: the label for subtotal rows
                        ' comes from its C14, and most headers and formats are copied from fixed
                        ' cells in its column C.
                        Dim objDictionarysheet As Microsoft.Office.Interop.Excel.Worksheet = objApplication.ActiveWorkbook.Worksheets(_Dictionary_Worksheet_Name)

                        If objDictionarysheet IsNot Nothing Then
                            LD = ","

                            ' COUNTA of column B; it is written to A1 of the plan sheet later,
                            ' only when there is more than one bucket.
                            arrFormula(0) = "=IFERROR(COUNTA(B:B)" & LD & "0)"
                            arrFormula(1) = "=IFERROR(COUNTA(" & FirstRow & ":" & FirstRow & ")" & LD & "0)"

                            ' Column E formula: the sum of column D of the
                            ' _OpenStocks_Worksheet_Name sheet over rows whose column A equals the
                            ' first bucket header $F$2 and whose column B equals the line's SKU in
                            ' $B6. It shows 0 when that sum is not above 0 or errors. $F$2 is
                            ' fully absolute, so every copy still points at the first bucket.
                            arrFormula(2) = "=IFERROR(IF(SUMIFS(" & _OpenStocks_Worksheet_Name & "!$D:$D" & LD & _OpenStocks_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$F$2" & LD & _OpenStocks_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")>0" & LD & "SUMIFS(" & _OpenStocks_Worksheet_Name & "!$D:$D" & LD & _OpenStocks_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$F$2" & LD & _OpenStocks_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")" & LD & "0)" & LD & "0)"
                            ' Column G formula: E6 minus the matching column D sum of the
                            ' _Demand_Worksheet_Name sheet plus F6. E6, F6 and F$2 are
                            ' column-relative, so copying the pair two columns right gives G6
                            ' minus the demand for H$2 plus H6. Each bucket thus starts from the
                            ' previous bucket's G value.
                            arrFormula(5) = "=E" & (FirstRow + 1) & "-IFERROR(SUMIFS(" & _Demand_Worksheet_Name & "!$D:$D" & LD & _Demand_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!F$2" & LD & _Demand_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")" & LD & "0)+F" & (FirstRow + 1)

                            Dim objRollingPlansheet As Microsoft.Office.Interop.Excel.Worksheet = objApplication.ActiveWorkbook.Worksheets(_Worksheet_Name)

                            If objRollingPlansheet IsNot Nothing Then

                                objRollingPlansheet.Cells(FirstRow - 2, fcol - 1).value = BucketType

                                ' The reference sheet holds the list read below: header texts in
                                ' row 2, work center in A, SKU in B, description in C. Columns up
                                ' to G feed the deduplication and the pivot source, and columns D
                                ' and E are summed by the second block's first formula.
                                objRefsheet = objApplication.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)

                                If objRefsheet IsNot Nothing Then
                                    ' Unprotected so this method can overwrite A1, remove
                                    ' duplicate rows and name a range on the sheet. It is
                                    ' protected again once the plan is built, or in the Catch
                                    ' block when a step fails.
                                    objRefsheet.Unprotect("SHEET_PASSWORD_PLACEHOLDER")
                                    ' Clearing an active filter makes the deduplication and the
                                    ' reads below act on the whole list rather than on a filtered
                                    ' view.
                                    If objRefsheet.FilterMode = True Then objRefsheet.ShowAllData()

                                    Dim objRollingPlanRefsheet As Microsoft.Office.Interop.Excel.Worksheet
                                    ' This sheet serves only as scratch space for the pivot table
                                    ' and its helper cells, and it is emptied both before and
                                    ' after use.
                                    objRollingPlanRefsheet = objApplication.ActiveWorkbook.Worksheets(_Worksheet_Worksheet_Name)

                                    If objRollingPlanRefsheet IsNot Nothing Then

                                        ' Emptying it first keeps a pivot table or helper values
                                        ' from an earlier run from overlapping the new table
                                        ' placed at A4.
                                        objRollingPlanRefsheet.Cells.Delete()

                                        Dim o As Long
                                        Dim aRange As Microsoft.Office.Interop.Excel.Range
                                        ' A1 of the reference sheet serves as a scratch cell.
                                        ' =COUNTA(B:B)+1 must be calculated explicitly because
                                        ' calculation is manual. It gives the last data row when
                                        ' B1 is empty, the header sits in B2 and values follow
                                        ' without gaps. Example: a header plus 10 SKUs in B2:B12
                                        ' count 11, plus 1 gives 12.
                                        aRange = objRefsheet.Range(objRefsheet.Cells(1, 1), objRefsheet.Cells(1, 1))
                                        If aRange IsNot Nothing Then
                                            With aRange
                                                .Formula = "=COUNTA(B:B)+1"
                                                .Calculate()
                                                o = .Cells(1, 1).value
                                            End With
                                            ReleaseComObject(aRange)
                                        End If

                                        ' o above 2 means at least one data row exists under the
                                        ' header row 2. Duplicates are removed on A2:G(o), judged
                                        ' by columns A and B together, so the first row of each
                                        ' work-center and SKU pair is kept. o is then counted
                                        ' again because the list may have shrunk.
                                        If IsNumeric(o) AndAlso o > 2 Then
                                            With objRefsheet
                                                .Range(.Cells(2, 1), .Cells(o, 7)).RemoveDuplicates(New Object() {1, 2}, XlYesNoGuess.xlYes)
                                                .Range(.Cells(1, 1), .Cells(1, 1)).Formula = "=COUNTA(B:B)+1"
                                                .Range(.Cells(1, 1), .Cells(1, 1)).Calculate()
                                                o = .Cells(1, 1).Value
                                            End With
                                        End If
                                        Dim skuDescriptionCaption As String
                                        Dim skuCaption As String
                                        Dim workCenterCaption As String

                                        If IsNumeric(o) AndAlso o > 2 Then
                                            ' o is a row number and data starts at row 3, so
                                            ' capping it at SKUS_AND_LINES_LIMIT reads at most
                                            ' SKUS_AND_LINES_LIMIT - 2 data rows.
                                            If o > SKUS_AND_LINES_LIMIT Then
                                                o = SKUS_AND_LINES_LIMIT
                                            End If
                                            ' The header texts of row 2 are read as captions, so
                                            ' the pivot fields below are looked up by exactly the
                                            ' names in the list's header cells.
                                            skuDescriptionCaption = objRefsheet.Cells(2, 3).value
                                            skuCaption = objRefsheet.Cells(2, 2).value
                                            workCenterCaption = objRefsheet.Cells(2, 1).value

                                            aRange = objRefsheet.Range(objRefsheet.Cells(2, 1), objRefsheet.Cells(o, 3))

                                            If aRange IsNot Nothing Then
                                                ' Range.Value returns a 1-based two-dimensional
                                                ' array. Row 1 is the header row, rows 2 onward are
                                                ' the lines, and columns 1 to 3 hold work center,
                                                ' SKU and description.
                                                arrMappedLines = aRange.Value(XlRangeValueDataType.xlRangeValueDefault)
                                                ReleaseComObject(aRange)
                                            End If

                                            ' n starts as the last reference row and later bounds
                                            ' the bottom row pasted for each further bucket. It is
                                            ' replaced by a count from the plan sheet when that
                                            ' count is above 3.
                                            Dim n As Long = o

                                            If o > 2 Then
                                                aRange = objRefsheet.Range(objRefsheet.Cells(2, 1), objRefsheet.Cells(o, 7))
                                                If aRange IsNot Nothing Then
                                                    ' The list A2:G(o), header included, gets the
                                                    ' workbook name rngChache so PivotCaches.Add can
                                                    ' take it as its source by that name.
                                                    aRange.Name = "rngChache"

                                                    'create a pivotcache
                                                    Dim objPivotCache As Microsoft.Office.Interop.Excel.PivotCache = objApplication.ActiveWorkbook.PivotCaches.Add(SourceType:=Microsoft.Office.Interop.Excel.XlPivotTableSourceType.xlDatabase, SourceData:="rngChache")
                                                    If objPivotCache IsNot Nothing Then

                                                        Dim aRange2 = objRollingPlanRefsheet.Range(objRollingPlanRefsheet.Cells(4, 1), objRollingPlanRefsheet.Cells(4, 1))
                                                        If aRange2 IsNot Nothing Then
                                                            aRange2.Name = "TargetRange"

                                                            Dim objPivotTable As Microsoft.Office.Interop.Excel.PivotTable
                                                            ' The pivot table goes on the scratch sheet at A4,
                                                            ' which leaves row 3 free for the helper formulas
                                                            ' below.
                                                            objPivotTable = objPivotCache.CreatePivotTable(TableDestination:=aRange2, TableName:="PivotTable3")

                                                            If objPivotTable IsNot Nothing Then
                                                                objPivotTable.EnableFieldList = False

                                                                ' CREATE ROW FIELDS
                                                                With objPivotTable.PivotFields(skuCaption)
                                                                    ' SKU is both the row field and the counted data
                                                                    ' field, with work centers as columns, so each cell
                                                                    ' counts one SKU's rows under one work center. After
                                                                    ' the deduplication these cells hold 1 or blank, and
                                                                    ' the grand total column gives how many work centers
                                                                    ' carry the SKU. Example: an SKU under W1 and W3
                                                                    ' shows 1, 1 and a total of 2.
                                                                    .Orientation = Microsoft.Office.Interop.Excel.XlPivotFieldOrientation.xlRowField
                                                                    .Position = 1
                                                                End With

                                                                ' CREATE COLUMN FIELDS
                                                                With objPivotTable.PivotFields(workCenterCaption)
                                                                    .Orientation = Microsoft.Office.Interop.Excel.XlPivotFieldOrientation.xlColumnField
                                                                    .Position = 1
                                                                End With

                                                                ' CREATE DATA FIELD
                                                                With objPivotTable.PivotFields(skuCaption)
                                                                    .Orientation = Microsoft.Office.Interop.Excel.XlPivotFieldOrientation.xlDataField
                                                                    .Function = Microsoft.Office.Interop.Excel.XlConsolidationFunction.xlCount
                                                                End With

                                                                Dim aRange3 As Microsoft.Office.Interop.Excel.Range
                                                                With objRollingPlanRefsheet
                                                                    aRange3 = .Range(.Cells(3, 2), .Cells(3, 2))
                                                                    If aRange3 IsNot Nothing Then

                                                                        Dim aRange4 As Microsoft.Office.Interop.Excel.Range
                                                                        aRange4 = .Range(.Cells(3, 3), .Cells(3, 3))
                                                                        If aRange4 IsNot Nothing Then

                                                                            ' B3 and C3 are helper cells, calculated explicitly.
                                                                            ' COUNTA(A:A) counts the caption at A4, the header
                                                                            ' at A5, one cell per SKU and the grand total row,
                                                                            ' so adding 2 gives the row of the last SKU. With 3
                                                                            ' SKUs the count is 6 and lcol is 8, while the grand
                                                                            ' total sits in row 9. COUNTA(5:5) counts the header
                                                                            ' row: the row-label cell, one cell per work center
                                                                            ' and the total column.
                                                                            aRange3.Formula = "=COUNTA(A:A)+2"
                                                                            aRange4.Formula = "=COUNTA(5:5)"

                                                                            aRange3.Calculate()
                                                                            aRange4.Calculate()

                                                                            lcol = .Cells(3, 2).value
                                                                            ncol = .Cells(3, 3).value

                                                                            ReleaseComObject(aRange4)
                                                                        End If

                                                                        ReleaseComObject(aRange3)
                                                                    End If

                                                                    ' The header row and every SKU row, without the
                                                                    ' grand total row, are copied as values to column
                                                                    ' ncol + 3 onward. That places them two empty
                                                                    ' columns right of the pivot table, where they can
                                                                    ' be sorted as plain cells.
                                                                    .Range(.Cells(5, 1), .Cells(lcol, ncol)).Copy()

                                                                    aRange3 = .Range(.Cells(5, ncol + 3), .Cells(lcol, ncol + ncol + 2))
                                                                    If aRange3 IsNot Nothing Then

                                                                        aRange3.PasteSpecial(Paste:=XlPasteType.xlPasteValues, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                        ' Sorting descending by the last column, the per-SKU
                                                                        ' work-center count, puts every SKU found under two
                                                                        ' or more work centers in a leading run. The search
                                                                        ' for currentSKUsLines below depends on that order.
                                                                        aRange3.Sort(Key1:= .Cells(5, ncol + ncol + 2), Order1:=Microsoft.Office.Interop.Excel.XlSortOrder.xlDescending, Header:=XlYesNoGuess.xlYes, Orientation:=XlSortOrientation.xlSortColumns)
                                                                        ' arrCurrentSKUsCurrentRows keeps the sorted copy:
                                                                        ' row 1 is the header, column 1 the SKU, columns 2
                                                                        ' to totalCol - 1 one per work center, and column
                                                                        ' totalCol the count.
                                                                        arrCurrentSKUsCurrentRows = aRange3.Value(XlRangeValueDataType.xlRangeValueDefault)
                                                                        ReleaseComObject(aRange3)
                                                                    End If

                                                                End With

                                                                ReleaseComObject(objPivotTable)
                                                            End If

                                                            ReleaseComObject(aRange2)

                                                        End If

                                                        ReleaseComObject(objPivotCache)

                                                    End If

                                                    ReleaseComObject(aRange)

                                                End If

                                                ' Everything needed from the scratch sheet is now in
                                                ' arrays, so its cells, pivot table included, are
                                                ' deleted again.
                                                objRollingPlanRefsheet.Cells.Delete()

                                            End If

                                            If arrCurrentSKUsCurrentRows IsNot Nothing Then
                                                Dim currentSKUsLines As Long
                                                ' currentSKUsLines becomes the last array row whose
                                                ' count is at least 2, found as the row before the
                                                ' first count below 2; if no count is below 2 it
                                                ' stays at the last row. Example: counts 3, 2, 1, 1
                                                ' in rows 2 to 5 stop the loop at row 4 and give 3,
                                                ' so rows 2 and 3 are the shared SKUs. A first count
                                                ' of 1 gives 1, and the shared-SKU loops then run
                                                ' zero times. Blank counts come back as Nothing and
                                                ' are skipped.
                                                Dim indexArray As Long = UBound(arrCurrentSKUsCurrentRows, 1)
                                                Dim totalCol As Long = UBound(arrCurrentSKUsCurrentRows, 2)
                                                For i As Integer = LBound(arrCurrentSKUsCurrentRows, 1) + 1 To UBound(arrCurrentSKUsCurrentRows, 1)
                                                    If Not arrCurrentSKUsCurrentRows(i, totalCol) Is Nothing Then
                                                        If arrCurrentSKUsCurrentRows(i, totalCol) < 2 Then
                                                            indexArray = i - 1
                                                            Exit For
                                                        End If
                                                    End If
                                                Next
                                                currentSKUsLines = indexArray

                                                If Not arrMappedLines Is Nothing Then
                                                    ' Lines are written only when the list has at least
                                                    ' one data row and its last row has a work center.
                                                    If UBound(arrMappedLines) > 1 Then
                                                        If arrMappedLines(UBound(arrMappedLines), 1) IsNot Nothing Then
                                                            Dim lrowRollingPlan As Long = FirstRow + 1
                                                            ' The first line goes to row 6 and the rest follow,
                                                            ' so each work center forms a run of consecutive
                                                            ' rows. A new group starts whenever column 1 differs
                                                            ' from the work center of the previous written line.
                                                            ' The reference list must therefore be ordered by
                                                            ' work center for each work center to get a single
                                                            ' block.
                                                            objRollingPlansheet.Cells(lrowRollingPlan, 1) = arrMappedLines(LBound(arrMappedLines, 1) + 1, 1)
                                                            objRollingPlansheet.Cells(lrowRollingPlan, 2) = arrMappedLines(LBound(arrMappedLines, 1) + 1, 2)
                                                            objRollingPlansheet.Cells(lrowRollingPlan, 3) = arrMappedLines(LBound(arrMappedLines, 1) + 1, 3)

                                                            ' Each written line is passed to MarkCurrentSKU with
                                                            ' its SKU, work center and plan row. From the
                                                            ' shared-SKU loops onward, the non-empty entries in
                                                            ' columns 2 to totalCol - 1 of rows 2 to
                                                            ' currentSKUsLines are used as plan-sheet row
                                                            ' numbers.
                                                            MarkCurrentSKU(arrCurrentSKUsCurrentRows, arrMappedLines(2, 2), arrMappedLines(2, 1), currentSKUsLines, lrowRollingPlan)
                                                            ' currentWorkCenter is read back from the sheet, so
                                                            ' the group comparison uses the value as it is stored
                                                            ' in the cell.
                                                            Dim currentWorkCenter = objRollingPlansheet.Cells(lrowRollingPlan, 1).value
                                                            lrowRollingPlan = lrowRollingPlan + 1

                                                            ' arrRows starts with one slot, kept free for the
                                                            ' last group's subtotal row.
                                                            ReDim arrRows(0)
                                                            For k As Integer = LBound(arrMappedLines, 1) + 2 To UBound(arrMappedLines, 1)
                                                                If arrMappedLines(k, 1) = currentWorkCenter Then
                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 1) = arrMappedLines(k, 1)
                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 2) = arrMappedLines(k, 2)
                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 3) = arrMappedLines(k, 3)

                                                                    MarkCurrentSKU(arrCurrentSKUsCurrentRows, arrMappedLines(k, 2), arrMappedLines(k, 1), currentSKUsLines, lrowRollingPlan)
                                                                    currentWorkCenter = objRollingPlansheet.Cells(lrowRollingPlan, 1).value
                                                                    lrowRollingPlan = lrowRollingPlan + 1
                                                                Else
                                                                    ' On a change of work center the array grows by one
                                                                    ' and the new row number goes into the slot before
                                                                    ' the last, so the last slot is always the free one.
                                                                    ' Example: work centers W1, W1, W2 write rows 6 and
                                                                    ' 7, put the W1 subtotal in row 8 with arrRows = (8,
                                                                    ' 0), and write W2 in row 9. After the loop the W2
                                                                    ' subtotal in row 10 gives (8, 10).
                                                                    ReDim Preserve arrRows(UBound(arrRows) + 1)
                                                                    arrRows(UBound(arrRows) - 1) = lrowRollingPlan
                                                                    ' A subtotal row repeats the finished group's work
                                                                    ' center in column A, which the later work-center
                                                                    ' constraint formula matches on. Column B gets the
                                                                    ' label from C14 of the dictionary sheet.
                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 1) = arrMappedLines(k - 1, 1)
                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 2) = objDictionarysheet.Cells(14, 3).value
                                                                    lrowRollingPlan = lrowRollingPlan + 1

                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 1) = arrMappedLines(k, 1)
                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 2) = arrMappedLines(k, 2)
                                                                    objRollingPlansheet.Cells(lrowRollingPlan, 3) = arrMappedLines(k, 3)

                                                                    MarkCurrentSKU(arrCurrentSKUsCurrentRows, arrMappedLines(k, 2), arrMappedLines(k, 1), currentSKUsLines, lrowRollingPlan)
                                                                    currentWorkCenter = objRollingPlansheet.Cells(lrowRollingPlan, 1).value
                                                                    lrowRollingPlan = lrowRollingPlan + 1
                                                                End If
                                                            Next

                                                            ' The closing subtotal for the last group fills the
                                                            ' free slot, so every entry of arrRows is now a row
                                                            ' number above FirstRow, in ascending order.
                                                            objRollingPlansheet.Cells(lrowRollingPlan, 1) = arrMappedLines(UBound(arrMappedLines, 1), 1)
                                                            objRollingPlansheet.Cells(lrowRollingPlan, 2) = objDictionarysheet.Cells(14, 3).value
                                                            arrRows(UBound(arrRows)) = lrowRollingPlan

                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, 1), objRollingPlansheet.Cells(FirstRow + 1, 1)).EntireColumn.AutoFit()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, 3), objRollingPlansheet.Cells(FirstRow + 1, 3)).EntireColumn.AutoFit()

                                                            ' The first bucket header goes to F2; the formulas
                                                            ' of the first pair refer to it through F$2 or $F$2.
                                                            objRollingPlansheet.Cells(FirstRow - 3, fcol + 2) = arrBuckets(0)
                                                            objRollingPlansheet.Cells(FirstRow + 1, fcol + 1) = arrFormula(2)

                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol + 1), objRollingPlansheet.Cells(FirstRow + 1, fcol + 1)).Copy()

                                                            ' Each group's line rows get the E6 formula, pasted
                                                            ' as formulas only. The first group runs from row 7
                                                            ' (row 6 already has it) to the row before its
                                                            ' subtotal; later groups run from the row after the
                                                            ' previous subtotal to the row before their own.
                                                            ' Subtotal rows are skipped, and the relative $B6
                                                            ' follows each row. The same walk over arrRows is
                                                            ' used for the other line columns below.
                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 2, fcol + 1), objRollingPlansheet.Cells(arrRows(k) - 1, fcol + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    Else
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, fcol + 1), objRollingPlansheet.Cells(arrRows(k) - 1, fcol + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    End If
                                                                End If
                                                            Next

                                                            objRollingPlansheet.Cells(FirstRow + 1, fcol + 3) = arrFormula(5)
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol + 3), objRollingPlansheet.Cells(FirstRow + 1, fcol + 3)).Copy()

                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 2, fcol + 3), objRollingPlansheet.Cells(arrRows(k) - 1, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    Else
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, fcol + 3), objRollingPlansheet.Cells(arrRows(k) - 1, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    End If
                                                                End If
                                                            Next

                                                            If UBound(arrCurrentSKUsCurrentRows, 1) > 1 And UBound(arrCurrentSKUsCurrentRows, 2) > 1 Then

                                                                Dim strFormula As String
                                                                Dim flag As Boolean

                                                                ' For each shared SKU, the G formula of its first
                                                                ' occurrence is cut before "+F" and given one
                                                                ' "+F$row" term for every row of the SKU. It is then
                                                                ' copied as formulas to the other occurrences.
                                                                ' Example: an SKU in rows 6 and 12 turns G6 into E6
                                                                ' minus demand plus F$6+F$12. Pasting into G12 moves
                                                                ' E6 and $B6 to row 12 but keeps F$6+F$12, so both
                                                                ' rows use the same total.
                                                                For i As Long = LBound(arrCurrentSKUsCurrentRows, 1) + 1 To currentSKUsLines
                                                                    flag = True
                                                                    strFormula = ""

                                                                    For j As Integer = LBound(arrCurrentSKUsCurrentRows, 2) + 1 To UBound(arrCurrentSKUsCurrentRows, 2) - 1

                                                                        If Not IsNothing(arrCurrentSKUsCurrentRows(i, j)) Then
                                                                            If flag = True Then
                                                                                strFormula = objRollingPlansheet.Cells(arrCurrentSKUsCurrentRows(i, j), fcol + 3).Formula
                                                                                Dim index = InStr(1, strFormula, "+F", CompareMethod.Text) ' do not take it if it is comming from above!
                                                                                ' A formula without "+F" after its first character
                                                                                ' is left as it is, but it is still copied to the
                                                                                ' other occurrences.
                                                                                If index > 1 Then

                                                                                    strFormula = Mid(strFormula, 1, index - 1)
                                                                                    For k As Integer = LBound(arrCurrentSKUsCurrentRows, 2) + 1 To UBound(arrCurrentSKUsCurrentRows, 2) - 1
                                                                                        If Not IsNothing(arrCurrentSKUsCurrentRows(i, k)) Then
                                                                                            strFormula = strFormula & "+F$" & arrCurrentSKUsCurrentRows(i, k)
                                                                                        End If
                                                                                    Next
                                                                                    objRollingPlansheet.Cells(arrCurrentSKUsCurrentRows(i, j), fcol + 3).Formula = strFormula
                                                                                End If
                                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(arrCurrentSKUsCurrentRows(i, j), fcol + 3), objRollingPlansheet.Cells(arrCurrentSKUsCurrentRows(i, j), fcol + 3)).Copy()
                                                                                flag = False
                                                                            Else
                                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(arrCurrentSKUsCurrentRows(i, j), fcol + 3), objRollingPlansheet.Cells(arrCurrentSKUsCurrentRows(i, j), fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                            End If
                                                                        End If
                                                                    Next
                                                                Next
                                                            End If

                                                            arrFormula(11) = "=IF(SUMIFS(" & _Param_Worksheet_Name & "!$D:$D" & LD & _Param_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$F$2" & LD & _Param_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")>0" & LD & "SUMIFS(" & _Param_Worksheet_Name & "!$D:$D" & LD & _Param_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$F$2" & LD & _Param_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")" & LD & "0)"

                                                            ' Column D gets the column D sum of the
                                                            ' _Param_Worksheet_Name sheet for the first bucket
                                                            ' header $F$2 and the line's SKU, or 0; unlike
                                                            ' column E it has no IFERROR around it.
                                                            objRollingPlansheet.Cells(FirstRow + 1, fcol).Formula = arrFormula(11)
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol), objRollingPlansheet.Cells(FirstRow + 1, fcol)).Copy()

                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 2, fcol), objRollingPlansheet.Cells(arrRows(k) - 1, fcol)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    Else
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, fcol), objRollingPlansheet.Cells(arrRows(k) - 1, fcol)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    End If
                                                                End If
                                                            Next

                                                            ' For each shared SKU only the first occurrence
                                                            ' keeps its column D formula and the others are
                                                            ' cleared. The SUMPRODUCT subtotals below therefore
                                                            ' count that SKU's G value once across all groups
                                                            ' instead of once per work center.
                                                            If UBound(arrCurrentSKUsCurrentRows, 1) > 1 And UBound(arrCurrentSKUsCurrentRows, 2) > 1 Then

                                                                Dim strFormula As String
                                                                Dim flag As Boolean

                                                                For i As Long = LBound(arrCurrentSKUsCurrentRows, 1) + 1 To currentSKUsLines
                                                                    flag = True
                                                                    strFormula = ""

                                                                    For j As Integer = LBound(arrCurrentSKUsCurrentRows, 2) + 1 To UBound(arrCurrentSKUsCurrentRows, 2) - 1

                                                                        If Not IsNothing(arrCurrentSKUsCurrentRows(i, j)) Then
                                                                            If flag = True Then
                                                                                flag = False

                                                                            Else
                                                                                objRollingPlansheet.Cells(arrCurrentSKUsCurrentRows(i, j), fcol).Formula = ""
                                                                            End If
                                                                        End If
                                                                    Next
                                                                Next
                                                            End If

                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then

                                                                        ' A subtotal row's G cell sums D times G over its
                                                                        ' group's lines where G is above 0. Example: arrRows
                                                                        ' = (8, 10) gives G8
                                                                        ' =SUMPRODUCT(--(G$6:G$7>0),$D6:$D7,G$6:G$7), and
                                                                        ' G10 the same over row 9. Lines whose D was cleared
                                                                        ' add nothing.
                                                                        objRollingPlansheet.Cells(arrRows(k), fcol + 3).Formula = "=SUMPRODUCT(--(G$" & (FirstRow + 1) & ":G$" & arrRows(k) - 1 & ">0)" & LD & "$D" & (FirstRow + 1) & ":$D" & arrRows(k) - 1 & LD & "G$" & (FirstRow + 1) & ":G$" & arrRows(k) - 1 & ")"

                                                                    Else
                                                                        objRollingPlansheet.Cells(arrRows(k), fcol + 3).Formula = "=SUMPRODUCT(--(G$" & arrRows(k - 1) + 1 & ":G$" & arrRows(k) - 1 & ">0)" & LD & "$D" & arrRows(k - 1) + 1 & ":$D" & arrRows(k) - 1 & LD & "G$" & arrRows(k - 1) + 1 & ":G$" & arrRows(k) - 1 & ")"
                                                                    End If
                                                                End If
                                                            Next

                                                            ' G4 adds the G cells of all subtotal rows, closing
                                                            ' the list at the last one: arrRows = (8, 10) gives
                                                            ' =SUM(G$8,G$10).
                                                            Dim strSum As String = "=SUM("
                                                            Dim totalLine As Long = arrRows(UBound(arrRows))

                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) = totalLine Then
                                                                    strSum = strSum & "G$" & arrRows(k) & ")"
                                                                Else
                                                                    strSum = strSum & "G$" & arrRows(k) & LD
                                                                End If
                                                            Next

                                                            objRollingPlansheet.Cells(FirstRow - 1, fcol + 3).Formula = strSum

                                                            ' G3 sums column B of the
                                                            ' _ParamConstraints_Worksheet_Name sheet over rows
                                                            ' whose column A equals the bucket header F$2, or
                                                            ' shows 0. The column-relative F$2 lets it follow
                                                            ' each copied bucket.
                                                            arrFormula(12) = "=IF(SUMIF(" & _ParamConstraints_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!F$2" & LD & _ParamConstraints_Worksheet_Name & "!$B:$B)>0" & LD & "SUMIF(" & _ParamConstraints_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!F$2" & LD & _ParamConstraints_Worksheet_Name & "!$B:$B)" & LD & "0)"

                                                            objRollingPlansheet.Cells(FirstRow - 2, fcol + 3).Formula = arrFormula(12)

                                                            ' Dictionary cells C25:C27 are pasted as formats and
                                                            ' transposed into one row, so columns A, B and C
                                                            ' each get their own format. The paste is repeated
                                                            ' down each group's line rows but not onto subtotal
                                                            ' rows.
                                                            objDictionarysheet.Range(objDictionarysheet.Cells(25, 3), objDictionarysheet.Cells(27, 3)).Copy()

                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, 1), objRollingPlansheet.Cells(arrRows(k) - 1, 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)
                                                                    Else
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, 1), objRollingPlansheet.Cells(arrRows(k) - 1, 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)
                                                                    End If
                                                                End If
                                                            Next

                                                            ' Headers and formats for rows 2 to 5 of column D,
                                                            ' and for rows 2 to 6 of E:G, come from fixed
                                                            ' dictionary cells in column C. A full paste is used
                                                            ' where a dictionary cell supplies header text, and
                                                            ' formats only elsewhere.
                                                            objDictionarysheet.Range(objDictionarysheet.Cells(6, 3), objDictionarysheet.Cells(6, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, fcol), objRollingPlansheet.Cells(FirstRow - 3, fcol)).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(29, 3), objDictionarysheet.Cells(30, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 2, fcol), objRollingPlansheet.Cells(FirstRow - 1, fcol)).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(28, 3), objDictionarysheet.Cells(28, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow, fcol), objRollingPlansheet.Cells(FirstRow, fcol)).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(32, 3), objDictionarysheet.Cells(33, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 2, fcol + 1), objRollingPlansheet.Cells(FirstRow - 1, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=False)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(8, 3), objDictionarysheet.Cells(10, 3)).Copy()
                                                            ' The three vertical cells C8:C10 become the headers
                                                            ' of E5, F5 and G5 through the transpose.
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow, fcol + 1), objRollingPlansheet.Cells(FirstRow, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(7, 3), objDictionarysheet.Cells(7, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, fcol + 2), objRollingPlansheet.Cells(FirstRow - 3, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                            ' F2 and G2 are merged after taking the C7 format,
                                                            ' so the bucket header spans both columns of its
                                                            ' pair.
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, fcol + 2), objRollingPlansheet.Cells(FirstRow - 3, fcol + 3)).Merge()

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(31, 3), objDictionarysheet.Cells(31, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol), objRollingPlansheet.Cells(FirstRow + 1, fcol)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(11, 3), objDictionarysheet.Cells(13, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol + 1), objRollingPlansheet.Cells(FirstRow + 1, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)

                                                            Dim objFormatCondition As Object
                                                            ' D6:G6 get a red fill when their value is below 0.
                                                            ' Pasting D6:G6 as formats down each group then
                                                            ' carries this rule to every line row as well.
                                                            objFormatCondition = objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol), objRollingPlansheet.Cells(FirstRow + 1, fcol + 3)).FormatConditions.Add(Type:=XlFormatConditionType.xlCellValue, Operator:=XlFormatConditionOperator.xlLess, Formula1:="0")

                                                            If objFormatCondition IsNot Nothing Then
                                                                With objFormatCondition
                                                                    .Interior.PatternColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
                                                                    .Interior.TintAndShade = 0
                                                                    .Interior.Color = ColorTranslator.ToOle(Color.Red)
                                                                    .StopIfTrue = False
                                                                End With
                                                                ReleaseComObject(objFormatCondition)
                                                            End If

                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol), objRollingPlansheet.Cells(FirstRow + 1, fcol + 3)).Copy()

                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 2, fcol), objRollingPlansheet.Cells(arrRows(k) - 1, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=False)
                                                                    Else
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, fcol), objRollingPlansheet.Cells(arrRows(k) - 1, fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=False)
                                                                    End If
                                                                End If
                                                            Next

                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol), objRollingPlansheet.Cells(FirstRow + 1, fcol + 3)).EntireColumn.AutoFit()

                                                            ' With more than one bucket, A1 of the plan sheet
                                                            ' counts column B; when that count is above 3, n
                                                            ' becomes count + 2 and bounds the bottom row of the
                                                            ' paste targets for further buckets.
                                                            If UBound(arrBuckets, 1) > 0 Then
                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(1, 1), objRollingPlansheet.Cells(1, 1)).Formula = arrFormula(0)
                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(1, 1), objRollingPlansheet.Cells(1, 1)).Calculate()
                                                                If IsNumeric(objRollingPlansheet.Cells(1, 1).Value) AndAlso objRollingPlansheet.Cells(1, 1).value > 3 Then
                                                                    n = CLng(objRollingPlansheet.Cells(1, 1).value) + 2
                                                                End If

                                                                ' F2 down to the last subtotal row is pasted whole
                                                                ' into each further pair at columns 2j+6 and 2j+7,
                                                                ' and only the header in row 2 is then overwritten
                                                                ' with arrBuckets(j). Example: j = 1 fills H:I,
                                                                ' where the G formula becomes =G6-...H$2...+H6, so
                                                                ' that bucket starts from the previous pair's G
                                                                ' value.
                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, fcol + 2), objRollingPlansheet.Cells(arrRows(UBound(arrRows)), fcol + 3)).Copy()

                                                                For j As Integer = LBound(arrBuckets, 1) + 1 To UBound(arrBuckets, 1)
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, 2 * j + (fcol + 2)), objRollingPlansheet.Cells(n, 2 * j + (fcol + 3))).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    objRollingPlansheet.Cells(FirstRow - 3, 2 * j + (fcol + 2)).Formula = arrBuckets(j)
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, 2 * j + (fcol + 2)), objRollingPlansheet.Cells(n, 2 * j + (fcol + 3))).EntireColumn.AutoFit()
                                                                Next
                                                            End If

                                                            ' finalcolumn is the second column of the last
                                                            ' bucket pair. With arrBuckets indices 0 to 2 it is
                                                            ' 2 * 2 + 4 + 3 = 11, column K, so the second block
                                                            ' begins at column L.
                                                            Dim finalcolumn As Long = 2 * UBound(arrBuckets, 1) + fcol + 3
                                                            ' The second block's first column divides the line's
                                                            ' F value by two reference-sheet sums: its column D
                                                            ' and its column E, both for the row's work center
                                                            ' ($A6) and SKU ($B6). It shows 0 unless both sums
                                                            ' are above 0, or when the division errors. F6 is
                                                            ' relative, so copies two columns right divide H6,
                                                            ' J6 and so on.
                                                            arrFormula(7) = "=IFERROR(IF(AND(SUMIFS(" & _ref_Worksheet_Name & "!$D:$D" & LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$A" & (FirstRow + 1) & LD & _ref_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")>0" & LD & "SUMIFS(" & _ref_Worksheet_Name & "!$E:$E" & LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$A" & (FirstRow + 1) & LD & _ref_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")>0)" & LD & "F" & (FirstRow + 1) & "/SUMIFS(" & _ref_Worksheet_Name & "!$D:$D" & LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$A" & (FirstRow + 1) & LD & _ref_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")/SUMIFS(" & _ref_Worksheet_Name & "!$E:$E" & LD & _ref_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!$A" & (FirstRow + 1) & LD & _ref_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & "))" & LD & "0)"
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, finalcolumn + 1), objRollingPlansheet.Cells(FirstRow + 1, finalcolumn + 1)).Formula = arrFormula(7)

                                                            Dim aRange5 As Microsoft.Office.Interop.Excel.Range
                                                            aRange5 = objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, finalcolumn + 1), objRollingPlansheet.Cells(FirstRow - 3, finalcolumn + 1))
                                                            ' Address returns an absolute form such as $L$2;
                                                            ' dropping the first character gives L$2,
                                                            ' column-relative and row-fixed. The formulas built
                                                            ' from rngAddress therefore move with each copied
                                                            ' pair.
                                                            Dim rngAddress As String = aRange5.Address(, , XlReferenceStyle.xlA1)

                                                            If aRange5 IsNot Nothing Then
                                                                rngAddress = Mid(rngAddress, 2, Len(rngAddress))
                                                                ' The block header cell shows the first bucket
                                                                ' header through =F$2. Copies two columns right turn
                                                                ' it into =H$2 and so on, so no header has to be
                                                                ' written for the later pairs of this block.
                                                                objRollingPlansheet.Range(rngAddress).Formula = "=F$2"

                                                                ' The block's second column sums column F of the
                                                                ' _Demand_Worksheet_Name sheet for the block header
                                                                ' and the line's SKU, or shows 0.
                                                                arrFormula(8) = "=IFERROR(IF(SUMIFS(" & _Demand_Worksheet_Name & "!$F:$F" & LD & _Demand_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!" & rngAddress & LD & _Demand_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")>0" & LD & "SUMIFS(" & _Demand_Worksheet_Name & "!$F:$F" & LD & _Demand_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!" & rngAddress & LD & _Demand_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$B" & (FirstRow + 1) & ")" & LD & "0)" & LD & "0)"

                                                                ReleaseComObject(aRange5)
                                                            End If

                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, finalcolumn + 2), objRollingPlansheet.Cells(FirstRow + 1, finalcolumn + 2)).Formula = arrFormula(8)

                                                            Dim newcolumn As Long = finalcolumn + 1

                                                            ' Clipboard order matters in this loop. The row-6
                                                            ' pair of the block must be on the clipboard at each
                                                            ' group's paste, so after every dictionary format
                                                            ' copy that pair is copied again.
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, newcolumn), objRollingPlansheet.Cells(FirstRow + 1, newcolumn + 1)).Copy()
                                                            Dim formulaWHC As String = ""

                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then

                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 2, newcolumn), objRollingPlansheet.Cells(arrRows(k) - 1, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                                        ' At a subtotal row, the first column sums the
                                                                        ' group's line cells in that column. The second sums
                                                                        ' column C of the
                                                                        ' _WorkcentersConstraints_Worksheet_Name sheet for
                                                                        ' the block header and the work center in column A
                                                                        ' of that subtotal row. The range address loses its
                                                                        ' $ signs: with arrRows(0) = 8 and the block at L,
                                                                        ' the subtotal reads =SUM(L6:L7), and it shifts when
                                                                        ' copied to later pairs.
                                                                        arrFormula(9) = "=IFERROR(IF(SUMIFS(" & _WorkcentersConstraints_Worksheet_Name & "!$C:$C" & LD & _WorkcentersConstraints_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!" & rngAddress & LD & _WorkcentersConstraints_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$A" & arrRows(LBound(arrRows)) & ")>0" & LD & "SUMIFS(" & _WorkcentersConstraints_Worksheet_Name & "!$C:$C" & LD & _WorkcentersConstraints_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!" & rngAddress & LD & _WorkcentersConstraints_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$A" & arrRows(LBound(arrRows)) & ")" & LD & "0)" & LD & "0)"
                                                                        formulaWHC = objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, newcolumn), objRollingPlansheet.Cells(arrRows(k) - 1, newcolumn)).Address(, , XlReferenceStyle.xlA1).Replace("$", "")
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn), objRollingPlansheet.Cells(arrRows(k), newcolumn)).Formula = "=SUM(" & formulaWHC & ")"
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn + 1), objRollingPlansheet.Cells(arrRows(k), newcolumn + 1)).Formula = arrFormula(9)

                                                                        objDictionarysheet.Range(objDictionarysheet.Cells(16, 3), objDictionarysheet.Cells(17, 3)).Copy()
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn), objRollingPlansheet.Cells(arrRows(k), newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)

                                                                        ' Both subtotal cells of the pair turn red when
                                                                        ' below 0.
                                                                        objFormatCondition = objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn), objRollingPlansheet.Cells(arrRows(k), newcolumn + 1)).FormatConditions.Add(Type:=XlFormatConditionType.xlCellValue, Operator:=XlFormatConditionOperator.xlLess, Formula1:="0")

                                                                        If objFormatCondition IsNot Nothing Then
                                                                            With objFormatCondition
                                                                                .Interior.PatternColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
                                                                                .Interior.TintAndShade = 0
                                                                                .Interior.Color = ColorTranslator.ToOle(Color.Red)
                                                                                .StopIfTrue = False
                                                                            End With
                                                                            ReleaseComObject(objFormatCondition)
                                                                        End If

                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, newcolumn), objRollingPlansheet.Cells(FirstRow + 1, newcolumn + 1)).Copy()
                                                                    Else

                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, newcolumn), objRollingPlansheet.Cells(arrRows(k) - 1, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                                        ' Later groups use the same constraint sum written
                                                                        ' without the outer IF, and their line cells start
                                                                        ' after the previous subtotal row.
                                                                        arrFormula(9) = "=IFERROR(SUMIFS(" & _WorkcentersConstraints_Worksheet_Name & "!$C:$C" & LD & _WorkcentersConstraints_Worksheet_Name & "!$A:$A" & LD & _Worksheet_Name & "!" & rngAddress & LD & _WorkcentersConstraints_Worksheet_Name & "!$B:$B" & LD & _Worksheet_Name & "!$A" & arrRows(k) & ")" & LD & "0)"

                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn + 1), objRollingPlansheet.Cells(arrRows(k), newcolumn + 1)).Formula = arrFormula(9)

                                                                        formulaWHC = objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, newcolumn), objRollingPlansheet.Cells(arrRows(k) - 1, newcolumn)).Address(, , XlReferenceStyle.xlA1).Replace("$", "")
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn), objRollingPlansheet.Cells(arrRows(k), newcolumn)).Formula = "=SUM(" & formulaWHC & ")"
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn + 1), objRollingPlansheet.Cells(arrRows(k), newcolumn + 1)).Formula = arrFormula(9)

                                                                        objDictionarysheet.Range(objDictionarysheet.Cells(16, 3), objDictionarysheet.Cells(17, 3)).Copy()
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn), objRollingPlansheet.Cells(arrRows(k), newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)

                                                                        objFormatCondition = objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k), newcolumn), objRollingPlansheet.Cells(arrRows(k), newcolumn + 1)).FormatConditions.Add(Type:=XlFormatConditionType.xlCellValue, Operator:=XlFormatConditionOperator.xlLess, Formula1:="0")

                                                                        If objFormatCondition IsNot Nothing Then
                                                                            With objFormatCondition
                                                                                .Interior.PatternColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
                                                                                .Interior.TintAndShade = 0
                                                                                .Interior.Color = ColorTranslator.ToOle(Color.Red)
                                                                                .StopIfTrue = False
                                                                            End With
                                                                            ReleaseComObject(objFormatCondition)
                                                                        End If

                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, newcolumn), objRollingPlansheet.Cells(FirstRow + 1, newcolumn + 1)).Copy()

                                                                    End If
                                                                End If
                                                            Next

                                                            ' The second block's header formats follow the first
                                                            ' block: row 2 takes the C7 format and is merged
                                                            ' across the pair, and rows 3 and 4 take the C34
                                                            ' format. Row 5 gets the transposed header cells
                                                            ' C18:C19 and row 6 the transposed formats C20:C21.
                                                            objDictionarysheet.Range(objDictionarysheet.Cells(7, 3), objDictionarysheet.Cells(7, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, newcolumn), objRollingPlansheet.Cells(FirstRow - 3, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, newcolumn), objRollingPlansheet.Cells(FirstRow - 3, newcolumn + 1)).Merge()

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(34, 3), objDictionarysheet.Cells(34, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 2, newcolumn), objRollingPlansheet.Cells(FirstRow - 1, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(18, 3), objDictionarysheet.Cells(19, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow, newcolumn), objRollingPlansheet.Cells(FirstRow, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(20, 3), objDictionarysheet.Cells(21, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, newcolumn), objRollingPlansheet.Cells(FirstRow + 1, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=True)

                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, newcolumn), objRollingPlansheet.Cells(FirstRow + 1, newcolumn + 1)).Copy()
                                                            For k As Integer = LBound(arrRows) To UBound(arrRows)
                                                                If arrRows(k) > FirstRow Then
                                                                    If k = LBound(arrRows) Then
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 2, newcolumn), objRollingPlansheet.Cells(arrRows(k) - 1, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=False)
                                                                    Else
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(k - 1) + 1, newcolumn), objRollingPlansheet.Cells(arrRows(k) - 1, newcolumn + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone, SkipBlanks:=False, Transpose:=False)
                                                                    End If
                                                                End If
                                                            Next
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, newcolumn), objRollingPlansheet.Cells(FirstRow + 1, newcolumn + 1)).EntireColumn.AutoFit()

                                                            ' The whole second-block pair, from row 2 down to
                                                            ' the last subtotal row, is pasted into each further
                                                            ' pair 2j columns to the right. Its formulas shift
                                                            ' by the same amount, so with j = 1 the header
                                                            ' becomes =H$2.
                                                            If UBound(arrBuckets, 1) > 0 Then
                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, newcolumn), objRollingPlansheet.Cells(arrRows(UBound(arrRows)), newcolumn + 1)).Copy()

                                                                For j As Integer = LBound(arrBuckets, 1) + 1 To UBound(arrBuckets, 1)
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, 2 * j + newcolumn), objRollingPlansheet.Cells(n, 2 * j + (newcolumn + 1))).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow - 3, 2 * j + newcolumn), objRollingPlansheet.Cells(n, 2 * j + (newcolumn + 1))).EntireColumn.AutoFit()
                                                                Next
                                                            End If

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(33, 3), objDictionarysheet.Cells(33, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol + 3), objRollingPlansheet.Cells(arrRows(0), fcol + 3)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                            Dim minLineAddress As String
                                                            Dim minLineAddress2 As String
                                                            minLineAddress = objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), newcolumn), objRollingPlansheet.Cells(arrRows(0), newcolumn)).Address(, , XlReferenceStyle.xlA1).Replace("$", "")
                                                            minLineAddress2 = objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), newcolumn + 1), objRollingPlansheet.Cells(arrRows(0), newcolumn + 1)).Address(, , XlReferenceStyle.xlA1).Replace("$", "")

                                                            ' F of the first subtotal row computes (1 - first
                                                            ' block cell / second block cell) * 100 for that
                                                            ' row, and 0 on any error such as a zero divisor.
                                                            ' For example, 30 and 40 give 25, while 50 and 40
                                                            ' give -25. The addresses carry no $, so the formula
                                                            ' moves with the copies below.
                                                            arrFormula(10) = "=IFERROR((1-" & minLineAddress & "/" & minLineAddress2 & ")*100,0)"
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol + 2), objRollingPlansheet.Cells(arrRows(0), fcol + 2)).Formula = arrFormula(10)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(15, 3), objDictionarysheet.Cells(15, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol + 2), objRollingPlansheet.Cells(arrRows(0), fcol + 2)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            ' A negative percentage turns red.
                                                            objFormatCondition = objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol + 2), objRollingPlansheet.Cells(arrRows(0), fcol + 2)).FormatConditions.Add(Type:=XlFormatConditionType.xlCellValue, Operator:=XlFormatConditionOperator.xlLess, Formula1:="0")

                                                            If objFormatCondition IsNot Nothing Then
                                                                With objFormatCondition
                                                                    .Interior.PatternColorIndex = Microsoft.Office.Interop.Excel.Constants.xlAutomatic
                                                                    .Interior.TintAndShade = 0
                                                                    .Interior.Color = ColorTranslator.ToOle(Color.Red)
                                                                    .StopIfTrue = False
                                                                End With
                                                                ReleaseComObject(objFormatCondition)
                                                            End If
                                                            ' D:E and A:C of the first subtotal row take their
                                                            ' formats from C34 and C14, which makes this row the
                                                            ' format source for the other subtotal rows.
                                                            objDictionarysheet.Range(objDictionarysheet.Cells(34, 3), objDictionarysheet.Cells(34, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol), objRollingPlansheet.Cells(arrRows(0), fcol + 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            objDictionarysheet.Range(objDictionarysheet.Cells(14, 3), objDictionarysheet.Cells(14, 3)).Copy()
                                                            objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol - 3), objRollingPlansheet.Cells(arrRows(0), fcol - 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                                                            If UBound(arrBuckets, 1) > 0 Then

                                                                ' The first subtotal row's F:G pair is pasted whole
                                                                ' into each further bucket pair of that row. With
                                                                ' the subtotal in row 8 and the second block at L:M,
                                                                ' the copy at H8 refers to N8 and O8, and its G part
                                                                ' sums over column I.
                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol + 2), objRollingPlansheet.Cells(arrRows(0), fcol + 3)).Copy()
                                                                For j As Integer = LBound(arrBuckets, 1) + 1 To UBound(arrBuckets, 1)
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), 2 * j + (fcol + 2)), objRollingPlansheet.Cells(arrRows(0), 2 * j + (fcol + 3))).PasteSpecial(Paste:=XlPasteType.xlPasteAll, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                Next
                                                            End If

                                                            ' With more than one group, every other subtotal row
                                                            ' copies the formats of column A up to the column
                                                            ' before the second block from the first subtotal
                                                            ' row. It also gets the F percentage formula in the
                                                            ' first column of every bucket pair, k starting at 0
                                                            ' for F itself. Pasting moves the row, so F8's
                                                            ' formula pasted to F10 refers to row 10 of the
                                                            ' second block. The inner copy replaces the
                                                            ' clipboard, so the format source is copied again
                                                            ' before the next row.
                                                            If UBound(arrRows, 1) > 0 Then

                                                                objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol - 3), objRollingPlansheet.Cells(arrRows(0), newcolumn - 1)).Copy()
                                                                For j As Integer = LBound(arrRows, 1) + 1 To UBound(arrRows, 1)
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(j), fcol - 3), objRollingPlansheet.Cells(arrRows(j), newcolumn - 1)).PasteSpecial(Paste:=XlPasteType.xlPasteFormats, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol + 2), objRollingPlansheet.Cells(arrRows(0), fcol + 2)).Copy()
                                                                    For k As Integer = LBound(arrBuckets, 1) To UBound(arrBuckets, 1)
                                                                        objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(j), 2 * k + fcol + 2), objRollingPlansheet.Cells(arrRows(j), 2 * k + fcol + 2)).PasteSpecial(Paste:=XlPasteType.xlPasteFormulas, Operation:=XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                                                                    Next
                                                                    objRollingPlansheet.Range(objRollingPlansheet.Cells(arrRows(0), fcol - 3), objRollingPlansheet.Cells(arrRows(0), newcolumn - 1)).Copy()
                                                                Next
                                                            End If

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If

                                        ReleaseComObject(objRollingPlanRefsheet)

                                    End If

                                    ' UserInterfaceOnly protection blocks edits made through the
                                    ' Excel user interface while code can still change the sheet.
                                    ' The allowances let users format cells and columns, delete
                                    ' rows, sort and filter.
                                    objRefsheet.Protect("SHEET_PASSWORD_PLACEHOLDER", UserInterfaceOnly:=True, AllowFormattingCells:=True, AllowFormattingColumns:=True, AllowFormattingRows:=False, AllowInsertingColumns:=False, AllowInsertingRows:=False, AllowInsertingHyperlinks:=False, AllowDeletingColumns:=False, AllowDeletingRows:=True, AllowSorting:=True, AllowFiltering:=True, AllowUsingPivotTables:=False)
                                    ReleaseComObject(objRefsheet)
                                    ' Clearing the variable after protecting keeps the Catch block
                                    ' from protecting the sheet a second time.
                                    objRefsheet = Nothing
                                End If

                                ' Calculation is still manual here, so the plan sheet is
                                ' calculated once explicitly before F6, the first bucket cell of
                                ' the first line, is selected.
                                objRollingPlansheet.Calculate()

                                objRollingPlansheet.Range(objRollingPlansheet.Cells(FirstRow + 1, fcol + 2), objRollingPlansheet.Cells(FirstRow + 1, fcol + 2)).Select()

                                ReleaseComObject(objRollingPlansheet)
                            End If

                            ' The arrays are dropped and a collection with
                            ' WaitForPendingFinalizers is forced, so .NET wrappers of Excel
                            ' objects that are no longer referenced are finalized before the
                            ' method ends.
                            arrOthers = Nothing
                            arrMappedLines = Nothing
                            arrCurrentSKUsCurrentRows = Nothing
                            arrRows = Nothing
                            arrFormula = Nothing
                            GC.Collect()
                            GC.WaitForPendingFinalizers()

                            ReleaseComObject(objDictionarysheet)
                        End If

                    Else
                        ' When LD is empty the build stops with a message and the form is closed;
                        ' the dictionary and plan sheets are not touched.
                        MsgBox("Roling Plan cannot be built as Formula List Delimiter is not correctly specified!", MsgBoxStyle.Exclamation, "Rolling Plan")

                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        Me.Close()
                    End If
                End If

                ' Set on every normal exit that had an Excel application; switching back to
                ' automatic also lets Excel recalculate the formulas written during the build.
                objApplication.Calculation = XlCalculation.xlCalculationAutomatic
                ReleaseComObject(objApplication)
            End If

        Catch ex As Exception
            ' A step that fails after the reference sheet was unprotected leaves it protected again,
            ' as the build does when it ends.
            If objRefsheet IsNot Nothing Then objRefsheet.Protect("SHEET_PASSWORD_PLACEHOLDER", UserInterfaceOnly:=True, AllowFormattingCells:=True, AllowFormattingColumns:=True, AllowFormattingRows:=False, AllowInsertingColumns:=False, AllowInsertingRows:=False, AllowInsertingHyperlinks:=False, AllowDeletingColumns:=False, AllowDeletingRows:=True, AllowSorting:=True, AllowFiltering:=True, AllowUsingPivotTables:=False)
            ' The exception text is shown and the method returns normally, so the caller is not
            ' told that the build failed.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub

End Class
