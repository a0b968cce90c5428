' Handles five ribbon buttons of an Excel add-in that act on a rolling-plan workbook: loading a
' plan, clearing data, automated planning, building templates and adding constraints. The handlers
' share one sequence. Each returns early if IsEditing reports true, checks the workbook with
' CheckRollingPlanFileStructure and sets calculation to manual. It then unprotects the target
' sheet, calls a worker routine, reprotects the sheet with the same password and restores
' automatic calculation. Sheets are matched by their position in the shared arrWorksheetNames
' array, so that array's order decides which branch runs for which sheet. Any exception is shown
' in a message box, and the Catch restores automatic calculation and forces a garbage collection
' to release COM wrappers.
Imports System.Runtime.InteropServices
Imports AddinExpress.MSO
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports Newtonsoft.JSON

Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Ribbon Handlers"
    ''' <summary>
    ''' Loads the plan onto the sheet named first in arrWorksheetNames after the user confirms; if
    ''' the user cancels or the structure check fails, the workbook is left unchanged.
    ''' </summary>
    Private Sub AdxRibbonButtonLoadPlan_OnClick(sender As System.Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles AdxRibbonButtonLoadPlan.OnClick

        Try

            ' Leaving here happens before the calculation mode is touched, so nothing needs to be
            ' restored on this path.
            If IsEditing() Then
                Exit Sub
            End If

            If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) Then
                If MsgBox("All selected data on this worksheet will be deleted! Would you like to proceed?", MsgBoxStyle.OkCancel, "Load Rolling Plan") = MsgBoxResult.Ok Then
                    ' Manual calculation keeps Excel from recalculating after every cell
                    ' LoadRollingPlan writes; it is set back to automatic at the end or in the
                    ' Catch.
                    ExcelApp.Calculation = XlCalculation.xlCalculationManual
                    'Unprotect worksheet
                    Dim objWorksheet = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(0))
                    If Not IsNothing(objWorksheet) Then
                        ' The sheet is unprotected first so that LoadRollingPlan can write to
                        ' locked cells without raising an error.
                        objWorksheet.unProtect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl")
                        ' Releasing the wrapper and then running a collection plus pending
                        ' finalizers lets Excel drop its reference to the sheet now rather than
                        ' whenever the collector next runs.
                        ReleaseComObject(objWorksheet)
                        objWorksheet = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If

                    LoadRollingPlan()

                    ' objWorksheet was set to Nothing after unprotecting, so the Else branch looks
                    ' the sheet up again by name before protection is reapplied.
                    If Not IsNothing(objWorksheet) Then
                        objWorksheet.Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl", , , , True, False, True, True, False, False, False, False, False, False, True, False)
                        ReleaseComObject(objWorksheet)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    Else
                        objWorksheet = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(0))
                        ' Positional Protect arguments: UserInterfaceOnly is True, so code can
                        ' still write while users cannot edit locked cells. Users may format
                        ' columns and rows and may filter, and every other allow option is off.
                        objWorksheet.Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl", , , , True, False, True, True, False, False, False, False, False, False, True, False)
                        ReleaseComObject(objWorksheet)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If

                    ' This is reached only on the confirmed path; a cancel never changed the
                    ' calculation mode, so there is nothing to restore.
                    ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
                End If
            Else
                MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Load Rolling Plan")
            End If
        Catch ex As Exception
            ' The Catch does not reapply protection, so a failure after the unprotect step leaves
            ' the plan sheet unprotected.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Load Rolling Plan")
            ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub
    ''' <summary>
    ''' Clears data on the active sheet, chosen by its name. The first entry of arrWorksheetNames
    ''' clears the rolling plan, and the second clears that sheet's data through ClearConstraints.
    ''' Any other sheet is left as it is.
    ''' </summary>
    Private Sub AdxRibbonButtonClearPlan_OnClick(sender As System.Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles AdxRibbonButtonClearPlan.OnClick

        Try

            If IsEditing() Then
                Exit Sub
            End If

            If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) Then
                ExcelApp.Calculation = XlCalculation.xlCalculationManual
                ' CType throws if the active sheet is not a worksheet, for example a chart sheet,
                ' and the Catch then shows the error message.
                Dim objSheet = CType(ExcelApp.ActiveSheet, WorkSheet)
                Dim strSheetName As String = ""

                If Not objSheet Is Nothing Then
                    strSheetName = objSheet.Name

                    If strSheetName <> "" Then
                        Select Case strSheetName
                            Case arrWorksheetNames(0)
                                If MsgBox("All selected data on this worksheet will be deleted! Would you like to proceed?", MsgBoxStyle.OkCancel, "Clear Rolling Plan") = MsgBoxResult.Ok Then
                                    ' Each sheet has its own protection password, so the unprotect
                                    ' and protect calls within one branch must use the same
                                    ' string.
                                    objSheet.unProtect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl")
                                    ClearRollingPlan()
                                    objSheet.Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl", , , , True, False, True, True, False, False, False, False, False, False, True, False)
                                    ' Only this sheet is recalculated while the workbook is still
                                    ' in manual mode, so its formulas reflect the cleared data
                                    ' before automatic mode returns.
                                    objSheet.Calculate()
                                End If
                            Case arrWorksheetNames(1)
                                If MsgBox("All data in this worksheet will be deleted! Would you like to proceed?", MsgBoxStyle.OkCancel, "Clear Worksheet Data") = MsgBoxResult.Ok Then
                                    objSheet.unProtect("plann!ngT0olsPr0tect!onPl@ns")
                                    ClearConstraints(objSheet, 1, 9, "E", False)
                                    ' Unlocking every row and then locking rows 1 and 2 keeps the
                                    ' two header rows read-only once protection is back on, while
                                    ' all rows below stay editable.
                                    objSheet.Rows.Locked = False
                                    objSheet.Rows(1).Locked = True
                                    objSheet.Rows(2).Locked = True
                                    ' On this sheet users may format cells and columns, delete
                                    ' rows, sort and filter, and UserInterfaceOnly is True.
                                    ' Inserting rows or columns, formatting rows and deleting
                                    ' columns stay blocked.
                                    objSheet.Protect("plann!ngT0olsPr0tect!onPl@ns", , , , True, True, True, False, False, False, False, False, True, True, True, False)
                                    ' DisplayAlerts is switched off after protecting and is not
                                    ' switched back within this handler.
                                    ExcelApp.DisplayAlerts = False
                                End If

                        End Select
                    End If

                    ' The wrapper is released only when the cast returned a sheet; calculation is
                    ' restored in either case.
                    ReleaseComObject(objSheet)
                End If

                ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic

            Else
                MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub
    ''' <summary>
    ''' Same sequence as loading the plan, with AutomatedPlanning as the worker: the first sheet in
    ''' arrWorksheetNames is unprotected, filled, looked up again and reprotected with the same
    ''' options.
    ''' </summary>
    Private Sub AdxRibbonButtonAutoPlan_OnClick(sender As System.Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles AdxRibbonButtonAutoPlan.OnClick

        Try

            If IsEditing() Then
                Exit Sub
            End If

            If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) Then
                If MsgBox("All selected data on this worksheet will be deleted! Would you like to proceed?", MsgBoxStyle.OkCancel, "Automated Planning") = MsgBoxResult.Ok Then
                    ExcelApp.Calculation = XlCalculation.xlCalculationManual
                    'Unprotect worksheet
                    Dim objWorksheet = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(0))
                    If Not IsNothing(objWorksheet) Then
                        objWorksheet.unProtect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl")
                        ReleaseComObject(objWorksheet)
                        objWorksheet = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If

                    ' AutomatedPlanning runs with the sheet unprotected and calculation manual;
                    ' both are restored only after it returns, or, for calculation only, in the
                    ' Catch.
                    AutomatedPlanning()

                    If Not IsNothing(objWorksheet) Then
                        objWorksheet.Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl", , , , True, False, True, True, False, False, False, False, False, False, True, False)
                        ReleaseComObject(objWorksheet)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    Else
                        objWorksheet = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(0))
                        objWorksheet.Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl", , , , True, False, True, True, False, False, False, False, False, False, True, False)
                        ReleaseComObject(objWorksheet)
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                    End If


                    ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
                End If
            Else
                MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Automated Planning")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub
    ''' <summary>
    ''' Rebuilds the active sheet using the sheet at index 9 of arrWorksheetNames as input. Sheets
    ''' at indexes 1 to 7 go to BuildTemplates, and the index 9 sheet goes to BuildDictionary.
    ''' Indexes 0 and 8 match no case and are left unchanged.
    ''' </summary>
    Private Sub AdxRibbonButtonBuildConstrTemplate_OnClick(sender As System.Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles AdxRibbonButtonBuildConstrTemplate.OnClick
        Try
            If IsEditing() Then
                Exit Sub
            End If

            If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) Then

                If MsgBox("All data in this worksheet will be deleted! Would you like to proceed?", MsgBoxStyle.OkCancel, "Build Rolling Plan Template") = MsgBoxResult.Ok Then

                    ExcelApp.Calculation = XlCalculation.xlCalculationManual
                    Dim thisSheet As WorkSheet = CType(ExcelApp.ActiveSheet, Worksheet)


                    If Not thisSheet Is Nothing Then
                        ' The input sheet is fetched even when the active sheet is the index 9
                        ' sheet; in that case thisSheet and inputSheet refer to the same
                        ' worksheet.
                        Dim inputSheet As WorkSheet = CType(ExcelApp.Worksheets(arrWorksheetNames(9)), Worksheet)

                        If Not inputSheet Is Nothing Then
                            Select Case thisSheet.Name
                                Case arrWorksheetNames(1)
                                    ' All seven cases from index 1 to 7 make this identical call
                                    ' with False as the last argument.
                                    BuildTemplates(thisSheet, inputSheet, False)
                                Case arrWorksheetNames(2)
                                    BuildTemplates(thisSheet, inputSheet, False)
                                Case arrWorksheetNames(3)
                                    BuildTemplates(thisSheet, inputSheet, False)
                                Case arrWorksheetNames(4)
                                    BuildTemplates(thisSheet, inputSheet, False)
                                Case arrWorksheetNames(5)
                                    BuildTemplates(thisSheet, inputSheet, False)
                                Case arrWorksheetNames(6)
                                    BuildTemplates(thisSheet, inputSheet, False)
                                Case arrWorksheetNames(7)
                                    BuildTemplates(thisSheet, inputSheet, False)
                                Case arrWorksheetNames(9)
                                    BuildDictionary(thisSheet)
                            End Select

                            ' Both wrappers are released after use, but no forced collection runs
                            ' on the success path.
                            ReleaseComObject(inputSheet)
                        End If

                        ReleaseComObject(thisSheet)
                    End If

                    ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
                End If
            Else
                MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub
    ''' <summary>
    ''' Adds constraints from the active sheet. The number passed to BuildConstraints is not the
    ''' sheet index: indexes 3 and 4 pass their own index, while index 5 passes 6, index 6 passes 8
    ''' and index 7 passes 10.
    ''' </summary>
    Private Sub AdxRibbonButtonAddConstr_OnClick(sender As System.Object, control As AddinExpress.MSO.IRibbonControl, pressed As Boolean) Handles AdxRibbonButtonAddConstr.OnClick
        Try
            If IsEditing() Then
                Exit Sub
            End If

            If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) Then

                ExcelApp.Calculation = XlCalculation.xlCalculationManual
                'Add constraint from the sheet to the Input Sheet
                Dim thisSheet As WorkSheet = CType(ExcelApp.ActiveSheet, Worksheet)

                If Not thisSheet Is Nothing Then
                    Select Case thisSheet.Name
                        Case arrWorksheetNames(0)
                            ' The first sheet calls BuildConstraints without this handler
                            ' unprotecting or reprotecting it.
                            BuildConstraints(0, "Build Rolling Plan Template", True)
                        ' A Visual Basic Case does not fall through, so sheets at indexes 1 and 2,
                        ' like index 9 below, run nothing.
                        Case arrWorksheetNames(1)
                        Case arrWorksheetNames(2)
                        Case arrWorksheetNames(3)
                            thisSheet.unProtect("plann!ngT0olsPr0tect!onW0rkCentersC0nstr@ints")
                            BuildConstraints(3, "Add Work Centers' Constraints", True)

                            ' Same header lock as in the clear handler: all rows unlocked, then
                            ' rows 1 and 2 locked, so only the data area can be edited once
                            ' Protect runs.
                            thisSheet.Rows.Locked = False
                            thisSheet.Rows(1).Locked = True
                            thisSheet.Rows(2).Locked = True

                            ExcelApp.DisplayAlerts = False
                            ' Compared with the sheet cleared above, these sheets also allow
                            ' deleting columns. UserInterfaceOnly stays True so the add-in can
                            ' keep writing to them.
                            thisSheet.Protect("plann!ngT0olsPr0tect!onW0rkCentersC0nstr@ints", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                        Case arrWorksheetNames(4)
                            thisSheet.unProtect("plann!ngT0olsPr0tect!onDem@nd")
                            BuildConstraints(4, "Add Demand", True)

                            thisSheet.Rows.Locked = False
                            thisSheet.Rows(1).Locked = True
                            thisSheet.Rows(2).Locked = True

                            ExcelApp.DisplayAlerts = False
                            thisSheet.Protect("plann!ngT0olsPr0tect!onDem@nd", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                        Case arrWorksheetNames(5)
                            thisSheet.unProtect("plann!ngT0olsPr0tect!on0penStocks")
                            ' The stock and parameter sheets pass False as the third argument,
                            ' while the work-center, demand and parameter-constraint sheets pass
                            ' True.
                            BuildConstraints(6, "Add Stocks", False)

                            thisSheet.Rows.Locked = False
                            thisSheet.Rows(1).Locked = True
                            thisSheet.Rows(2).Locked = True

                            ExcelApp.DisplayAlerts = False
                            thisSheet.Protect("plann!ngT0olsPr0tect!on0penStocks", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                        Case arrWorksheetNames(6)
                            thisSheet.unProtect("plann!ngT0olsPr0tect!onPar@m")
                            BuildConstraints(8, "Add Parameter", False)

                            thisSheet.Rows.Locked = False
                            thisSheet.Rows(1).Locked = True
                            thisSheet.Rows(2).Locked = True

                            ExcelApp.DisplayAlerts = False
                            thisSheet.Protect("plann!ngT0olsPr0tect!onPar@m", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                        Case arrWorksheetNames(7)
                            thisSheet.unProtect("plann!ngT0olsPr0tect!onPar@mC0nstr@ints")
                            BuildConstraints(10, "Add Parameter's Constraints", True)

                            thisSheet.Rows.Locked = False
                            thisSheet.Rows(1).Locked = True
                            thisSheet.Rows(2).Locked = True

                            ExcelApp.DisplayAlerts = False
                            thisSheet.Protect("plann!ngT0olsPr0tect!onPar@mC0nstr@ints", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                        Case arrWorksheetNames(9)

                    End Select

                    ReleaseComObject(thisSheet)
                End If

                ' Automatic calculation is restored for every active sheet, including those for
                ' which no case ran.
                ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            Else
                MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            ExcelApp.Calculation = XlCalculation.xlCalculationAutomatic
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub
#End Region

End Class
