' Opens the rolling plan add-in's dialogs and sets which cells of the rolling plan sheet can be
' edited. AutomatedPlanning and LockRollingPlan both start from GetRollingPlan, which fills by
' reference the plan contents, the planning column numbers, the work center row numbers and the
' row and column counts. The first passes these to a planning dialog, and the second uses them to
' choose the editable cells. BuildConstraints opens the build dialog and picks its target
' worksheet from arrWorksheetNames by a numeric tag. Each dialog is shown modally, its result is
' not examined, and it is disposed afterwards; exceptions are reported in a "Rolling Plan" message
' box rather than rethrown.
Imports AddinExpress.MSO
Imports Newtonsoft.Json

Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices


Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

#Region "Methods"
    ''' <summary>
    ''' Fills the automatic planning dialog from the rolling plan and shows it; nothing happens
    ''' unless GetRollingPlan returns True.
    ''' </summary>
    Public Sub AutomatedPlanning()
        Dim arrRollingPlan(,) As Object = Nothing
        Dim arrDictionary(,) As Object = Nothing
        Dim plnCols() As Long = Nothing
        Dim WC() As Long = Nothing
        Dim ReqTimes() As Long = Nothing
        Dim NumRows As Long
        Dim NumCols As Long

        Try
            ' GetRollingPlan fills all seven variables by reference, so the arrays below can only
            ' be relied on inside this branch.
            If GetRollingPlan(arrRollingPlan, arrDictionary, WC, plnCols, ReqTimes, NumRows, NumCols) Then

                Dim UserFormAutomaticPlanning As UserFormAutomaticPlanning = New UserFormAutomaticPlanning

                With UserFormAutomaticPlanning
                    For i = LBound(plnCols) To UBound(plnCols)
                        ' arrRollingPlan is read as (row, column) with 1-based indices. The bucket
                        ' labels come from row 1 of each planning column.
                        .ListBoxTimeBuckets.Items.Add(arrRollingPlan.GetValue(1, plnCols(i)))
                    Next

                    ' Each WC entry is a row number in the plan, and that work center's label is
                    ' read from column 1 of that row.
                    For i = LBound(WC) To UBound(WC)
                        .ListBoxWorkCenters.Items.Add(arrRollingPlan.GetValue(WC(i), 1))
                    Next

                    ' SELECT FIRST TAB
                    .TabControl1.TabPages(0).Select()
                    .ToggleButtonSelectAll.Tag = 0
                    .ToggleButtonSelectAllBuckets.Tag = 0

                    ' The dialog receives worksheet names by their position in arrWorksheetNames;
                    ' index 0 is the sheet being planned, and index 3 is not passed here, unlike
                    ' in BuildConstraints.
                    .Worksheet_Name = arrWorksheetNames(0)

                    .ref_Worksheet_Name = arrWorksheetNames(2)
                    .Worksheet_Worksheet_Name = arrWorksheetNames(8)
                    .Dictionary_Worksheet_Name = arrWorksheetNames(9)
                    .Demand_Worksheet_Name = arrWorksheetNames(4)
                    .OpenStocks_Worksheet_Name = arrWorksheetNames(5)
                    .Param_Worksheet_Name = arrWorksheetNames(6)
                    .ParamConstraints_Worksheet_Name = arrWorksheetNames(7)

                    .plnCols = plnCols
                    .WC = WC
                    .ReqTimes = ReqTimes
                    ' The counts are passed with offsets of 2 rows and 1 column; for example,
                    ' NumRows 40 and NumCols 12 reach the dialog as 42 and 13.
                    .RollingPlan_NumRows = NumRows + 2
                    .RollingPlan_NumCols = NumCols + 1

                    ' Every option starts unchecked except round-up. The two precision boxes get
                    ' defaults of 0.05 and 10 but stay disabled, with the white background set
                    ' explicitly.
                    .CheckBoxCapacityConstraint.Checked = False
                    .CheckBoxGlobalConstraint.Checked = False
                    .CheckBoxMultiplicity.Checked = False
                    .CheckBoxNoStockOuts.Checked = False
                    .CheckBoxRoundUp.Checked = True
                    .CheckBoxStockConstraint.Checked = False
                    .TextBoxCapacityConstraintPrecision.Text = 0.05
                    .TextBoxCapacityConstraintPrecision.Enabled = False
                    .TextBoxCapacityConstraintPrecision.BackColor = Color.White
                    .TextBoxGlobalConstraintPrecision.Text = 10
                    .TextBoxGlobalConstraintPrecision.Enabled = False
                    .TextBoxGlobalConstraintPrecision.BackColor = Color.White

                    ' Arrays are reference types, so the dialog still holds plnCols and WC after
                    ' these locals are cleared; only arrRollingPlan and arrDictionary lose their
                    ' last reference here before the forced collection. ReqTimes is not cleared.
                    arrRollingPlan = Nothing
                    arrDictionary = Nothing
                    plnCols = Nothing
                    WC = Nothing

                    GC.Collect()
                    GC.WaitForPendingFinalizers()

                    ' ShowDialog blocks until the form closes, and OK and every other result lead
                    ' to the same Dispose.
                    If .ShowDialog() = DialogResult.OK Then

                    End If
                    .Dispose()

                End With

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Sets Locked flags on the rolling plan sheet. Excel enforces them only while the sheet is
    ''' protected. With protection on, only the planning cells of each work center block and one
    ''' header cell stay editable.
    ''' </summary>
    Private Sub LockRollingPlan(ByRef wrkshRollingPlan As Excel.Worksheet)
        Dim NumRows As Long
        Dim NumCols As Long
        Dim arrRollingPlan(,) As Object = Nothing
        Dim arrDictionary(,) As Object = Nothing
        Dim plnCols() As Long = Nothing
        Dim WC() As Long = Nothing
        Dim ReqTimes() As Long = Nothing

        Dim headerRow As Integer
        Dim firstTimeIdColIndex As Integer
        Dim lineCheck As Boolean
        Dim i As Integer
        Dim j As Integer

        Try
            ' The sheet layout is fixed: headers are on row 5, and column index 4 marks where the
            ' header block ends on its right.
            headerRow = 5
            firstTimeIdColIndex = 4

            If GetRollingPlan(arrRollingPlan, arrDictionary, WC, plnCols, ReqTimes, NumRows, NumCols) Then

                If Not wrkshRollingPlan Is Nothing Then
                    With wrkshRollingPlan
                        ' The AutoFilter covers row 5, columns 1 to NumCols, and sets no
                        ' criteria on field 1.
                        .Range(.Cells(headerRow, 1), .Cells(headerRow, NumCols)).AutoFilter(Field:=1, _
                                                                       Criteria1:=System.Reflection.Missing.Value, _
                                                                       Operator:=Excel.XlAutoFilterOperator.xlAnd, _
                                                                       Criteria2:=System.Reflection.Missing.Value, _
                                                                       VisibleDropDown:=True)
                        ' If a filter is already applied, ShowAllData makes every row visible
                        ' again, which leaves the sheet unfiltered but keeps the dropdowns.
                        If .FilterMode Then
                            .ShowAllData()
                        End If
                        ' Everything is locked first and the loop only unlocks cells, so any cell
                        ' the loop doesn't reach stays locked.
                        .Columns.Locked = True
                        ' For each planning column, the first block runs from row 6 down to the
                        ' first work center row. Each later block runs from two rows below the
                        ' previous work center row down to the next one. With WC = {10, 20}, rows
                        ' 6 to 10 and 12 to 20 are unlocked and row 11 stays locked.
                        For i = LBound(plnCols) To UBound(plnCols)
                            lineCheck = True
                            For j = LBound(WC) To UBound(WC)
                                ' lineCheck is True only on the first work center, so WC(j - 1) is
                                ' never read at the array's lower bound.
                                If lineCheck Then
                                    .Range(.Cells(headerRow + 1, plnCols(i)), .Cells(WC(j), plnCols(i))).Locked = False
                                    lineCheck = False
                                Else
                                    .Range(.Cells(WC(j - 1) + 2, plnCols(i)), .Cells(WC(j), plnCols(i))).Locked = False
                                End If
                            Next
                        Next
                        ' Relocks rows 1 to 5 of columns 1 to 3, which undoes the loop's unlocking
                        ' there, then unlocks the single cell at row 4, column 3.
                        .Range(.Cells(1, 1), .Cells(headerRow, firstTimeIdColIndex - 1)).Locked = True
                        .Cells(firstTimeIdColIndex, firstTimeIdColIndex - 1).Locked = False

                    End With
                End If
            Else
                ' headerRow and firstTimeIdColIndex are set before the If, so this
                ' branch locks the same header block even when no rolling plan is found.
                If Not wrkshRollingPlan Is Nothing Then
                    With wrkshRollingPlan
                        .Range(.Cells(1, 1), .Cells(headerRow, firstTimeIdColIndex - 1)).Locked = True
                        .Cells(firstTimeIdColIndex, firstTimeIdColIndex - 1).Locked = False
                    End With
                End If
            End If
        Catch ex As Exception
            ' Any error from GetRollingPlan or an Excel call ends locking part way, leaving
            ' whatever flags were already set.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ' find Index of value in Array (-1 if not in array)
    Private Function IsInVarArr1(ByRef varArr() As Long, ByVal vl As Long) As Long
        ' Starting at -1 means no match returns -1. Exit For keeps the first matching index,
        ' counted from the array's own lower bound; for {7, 3, 7} and vl 7 the result is 0.
        Dim function_ret As Long = -1
        For i = LBound(varArr) To UBound(varArr)
            If varArr(i) = vl Then
                function_ret = i
                Exit For
            End If
        Next
        IsInVarArr1 = function_ret
    End Function

    ''' <summary>
    ''' formTag picks the target worksheet, caption becomes the dialog caption, and showDefaultValue
    ''' shows the default value field. Tags 0 and 5 to 8 hide that field whatever showDefaultValue is.
    ''' </summary>
    Public Sub BuildConstraints(formTag As Integer, caption As String, showDefaultValue As Boolean)
        Try

            ' Opens the build dialog set up for one worksheet; all worksheet names are passed, and
            ' the tag selects which one is the target.
            Dim UserFormBuildRollingPlan As UserFormBuildRollingPlan = New UserFormBuildRollingPlan
            Dim i As Integer
            If Not UserFormBuildRollingPlan Is Nothing Then
                With UserFormBuildRollingPlan

                    ' strCombo supplies the time bucket choices and the first is preselected; an
                    ' empty strCombo makes SelectedIndex = 0 throw, which the Catch reports.
                    For i = LBound(strCombo) To UBound(strCombo)
                        .ComboBoxTimeBucket.Items.Add(strCombo(i))
                    Next

                    .ComboBoxTimeBucket.SelectedIndex = 0
                    ' The form opens with only the year fields visible; the variable and day
                    ' fields stay hidden.
                    .LabelYear.Visible = True
                    .TextBoxYearFrom.Visible = True
                    .LabelVar.Visible = False
                    .TextBoxVarFrom.Visible = False
                    .LabelDay.Visible = False
                    .TextBoxDayFrom.Visible = False
                    .LabelDefaultValue.Visible = False
                    .TextBoxDefaultValue.Visible = False

                    .Tag = formTag
                    ' showDefaultValue is applied before the Select Case, so the per-tag hiding
                    ' below overrides it.
                    If showDefaultValue = True Then
                        .LabelDefaultValue.Visible = True
                        .TextBoxDefaultValue.Visible = True
                    Else
                        .LabelDefaultValue.Visible = False
                        .TextBoxDefaultValue.Visible = False
                    End If

                    .Text = caption
                    ' Index 3 is passed here as well, because tags 1 and 3 make it the target
                    ' worksheet.
                    .ref_Worksheet_Name = arrWorksheetNames(2)
                    .Worksheet_Worksheet_Name = arrWorksheetNames(8)
                    .Dictionary_Worksheet_Name = arrWorksheetNames(9)
                    .Demand_Worksheet_Name = arrWorksheetNames(4)
                    .OpenStocks_Worksheet_Name = arrWorksheetNames(5)
                    .Param_Worksheet_Name = arrWorksheetNames(6)
                    .ParamConstraints_Worksheet_Name = arrWorksheetNames(7)
                    .WorkcentersConstraints_Worksheet_Name = arrWorksheetNames(3)

                    ' Tag holds the Integer formTag, so each Case compares numerically; a tag
                    ' outside 0 to 10 matches no Case and this method sets no Worksheet_Name.
                    Select Case .Tag

                        Case 0
                            ' Rolling Plan
                            .Worksheet_Name = arrWorksheetNames(0)
                            .LabelDefaultValue.Visible = False
                            .TextBoxDefaultValue.Visible = False

                        ' Tags come in pairs sharing a worksheet: 1 and 3 use index 3, 2 and 4 use
                        ' index 4, 5 and 6 use index 5, 7 and 8 use index 6, and 9 and 10 use
                        ' index 7.
                        Case 1
                            'NoCapacityConstraintOnWC:
                            .Worksheet_Name = arrWorksheetNames(3)

                        Case 2
                            'NoMaxLotsize:
                            .Worksheet_Name = arrWorksheetNames(4)

                        Case 3
                            'MinLotsizeConstraintOnWC:
                            .Worksheet_Name = arrWorksheetNames(3)

                        Case 4
                            'NoMinLotsize:
                            .Worksheet_Name = arrWorksheetNames(4)

                        Case 5
                            'NoStockouts:
                            .Worksheet_Name = arrWorksheetNames(5)
                            .LabelDefaultValue.Visible = False
                            .TextBoxDefaultValue.Visible = False

                        Case 6
                            'MinStockInventoryConstraint
                            .Worksheet_Name = arrWorksheetNames(5)
                            .LabelDefaultValue.Visible = False
                            .TextBoxDefaultValue.Visible = False

                        Case 7
                            'MaxStockInventoryConstraint
                            .Worksheet_Name = arrWorksheetNames(6)
                            .LabelDefaultValue.Visible = False
                            .TextBoxDefaultValue.Visible = False

                        Case 8
                            'StockOutsMultiplicities
                            .Worksheet_Name = arrWorksheetNames(6)
                            .LabelDefaultValue.Visible = False
                            .TextBoxDefaultValue.Visible = False

                        Case 9
                            'GlobalConstraint
                            .Worksheet_Name = arrWorksheetNames(7)

                        Case 10
                            'GlobalCostConstraint
                            .Worksheet_Name = arrWorksheetNames(7)

                    End Select

                    ' The dialog result is ignored, so any work is left to the form itself before
                    ' it closes.
                    If .ShowDialog() = DialogResult.OK Then

                    End If
                    .Dispose()
                End With

                UserFormBuildRollingPlan = Nothing

                ' The form reference is dropped after Dispose and a collection is forced, the same
                ' cleanup the error paths use.
                GC.Collect()
                GC.WaitForPendingFinalizers()
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
#End Region

End Class
