' Adds the ribbon and Excel event handlers that clear data from the planning workbook's input
' sheets, recalculate demand stock constraints, and open the clear or load plan dialog. Both
' ribbon handlers do nothing while a cell is being edited, and they stop with a rebuild message if
' CheckRollingPlanFileStructure rejects the active workbook. Clearing a sheet follows one
' sequence: unprotect it, call ClearConstraints to remove rows 3 and below in the sheet's own
' column span, reset cell locking, then protect it again. ClearRollingPlan and LoadRollingPlan
' fill the same UserFormClearPlan from GetRollingPlan and mark the mode through the form's Tag.
' The activation handlers refresh the ribbon buttons for the active sheet, with a license check
' once the date has changed.
Imports AddinExpress.MSO
Imports AddinExpress.XL
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Core
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "AddinExpress Ribbon Control Events"

    ''' <summary>
    ''' Acts on the active sheet only, chosen by matching its name against arrWorksheetNames. Each
    ''' case passes its own column span and its own counting column to ClearConstraints. Calculation
    ''' is switched to manual only after the user confirms with OK, so Cancel leaves the calculation
    ''' mode as it was.
    ''' </summary>
    Private Sub AdxRibbonButtonClearConstr_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonClearConstr.OnClick
        Try
            If Not (IsEditing()) Then
                If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) = True Then
                    If MsgBox("All data in this worksheet will be deleted! Would you like to proceed?", vbOKCancel, "Clear Worksheet Data") = vbOK Then
                        ExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual

                        ' A name that matches no case falls through the Select without any change.
                        ' The sheet is still released and calculation is set back to automatic
                        ' afterwards.
                        Dim wksh As Excel.Worksheet = ExcelApp.ActiveSheet
                        If Not wksh Is Nothing Then
                            With wksh
                                Select Case wksh.Name
                                    Case arrWorksheetNames(2) ' Work Centers Sheet
                                        ' Each case must unprotect before clearing, because the
                                        ' sheet is protected again at the end. If ClearConstraints
                                        ' fails, it shows the error itself and does not rethrow,
                                        ' so the sheet is still relocked below.
                                        wksh.Unprotect("<WORK_CENTERS_SHEET_PASSWORD>")
                                        ClearConstraints(wksh, 1, 7, "B", False)
                                        ' Every row is unlocked first, then the two header rows
                                        ' are locked again, so only data rows stay editable under
                                        ' protection. On this sheet A1 is also unlocked, which is
                                        ' the cell where ClearConstraints writes its row-count
                                        ' formula.
                                        wksh.Rows.Locked = False
                                        wksh.Rows(1).Locked = True
                                        wksh.Cells(1, 1).Locked = False
                                        wksh.Rows(2).Locked = True
                                        ExcelApp.DisplayAlerts = False
                                        ' Arguments in Worksheet.Protect order: UserInterfaceOnly
                                        ' is True, so add-in code can still write to the sheet.
                                        ' Formatting cells and columns, deleting rows, sorting and
                                        ' filtering are allowed; formatting rows and inserting are
                                        ' not.
                                        wksh.Protect("<WORK_CENTERS_SHEET_PASSWORD>", , , , True, True, True, False, False, False, False, False, True, True, True, False)

                                    Case arrWorksheetNames(3) ' Work Centers constraints Sheet
                                        wksh.Unprotect("<WORK_CENTER_CONSTRAINTS_SHEET_PASSWORD>")
                                        ClearConstraints(wksh, 1, 3, "B", False)
                                        wksh.Rows.Locked = False
                                        wksh.Rows(1).Locked = True
                                        wksh.Rows(2).Locked = True
                                        ExcelApp.DisplayAlerts = False
                                        ' Same lock layout as the Work Centers sheet, but deleting
                                        ' columns is also allowed here.
                                        wksh.Protect("<WORK_CENTER_CONSTRAINTS_SHEET_PASSWORD>", , , , True, True, True, False, False, False, False, True, True, True, True, False)

                                    Case arrWorksheetNames(4) ' Demand Sheet
                                        wksh.Unprotect("<DEMAND_SHEET_PASSWORD>")
                                        ClearConstraints(wksh, 1, 6, "B", False)
                                        wksh.Rows.Locked = False
                                        wksh.Rows(1).Locked = True
                                        wksh.Rows(2).Locked = True
                                        ExcelApp.DisplayAlerts = False
                                        ' Differs from the Open Stocks protection only in the last
                                        ' argument, which also allows PivotTables on this sheet.
                                        wksh.Protect("<DEMAND_SHEET_PASSWORD>", , , , True, True, True, False, False, False, False, True, True, True, True, True)

                                    Case arrWorksheetNames(5) ' Open Stocks Sheet
                                        wksh.Unprotect("<OPEN_STOCKS_SHEET_PASSWORD>")
                                        ClearConstraints(wksh, 1, 4, "B", False)
                                        wksh.Rows.Locked = False
                                        wksh.Rows(1).Locked = True
                                        wksh.Rows(2).Locked = True
                                        ExcelApp.DisplayAlerts = False
                                        wksh.Protect("<OPEN_STOCKS_SHEET_PASSWORD>", , , , True, True, True, False, False, False, False, True, True, True, True, False)

                                    Case arrWorksheetNames(6) ' Parameters Sheet
                                        wksh.Unprotect("<PARAMETERS_SHEET_PASSWORD>")
                                        ClearConstraints(wksh, 1, 4, "B", False)
                                        wksh.Rows.Locked = False
                                        wksh.Rows(1).Locked = True
                                        wksh.Rows(2).Locked = True
                                        ExcelApp.DisplayAlerts = False
                                        wksh.Protect("<PARAMETERS_SHEET_PASSWORD>", , , , True, True, True, False, False, False, False, False, True, True, True, False)

                                    Case arrWorksheetNames(7) ' Parameters constraints Sheet
                                        wksh.Unprotect("<PARAMETER_CONSTRAINTS_SHEET_PASSWORD>")
                                        ' This sheet is the only one counted by column A and
                                        ' cleared from column A to column B. ClearConstraints
                                        ' therefore moves its helper formula to B1.
                                        ClearConstraints(wksh, 1, 2, "A", False)
                                        wksh.Rows.Locked = False
                                        wksh.Rows(1).Locked = True
                                        wksh.Rows(2).Locked = True
                                        ExcelApp.DisplayAlerts = False
                                        wksh.Protect("<PARAMETER_CONSTRAINTS_SHEET_PASSWORD>", , , , True, True, True, False, False, False, False, False, True, True, True, False)

                                    Case arrWorksheetNames(9) ' Dictionary Sheet

                                End Select
                            End With
                            ReleaseComObject(wksh)
                        End If
                        ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
                    End If

                Else
                    MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
                End If
            End If
        Catch objException As Exception
            MsgBox(objException.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            ' Restores automatic calculation on failure, because the error may come after
            ' calculation was set to manual.
            ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps calculation in manual mode for the whole of CalcDemandStockConstraints and restores
    ''' automatic mode after it, or in the Catch if it throws.
    ''' </summary>
    Private Sub AdxRibbonButtonCalcStocks_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonCalcStocks.OnClick
        Try
            If Not (IsEditing()) Then
                If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) = True Then
                    ExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual
                    CalcDemandStockConstraints()
                    ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
                Else
                    MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
                End If
            End If
        Catch objException As Exception
            MsgBox(objException.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

#End Region

#Region "AddinExpress Excel Events"

    ''' <summary>
    ''' TryCast returns Nothing when the active sheet is not a worksheet, such as a chart sheet, and
    ''' then no buttons are enabled. On the day stored in dtExcelStart, the buttons are enabled
    ''' without a license check. On any other day, they are enabled only when RibbonLicenseManager
    ''' returns 1 or 2; any other value leaves them unchanged.
    ''' </summary>
    Private Sub adxExcelEvents_WindowActivate(sender As Object, hostObj As Object, window As Object) Handles adxExcelEvents.WindowActivate
        Try
            Dim aSheet As Excel.Worksheet = TryCast(ExcelApp.ActiveSheet, Excel.Worksheet)
            Dim tdNow As Date = Date.Today()
            If tdNow <> dtExcelStart Then
                Dim intLicensekey As Integer = RibbonLicenseManager("", 1)
                If intLicensekey > 0 AndAlso intLicensekey < 3 Then
                    If Not aSheet Is Nothing Then
                        EnableActiveWorksheetButtons(aSheet)
                        ReleaseComObject(aSheet)
                    End If
                    Exit Sub
                End If
            Else
                If Not aSheet Is Nothing Then
                    EnableActiveWorksheetButtons(aSheet)
                    ReleaseComObject(aSheet)
                End If
            End If

        Catch objException As Exception
            MsgBox(objException.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same date and license logic as the WindowActivate handler, applied when a workbook
    ''' becomes active.
    ''' </summary>
    Private Sub adxExcelEvents_WorkbookActivate(sender As Object, hostObj As Object) Handles adxExcelEvents.WorkbookActivate
        Try
            Dim aSheet As Excel.Worksheet = TryCast(ExcelApp.ActiveSheet, Excel.Worksheet)
            Dim tdNow As Date = Date.Today()
            If tdNow <> dtExcelStart Then
                Dim intLicensekey As Integer = RibbonLicenseManager("", 1)
                If intLicensekey > 0 AndAlso intLicensekey < 3 Then
                    If Not aSheet Is Nothing Then
                        EnableActiveWorksheetButtons(aSheet)
                        ReleaseComObject(aSheet)
                    End If
                    Exit Sub
                End If
            Else
                If Not aSheet Is Nothing Then
                    EnableActiveWorksheetButtons(aSheet)
                    ReleaseComObject(aSheet)
                End If
            End If

        Catch objException As Exception
            MsgBox(objException.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

#End Region

#Region " Ribbon Group Rolling Plan "
    ''' <summary>
    ''' Clears rows 3 and below within columns colStart to colEnd. Rows 1 and 2 are treated as
    ''' headers and never touched unless clearAll is set. Errors are shown in a message box and not
    ''' rethrown, so callers carry on with the steps that follow.
    ''' </summary>
    Private Sub ClearConstraints(ByVal wksh As Excel.Worksheet, ByVal colStart As Integer, ByVal colEnd As Integer, ByVal strCol As String, ByVal clearAll As Boolean)
        Try
            If Not wksh Is Nothing Then
                With wksh

                    ' Any active filter is lifted first, so the sheet is left showing all rows
                    ' after the clear.
                    If .FilterMode = True Then
                        .ShowAllData()
                    End If
                    ' With clearAll, every cell loses its values, formats, comments, notes and
                    ' outline. The callers in this class always pass False.
                    If clearAll = True Then
                        .Cells.Clear()
                        .Cells.ClearFormats()
                        .Cells.ClearComments()
                        .Cells.ClearOutline()
                        .Cells.ClearNotes()
                    Else
                        Dim res

                        Dim intHelperCol As Integer = 1
                        ' intHelperCol is the column of the helper cell
                        ' in row 1. The Parameters constraints sheet counts column A, so the
                        ' formula is placed in B1 instead of A1, where it would count itself.
                        If wksh.Name = arrWorksheetNames(7) Then
                            intHelperCol = 2
                        End If

                        ' Calculate number of rows containing data in wksh
                        Dim rngData As Excel.Range = .Range(.Cells(1, intHelperCol), .Cells(1, intHelperCol))
                        If Not rngData Is Nothing Then
                            With rngData
                                ' Calculate number of rows
                                .Formula = "=COUNTA(" & strCol & ":" & strCol & ")+1"
                                ' Calculating just this cell gives a fresh value even though the
                                ' callers have set calculation to manual.
                                .Calculate()
                                ' Get number of rows containing data
                                res = .Cells(1, 1).value
                            End With

                            ' Only if number of rows is numeric and > 2 proceed with cleanup procedure
                            If IsNumeric(res) Then
                                ' A result of 2 or less means nothing below the headers is
                                ' counted. For example, an empty column B gives 0 + 1 = 1 and
                                ' nothing is cleared.
                                If res > 2 Then
                                    Dim rngDataToDelete As Excel.Range = .Range(.Cells(3, colStart), .Cells(CLng(res), colEnd))
                                    rngDataToDelete.Cells(1, 1).select()
                                    If Not rngDataToDelete Is Nothing Then
                                        ' Range.Clear removes formats and comments as well as
                                        ' values within the block, not just the contents.
                                        rngDataToDelete.Clear()
                                        rngDataToDelete.Cells(1, 1).select()
                                        ReleaseComObject(rngDataToDelete)
                                    End If
                                End If
                            End If
                            ReleaseComObject(rngData)
                        End If
                    End If
                End With
            End If
        Catch objException As Exception
            MsgBox(objException.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub


    ''' <summary>
    ''' GetRollingPlan fills the plan grid, the dictionary, the work-center row indexes, the
    ''' time-bucket column indexes, the required times and the plan dimensions through its ByRef
    ''' arguments. The dialog opens only when it returns True.
    ''' </summary>
    Public Sub ClearRollingPlan()
        Try
            Dim rngRollingPlan(,) As Object = Nothing
            Dim arrDictionary(,) As Object = Nothing
            Dim arrCols() As Long = Nothing
            Dim arrReqTimes() As Long = Nothing
            Dim arrWorkCenters() As Long = Nothing
            Dim RollingPlan_Rows As Long
            Dim RollingPlan_Cols As Long
            Dim intRow As Integer
            Dim intCol As Integer
            If GetRollingPlan(rngRollingPlan, arrDictionary, arrWorkCenters, arrCols, arrReqTimes, RollingPlan_Rows, RollingPlan_Cols) = True Then
                Dim userFormClearPlan As New UserFormClearPlan()
                With userFormClearPlan

                    ' Populate the Time Buckets to be displayed in the listbox
                    For intCol = LBound(arrCols) To UBound(arrCols)
                        ' Bucket labels are read from row 1 of the plan grid at each column index
                        ' listed in arrCols.
                        .ListBoxTimeBuckets.Items.Add(rngRollingPlan(1, arrCols(intCol)))
                    Next
                    ' Populate the Work Centers to be displayed in the listbox
                    For intRow = LBound(arrWorkCenters) To UBound(arrWorkCenters)
                        ' Column 1 holds the work center names at the rows in arrWorkCenters.
                        .ListBoxWorkCenters.Items.Add(rngRollingPlan(arrWorkCenters(intRow), 1))
                    Next
                    ' Create form usersheet
                    .Tag = 0
                    .Text = "Clear Plan"
                    .TabControl1.TabPages(0).Select()
                    .ToggleButtonSelectAll.Tag = 0
                    .ToggleButtonSelectAllBuckets.Tag = 0

                    .Worksheet_Name = arrWorksheetNames(0)
                    .ref_Worksheet_Name = arrWorksheetNames(1)
                    .Worksheet_Worksheet_Name = arrWorksheetNames(8)
                    .Dictionary_Worksheet_Name = arrWorksheetNames(9)
                    .Demand_Worksheet_Name = arrWorksheetNames(4)
                    .OpenStocks_Worksheet_Name = arrWorksheetNames(5)
                    .Param_Worksheet_Name = arrWorksheetNames(6)
                    .ParamConstraints_Worksheet_Name = arrWorksheetNames(7)

                    ' The form takes its own references to the column and work-center arrays.
                    ' Setting the locals to Nothing below releases only this method's references,
                    ' not the arrays the form now holds.
                    .plnCols = arrCols
                    .WC = arrWorkCenters
                    ' The form receives the plan row count plus 2 and the column count plus 1, not
                    ' the raw values from GetRollingPlan.
                    .RollingPlan_NumRows = RollingPlan_Rows + 2
                    .RollingPlan_NumCols = RollingPlan_Cols + 1
                    rngRollingPlan = Nothing
                    arrDictionary = Nothing
                    arrCols = Nothing
                    arrWorkCenters = Nothing
                    ' The grid and dictionary arrays are dropped and collected before the modal
                    ' dialog opens, so they are not kept in memory while the form is shown.
                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    If .ShowDialog() = Windows.Forms.DialogResult.OK Then

                    End If
                    ' Dispose runs whatever the dialog result is; the OK branch does nothing here.
                    .Dispose()

                End With
            End If
        Catch objException As Exception
            MsgBox(objException.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Same setup as ClearRollingPlan, except for the form's Tag and title, which put the shared
    ''' form into Load mode.
    ''' </summary>
    Public Sub LoadRollingPlan()
        Try
            Dim rngRollingPlan(,) As Object = Nothing
            Dim arrDictionary(,) As Object = Nothing
            Dim arrCols() As Long = Nothing
            Dim arrReqTimes() As Long = Nothing
            Dim arrWorkCenters() As Long = Nothing
            Dim RollingPlan_Rows As Long
            Dim RollingPlan_Cols As Long
            Dim intRow As Integer
            Dim intCol As Integer
            If GetRollingPlan(rngRollingPlan, arrDictionary, arrWorkCenters, arrCols, arrReqTimes, RollingPlan_Rows, RollingPlan_Cols) = True Then
                Dim userFormClearPlan As New UserFormClearPlan()
                With userFormClearPlan

                    ' Populate the Time Buckets to be displayed in the listbox
                    For intCol = LBound(arrCols) To UBound(arrCols)
                        .ListBoxTimeBuckets.Items.Add(rngRollingPlan(1, arrCols(intCol)))
                    Next
                    ' Populate the Work Centers to be displayed in the listbox
                    For intRow = LBound(arrWorkCenters) To UBound(arrWorkCenters)
                        .ListBoxWorkCenters.Items.Add(rngRollingPlan(arrWorkCenters(intRow), 1))
                    Next
                    ' Create form usersheet
                    .Tag = 1
                    .Text = "Load Plan"
                    .TabControl1.TabPages(0).Select()
                    .ToggleButtonSelectAll.Tag = 0
                    .ToggleButtonSelectAllBuckets.Tag = 0

                    .Worksheet_Name = arrWorksheetNames(0)
                    .ref_Worksheet_Name = arrWorksheetNames(1)
                    .Worksheet_Worksheet_Name = arrWorksheetNames(8)
                    .Dictionary_Worksheet_Name = arrWorksheetNames(9)
                    .Demand_Worksheet_Name = arrWorksheetNames(4)
                    .OpenStocks_Worksheet_Name = arrWorksheetNames(5)
                    .Param_Worksheet_Name = arrWorksheetNames(6)
                    .ParamConstraints_Worksheet_Name = arrWorksheetNames(7)
                    .plnCols = arrCols
                    .WC = arrWorkCenters
                    .RollingPlan_NumRows = RollingPlan_Rows + 2
                    .RollingPlan_NumCols = RollingPlan_Cols + 1
                    rngRollingPlan = Nothing
                    arrDictionary = Nothing
                    arrCols = Nothing
                    arrWorkCenters = Nothing
                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    ' The result is not acted on here, so any loading must happen inside the form
                    ' before it closes.
                    If .ShowDialog() = Windows.Forms.DialogResult.OK Then

                    End If
                    .Dispose()

                End With
            End If
        Catch objException As Exception
            MsgBox(objException.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

#End Region

End Class
