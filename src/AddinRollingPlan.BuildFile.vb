' Builds and maintains an Excel rolling-plan workbook. Ribbon handlers rebuild either the whole
' workbook or the first plan sheet from a dictionary worksheet, and a header routine copies
' period, title and range cells from a source sheet into a target sheet's top rows. A button
' matrix is filled once at add-in start-up, only after a passing license check, and maps each
' known worksheet (by its index in arrWorksheetNames) to the ribbon buttons it enables.
' Sheet-activate, new-workbook and open events find the active sheet's row and apply it,
' rechecking the license once the calendar day differs from start-up. Errors are shown in a
' message box, followed by a forced garbage collection so released Excel COM wrappers are
' finalized.
Imports System.Drawing
Imports System.Windows.Forms
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class AddinRollingPlan
    Inherits ADXAddinModule

#Region "Build Rolling Plan File Methods"
    ''' <summary>
    ''' Copies three vertical cell blocks from column clRange of wkshFrom into horizontal header
    ''' cells of wkshTo, then writes fixed label cells around them. Only clRange chooses the source
    ''' column. If either sheet is Nothing, nothing is written.
    ''' </summary>
    Private Sub BuildRollingPlanWkshHeaders(ByVal rwRangeIni As Integer, ByVal rwRangeFin As Integer, ByVal clRange As Integer, ByVal wkshTo As Excel.Worksheet, ByVal wkshFrom As Excel.Worksheet)
        Try
            'Declarations
            Dim rng As Excel.Range = Nothing
            Dim rngTo As Excel.Range = Nothing

            If (Not wkshFrom Is Nothing) And (Not wkshTo Is Nothing) Then

                'Time Periods
                rng = wkshFrom.Range(wkshFrom.Cells(2, clRange), wkshFrom.Cells(3, clRange))
                If Not rng Is Nothing Then
                    rngTo = wkshTo.Range(wkshTo.Cells(3, 2), wkshTo.Cells(3, 3))
                    If Not rngTo Is Nothing Then

                        'Hide Rows
                        wkshTo.Range(wkshTo.Cells(1, 1), wkshTo.Cells(1, 5)).EntireRow.Hidden = True

                        'Copy the "named" range to the "named" Range and autofit
                        rng.Copy()
                        ' Pastes everything (values and formats) from the clipboard with Transpose
                        ' set. The Copy just above must run first, because PasteSpecial pastes
                        ' whatever Copy placed there.
                        rngTo.PasteSpecial(Excel.XlPasteType.xlPasteAll, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, , True)
                        rngTo.Columns.AutoFit()

                        'release all resources
                        ReleaseComObject(rngTo)
                    End If
                    'release all resources
                    ReleaseComObject(rng)
                End If


                'Title
                rng = wkshFrom.Range(wkshFrom.Cells(4, clRange), wkshFrom.Cells(5, clRange))
                If Not rng Is Nothing Then
                    rngTo = wkshTo.Range(wkshTo.Cells(4, 2), wkshTo.Cells(4, 3))
                    If Not rngTo Is Nothing Then
                        'Copy the "named" range to the "named" Range
                        rng.Copy()
                        rngTo.PasteSpecial(Excel.XlPasteType.xlPasteAll, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, , True)

                        'release all resources
                        ReleaseComObject(rngTo)
                    End If
                    'release all resources
                    ReleaseComObject(rng)
                End If


                'Range and
                rng = wkshFrom.Range(wkshFrom.Cells(22, clRange), wkshFrom.Cells(24, clRange))
                If Not rng Is Nothing Then
                    rngTo = wkshTo.Range(wkshTo.Cells(5, 1), wkshTo.Cells(5, 3))
                    If Not rngTo Is Nothing Then
                        'Copy the "named" range to the "named" Range
                        rng.Copy()
                        rngTo.PasteSpecial(Excel.XlPasteType.xlPasteAll, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, , True)
                        rngTo.Cells.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter

                        'release all resources
                        ReleaseComObject(rngTo)
                    End If
                End If

                ' rng from the third block is kept open rather than released. It guards the next
                ' three blocks, so the label cells are written only when that source range was
                ' obtained, and it is released after the last of them.
                If Not rng Is Nothing Then
                    'Set Rolling Plan&Id
                    rngTo = wkshTo.Range(wkshTo.Cells(2, 1), wkshTo.Cells(3, 1))
                    If Not rngTo Is Nothing Then
                        rngTo.Cells(1, 1).Value = "rollingPlan 1.0"
                        ' The label is written to the first cell before merging; a merge keeps
                        ' only the top-left value, so the text survives.
                        rngTo.Merge()
                        rngTo.Cells.Font.Size = 16
                        rngTo.Font.Bold = True
                        rngTo.Cells.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        rngTo.Cells.VerticalAlignment = Excel.XlVAlign.xlVAlignCenter
                        rngTo.Borders.LineStyle = XlLineStyle.xlContinuous
                        rngTo.EntireColumn.AutoFit()

                        'release all resources
                        ReleaseComObject(rngTo)
                    End If
                End If

                If Not rng Is Nothing Then
                    'Set Copyrights
                    rngTo = wkshTo.Range(wkshTo.Cells(4, 1), wkshTo.Cells(4, 1))
                    If Not rngTo Is Nothing Then
                        rngTo.Cells(1, 1).Value = "Copyright talriVo,2014"
                        rngTo.Cells.HorizontalAlignment = Excel.XlHAlign.xlHAlignCenter
                        rngTo.Cells.Font.Size = 11
                        rngTo.Borders.LineStyle = XlLineStyle.xlContinuous
                        rngTo.EntireColumn.AutoFit()

                        'release all resources
                        ReleaseComObject(rngTo)
                    End If
                End If

                If Not rng Is Nothing Then
                    ' Merges B2:C2 into one empty bordered cell above the two time-period cells in
                    ' row 3.
                    rngTo = wkshTo.Range(wkshTo.Cells(2, 2), wkshTo.Cells(2, 3))
                    If Not rngTo Is Nothing Then
                        rngTo.Merge()
                        rngTo.Borders.LineStyle = XlLineStyle.xlContinuous

                        'release all resources
                        ReleaseComObject(rngTo)
                    End If
                End If

                'release all resources
                If Not rng Is Nothing Then
                    ReleaseComObject(rng)
                End If
            End If

        Catch ex As Exception
            ' Same error pattern as every handler here: show the message, then force a collection
            ' so COM wrappers dropped mid-way are finalized.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the matrix so that each row is a worksheet index and each column a ribbon button, in
    ''' the order used by EnableButtons: 0 build file, 1 build template, 2 save, 3 load, 4 clear
    ''' plan, 5 auto plan, 6 constraint template, 7 add constraint, 8 clear constraints, 9 calculate
    ''' stocks. The array must reach index 9 in both dimensions, since row 9 and column 9 are
    ''' written.
    ''' </summary>
    Private Sub BuildButtonEnableMatrix()
        Try
            Dim i As Integer
            Dim j As Integer
            'Clear all elements to FALSE 
            For i = LBound(arrButtonEnableMatrix, 1) To UBound(arrButtonEnableMatrix, 1)
                For j = LBound(arrButtonEnableMatrix, 2) To UBound(arrButtonEnableMatrix, 2)
                    arrButtonEnableMatrix(i, j) = False
                Next j
            Next i

            'First row => first Wksh 
            '(Enable columns 0-5)
            For j = 0 To 5
                ' Row 0 turns on all six plan buttons (columns 0-5); the constraint and stock
                ' buttons stay off.
                arrButtonEnableMatrix(0, j) = True
            Next j

            'Second row => second Wksh
            '(Enable columns 4 and 6)
            arrButtonEnableMatrix(1, 4) = True
            arrButtonEnableMatrix(1, 6) = True

            'Third row => third Wksh
            '(Enable columns 6 and 8)
            arrButtonEnableMatrix(2, 6) = True
            arrButtonEnableMatrix(2, 8) = True

            'Rows 3 to 7
            '(Enable columns 6-8, and column 9 for row 4)
            For j = 6 To 8
                arrButtonEnableMatrix(3, j) = True
            Next j
            ' Row 4 is the only row that also turns on the stock calculation button (9).
            For j = 6 To 9
                arrButtonEnableMatrix(4, j) = True
            Next j
            For j = 6 To 8
                arrButtonEnableMatrix(5, j) = True
            Next j
            For j = 6 To 8
                arrButtonEnableMatrix(6, j) = True
            Next j
            For j = 6 To 8
                arrButtonEnableMatrix(7, j) = True
            Next j

            'Row 8 => other Wksh, Row 9 => Dictionary
            arrButtonEnableMatrix(8, 0) = True
            arrButtonEnableMatrix(9, 0) = True
            arrButtonEnableMatrix(9, 6) = True
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Copies one matrix row onto the Enabled flags of the ten ribbon buttons. btnIndx must be a
    ''' row of the matrix; an out-of-range index fails on the first assignment, so no button changes
    ''' and the Catch shows the message.
    ''' </summary>
    Private Sub EnableButtons(ByVal btnIndx As Integer)
        Try
            AdxRibbonButtonBuildRolPlanFile.Enabled = arrButtonEnableMatrix(btnIndx, 0)
            AdxRibbonButtonBuildRolPlanTemp.Enabled = arrButtonEnableMatrix(btnIndx, 1)
            AdxRibbonButtonSavePlan.Enabled = arrButtonEnableMatrix(btnIndx, 2)
            AdxRibbonButtonLoadPlan.Enabled = arrButtonEnableMatrix(btnIndx, 3)
            AdxRibbonButtonClearPlan.Enabled = arrButtonEnableMatrix(btnIndx, 4)
            AdxRibbonButtonAutoPlan.Enabled = arrButtonEnableMatrix(btnIndx, 5)
            AdxRibbonButtonBuildConstrTemplate.Enabled = arrButtonEnableMatrix(btnIndx, 6)
            AdxRibbonButtonAddConstr.Enabled = arrButtonEnableMatrix(btnIndx, 7)
            AdxRibbonButtonClearConstr.Enabled = arrButtonEnableMatrix(btnIndx, 8)
            AdxRibbonButtonCalcStocks.Enabled = arrButtonEnableMatrix(btnIndx, 9)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the ribbon for the newly active sheet. dtExcelStart is set once at start-up and
    ''' never updated here, so once the day differs, every activation reruns the license check,
    ''' which passes only for results 1 and 2. When it fails, neither branch updates anything and
    ''' the buttons keep their previous state.
    ''' </summary>
    Private Sub adxExcelEvents_SheetActivate(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.SheetActivate
        Try
            Dim wkshTarget As Excel.Worksheet

            ' TryCast yields Nothing when the active sheet is not a worksheet (a chart sheet, for
            ' example), and the guards below then skip the update.
            wkshTarget = TryCast(ExcelApp.ActiveSheet, Excel.Worksheet)

            Dim dtExcelEnd As Date = Date.Today
            If dtExcelEnd <> dtExcelStart Then
                'Check License
                Dim Chk As Integer = RibbonLicenseManager("", 1)
                If (Chk > 0 And Chk < 3) Then
                    If Not wkshTarget Is Nothing Then
                        EnableActiveWorksheetButtons(wkshTarget)

                        'release all resources
                        ReleaseComObject(wkshTarget)
                    End If
                    Exit Sub
                End If
            Else
                If Not wkshTarget Is Nothing Then
                    EnableActiveWorksheetButtons(wkshTarget)

                    'release all resources
                    ReleaseComObject(wkshTarget)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Compares the sheet name with arrWorksheetNames and applies the matrix row with the same
    ''' index. Index 8 is never compared by name; it is the row for every sheet matching none of the
    ''' others, so a sheet with any unlisted name gets only the build-file button.
    ''' </summary>
    Private Sub EnableActiveWorksheetButtons(ByVal activeWksh As Excel.Worksheet)
        Try
            If Not activeWksh Is Nothing Then
                Dim strWkshName As String = activeWksh.Name

                If strWkshName = arrWorksheetNames(0) Then
                    'sheet 0 => periods    
                    ExcelApp.DisplayAlerts = False
                    Call EnableButtons(0)
                ElseIf strWkshName = arrWorksheetNames(1) Then
                    'sheet 1 => indicators
                    ExcelApp.DisplayAlerts = False
                    Call EnableButtons(1)
                ElseIf strWkshName = arrWorksheetNames(2) Then
                    'sheet 2 => indicConstr
                    ExcelApp.DisplayAlerts = False
                    Call EnableButtons(2)
                ElseIf strWkshName = arrWorksheetNames(3) Then
                    'sheet 3 => SCs       
                    ExcelApp.DisplayAlerts = False
                    Call EnableButtons(3)
                ElseIf strWkshName = arrWorksheetNames(4) Then
                    'sheet 4 => DCs   
                    Call EnableButtons(4)
                    ExcelApp.DisplayAlerts = False
                ElseIf strWkshName = arrWorksheetNames(5) Then
                    'sheet 5 => PDCs   
                    Call EnableButtons(5)
                    ExcelApp.DisplayAlerts = False
                ElseIf strWkshName = arrWorksheetNames(6) Then
                    'sheet 6 => X      
                    Call EnableButtons(6)
                    ExcelApp.DisplayAlerts = False
                ElseIf strWkshName = arrWorksheetNames(7) Then
                    'sheet 7 => PTs     
                    ExcelApp.DisplayAlerts = False
                    Call EnableButtons(7)
                ElseIf strWkshName = arrWorksheetNames(9) Then
                    'Active WKSH is Dictionary
                    ExcelApp.DisplayAlerts = False
                    Call EnableButtons(9)
                Else
                    ' Any other sheet gets Excel's alerts back, undoing the suppression applied on
                    ' plan sheets.
                    ExcelApp.DisplayAlerts = True
                    Call EnableButtons(8)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Runs once when the add-in loads. The start date recorded here is what the event handlers
    ''' compare with today. The three setup calls run only when the license check returns 1 or 2, so
    ''' with a failing check the button matrix is never filled.
    ''' </summary>
    Private Sub AddinRollingPlan_AddinInitialize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.AddinInitialize
        'App initialization
        dtExcelStart = Date.Today

        'check the license
        Dim Chk As Integer = RibbonLicenseManager("", 1)
        If (Chk > 0 And Chk < 3) Then
            'TIME PERIODS INITIALIZATION
            FillInTimePeriods()

            'BUTTON MATRIX INITIALIZATION
            BuildButtonEnableMatrix()

            'Filling Structure information
            FillInFileStructure()

        End If

    End Sub

    ''' <summary>
    ''' Drops the shared arrays, then forces a collection and waits for finalizers so the runtime
    ''' wrappers around Excel objects are released before the add-in unloads.
    ''' </summary>
    Private Sub AddinRollingPlan_AddinFinalize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.AddinFinalize
        'clear global declarations
        arrButtonEnableMatrix = Nothing
        arrWorksheetNames = Nothing
        arrWorksheetColors = Nothing
        arrColorRanges = Nothing
        arrColorRangesColors = Nothing

        'release all resources
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub


    ''' <summary>
    ''' Same date-gated license check and button refresh as the sheet-activate handler, applied to
    ''' the active sheet of the new workbook.
    ''' </summary>
    Private Sub adxExcelEvents_NewWorkbook(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.NewWorkbook
        Try
            Dim wkshTarget As Excel.Worksheet

            wkshTarget = TryCast(ExcelApp.ActiveSheet, Excel.Worksheet)

            Dim dtExcelEnd As Date = Date.Today
            If dtExcelEnd <> dtExcelStart Then
                'Check License
                Dim Chk As Integer = RibbonLicenseManager("", 1)
                If (Chk > 0 And Chk < 3) Then
                    If Not wkshTarget Is Nothing Then
                        EnableActiveWorksheetButtons(wkshTarget)

                        'release all resources
                        ReleaseComObject(wkshTarget)
                    End If
                    Exit Sub
                End If
            Else
                If Not wkshTarget Is Nothing Then
                    EnableActiveWorksheetButtons(wkshTarget)

                    'release all resources
                    ReleaseComObject(wkshTarget)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
    ''' <summary>
    ''' Before a workbook closes, turns alerts back on and applies fallback row 8, leaving only the
    ''' build-file button enabled.
    ''' </summary>
    Private Sub adxExcelEvents_WorkbookBeforeClose(ByVal sender As Object, ByVal e As ADXHostBeforeActionEventArgs) Handles adxExcelEvents.WorkbookBeforeClose
        Try
            ExcelApp.DisplayAlerts = True
            Call EnableButtons(8)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub


    ''' <summary>
    ''' Same date-gated license check and button refresh, applied to the active sheet of the opened
    ''' workbook.
    ''' </summary>
    Private Sub adxExcelEvents_WorkbookOpen(ByVal sender As Object, ByVal hostObj As Object) Handles adxExcelEvents.WorkbookOpen
        Try
            Dim wkshTarget As Excel.Worksheet

            wkshTarget = TryCast(ExcelApp.ActiveSheet, Excel.Worksheet)

            Dim dtExcelEnd As Date = Date.Today
            If dtExcelEnd <> dtExcelStart Then
                'Check License
                Dim Chk As Integer = RibbonLicenseManager("", 1)
                If (Chk > 0 And Chk < 3) Then
                    If Not wkshTarget Is Nothing Then
                        EnableActiveWorksheetButtons(wkshTarget)

                        'release all resources
                        ReleaseComObject(wkshTarget)
                    End If
                    Exit Sub
                End If
            Else
                If Not wkshTarget Is Nothing Then
                    EnableActiveWorksheetButtons(wkshTarget)

                    'release all resources
                    ReleaseComObject(wkshTarget)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' After confirmation, rebuilds the active workbook: it deletes every worksheet, builds the
    ''' sheet set, fills the dictionary sheet, then builds a template on each plan sheet from that
    ''' dictionary. Nothing runs while IsEditing reports True.
    ''' </summary>
    Private Sub AdxRibbonButtonBuildRolPlanFile_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonBuildRolPlanFile.OnClick
        Try
            If IsEditing() Then
                Exit Sub
            End If

            Dim objWindow As Object
            Dim wkb As Excel.Workbook
            Dim wksh As Excel.Worksheet = Nothing
            Dim wkshDict As Excel.Worksheet = Nothing
            Dim i As Integer

            objWindow = ExcelApp.ActiveWindow
            If Not objWindow Is Nothing Then
                ' Manual calculation stops Excel recalculating during the bulk writes. It is set
                ' back to automatic after the prompt whether the user confirms or cancels, and
                ' also in the Catch on error.
                ExcelApp.Calculation = XlCalculation.xlCalculationManual
                'select option to WorkSheet Creation
                If (MsgBox("All Worksheets in this workbook will be deleted! Would you like to proceed?", MsgBoxStyle.OkCancel, "Build Rolling Plan File") = MsgBoxResult.Ok) Then
                    'Object 
                    wkb = ExcelApp.ActiveWorkbook
                    If Not wkb Is Nothing Then
                        'First Delete All Worksheets
                        Call DeleteAllWorkSheets(wkb)

                        'Second BUILD
                        'Sheet 0 => Periods,Sheet 1 => Indicators,Sheets 2-9 => SCs,DCs,PDCs,PDCXs,PsXPs and PTs,
                        'Sheet 10 => forthcoming Filter,Sheets 11-15 forthcoming SCs,DCs,PDCs,PDCXs,PsXPs and PTs, Sheet 16 => forthcoming,

                        '06.12.2013- Deletion of SCX and DCX worksheets
                        Call BuildRollingPlanFile(wkb)
                        'Dictionary worksheet
                        wkshDict = CType(ExcelApp.Worksheets(arrWorksheetNames(9)), Excel.Worksheet)
                        If Not wkshDict Is Nothing Then
                            'Build Dictionary
                            Call BuildDictionary(wkshDict)

                            'build templates
                            For i = UBound(arrWorksheetNames) - 2 To LBound(arrWorksheetNames) Step -1

                                wksh = CType(ExcelApp.Worksheets(arrWorksheetNames(i)), Excel.Worksheet)
                                If Not wksh Is Nothing Then
                                    ' Passes True as the third argument, whereas the single-sheet
                                    ' template button passes False.
                                    Call BuildTemplates(wksh, wkshDict, True)

                                    'release all resources
                                    ReleaseComObject(wksh)
                                End If
                            Next

                            'release all resources
                            ReleaseComObject(wkshDict)
                        End If

                        'release all resources
                        ReleaseComObject(wkb)
                    End If
                    'release all resources
                    ReleaseComObject(objWindow)
                End If
                ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            Else
                ' Reached when Excel has no active window, so there is no workbook to rebuild.
                MsgBox("Please, create or open a Workbook!",  vbExclamation, "Build Rolling Plan File")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Rolling Plan File")
            ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic

            'release all resources
        Finally
            ' The Finally block forces a collection after success as well as after an error.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds only the template of the first plan sheet, and only after the workbook passes the
    ''' structure check and the user confirms.
    ''' </summary>
    Private Sub AdxRibbonButtonBuildRolPlanTemp_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonBuildRolPlanTemp.OnClick
        Try
            If IsEditing() Then
                Exit Sub
            End If

            'check that the file has the right structure and sheets
            If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) Then
                ExcelApp.Calculation = XlCalculation.xlCalculationManual
                'Ask about Wksh deletion
                If (MsgBox("All data in this worksheet will be deleted! Would you like to proceed?", MsgBoxStyle.OkCancel, "Build Rolling Plan Template") = MsgBoxResult.Ok) Then
                    'Object
                    Dim wksh As Excel.Worksheet = CType(ExcelApp.Worksheets(arrWorksheetNames(0)), Excel.Worksheet)
                    If Not wksh Is Nothing Then
                        Dim wkshDict As Excel.Worksheet = CType(ExcelApp.Worksheets(arrWorksheetNames(9)), Excel.Worksheet)
                        If Not wkshDict Is Nothing Then
                            'unprotect the Dictionary Worksheet
                            wkshDict.Unprotect("SHEET_PROTECTION_PASSWORD")

                            'To aviod laoding error, automask to zero before loading
                            If (wkshDict.FilterMode) Then
                                wkshDict.ShowAllData()
                            End If

                            ' The arguments are positional. UserInterfaceOnly = True lets this
                            ' code keep writing to the sheet while the user cannot. The user may
                            ' still format cells and columns and use filters, but may not format
                            ' rows, insert, delete, sort or use pivot tables.
                            wkshDict.Protect("SHEET_PROTECTION_PASSWORD", , , , True, True, True, False, False, False, False, False, False, False, True, False)

                            'build templates
                            Call BuildTemplates(wksh, wkshDict, False)

                            'release all resources
                            ReleaseComObject(wkshDict)
                        End If
                        'release all resources
                        ReleaseComObject(wksh)
                    End If
                End If
                ' Automatic calculation is restored whether the user confirmed or cancelled.
                ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            Else
                ' The structure check failed; calculation mode was never changed, so nothing needs
                ' restoring.
                MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Rolling Plan")
            ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic

            'release all resources
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
#End Region

End Class
