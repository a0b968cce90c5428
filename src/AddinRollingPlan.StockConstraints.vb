' Computes a stock-constraint value into column F of the demand worksheet by building a temporary
' pivot table on a helper sheet from the demand rows. A hidden RowNum helper column links each
' pivot cell back to a source row. One pass sums column D by the column-A and column-B values, and
' a second pass lays out the maximum RowNum in the same grid. Pivot columns whose labels pass each
' test in a criteria list are picked, and for each pivot row a summed quantity times the source
' row's column E becomes that row's column F. The sheet is unprotected at the start and
' reprotected at the end, and COM objects are released innermost first as the nested checks
' unwind.
Imports AddinExpress.MSO
Imports Microsoft.Office.Core
Imports System.Collections.Generic 'IList(Of T)
Imports Newtonsoft
Imports Newtonsoft.Json.Linq

Imports AddinExpress.XL
Imports AddinExpress.CP
Imports System.Windows.Forms

Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Works entirely through the Excel object model on the active workbook; any exception is
    ''' caught below and shown in a message box after a partial restore, so no exception reaches the
    ''' caller.
    ''' </summary>
    Public Sub CalcDemandStockConstraints()

        Dim wrkTarget As Excel.Worksheet

        Dim pTcache1 As PivotCache
        Dim pTable1 As PivotTable
        Dim pTselect1 As Excel.Range

        Dim rngPivotLastRow As Excel.Range
        Dim rngPivotLastCol As Excel.Range

        Dim rngRowCount As Excel.Range

        Dim vColField As Object
        Dim vRowField As Object
        Dim vQtyField As Object
        Dim vRowNumField As Object

        Dim rngAux As Excel.Range
        Dim lngRow As Long
        Dim intSheetRow As Integer

        ' rng holds the demand rows, rngpt3 the summed quantities and rngpt4 the matching RowNum
        ' values; all three are 1-based two-dimensional arrays copied from sheet ranges.
        Dim rng(,) As Object
        Dim rngpt3(,) As Object
        Dim rngpt4(,) As Object

        ' Label tests applied in order: the first entry keeps columns whose label lacks the
        ' character, each later entry keeps columns whose label contains it. Only the first
        ' character of each entry is used.
        Dim strCriteria() As String = {"-", "H", "Q", "M", "W", "."}
        ' Data starts at sheet row 3, with headers in row 2, and at column A; rng and the final
        ' write-back both rely on this offset.
        Dim intFirstRow As Integer = 3
        Dim intFirstCol As Integer = 1

        ' arrSelect3 collects the array column indexes picked by the current criterion.
        Dim arrSelect3() As Integer
        Dim boolSelect1 As Boolean
        Dim strTransfer As String

        Dim intX As Integer
        Dim intY As Integer
        Dim lngLastRow As Long


        Dim wsDemand As Object

        Try

            wsDemand = ExcelApp.ActiveWorkbook.Worksheets.Item(arrWorksheetNames(4)) 'Sheets('Supply & Demand')

            If wsDemand IsNot Nothing Then


                With wsDemand

                    ' Protection is lifted so the count formula, the helper column and column F
                    ' can be written; it is put back at the end of this With block and in the
                    ' Catch.
                    .Unprotect("SHEET-PROTECTION-PASSWORD")

                    If .FilterMode = True Then
                        .ShowAllData()
                    End If

                    rngRowCount = wsDemand.Range(wsDemand.Cells(1, 1), wsDemand.Cells(1, 1))

                    If Not rngRowCount Is Nothing Then

                        ' Overwrites A1 with a row count. With B1 empty, a header in B2 and ten
                        ' filled rows below it, COUNTA gives 11 and lngLastRow becomes 12, the last data
                        ' row.
                        rngRowCount.Formula = "=COUNTA(B:B)+1"

                        lngLastRow = rngRowCount.Cells(1, 1).value

                        ' At least one data row is required: with B1 empty, COUNTA must reach 2
                        ' (header plus one row) for lngLastRow to exceed 2.
                        If IsNumeric(lngLastRow) AndAlso lngLastRow > 2 Then

                            ' rng(i, c) is sheet row i+2, column c, so column 5 is E and column 6
                            ' is F. Results are written into this copy and pushed back to column F
                            ' at the end.
                            rng = wsDemand.Range(wsDemand.Cells(intFirstRow, intFirstCol), wsDemand.Cells(lngLastRow, intFirstCol + 6)).Value

                            If Not rng Is Nothing Then

                                ' Same columns, starting at header row 2, so rngAux row r is sheet
                                ' row r+1 and its seventh column is G.
                                rngAux = wsDemand.Range(wsDemand.Cells(2, 1), wsDemand.Cells(lngLastRow, intFirstCol + 6))

                                ' EntireColumn indexed by the column count (7) is column G, the
                                ' helper column; it stays hidden until both pivot passes have been
                                ' read.
                                rngAux.EntireColumn(rngAux.Columns.Count).hidden = True

                                With rngAux

                                    .Cells(1, 7) = "RowNum"

                                    ' Numbers each data row from 1 so that RowNum equals the row's
                                    ' first index in rng. Sheet row 3 gets 1, and with lngLastRow = 12
                                    ' sheet row 12 gets 10, matching rng's ten rows.
                                    For lngRow = 2 To lngLastRow - 1 'exclude col names
                                        .Cells(lngRow, 7) = lngRow - 1
                                    Next

                                End With

                                If Not rngAux Is Nothing Then

                                    ' The pivot cache reads its source through this workbook name,
                                    ' which covers header row 2 through row lngLastRow.
                                    rngAux.Name = "rngChache1"
                                    pTcache1 = ExcelApp.ActiveWorkbook.PivotCaches().Add(SourceType:=XlPivotTableSourceType.xlDatabase, SourceData:="rngChache1")


                                    If Not pTcache1 Is Nothing Then

                                        ' Helper sheet for the pivot; it is wiped before use and
                                        ' again after the results are written, so anything on it
                                        ' is lost.
                                        wrkTarget = CType(ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(8)), Excel.Worksheet)

                                        If Not wrkTarget Is Nothing Then

                                            wrkTarget.Cells.Clear()

                                            ' The pivot starts at A4, which leaves row 3 free for
                                            ' the two size formulas in B3 and C3.
                                            pTselect1 = wrkTarget.Range(wrkTarget.Cells(4, 1), wrkTarget.Cells(4, 1))

                                            If Not pTselect1 Is Nothing Then

                                                pTselect1.Name = "TargetRange1"
                                                pTable1 = pTcache1.CreatePivotTable(TableDestination:=pTselect1, TableName:="PivotTable3", _
                                                                                  ReadData:=True, DefaultVersion:=XlPivotTableVersionList.xlPivotTableVersionCurrent)

                                                If Not pTable1 Is Nothing Then

                                                    ' Field names come from the header row: column A is
                                                    ' the column field, B the row field, D the summed
                                                    ' quantity and G the RowNum helper.
                                                    vColField = rngAux.Cells(1, 1).value
                                                    vRowField = rngAux.Cells(1, 2).Value
                                                    vQtyField = rngAux.Cells(1, 4).value
                                                    vRowNumField = rngAux.Cells(1, 7).value

                                                    pTable1.EnableFieldList = False

                                                    ' The grid gets one row per distinct B value and one
                                                    ' column per distinct A value; the second pass must
                                                    ' reproduce this exact shape.
                                                    With pTable1.PivotFields(vRowField)
                                                        .Orientation = XlPivotFieldOrientation.xlRowField
                                                        .Position = 1
                                                    End With

                                                    With pTable1.PivotFields(vColField)
                                                        .Orientation = XlPivotFieldOrientation.xlColumnField
                                                        .Position = 1
                                                    End With


                                                    With pTable1.PivotFields(vQtyField)
                                                        .Orientation = XlPivotFieldOrientation.xlDataField
                                                        .Function = XlConsolidationFunction.xlSum
                                                    End With


                                                    ' B3 and C3 lie outside column A and row 5, so the
                                                    ' COUNTA formulas placed in them do not count
                                                    ' themselves.
                                                    rngPivotLastRow = wrkTarget.Range(wrkTarget.Cells(3, 2), wrkTarget.Cells(3, 2))

                                                    If Not rngPivotLastRow Is Nothing Then

                                                        rngPivotLastCol = wrkTarget.Range(wrkTarget.Cells(3, 3), wrkTarget.Cells(3, 3))

                                                        If Not rngPivotLastCol Is Nothing Then


                                                            ' B3 gives the last sheet row to read (filled cells
                                                            ' in column A plus 2), and C3 the last column
                                                            ' (filled cells in row 5, the label row). Together
                                                            ' they bound the block read from A5.
                                                            rngPivotLastRow.Formula = "=COUNTA(A:A)+2"
                                                            rngPivotLastCol.Formula = "=COUNTA(5:5)"

                                                            ' Calculated explicitly so the bounds are current
                                                            ' before they are used as cell coordinates in the
                                                            ' next line.
                                                            rngPivotLastRow.Calculate()
                                                            rngPivotLastCol.Calculate()

                                                            ' Row 1 of rngpt3 holds the column labels, column 1
                                                            ' the row labels, and the cells between them the
                                                            ' sums.
                                                            rngpt3 = wrkTarget.Range(wrkTarget.Cells(5, 1), wrkTarget.Cells(wrkTarget.Cells(3, 2).value, wrkTarget.Cells(3, 3).value)).Value(XlRangeValueDataType.xlRangeValueDefault)

                                                            ' ClearTable removes the field placements but keeps
                                                            ' the table and its cache, so the second layout uses
                                                            ' the same source data.
                                                            pTable1.ClearTable()

                                                            pTable1.EnableFieldList = False

                                                            ' Row and column fields are placed exactly as in the
                                                            ' first pass, so cell (r, c) of rngpt4 lines up with
                                                            ' cell (r, c) of rngpt3.
                                                            With pTable1.PivotFields(vRowField)
                                                                .Orientation = XlPivotFieldOrientation.xlRowField
                                                                .Position = 1
                                                            End With

                                                            With pTable1.PivotFields(vColField)
                                                                .Orientation = XlPivotFieldOrientation.xlColumnField
                                                                .Position = 1
                                                            End With


                                                            ' Same layout as the first pass but with the largest
                                                            ' RowNum, so each rngpt4 cell holds a source row index
                                                            ' behind the same rngpt3 cell (the last one when several
                                                            ' source rows feed the cell).
                                                            With pTable1.PivotFields(vRowNumField)
                                                                .Orientation = XlPivotFieldOrientation.xlDataField
                                                                .Function = XlConsolidationFunction.xlMax
                                                            End With

                                                            ' Bounds are recomputed for the new layout, and the
                                                            ' two arrays are compared before they are paired.
                                                            rngPivotLastRow.Formula = "=COUNTA(A:A)+2"
                                                            rngPivotLastCol.Formula = "=COUNTA(5:5)"

                                                            rngPivotLastRow.Calculate()
                                                            rngPivotLastCol.Calculate()

                                                            rngpt4 = wrkTarget.Range(wrkTarget.Cells(5, 1), wrkTarget.Cells(wrkTarget.Cells(3, 2).value, wrkTarget.Cells(3, 3).value)).Value(XlRangeValueDataType.xlRangeValueDefault)

                                                            ' Both pivot arrays are already in memory, so helper
                                                            ' column G can be cleared and shown again before the
                                                            ' mapping runs.
                                                            rngAux.EntireColumn(rngAux.Columns.Count).Clear()

                                                            rngAux.EntireColumn(rngAux.Columns.Count).hidden = False

                                                            ' The mapping reads rngpt3 and rngpt4 at identical
                                                            ' indexes, so it runs only when their bounds match.
                                                            ' Otherwise column F is rewritten below with the
                                                            ' values read at the start, and non-numeric ones
                                                            ' become 0.
                                                            If rngpt3.GetUpperBound(0) = rngpt4.GetUpperBound(0) AndAlso rngpt3.GetUpperBound(1) = rngpt4.GetUpperBound(1) Then

                                                                strTransfer = ""

                                                                ' Each criterion picks its own columns and writes
                                                                ' into rng; a source row reached under several
                                                                ' criteria keeps the value from the last one.
                                                                For intY = LBound(strCriteria) To UBound(strCriteria)


                                                                    If intY = 0 Then

                                                                        boolSelect1 = True

                                                                        ReDim arrSelect3(0)

                                                                        ' Scans from the second to the next-to-last array
                                                                        ' column. Example with labels 'A-1', 'B', 'C', 'D-2'
                                                                        ' at columns 2 to 5: column 2 contains '-' so
                                                                        ' nothing is stored; column 3 fills slot 0; column 4
                                                                        ' is appended; column 5 is skipped. The result is
                                                                        ' arrSelect3 = {3, 4}.
                                                                        For intX = rngpt4.GetLowerBound(1) + 1 To rngpt4.GetUpperBound(1) - 1 'like between word

                                                                            strTransfer = ""

                                                                            ' Numeric labels become whole-number text before the
                                                                            ' character test, so a label read as 2.0 is tested
                                                                            ' as '2'.
                                                                            If IsNumeric(rngpt4(1, intX)) Then
                                                                                strTransfer = CType(CType(rngpt4(1, intX), Long), String)
                                                                            Else
                                                                                strTransfer = rngpt4(1, intX).ToString()
                                                                            End If

                                                                            ' The first examined column may only fill slot 0.
                                                                            ' Later matches fill slot 0 while it still holds 0,
                                                                            ' and otherwise grow the array by one, so a 0 left
                                                                            ' in slot 0 means no column matched.
                                                                            If boolSelect1 Then

                                                                                If Not strTransfer.Contains(Left(strCriteria(intY), 1)) Then
                                                                                    arrSelect3(0) = intX
                                                                                End If
                                                                                boolSelect1 = False
                                                                            Else
                                                                                ' or
                                                                                If Not strTransfer.Contains(Left(strCriteria(intY), 1)) Then


                                                                                    If UBound(arrSelect3) = 0 AndAlso arrSelect3(0) = 0 Then
                                                                                        arrSelect3(UBound(arrSelect3)) = intX
                                                                                    Else
                                                                                        ReDim Preserve arrSelect3(UBound(arrSelect3) + 1)
                                                                                        arrSelect3(UBound(arrSelect3)) = intX
                                                                                    End If

                                                                                End If
                                                                            End If

                                                                        Next intX

                                                                    Else
                                                                        ' and

                                                                        boolSelect1 = True

                                                                        ' Reset for every criterion so each selection starts
                                                                        ' empty.
                                                                        ReDim arrSelect3(0)

                                                                        For intX = rngpt4.GetLowerBound(1) + 1 To rngpt4.GetUpperBound(1) - 1 'like between word

                                                                            strTransfer = ""

                                                                            If IsNumeric(rngpt4(1, intX)) Then
                                                                                strTransfer = CType(CType(rngpt4(1, intX), Long), String)
                                                                            Else
                                                                                strTransfer = rngpt4(1, intX).ToString()
                                                                            End If

                                                                            If boolSelect1 Then

                                                                                ' Same selection steps as the first criterion, but a
                                                                                ' column is kept when its label contains the
                                                                                ' character.
                                                                                If strTransfer.Contains(Left(strCriteria(intY), 1)) Then
                                                                                    arrSelect3(0) = intX
                                                                                End If
                                                                                boolSelect1 = False
                                                                            Else
                                                                                ' or

                                                                                If strTransfer.Contains(Left(strCriteria(intY), 1)) Then


                                                                                    If UBound(arrSelect3) = 0 AndAlso arrSelect3(0) = 0 Then
                                                                                        arrSelect3(UBound(arrSelect3)) = intX
                                                                                    Else
                                                                                        ReDim Preserve arrSelect3(UBound(arrSelect3) + 1)
                                                                                        arrSelect3(UBound(arrSelect3)) = intX
                                                                                    End If

                                                                                End If

                                                                            End If

                                                                        Next intX

                                                                    End If

                                                                    ' Skipped when nothing matched this criterion.
                                                                    If arrSelect3(0) > 0 Then

                                                                        Dim lngSourceRow As Long


                                                                        ' Starts at the second array row to skip the label
                                                                        ' row.
                                                                        For row1 As Integer = rngpt4.GetLowerBound(0) + 1 To rngpt4.GetUpperBound(0)

                                                                            ' Selected columns are used in adjacent pairs: the
                                                                            ' source row comes from column k and the quantity
                                                                            ' from column k+1. With {3, 4, 7} the pairs are (3,
                                                                            ' 4) and (4, 7). With a single selected column the
                                                                            ' loop runs zero times and nothing is written.
                                                                            For arrxSelect3 As Integer = LBound(arrSelect3) To UBound(arrSelect3) - 1

                                                                                ' The RowNum value in rngpt4 is the rng row that
                                                                                ' this pivot cell came from.
                                                                                If Not IsNothing(rngpt4(row1, arrSelect3(arrxSelect3))) Then
                                                                                    If IsNumeric(rngpt4(row1, arrSelect3(arrxSelect3))) Then
                                                                                        lngSourceRow = CType(rngpt4(row1, arrSelect3(arrxSelect3)), Long)
                                                                                    Else
                                                                                        ' Nothing assigned to a Long gives 0, so blank or
                                                                                        ' text cells fail the lngSourceRow > 0 test and leave the row
                                                                                        ' unchanged.
                                                                                        lngSourceRow = Nothing
                                                                                    End If
                                                                                Else
                                                                                    lngSourceRow = Nothing
                                                                                End If


                                                                                ' Example: a RowNum of 7, a paired sum of 40 and
                                                                                ' rng(7, 5) = 2.5 give rng(7, 6) = 100, which lands
                                                                                ' in F9 on write-back.
                                                                                If lngSourceRow > 0 Then

                                                                                    ' If either factor is empty or non-numeric, the
                                                                                    ' row's result is set to 0 instead of keeping its
                                                                                    ' earlier value.
                                                                                    If (Not IsNothing(rngpt3(row1, arrSelect3(arrxSelect3 + 1))) AndAlso Not IsNothing(rng(lngSourceRow, 5))) Then

                                                                                        If (IsNumeric(rngpt3(row1, arrSelect3(arrxSelect3 + 1))) AndAlso IsNumeric(rng(lngSourceRow, 5))) Then
                                                                                            rng(lngSourceRow, 6) = rngpt3(row1, arrSelect3(arrxSelect3 + 1)) * rng(lngSourceRow, 5)
                                                                                        Else
                                                                                            rng(lngSourceRow, 6) = 0
                                                                                        End If

                                                                                    Else
                                                                                        rng(lngSourceRow, 6) = 0
                                                                                    End If

                                                                                End If

                                                                            Next

                                                                        Next row1

                                                                    End If

                                                                Next intY

                                                            End If

                                                            ' Array row i goes to sheet row i+2, so writing
                                                            ' starts at row 3.
                                                            intSheetRow = intFirstRow

                                                            ' LBound and UBound without a dimension give rng's
                                                            ' row bounds. Every data row is written: rows no
                                                            ' criterion reached keep their original numeric F
                                                            ' value, and empty or non-numeric ones become 0.
                                                            For i As Integer = LBound(rng) To UBound(rng)

                                                                If Not IsNothing(rng(i, 6)) Then

                                                                    If IsNumeric(rng(i, 6)) Then
                                                                        wsDemand.Cells(intSheetRow, 6) = rng(i, 6)
                                                                    Else
                                                                        wsDemand.Cells(intSheetRow, 6) = 0
                                                                    End If

                                                                Else
                                                                    wsDemand.Cells(intSheetRow, 6) = 0
                                                                End If

                                                                intSheetRow = intSheetRow + 1

                                                            Next

                                                            wrkTarget.Cells.Clear()


                                                            MsgBox("Stock Constraints calculation done!", vbOKOnly, "Calculate Stock Constraints")

                                                            ' Each object is released as its own nested If
                                                            ' closes, so only objects that were actually
                                                            ' obtained are released.
                                                            ReleaseComObject(rngPivotLastCol)
                                                        End If
                                                        ReleaseComObject(rngPivotLastRow)
                                                    End If
                                                    ReleaseComObject(pTable1)
                                                End If
                                                ReleaseComObject(pTselect1)
                                            End If
                                            ReleaseComObject(wrkTarget)
                                        End If
                                        ReleaseComObject(pTcache1)
                                    End If
                                    ReleaseComObject(rngAux)
                                End If
                            End If
                        End If
                        ReleaseComObject(rngRowCount)
                    End If

                    ' All rows are unlocked and then rows 1 and 2 relocked, so after protection
                    ' only the count row and the header row are shielded while data rows stay
                    ' editable.
                    .Rows.Locked = False

                    .Rows(1).Locked = True
                    .Rows(2).Locked = True

                    ' Positional Protect arguments: UserInterfaceOnly is True, so code can still
                    ' change the sheet. Formatting cells and columns, deleting columns and rows,
                    ' sorting, filtering and pivot use are allowed; formatting rows and inserting
                    ' columns, rows or hyperlinks are not.
                    .Protect("SHEET-PROTECTION-PASSWORD", , , , True, True, True, False, _
                         False, False, False, True, True, True, True, True)

                    ' Alerts remain switched off after the method returns.
                    ExcelApp.DisplayAlerts = False

                End With

                ReleaseComObject(wsDemand)

            End If

            ' The large arrays are dropped before the forced collection.
            Erase rng
            Erase rngpt4
            Erase strCriteria

            ' Collecting and then waiting for finalizers lets runtime wrappers that were not
            ' released by hand, such as pivot fields and cells from the With blocks, let go of
            ' their COM objects.
            GC.Collect()
            GC.WaitForPendingFinalizers()

        Catch excError As Exception
            ' The error text is shown, and cleanup continues with whatever objects were obtained
            ' before the failure. Individual COM releases are left to the forced collection at the
            ' end.
            MsgBox(excError.Message, vbExclamation + vbOKOnly, "Calculate Stock Constraints")
            ' Puts back the helper column, the helper sheet and the protection as the success path does.
            If Not rngAux Is Nothing Then rngAux.EntireColumn(rngAux.Columns.Count).Clear() : rngAux.EntireColumn(rngAux.Columns.Count).hidden = False
            If Not wrkTarget Is Nothing Then wrkTarget.Cells.Clear()
            ' Reprotects with the same options as the success path, but does not redo the row
            ' unlocking and relocking.
            If Not wsDemand Is Nothing Then wsDemand.Protect("SHEET-PROTECTION-PASSWORD", , , , True, True, True, False, False, False, False, True, True, True, True, True)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Exit Sub
        End Try

    End Sub

End Class
