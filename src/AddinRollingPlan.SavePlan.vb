' Saves the active rolling plan into the plans worksheet as flat rows when the Save Plan ribbon
' button is clicked. The plan name and type are read from the rolling plan sheet. The plans sheet
' is then filtered on that name to reject a duplicate. After that, GetRollingPlan supplies the
' plan grid, and one row is appended per planned column and plan row. Calculation stays manual
' while this runs, and the plans sheet is protected again on the normal path and in the error
' handler.
Imports System.Resources
Imports AddinExpress.MSO
Imports System.IO
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class AddinRollingPlan
   Inherits AddinExpress.MSO.ADXAddinModule

#Region "Save Plan"

   Private Sub AdxRibbonButtonSavePlan_OnClick(ByVal sender As System.Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As System.Boolean) Handles AdxRibbonButtonSavePlan.OnClick
      Try
         ' Returning here happens before calculation is switched to manual, so there is nothing to
         ' restore.
         If IsEditing() Then
            Exit Sub
         End If

         If CheckRollingPlanFileStructure(ExcelApp.ActiveWorkbook) Then
            ' Manual calculation stops each cell write in the loop below from triggering a
            ' recalculation; it is set back to automatic at the end and in the Catch block.
            ExcelApp.Calculation = Excel.XlCalculation.xlCalculationManual

            Dim arrRollingPlan As Object(,) = Nothing
            Dim arrDictionary As Object = Nothing

            Dim arrWorkCenters() As Long = Nothing
            Dim arrPlannedCols() As Long = Nothing
            Dim arrReqTimes() As Long = Nothing

            Dim lngNumCols As Long
            Dim lngNumRows As Long

            Dim strRollingPlanName As String = ""
            Dim strRollingPlanType As String = ""

            ' Rows of the plan grid below this index are skipped by the write loop; row 1 is read
            ' separately as the time bucket label.
            Dim datasheet_activeRow As Integer = 5

            Dim wsPlans As Object = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(1))
            If Not wsPlans Is Nothing Then
               Dim wsRollingPlan As Object = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(0))
               If Not wsRollingPlan Is Nothing Then
                  wsRollingPlan.Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl")

                  ' C4 holds the plan name and C3 the plan type; an empty name skips the whole
                  ' save.
                  strRollingPlanName = wsRollingPlan.cells(4, 3).Value
                  strRollingPlanType = wsRollingPlan.cells(3, 3).Value

                  ' Protection is reapplied with UserInterfaceOnly, so macro code can still change
                  ' the sheet while the user's editing stays limited.
                  wsRollingPlan.Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl", , , , True, False, True, True, False, False, False, False, False, False, True, False)
                  ReleaseComObject(wsRollingPlan)
               End If

               With wsPlans

                  .Unprotect("plann!ngT0olsPr0tect!onPl@ns")

                  ' Any earlier filter is cleared so the COUNTA formula and the row writes see
                  ' every row.
                  If .AutoFilterMode = True Then .AutoFilterMode = False

                  ' A1 is used as a scratch cell: if column C holds 11 non-empty cells, A1 becomes
                  ' 12, which bounds the filter range below.
                  .Range(.Cells(1, 1), .Cells(1, 1)).Formula = "=COUNTA(C:C)+1"
                  ' This explicit Calculate is needed because calculation was set to manual above;
                  ' without it A1 would keep a stale value.
                  .Range(.Cells(1, 1), .Cells(1, 1)).Calculate()
                  Dim lngNextID = .Cells(1, 1).Value

                  If IsNumeric(lngNextID) Then
                     If strRollingPlanName <> "" Then
                        Dim rngPlans As Excel.Range = .Range(.Cells(2, 1), .Cells(CLng(lngNextID), 9))
                        If Not rngPlans Is Nothing Then
                           rngPlans.AutoFilter(Field:=1, Criteria1:=strRollingPlanName, Operator:=Excel.XlAutoFilterOperator.xlAnd)
                           Dim lngRowCount As Integer = rngPlans.Offset(1).SpecialCells(Excel.XlCellType.xlCellTypeVisible).Rows.Count
                           If IsNumeric(lngRowCount) Then
                              ' A count of two or fewer is taken to mean the name is not yet
                              ' saved; anything more is rejected as a duplicate.
                              If lngRowCount <= 2 Then

                                 If .AutoFilterMode = True Then .AutoFilterMode = False

                                 ' The next row is recomputed with the filter cleared, so the
                                 ' count reflects every row again.
                                 .Range(.Cells(1, 1), .Cells(1, 1)).Formula = "=COUNTA(C:C)+1"
                                 .Range(.Cells(1, 1), .Cells(1, 1)).Calculate()
                                 lngNextID = .Cells(1, 1).Value

                                 ' GetRollingPlan fills the grid and the column index arrays by
                                 ' reference; when it returns False, nothing is written.
                                 If GetRollingPlan(arrRollingPlan, arrDictionary, arrWorkCenters, arrPlannedCols, arrReqTimes, lngNumRows, lngNumCols) Then
                                    If strRollingPlanType <> "" Then

                                       ' With A1 at 12, writing starts at row 13.
                                       Dim lngID As Long = lngNextID + 1

                                       Dim i As Integer, j As Integer

                                       ' Each planned column writes one row per plan row from row 5
                                       ' up. For example, 3 planned columns and rows 5 to 14 give 30
                                       ' new rows.
                                       For i = LBound(arrPlannedCols) To UBound(arrPlannedCols)
                                          For j = datasheet_activeRow To UBound(arrRollingPlan)
                                             .Cells(lngID, 1) = strRollingPlanName
                                             .Cells(lngID, 2) = strRollingPlanType
                                             ' Row 1 of the planned column supplies the time bucket
                                             ' label.
                                             .Cells(lngID, 3) = arrRollingPlan(1, arrPlannedCols(i))
                                             .Cells(lngID, 4) = arrRollingPlan(j, 1)
                                             .Cells(lngID, 5) = arrRollingPlan(j, 2)
                                             .Cells(lngID, 6) = arrRollingPlan(j, 3)
                                             .Cells(lngID, 7) = arrRollingPlan(j, arrPlannedCols(i))
                                             ' The required-time column is paired with the planned
                                             ' column by the same index i, so both arrays must
                                             ' line up entry by entry.
                                             .Cells(lngID, 8) = arrRollingPlan(j, arrReqTimes(i))
                                             ' The column right after the required-time column is
                                             ' stored as the ninth field.
                                             .Cells(lngID, 9) = arrRollingPlan(j, arrReqTimes(i) + 1)
                                             lngID = lngID + 1
                                          Next
                                       Next

                                       MsgBox("Rolling Plan named '" & strRollingPlanName & "' of type " & strRollingPlanType & " is saved.", MsgBoxStyle.OkOnly, "Save Rolling Plan")

                                       ' The filter is put back on the row 2 headers with no
                                       ' criteria, so every saved row shows.
                                       .Range(.cells(2, 1), .Cells(2, 9)).AutoFilter(1, , , , True)
                                       .Range(.cells(2, 1), .Cells(2, 9)).EntireColumn.AutoFit()
                                    End If
                                 End If
                              Else
                                 MsgBox("Existing Rolling Plan Name! Please, change the name of the Rolling Plan you would like to save!", MsgBoxStyle.OkOnly, "Save Rolling Plan")

                                 ' The duplicate-name filter is removed before the empty filter is
                                 ' restored, so the user sees all rows.
                                 If .AutoFilterMode = True Then .AutoFilterMode = False

                                 .Range(.cells(2, 1), .Cells(2, 9)).AutoFilter(1, , , , True)
                              End If
                           End If
                           ReleaseComObject(rngPlans)
                        End If
                     End If
                  End If

                  ' Reprotecting allows the user to format cells and columns, delete rows, sort
                  ' and filter, while UserInterfaceOnly keeps code writes possible.
                  .Protect("plann!ngT0olsPr0tect!onPl@ns", , , , True, True, True, False, False, False, False, False, True, True, True, False)
               End With

               ReleaseComObject(wsPlans)
            End If

            ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic
         Else
            MsgBox("There are missing worksheets in the Rolling Plan File. Please, rebuild!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
         End If

      Catch ex As Exception
         MsgBox(ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Save Rolling Plan")
         ' The plans sheet is protected again here, so a failure after the unprotect step does not
         ' leave it editable.
         ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(1)).Protect("plann!ngT0olsPr0tect!onPl@ns", , , , True, True, True, False, False, False, False, False, True, True, True, False)
         ExcelApp.Calculation = Excel.XlCalculation.xlCalculationAutomatic

         ' Forcing collection releases COM references that the failed path did not pass to
         ' ReleaseComObject.
         GC.Collect()
         GC.WaitForPendingFinalizers()
      End Try
   End Sub

#End Region


End Class
