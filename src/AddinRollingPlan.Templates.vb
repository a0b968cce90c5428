' Prepares the add-in's template worksheets. BuildTemplates matches the target sheet's name
' against arrWorksheetNames and runs that sheet's branch: unprotect it, rebuild its header row
' from a source sheet, then protect it again. When init is False, old constraints are cleared
' before the rebuild, and most branches rebuild constraints after the headers.
' BuildWorksheetHeaders does the header step for every sheet except the first: it copies a
' vertical block of column 3 on the source sheet and pastes it transposed across row 2 of the
' target. Errors go to a message box and are not rethrown.
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Windows.Forms

Imports AddinExpress.MSO
Imports AddinExpress.XL
Imports Microsoft.Office.Core
Imports Excel = Microsoft.Office.Interop.Excel

Imports Newtonsoft.Json


Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

    
#Region "BuildTemplates: Builds the templates and writes values on cells"

    ''' <summary>
    ''' Builds the templates and writes values on cells
    ''' </summary>
    Public Sub BuildTemplates(ByVal wksheetTo As Excel.Worksheet, ByVal wkSheetFrom As Excel.Worksheet, ByVal init As Boolean)
        Try
            ' A Nothing target does nothing at all, and a sheet whose name matches no entry of
            ' arrWorksheetNames falls through the Select with no change.
            If wksheetTo IsNot Nothing Then
                Select Case wksheetTo.Name
                    Case arrWorksheetNames(0)
                        With wksheetTo
                            ' Each sheet has its own password, and the Protect call at the end of
                            ' the branch must use the same one. If the password does not match,
                            ' Unprotect raises an error and the Catch handler reports it.
                            .Unprotect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl")
                            ' With init True only the headers are written. Otherwise earlier
                            ' constraints are cleared first, so the rebuild does not stack on
                            ' stale ones.
                            If init Then
                                BuildRollingPlanWkshHeaders(2, 34, 3, wksheetTo, wkSheetFrom)
                            Else
                                ClearConstraints(wksheetTo, 1, 2000, "B", True)
                                BuildRollingPlanWkshHeaders(2, 34, 3, wksheetTo, wkSheetFrom)
                                BuildConstraints(0, "Build Rolling Plan Template", False)
                            End If
                            ' Locking runs while the sheet is still unprotected, before the
                            ' protection below is applied.
                            LockRollingPlan(wksheetTo)
                            ' UserInterfaceOnly is True, so code can still edit the sheet while
                            ' users cannot. Users may format columns and rows, sort and filter,
                            ' but may not format cells, insert or delete.
                            .Protect("plann!ngT0olsPr0tect!onR0ll!ngPl@nTmpl", , , , True, False, True, True, False, False, False, False, False, True, True, False)
                            ' Alerts stay off after this branch, so later Excel prompts in the
                            ' session are suppressed.
                            ExcelApp.DisplayAlerts = False
                        End With
                    Case arrWorksheetNames(1)
                        With wksheetTo
                            .Unprotect("plann!ngT0olsPr0tect!onPl@ns")
                            If init Then
                                If wksheetTo IsNot Nothing Then
                                    ' Source rows 35 to 43 of column 3 give nine header cells,
                                    ' placed in row 2, columns 1 to 9.
                                    BuildWorksheetHeaders(35, 43, 3, wksheetTo, wkSheetFrom)
                                End If
                            Else
                                If wksheetTo IsNot Nothing Then
                                    ' Only this branch and the param constraints branch clear
                                    ' without rebuilding constraints afterwards, and this one ends
                                    ' its clear range at column "E".
                                    ClearConstraints(wksheetTo, 1, 9, "E", True)
                                    BuildWorksheetHeaders(35, 43, 3, wksheetTo, wkSheetFrom)
                                End If
                            End If
                            With wksheetTo
                                ' These flags differ from the rolling plan sheet: cells and
                                ' columns may be formatted and rows deleted, but rows may not be
                                ' formatted.
                                .Protect("plann!ngT0olsPr0tect!onPl@ns", , , , True, True, True, False, False, False, False, False, True, True, True, False)
                                ' Everything is unlocked first, then rows 1 and 2 are relocked, so
                                ' with protection on only the hidden row and the header row are
                                ' read-only. Reversing the order would leave the header row
                                ' editable. UserInterfaceOnly protection is what lets code change
                                ' Locked after Protect.
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                .Rows(2).Locked = True
                            End With
                            ExcelApp.DisplayAlerts = False
                        End With
                    Case arrWorksheetNames(2)
                        With wksheetTo
                            .Unprotect("plann!ngT0olsPr0tect!onW0rkCenters&Skus")
                            If init Then
                                If wksheetTo IsNot Nothing Then
                                    BuildWorksheetHeaders(44, 50, 3, wksheetTo, wkSheetFrom)
                                End If
                            Else
                                If wksheetTo IsNot Nothing Then
                                    ClearConstraints(wksheetTo, 1, 7, "B", True)
                                    BuildWorksheetHeaders(44, 50, 3, wksheetTo, wkSheetFrom)
                                End If
                            End If
                            With wksheetTo
                                .Protect("plann!ngT0olsPr0tect!onW0rkCenters&Skus", , , , True, True, True, False, False, False, False, False, True, True, True, False)
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                ' Cell A1 is left editable even though the rest of row 1 is
                                ' locked.
                                .Cells(1, 1).Locked = False
                                .Rows(2).Locked = True
                            End With
                            ExcelApp.DisplayAlerts = False
                        End With
                    Case arrWorksheetNames(3)
                        With wksheetTo
                            .Unprotect("plann!ngT0olsPr0tect!onW0rkCentersC0nstr@ints")
                            If init Then
                                If wksheetTo IsNot Nothing Then
                                    BuildWorksheetHeaders(51, 53, 3, wksheetTo, wkSheetFrom)
                                End If
                            Else
                                If wksheetTo IsNot Nothing Then
                                    ClearConstraints(wksheetTo, 1, 3, "B", True)
                                    BuildWorksheetHeaders(51, 53, 3, wksheetTo, wkSheetFrom)
                                    BuildConstraints(1, "Build Work Centers' Constraints", True)
                                End If
                            End If
                            With wksheetTo
                                ' From here on, the protection also allows deleting columns as
                                ' well as rows.
                                .Protect("plann!ngT0olsPr0tect!onW0rkCentersC0nstr@ints", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                .Rows(2).Locked = True
                            End With
                            ExcelApp.DisplayAlerts = False
                        End With
                    Case arrWorksheetNames(4)
                        With wksheetTo
                            .Unprotect("plann!ngT0olsPr0tect!onDem@nd")
                            If init Then
                                If wksheetTo IsNot Nothing Then
                                    ' Rows 54 to 59 give six headers, filling columns A to F of
                                    ' row 2.
                                    BuildWorksheetHeaders(54, 59, 3, wksheetTo, wkSheetFrom)
                                End If
                            Else
                                If wksheetTo IsNot Nothing Then
                                    ClearConstraints(wksheetTo, 1, 6, "B", True)
                                    BuildWorksheetHeaders(54, 59, 3, wksheetTo, wkSheetFrom)
                                    BuildConstraints(2, "Build Demand Template", True)
                                End If
                            End If
                            With wksheetTo
                                .Protect("plann!ngT0olsPr0tect!onDem@nd", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                .Rows(2).Locked = True
                                ' Column 7 lies just past those six headers, so cell G2 stays
                                ' editable while the header row itself is locked.
                                .Cells(2, 7).Locked = False
                            End With
                            ExcelApp.DisplayAlerts = False
                        End With
                    Case arrWorksheetNames(5)
                        With wksheetTo
                            .Unprotect("plann!ngT0olsPr0tect!on0penStocks")
                            If init Then
                                If wksheetTo IsNot Nothing Then
                                    BuildWorksheetHeaders(60, 63, 3, wksheetTo, wkSheetFrom)
                                End If
                            Else
                                If wksheetTo IsNot Nothing Then
                                    ClearConstraints(wksheetTo, 1, 4, "B", True)
                                    BuildWorksheetHeaders(60, 63, 3, wksheetTo, wkSheetFrom)
                                    BuildConstraints(5, "Build Open Stocks Template", True)
                                End If
                            End If
                            With wksheetTo
                                .Protect("plann!ngT0olsPr0tect!on0penStocks", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                .Rows(2).Locked = True
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                .Rows(2).Locked = True
                            End With
                            ExcelApp.DisplayAlerts = False
                        End With
                    Case arrWorksheetNames(6)
                        With wksheetTo
                            .Unprotect("plann!ngT0olsPr0tect!onPar@m")
                            If init Then
                                If wksheetTo IsNot Nothing Then
                                    BuildWorksheetHeaders(64, 67, 3, wksheetTo, wkSheetFrom)
                                End If
                            Else
                                If wksheetTo IsNot Nothing Then
                                    ClearConstraints(wksheetTo, 1, 4, "B", True)
                                    BuildWorksheetHeaders(64, 67, 3, wksheetTo, wkSheetFrom)
                                    BuildConstraints(7, "Build Param Template", True)
                                End If
                            End If
                            With wksheetTo
                                .Protect("plann!ngT0olsPr0tect!onPar@m", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                .Rows(2).Locked = True
                            End With
                            ExcelApp.DisplayAlerts = False
                        End With
                    Case arrWorksheetNames(7)
                        With wksheetTo
                            .Unprotect("plann!ngT0olsPr0tect!onPar@mC0nstr@ints")
                            If init Then
                                If wksheetTo IsNot Nothing Then
                                    BuildWorksheetHeaders(68, 69, 3, wksheetTo, wkSheetFrom)
                                End If
                            Else
                                If wksheetTo IsNot Nothing Then
                                    ClearConstraints(wksheetTo, 1, 2, "A", True)
                                    BuildWorksheetHeaders(68, 69, 3, wksheetTo, wkSheetFrom)
                                    BuildConstraints(9, "Build Param Constraints", True)
                                End If
                            End If
                            With wksheetTo
                                .Protect("plann!ngT0olsPr0tect!onPar@mC0nstr@ints", , , , True, True, True, False, False, False, False, True, True, True, True, False)
                                .Rows.Locked = False
                                .Rows(1).Locked = True
                                .Rows(2).Locked = True
                            End With
                            ExcelApp.DisplayAlerts = False
                        End With
                End Select
            End If
        Catch ex As Exception
            ' Errors are only shown to the user, so a failure partway through can leave the sheet
            ' unprotected.
            MsgBox(ex.Message, vbExclamation, "Rolling Plan")
            ' Forcing a collection and waiting for finalizers lets COM wrappers that are no longer
            ' referenced release their Excel objects after a failure.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' rwRangeIni and rwRangeFin select a vertical run of source rows in column clRange, and the
    ''' same number of cells is filled across row 2 of wkshTo. If either sheet is Nothing, the
    ''' method does nothing.
    ''' </summary>
    Private Sub BuildWorksheetHeaders(ByVal rwRangeIni As Integer, ByVal rwRangeFin As Integer, ByVal clRange As Integer, ByVal wkshTo As Excel.Worksheet, ByVal wkshFrom As Excel.Worksheet)
        Try
            If wkshFrom IsNot Nothing AndAlso wkshTo IsNot Nothing Then
                Dim rg1 As Excel.Range = wkshFrom.Range(wkshFrom.Cells(rwRangeIni, clRange), wkshFrom.Cells(rwRangeFin, clRange))
                If rg1 IsNot Nothing Then
                    ' The target width is 1 plus the row span. For example, rows 44 to 50 give 7
                    ' cells, which land in columns 1 to 7 of row 2.
                    Dim rg2 As Excel.Range = wkshTo.Range(wkshTo.Cells(2, 1), wkshTo.Cells(2, 1 + (rwRangeFin - rwRangeIni)))
                    If rg2 IsNot Nothing Then
                        ' The copy goes through the clipboard, so it must come right before the
                        ' PasteSpecial call with nothing in between that could overwrite it.
                        rg1.Copy()
                        ' The range covers only row 1, columns 1 to 5, so EntireRow hides just row
                        ' 1.
                        wkshTo.Range(wkshTo.Cells(1, 1), wkshTo.Cells(1, 5)).EntireRow.Hidden = True
                        ' The last argument is Transpose True, which turns the vertical source
                        ' column into the horizontal header row, with formats and contents pasted
                        ' together.
                        rg2.PasteSpecial(Excel.XlPasteType.xlPasteAll, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, , True)
                        ' Field 1 with no criteria filters nothing and only puts drop-down filter
                        ' buttons on the header row.
                        rg2.AutoFilter(1, , Excel.XlAutoFilterOperator.xlAnd, , True)
                        rg2.Columns.AutoFit()
                        ' Both ranges are released explicitly so Excel does not keep the COM
                        ' references until garbage collection.
                        ReleaseComObject(rg2)
                    End If
                    ReleaseComObject(rg1)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
#End Region
End Class
