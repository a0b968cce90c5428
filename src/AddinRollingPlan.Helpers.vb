' Helper routines of the add-in that work on the running Excel instance through COM interop. They
' add and name worksheets, check that a workbook holds every sheet listed in arrWorksheetNames,
' test one sheet name against that list, border ranges, and rebuild one listed sheet as a
' protected three-column lookup table. The worksheet and range variables taken here are passed to
' ReleaseComObject once used. Every error handler shows the message in a box titled Rolling Plan,
' then forces a garbage collection and waits for finalizers so pending COM wrappers are cleaned
' up. arrWorksheetNames is shared by the checks and the rebuild, and the rebuild also fills the
' arrays arrColorRanges and arrColorRangesColors.
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports Newtonsoft.Json

Partial Public Class AddinRollingPlan

    Inherits ADXAddinModule

#Region "Help Subroutines and Functions"

    ''' <summary>
    ''' Adds one worksheet to the active workbook. Worksheets.Add with no arguments inserts it
    ''' before the active sheet. The colour cl is used only when sheetName is neither empty nor
    ''' "Worksheet", so callers can pass any Color in those two cases.
    ''' </summary>
    Private Sub AddNewSheet(ByVal sheetName As String, ByVal cl As Color)

        Try

            ' An empty name keeps the default name Excel gives the new sheet, and the sheet is
            ' released without being renamed or coloured.
            If sheetName = "" Then
                Dim shWrksh As Worksheet

                shWrksh = ExcelApp.ActiveWorkbook.Worksheets.Add

                If Not shWrksh Is Nothing Then
                    ReleaseComObject(shWrksh)
                End If

            Else
                Dim shWrksh As Worksheet

                shWrksh = ExcelApp.ActiveWorkbook.Worksheets.Add

                If Not shWrksh Is Nothing Then
                    ' Renaming raises a COM error if the workbook already has a sheet of that
                    ' name. The error lands in the Catch below, after the sheet has already been
                    ' added under its default name.
                    shWrksh.Name = sheetName

                    ' The sheet named "Worksheet" is set visible rather than given a tab colour,
                    ' so its tab keeps Excel's default look.
                    If sheetName = "Worksheet" Then
                        shWrksh.Visible = XlSheetVisibility.xlSheetVisible
                    Else
                        shWrksh.Tab.Color = cl
                    End If
                    
                    ReleaseComObject(shWrksh)
                End If

            End If

        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            ' Forcing a collection and waiting for finalizers lets the runtime release any COM
            ' wrappers left behind when the exception skipped the ReleaseComObject calls above.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when every name in arrWorksheetNames matches a worksheet in wkbk. The
    ''' outer loop stops at the first missing name. For example, with names {A, B} and a workbook
    ''' holding only A, bl is True after A, then False after B, and False is returned.
    ''' </summary>
    Private Function CheckRollingPlanFileStructure(ByVal wkbk As Workbook) As Boolean

        ' Starts as False, so a Nothing workbook or any caught error yields False.
        CheckRollingPlanFileStructure = False

        ' bl holds the result for the name checked last. If arrWorksheetNames has no elements the
        ' loop never runs and bl keeps its default False.
        Dim bl As Boolean

        Try

            If Not wkbk Is Nothing Then

                With wkbk
                    Dim i As Integer
                    Dim j As Integer
                    Dim shWrksh As Worksheet

                    For i = LBound(arrWorksheetNames) To UBound(arrWorksheetNames)

                        bl = False

                        ' Worksheets is 1-based in Excel, so j runs from 1 to Count inclusive.
                        For j = 1 To wkbk.Worksheets.Count

                            shWrksh = wkbk.Worksheets(j)
                            If shWrksh.Name = arrWorksheetNames(i) Then
                                bl = True
                                ' Released before Exit For, because the release at the bottom of
                                ' the loop body is skipped when the loop is left early.
                                ReleaseComObject(shWrksh)
                                Exit For
                            End If

                            ReleaseComObject(shWrksh)
                        Next

                        ' One missing sheet is enough to fail the whole check, so the remaining
                        ' names are not searched.
                        If Not bl Then
                            Exit For
                        End If

                    Next

                End With

                CheckRollingPlanFileStructure = bl

            End If

        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            CheckRollingPlanFileStructure = False

        End Try

    End Function

    ''' <summary>
    ''' Rebuilds the sheet whose name equals entry 9 of arrWorksheetNames as a fixed table, and
    ''' ignores any other sheet. It unprotects the sheet, clears it, writes 68 rows by 3 columns
    ''' from row 2, adds a header row, draws borders, colours column C in 12 bands, re-protects the
    ''' sheet, and unlocks column C rows 2 to 69.
    ''' </summary>
    Private Sub BuildDictionary(ByVal wksh As Worksheet)

        Try

            If Not wksh Is Nothing Then

                If wksh.Name = arrWorksheetNames(9) Then
                    ' The bounds are inclusive, so this is 68 rows (0 to 67) by 3 columns (0 to
                    ' 2). Row i of arr lands on worksheet row i + 2, below the header row.
                    Dim arr(,) As String = New String(67, 2) {}

                    arr(0, 0) = "Main.RollingPlan"
                    arr(1, 0) = "Main.RollingPlan"
                    arr(2, 0) = "Main.RollingPlan"
                    arr(3, 0) = "Main.RollingPlan"
                    arr(4, 0) = "Main.RollingPlan"
                    arr(5, 0) = "Main.RollingPlan"
                    arr(6, 0) = "Main.RollingPlan"
                    arr(7, 0) = "Main.RollingPlan"
                    arr(8, 0) = "Main.RollingPlan"
                    arr(9, 0) = "Main.RollingPlan"
                    arr(10, 0) = "Main.RollingPlan"
                    arr(11, 0) = "Main.RollingPlan"
                    arr(12, 0) = "Main.RollingPlan"
                    arr(13, 0) = "Main.RollingPlan"
                    arr(14, 0) = "Main.RollingPlan"

                    arr(15, 0) = "Main.RollingPlan"
                    arr(16, 0) = "Main.RollingPlan"
                    arr(17, 0) = "Main.RollingPlan"
                    arr(18, 0) = "Main.RollingPlan"
                    arr(19, 0) = "Main.RollingPlan"
                    arr(20, 0) = "Main.RollingPlan"
                    arr(21, 0) = "Main.RollingPlan"
                    arr(22, 0) = "Main.RollingPlan"
                    arr(23, 0) = "Main.RollingPlan"
                    arr(24, 0) = "Main.RollingPlan"
                    arr(25, 0) = "Main.RollingPlan"
                    arr(26, 0) = "Main.RollingPlan"
                    arr(27, 0) = "Main.RollingPlan"
                    arr(28, 0) = "Main.RollingPlan"
                    arr(29, 0) = "Main.RollingPlan"
                    arr(30, 0) = "Main.RollingPlan"
                    arr(31, 0) = "Main.RollingPlan"
                    arr(32, 0) = "Main.RollingPlan"

                    arr(33, 0) = "Main.Plans"
                    arr(34, 0) = "Main.Plans"
                    arr(35, 0) = "Main.Plans"
                    arr(36, 0) = "Main.Plans"
                    arr(37, 0) = "Main.Plans"
                    arr(38, 0) = "Main.Plans"
                    arr(39, 0) = "Main.Plans"
                    arr(40, 0) = "Main.Plans"
                    arr(41, 0) = "Main.Plans"

                    arr(42, 0) = "Basic.WorkCentersAndSkus"
                    arr(43, 0) = "Basic.WorkCentersAndSkus"
                    arr(44, 0) = "Basic.WorkCentersAndSkus"
                    arr(45, 0) = "Basic.WorkCentersAndSkus"
                    arr(46, 0) = "Basic.WorkCentersAndSkus"
                    arr(47, 0) = "Basic.WorkCentersAndSkus"
                    arr(48, 0) = "Basic.WorkCentersAndSkus"

                    arr(49, 0) = "Basic.WorkCentersConstraints"
                    arr(50, 0) = "Basic.WorkCentersConstraints"
                    arr(51, 0) = "Basic.WorkCentersConstraints"

                    arr(52, 0) = "Basic.Demand"
                    arr(53, 0) = "Basic.Demand"
                    arr(54, 0) = "Basic.Demand"
                    arr(55, 0) = "Basic.Demand"
                    arr(56, 0) = "Basic.Demand"
                    arr(57, 0) = "Basic.Demand"

                    arr(58, 0) = "Basic.OpenStocks"
                    arr(59, 0) = "Basic.OpenStocks"
                    arr(60, 0) = "Basic.OpenStocks"
                    arr(61, 0) = "Basic.OpenStocks"

                    arr(62, 0) = "Basic.Param"
                    arr(63, 0) = "Basic.Param"
                    arr(64, 0) = "Basic.Param"
                    arr(65, 0) = "Basic.Param"

                    arr(66, 0) = "Basic.ParamConstraints"
                    arr(67, 0) = "Basic.ParamConstraints"

                    ' Column 1 holds the label text, while column 2 (filled from further down)
                    ' holds the header or value text written to worksheet column C. Most rows
                    ' carry the same text in both columns, but a few differ, such as rows 3, 26
                    ' and 49.
                    arr(0, 1) = "Bucket Type"
                    arr(1, 1) = "Bucket Type Value"
                    arr(2, 1) = "Plan Name"
                    arr(3, 1) = "Plan Name Value"
                    arr(4, 1) = "Bucket ID"
                    arr(5, 1) = "Bucket ID Values"
                    arr(6, 1) = "Open Stocks"
                    arr(7, 1) = "Planned Qtties"
                    arr(8, 1) = "Closing Stocks"
                    arr(9, 1) = "Open Stocks Values"
                    arr(10, 1) = "Planned Qtties Values"
                    arr(11, 1) = "Closing Stocks Values"
                    arr(12, 1) = "Remaining Capacity, Total Required Time, Available Time"
                    arr(13, 1) = "Remaining Capacity Values"
                    arr(14, 1) = "Total Required Time Values"

                    arr(15, 1) = "Available Time Values"
                    arr(16, 1) = "Time Required"
                    arr(17, 1) = "Stock Constraints"
                    arr(18, 1) = "Time Required Values"
                    arr(19, 1) = "Stock Constraints Values"
                    arr(20, 1) = "Work Center"
                    arr(21, 1) = "SKU ID "
                    arr(22, 1) = "SKU Description"
                    arr(23, 1) = "Work Center Values"
                    arr(24, 1) = "SKU ID Values"

                    arr(25, 1) = "SKU Values"
                    arr(26, 1) = "Param.Values Header"
                    arr(27, 1) = "Param.Constraint"
                    arr(28, 1) = "Param.Sum"
                    arr(29, 1) = "Param.Values"
                    arr(30, 1) = "Param.Constraint Values"
                    arr(31, 1) = "Param.Sum Values"
                    arr(32, 1) = "Blank Cells"
                    arr(33, 1) = "PlanName"
                    arr(34, 1) = "Plan Type"

                    arr(35, 1) = "Time Bucket ID"
                    arr(36, 1) = "Work Center"
                    arr(37, 1) = "SKU ID"
                    arr(38, 1) = "SKU Description"
                    arr(39, 1) = "Qtty(Units)"
                    arr(40, 1) = "Time Required"
                    arr(41, 1) = "Constraints"
                    arr(42, 1) = "Work Center"
                    arr(43, 1) = "SKU ID "
                    arr(44, 1) = "SKU Description"

                    arr(45, 1) = "Rate (Units/Unit of Time)"
                    arr(46, 1) = "Efficiency"
                    arr(47, 1) = "Index"
                    arr(48, 1) = "Minimum Lot"
                    arr(49, 1) = "Time Bucket ID"
                    arr(50, 1) = "Work Center"
                    arr(51, 1) = "Time Constraint"
                    arr(52, 1) = "Time Bucket ID"
                    arr(53, 1) = "SKU ID"
                    arr(54, 1) = "SKU Description"

                    arr(55, 1) = "Qtty (Units)"
                    arr(56, 1) = "Stock Constraints Coeff."
                    arr(57, 1) = "Stock Constraints"
                    arr(58, 1) = "Time Bucket ID"
                    arr(59, 1) = "SKU ID"
                    arr(60, 1) = "SKU Description"
                    arr(61, 1) = "Stocks"
                    arr(62, 1) = "Time Bucket ID"
                    arr(63, 1) = "SKU ID"
                    arr(64, 1) = "SKU Description"

                    arr(65, 1) = "Param. Values"
                    arr(66, 1) = "Time Bucket ID"
                    arr(67, 1) = "Param. Constraint"

                    arr(0, 2) = "Bucket Type"
                    arr(1, 2) = "Bucket Type Value"
                    arr(2, 2) = "Plan Name"
                    arr(3, 2) = "Rolling_Plan"
                    arr(4, 2) = "Bucket ID"
                    arr(5, 2) = "Bucket ID Values"
                    arr(6, 2) = "Open Stocks"
                    arr(7, 2) = "Planned Qtties"
                    arr(8, 2) = "Closing Stocks"
                    arr(9, 2) = "Open Stocks Values"
                    arr(10, 2) = "Planned Qtties Values"
                    arr(11, 2) = "Closing Stocks Values"
                    arr(12, 2) = "Remaining Capacity, Total Required Time, Available Time"
                    arr(13, 2) = "Remaining Capacity Values"
                    arr(14, 2) = "Total Required Time Values"

                    arr(15, 2) = "Available Time Values"
                    arr(16, 2) = "Time Required"
                    arr(17, 2) = "Stock Constraints"
                    arr(18, 2) = "Time Required Values"
                    arr(19, 2) = "Stock Constraints Values"
                    arr(20, 2) = "Work Center"
                    arr(21, 2) = "SKU ID "
                    arr(22, 2) = "SKU Description"
                    arr(23, 2) = "Work Center Values"
                    arr(24, 2) = "SKU ID Values"

                    arr(25, 2) = "SKU Values"
                    arr(26, 2) = "Param.Values"
                    arr(27, 2) = "Param.Constraint"
                    arr(28, 2) = "Param.Sum"
                    arr(29, 2) = "Param.Values"
                    arr(30, 2) = "Param.Constraint Values"
                    arr(31, 2) = "Param.Sum Values"
                    arr(32, 2) = "Blank Cells"
                    arr(33, 2) = "PlanName"
                    arr(34, 2) = "Plan Type"

                    arr(35, 2) = "Time Bucket ID"
                    arr(36, 2) = "Work Center"
                    arr(37, 2) = "SKU ID"
                    arr(38, 2) = "SKU Description"
                    arr(39, 2) = "Qtty(Units)"
                    arr(40, 2) = "Time Required"
                    arr(41, 2) = "Constraints"
                    arr(42, 2) = "Work Center"
                    arr(43, 2) = "SKU ID "
                    arr(44, 2) = "SKU Description"

                    arr(45, 2) = "Rate (Units/Unit of Time)"
                    arr(46, 2) = "Efficiency"
                    arr(47, 2) = "Index"
                    arr(48, 2) = "Minimum Lot"
                    arr(49, 2) = "Time BucketID"
                    arr(50, 2) = "Work Center"
                    arr(51, 2) = "Time Constraint"
                    arr(52, 2) = "Time Bucket ID"
                    arr(53, 2) = "SKU ID"
                    arr(54, 2) = "SKU Description"

                    arr(55, 2) = "Qtty (Units)"
                    arr(56, 2) = "Stock Constraints Coeff."
                    arr(57, 2) = "Stock Constraints"
                    arr(58, 2) = "Time Bucket ID"
                    arr(59, 2) = "SKU ID"
                    arr(60, 2) = "SKU Description"
                    arr(61, 2) = "Stocks"
                    arr(62, 2) = "Time Bucket ID"
                    arr(63, 2) = "SKU ID"
                    arr(64, 2) = "SKU Description"

                    arr(65, 2) = "Param. Values"
                    arr(66, 2) = "Time Bucket ID"
                    arr(67, 2) = "Param. Constraint"

                    With wksh
                        Dim i, j As Integer
                        Dim rngLabels As Excel.Range
                        Dim rngValues As Excel.Range

                        ' The sheet has to be unprotected first, because Cells.Delete and the
                        ' writes below would fail on a protected sheet. The same password is used
                        ' again by Protect further down, so the two strings must stay identical.
                        .Unprotect("plann!ngT0olsPr0tect!onD!ction@ry")

                        ' Deleting every cell removes all earlier content and formatting, so each
                        ' call rebuilds the table from scratch instead of overwriting part of it.
                        .Cells.Delete()

                        For i = LBound(arr) To UBound(arr)
                            For j = LBound(arr, 2) To UBound(arr, 2)
                                Dim rngCell As Excel.Range

                                ' Writes one cell per COM call, which adds up to 204 calls for 68
                                ' by 3 entries. For example, arr(3, 2) = "Rolling_Plan" goes to
                                ' row 5, column 3, which is C5.
                                rngCell = .Range(.Cells(i + 2, j + 1), .Cells(i + 2, j + 1))

                                If Not rngCell Is Nothing Then
                                    rngCell.Value = arr(i, j)
                                    ReleaseComObject(rngCell)
                                End If

                            Next
                        Next

                        rngLabels = .Range(.Cells(1, 1), .Cells(1, 3))

                        If Not rngLabels Is Nothing Then

                            ' Row 1 of the sheet holds the three column titles above the data that
                            ' starts in row 2.
                            rngLabels.Cells(1, 1) = "Worksheets"
                            rngLabels.Cells(1, 2) = "Labels"
                            rngLabels.Cells(1, 3) = "Headers/Values"

                            rngLabels.Cells.HorizontalAlignment = XlHAlign.xlHAlignCenter
                            rngLabels.Interior.Color = Color.FromArgb(118, 147, 60)
                            rngLabels.Font.Bold = True

                            ' Turns on AutoFilter for the header row, with field 1, no criteria
                            ' and the drop-down shown, so each column gets a filter button without
                            ' hiding any rows.
                            rngLabels.EntireRow.AutoFilter(1, , XlAutoFilterOperator.xlAnd, , True)

                            ReleaseComObject(rngLabels)
                        End If

                        ' Covers rows 1 to 69 (UBound 67 plus 2) and columns A to C, so the header
                        ' row and all data rows are auto-fitted and bordered together.
                        rngValues = .Range(.Cells(1, 1), .Cells(UBound(arr, 1) + 2, UBound(arr, 2) + 1))

                        If Not rngValues Is Nothing Then
                            rngValues.Columns.AutoFit()
                            rngValues.Borders.LineStyle = XlLineStyle.xlContinuous
                            ReleaseComObject(rngValues)
                        End If


                        ' Each row i of arrColorRanges gives an inclusive start row (column 0) and
                        ' end row (column 1) in worksheet column C, and is filled with
                        ' arrColorRangesColors(i). The bands run without gaps from row 2 to row
                        ' 69. For example, band 8 covers rows 35 to 43, which are arr rows 33 to
                        ' 41, the Main.Plans entries.
                        arrColorRanges(0, 0) = 2
                        arrColorRanges(1, 0) = 8
                        arrColorRanges(2, 0) = 14
                        arrColorRanges(3, 0) = 18
                        arrColorRanges(4, 0) = 22
                        arrColorRanges(5, 0) = 25
                        arrColorRanges(6, 0) = 28
                        ' Band 7 starts and ends on row 34, so it colours the single cell C34.
                        arrColorRanges(7, 0) = 34
                        arrColorRanges(8, 0) = 35
                        arrColorRanges(9, 0) = 44
                        arrColorRanges(10, 0) = 54
                        arrColorRanges(11, 0) = 60

                        arrColorRanges(0, 1) = 7
                        arrColorRanges(1, 1) = 13
                        arrColorRanges(2, 1) = 17
                        arrColorRanges(3, 1) = 21
                        arrColorRanges(4, 1) = 24
                        arrColorRanges(5, 1) = 27
                        arrColorRanges(6, 1) = 33
                        arrColorRanges(7, 1) = 34
                        arrColorRanges(8, 1) = 43
                        arrColorRanges(9, 1) = 53
                        arrColorRanges(10, 1) = 59
                        arrColorRanges(11, 1) = 69

                        ' These arrays are written here and keep their values after this method
                        ' returns. Their bounds have to allow indexes 0 to 11, because the loop
                        ' below runs over the full bounds of arrColorRanges.
                        arrColorRangesColors(0) = Color.FromArgb(137, 195, 93)
                        arrColorRangesColors(1) = Color.FromArgb(216, 228, 188)
                        arrColorRangesColors(2) = Color.White
                        arrColorRangesColors(3) = Color.FromArgb(252, 213, 180)

                        arrColorRangesColors(4) = Color.FromArgb(230, 184, 183)
                        arrColorRangesColors(5) = Color.FromArgb(216, 228, 188)
                        arrColorRangesColors(6) = Color.FromArgb(253, 233, 217)
                        arrColorRangesColors(7) = Color.White
                        arrColorRangesColors(8) = Color.FromArgb(196, 215, 155)
                        arrColorRangesColors(9) = Color.FromArgb(242, 220, 219)
                        arrColorRangesColors(10) = Color.FromArgb(197, 217, 241)
                        arrColorRangesColors(11) = Color.FromArgb(250, 191, 143)

                        For i = LBound(arrColorRanges) To UBound(arrColorRanges)
                            Dim rngColoring As Excel.Range

                            rngColoring = .Range(.Cells(arrColorRanges(i, 0), 3), .Cells(arrColorRanges(i, 1), 3))

                            If Not rngColoring Is Nothing Then
                                rngColoring.Interior.Color = arrColorRangesColors(i)
                                ReleaseComObject(rngColoring)
                            End If

                        Next

                        ' Re-protects the sheet using Excel's positional Protect arguments.
                        ' UserInterfaceOnly, formatting of cells, formatting of columns and
                        ' filtering are True. Formatting of rows, inserting, deleting, sorting and
                        ' pivot tables are False, and the first three protection flags are left at
                        ' their defaults.
                        .Protect("plann!ngT0olsPr0tect!onD!ction@ry", , , , True, True, True, False, False, False, False, False, False, False, True, False)

                        Dim rng As Excel.Range

                        ' Spans from the first band's start row (2) to the last band's end row
                        ' (69) in column C, which is the whole value column.
                        rng = .Range(.Cells(arrColorRanges(LBound(arrColorRanges), 0), 3), .Cells(arrColorRanges(UBound(arrColorRanges), 1), 3))

                        If Not rng Is Nothing Then
                            ' Unlocking these cells after protection lets users edit column C.
                            ' Columns A and B and the header row stay locked.
                            rng.Cells.Locked = False
                            ReleaseComObject(rng)
                        End If

                        ' Alerts are switched off here, and nothing in this method switches them
                        ' back on.
                        ExcelApp.DisplayAlerts = False

                    End With

                End If

            End If

        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Draws continuous lines on every border of the range, both outer edges and inner gridlines. A
    ''' Nothing range is skipped silently.
    ''' </summary>
    Private Sub SetContinuousBorders(ByVal rng As Excel.Range)

        If Not rng Is Nothing Then

            With rng.Borders
                .LineStyle = XlLineStyle.xlContinuous
            End With

        End If

    End Sub

    ''' <summary>
    ''' Linear search of arrWorksheetNames that stops at the first exact match. Any name not listed
    ''' returns False, and so does any error caught below.
    ''' </summary>
    Private Function IsRollingPlanWorksheet(ByVal sheetName As String) As Boolean

        Try
            Dim blnRollingPlanWorksheet As Boolean

            blnRollingPlanWorksheet = False

            For i As Integer = LBound(arrWorksheetNames) To UBound(arrWorksheetNames)
                ' Uses plain string equality, so the name must match a listed entry exactly, with
                ' no trimming.
                If sheetName = arrWorksheetNames(i) Then
                    blnRollingPlanWorksheet = True
                    Exit For
                End If
            Next

            IsRollingPlanWorksheet = blnRollingPlanWorksheet

        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            IsRollingPlanWorksheet = False
        End Try

    End Function


#End Region


End Class
