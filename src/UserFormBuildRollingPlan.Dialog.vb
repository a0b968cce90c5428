' A dialog checks a planning request against the active Excel workbook. When every field is valid,
' it passes a computed time period to one of eleven build or add routines, chosen by the form's
' Tag. OK first measures the reference and destination worksheets with temporary COUNTA formulas
' to find how many buckets still fit below the rows already used. It then validates the bucket
' count, the start fields that the selected time-bucket index requires, and the default value. The
' combo box handler decides which start fields are visible, and the Leave handlers truncate typed
' numbers, so both shape the input that OK reads. Invalid fields turn red and the form stays open;
' only a fully valid request sets DialogResult.OK and closes it.
Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs in two stages that share number_of_buckets. The Excel stage computes the largest
    ''' allowed bucket count, and the validation stage compares the user's input with it. If the
    ''' Excel stage is skipped or stops early, number_of_buckets stays 0, so no entered bucket count
    ''' can pass and the request does not finish.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Dim xlApp As Microsoft.Office.Interop.Excel.Application
        Dim day_OK As Boolean
        Dim number_of_buckets_OK As Boolean
        Dim default_value_OK As Boolean
        Dim this_day_from As Integer
        Dim this_var_from As Integer
        Dim this_year_from As Integer
        ' Upper bound for the bucket count, 0 until the Excel stage sets it; it is a Long, so the
        ' Double quotient assigned below is rounded to a whole number.
        Dim number_of_buckets As Long


        ' Reused: first as the destination column that holds the temporary count formula, then as
        ' the bucket count the user entered, which is the value GetTimePeriod receives.
        Dim this_col As Integer
        Try
            ' The wait cursor covers the Excel round trips; the Finally block restores it on every
            ' path.
            Me.Cursor = Cursors.WaitCursor
            ' The add-in's shared Excel application; when it is Nothing the handler does nothing
            ' and the dialog stays open.
            xlApp = AddinRollingPlan.CurrentInstance.ExcelApp
            If Not (xlApp Is Nothing) Then
                day_OK = False
                number_of_buckets_OK = False
                default_value_OK = False

                '***  we have 2 part where we will use xlApp object
                Dim oWorksheet_ref As Microsoft.Office.Interop.Excel.Worksheet
                ' Indexing Worksheets by a name that does not exist throws, so a missing reference
                ' sheet ends in the Catch block rather than in the Nothing test below.
                oWorksheet_ref = xlApp.ActiveWorkbook.Worksheets(_ref_Worksheet_Name)
                If Not (oWorksheet_ref Is Nothing) Then

                    Dim my_col = "B"  '* always this column
                    Dim no_of_rows_in_col As Object
                    Dim oRng3 As Microsoft.Office.Interop.Excel.Range
                    ' Cell A1 of the reference sheet is used as scratch space; whatever it held is
                    ' replaced by the count formula, which stays there afterwards.
                    oRng3 = oWorksheet_ref.Range(oWorksheet_ref.Cells(1, 1), oWorksheet_ref.Cells(1, 1))
                    If Not (oRng3 Is Nothing) Then

                        ' COUNTA counts the non-empty cells in the whole of column B, and +1 is
                        ' added. Example: a header plus 50 filled rows in B gives 51 + 1 = 52.
                        oRng3.Formula = "=COUNTA(" & my_col & ":" & my_col & ")+1"
                        ' Calculate forces the new formula to evaluate even when workbook
                        ' calculation is manual, so the value read next is current.
                        oRng3.Calculate()
                        no_of_rows_in_col = oRng3.Cells(1, 1).value
                        If IsNumeric(no_of_rows_in_col) Then
                            ' A value above 2 needs at least two non-empty cells in column B, such
                            ' as a header and one data row; a header alone gives 2 and is
                            ' rejected.
                            If no_of_rows_in_col > 2 Then '* this means there is data in worksheet Basic.WorkCentersAndSkus
                                '*.............. B) this code is needed to compute no of buckets and number of months
                                Dim oWorksheet_dest As Microsoft.Office.Interop.Excel.Worksheet

                                Dim oRng4_dest As Microsoft.Office.Interop.Excel.Range
                                ' Capacity is measured on the sheet named by _Worksheet_Name,
                                ' using the same COUNTA technique as the reference sheet.
                                oWorksheet_dest = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                                If Not (oWorksheet_dest Is Nothing) Then
                                    this_col = 1
                                    ' For every other Tag the formula sits in A1 and counts column
                                    ' B, so in both layouts the formula cell lies outside the
                                    ' column being counted.
                                    If Me.Tag = 9 Or Me.Tag = 10 Then '* Params and Params Constraints are located in column B, because
                                        this_col = 2                  '* they have String in column A (ParamName)
                                        my_col = "A"                  '* compute no of rows in column A
                                    End If

                                    oRng4_dest = oWorksheet_dest.Range(oWorksheet_dest.Cells(1, this_col), oWorksheet_dest.Cells(1, this_col))
                                    If Not (oRng4_dest Is Nothing) Then

                                        ' Same +1 count as on the reference sheet; here it gives
                                        ' the number of rows already taken on the destination
                                        ' sheet.
                                        oRng4_dest.Formula = "=COUNTA(" & my_col & ":" & my_col & ")+1"
                                        oRng4_dest.Calculate()
                                        Dim no_of_rows_of_this_ws = oRng4_dest.Cells(1, 1).value
                                        If IsNumeric(no_of_rows_of_this_ws) Then
                                            ' Rows.CountLarge is the sheet's total row capacity,
                                            ' read as a 64-bit count so large sheets do not
                                            ' overflow.
                                            Dim max_Row = oWorksheet_dest.Rows.CountLarge
                                            If Not (max_Row Is Nothing) Then
                                                If max_Row > 0 Then
                                                    ' Free rows are divided by the reference count, so
                                                    ' one bucket is counted as taking that many rows.
                                                    ' Example: capacity 1,048,576, 101 rows used and a
                                                    ' reference count of 52 give 1,048,475 / 52 ≈
                                                    ' 20,163, which the next test caps at 1000. Capacity
                                                    ' 1,000 with 900 used and 52 per bucket gives 1.92,
                                                    ' stored as 2.
                                                    number_of_buckets = (max_Row - no_of_rows_of_this_ws) / no_of_rows_in_col
                                                    ' Caps the allowed bucket count at 1000. A result
                                                    ' below 1 means not even one bucket fits, so 0 is
                                                    ' stored and any entered count then fails
                                                    ' validation.
                                                    If number_of_buckets > 1000 Then
                                                        number_of_buckets = 1000
                                                    ElseIf number_of_buckets < 1 Then
                                                        MsgBox("There is no more space to add data on this worksheet!", MsgBoxStyle.Exclamation, "Add Constraints")
                                                        number_of_buckets = 0
                                                    Else
                                                        number_of_buckets = number_of_buckets
                                                    End If
                                                End If
                                                ' Frees the COM wrapper for the destination count
                                                ' cell.
                                                ReleaseComObject(oRng4_dest)
                                            End If
                                        End If
                                    End If
                                    ReleaseComObject(oWorksheet_dest)
                                End If
                                '*..............................................................................................
                            Else
                                MsgBox("Please, enter some data in Basic.WorkCentersAndSkus worksheet, and try again!", MsgBoxStyle.Exclamation, "Build Rolling Plan")
                                ' Closing here does not leave the handler; the validation stage
                                ' below still runs with number_of_buckets at 0, so it cannot reach
                                ' the dispatch.
                                Me.Close()
                            End If
                        Else
                            Me.Close()
                        End If
                        ReleaseComObject(oRng3)
                    Else
                        Me.Close()
                    End If
                    ' The reference sheet and range wrappers are released before the validation
                    ' stage, which reads only the form's controls.
                    ReleaseComObject(oWorksheet_ref)
                Else
                    Me.Close()
                End If

                With Me
                    ' Validation stage: each field is checked on its own and coloured white or
                    ' red, so the user sees every bad field at once rather than only the first.
                    If IsNumeric(.TextBoxNumberOfBuckets.Text) Then
                        ' IsNumeric accepts text that CInt cannot hold, such as 1e10; CInt then
                        ' throws and the Catch block closes the form. With number_of_buckets =
                        ' 1000, entering 1200 fails and the label reads "Number of Buckets(Max.
                        ' 1000)".
                        If (CInt(.TextBoxNumberOfBuckets.Text) >= 1 And CInt(.TextBoxNumberOfBuckets.Text) <= number_of_buckets) Then
                            this_col = CInt(.TextBoxNumberOfBuckets.Text)
                            .LabelNumberOfBuckets.Text = "Number of Buckets"
                            .TextBoxNumberOfBuckets.BackColor = Color.White
                            number_of_buckets_OK = True
                        Else
                            .LabelNumberOfBuckets.Text = "Number of Buckets"
                            .LabelNumberOfBuckets.Text = .LabelNumberOfBuckets.Text & "(Max. " & number_of_buckets & ")"
                            .TextBoxNumberOfBuckets.BackColor = Color.Red
                            number_of_buckets_OK = False
                        End If
                    Else
                        .TextBoxNumberOfBuckets.BackColor = Color.Red
                        number_of_buckets_OK = False
                    End If
                    ' The selected index decides which start fields are required, matching the
                    ' fields shown by ComboBoxTimeBucket_SelectedIndexChanged. Every case needs a
                    ' year from 1901 to 2200 inclusive. With no selection (index -1) no case runs,
                    ' day_OK stays False, and the request cannot finish.
                    Select Case .ComboBoxTimeBucket.SelectedIndex
                        Case 0 '* case YEAR only
                            If IsNumeric(.TextBoxYearFrom.Text) Then
                                If (CInt(.TextBoxYearFrom.Text) > 1900 And CInt(.TextBoxYearFrom.Text) <= 2200) Then
                                    this_year_from = CInt(.TextBoxYearFrom.Text)
                                    .TextBoxYearFrom.BackColor = Color.White
                                    day_OK = True
                                Else
                                    .TextBoxYearFrom.BackColor = Color.Red
                                    day_OK = False
                                End If
                            Else
                                .TextBoxYearFrom.BackColor = Color.Red
                                day_OK = False
                            End If
                        Case 1 '* case YEAR AND DAY
                            If IsNumeric(.TextBoxYearFrom.Text) Then
                                If (CInt(.TextBoxYearFrom.Text) > 1900 And CInt(.TextBoxYearFrom.Text) <= 2200) Then
                                    this_year_from = CInt(.TextBoxYearFrom.Text)
                                    .TextBoxYearFrom.BackColor = Color.White
                                    day_OK = True
                                    If IsNumeric(.TextBoxVarFrom.Text) Then
                                        ' For index 1 the second field accepts only 1 or 2.
                                        If (CInt(.TextBoxVarFrom.Text) > 0 And CInt(.TextBoxVarFrom.Text) <= 2) Then
                                            this_var_from = CInt(.TextBoxVarFrom.Text)
                                            .TextBoxVarFrom.BackColor = Color.White
                                            day_OK = True
                                        Else
                                            .TextBoxVarFrom.BackColor = Color.Red
                                            day_OK = False
                                        End If
                                    Else
                                        .TextBoxVarFrom.BackColor = Color.Red
                                        day_OK = False
                                    End If
                                Else
                                    .TextBoxYearFrom.BackColor = Color.Red
                                    day_OK = False
                                End If
                            Else
                                .TextBoxYearFrom.BackColor = Color.Red
                                day_OK = False
                            End If
                        Case 2 '* case YEAR, DAY AND HOUR
                            If IsNumeric(.TextBoxYearFrom.Text) Then
                                If (CInt(.TextBoxYearFrom.Text) > 1900 And CInt(.TextBoxYearFrom.Text) <= 2200) Then
                                    this_year_from = CInt(.TextBoxYearFrom.Text)
                                    .TextBoxYearFrom.BackColor = Color.White
                                    day_OK = True
                                    If IsNumeric(.TextBoxVarFrom.Text) Then
                                        ' For index 2 the second field accepts 1 to 4.
                                        If (CInt(.TextBoxVarFrom.Text) > 0 And CInt(.TextBoxVarFrom.Text) <= 4) Then
                                            this_var_from = CInt(.TextBoxVarFrom.Text)
                                            .TextBoxVarFrom.BackColor = Color.White
                                            day_OK = True
                                        Else
                                            .TextBoxVarFrom.BackColor = Color.Red
                                            day_OK = False
                                        End If
                                    Else
                                        .TextBoxVarFrom.BackColor = Color.Red
                                        day_OK = False
                                    End If
                                Else
                                    .TextBoxYearFrom.BackColor = Color.Red
                                    day_OK = False
                                End If
                            Else
                                .TextBoxYearFrom.BackColor = Color.Red
                                day_OK = False
                            End If
                        Case 3 '* case YEAR, DAY, HOUR and QUARTER
                            If IsNumeric(.TextBoxYearFrom.Text) Then
                                If (CInt(.TextBoxYearFrom.Text) > 1900 And CInt(.TextBoxYearFrom.Text) <= 2200) Then
                                    this_year_from = CInt(.TextBoxYearFrom.Text)
                                    .TextBoxYearFrom.BackColor = Color.White
                                    day_OK = True
                                    If IsNumeric(.TextBoxVarFrom.Text) Then
                                        ' For index 3 the second field accepts 1 to 12.
                                        If (CInt(.TextBoxVarFrom.Text) > 0 And CInt(.TextBoxVarFrom.Text) <= 12) Then
                                            this_var_from = CInt(.TextBoxVarFrom.Text)
                                            .TextBoxVarFrom.BackColor = Color.White
                                            day_OK = True
                                        Else
                                            .TextBoxVarFrom.BackColor = Color.Red
                                            day_OK = False
                                        End If
                                    Else
                                        .TextBoxVarFrom.BackColor = Color.Red
                                        day_OK = False
                                    End If
                                Else
                                    .TextBoxYearFrom.BackColor = Color.Red
                                    day_OK = False
                                End If
                            Else
                                .TextBoxYearFrom.BackColor = Color.Red
                                day_OK = False
                            End If
                        Case 4 '* case YEAR, DAY, WEEK
                            If IsNumeric(.TextBoxYearFrom.Text) Then
                                If (CInt(.TextBoxYearFrom.Text) > 1900 And CInt(.TextBoxYearFrom.Text) <= 2200) Then
                                    this_year_from = CInt(.TextBoxYearFrom.Text)
                                    .TextBoxYearFrom.BackColor = Color.White
                                    day_OK = True
                                    If IsNumeric(.TextBoxVarFrom.Text) Then
                                        ' day_OK is already True at this point, so this test
                                        ' reduces to the value being positive.
                                        If (CInt(.TextBoxVarFrom.Text) > 0 And day_OK) Then
                                            ' DatePart with Monday-start weeks and FirstFourDays
                                            ' gives the week number of the last day of the year.
                                            ' When that day belongs to week 1 of the next year the
                                            ' result is 1, so the limit is raised to 52. A year
                                            ' whose last day falls in week 53 allows up to 53.
                                            Dim max_week = DatePart("ww", DateSerial(CInt(.TextBoxYearFrom.Text), 12, 31), FirstDayOfWeek.Monday, FirstWeekOfYear.FirstFourDays)
                                            If max_week < 52 Then max_week = 52
                                            If CInt(.TextBoxVarFrom.Text) <= max_week Then
                                                this_var_from = CInt(.TextBoxVarFrom.Text)
                                                .TextBoxVarFrom.BackColor = Color.White
                                                day_OK = True
                                            Else
                                                .TextBoxVarFrom.BackColor = Color.Red
                                                day_OK = False
                                            End If
                                        Else
                                            .TextBoxVarFrom.BackColor = Color.Red
                                            day_OK = False
                                        End If
                                    Else
                                        .TextBoxVarFrom.BackColor = Color.Red
                                        day_OK = False
                                    End If
                                Else
                                    .TextBoxYearFrom.BackColor = Color.Red
                                    day_OK = False
                                End If
                            Else
                                .TextBoxYearFrom.BackColor = Color.Red
                                day_OK = False
                            End If
                        Case 5 '* case YEAR, DAY, WEEK and DAY
                            If IsNumeric(.TextBoxYearFrom.Text) Then
                                If (CInt(.TextBoxYearFrom.Text) > 1900 And CInt(.TextBoxYearFrom.Text) <= 2200) Then
                                    this_year_from = CInt(.TextBoxYearFrom.Text)
                                    .TextBoxYearFrom.BackColor = Color.White
                                    day_OK = True
                                    If IsNumeric(.TextBoxVarFrom.Text) Then
                                        ' For index 5 the second field is a month, 1 to 12, used
                                        ' below to build the first day of that month.
                                        If (CInt(.TextBoxVarFrom.Text) > 0 And CInt(.TextBoxVarFrom.Text) <= 12) Then
                                            this_var_from = CInt(.TextBoxVarFrom.Text)
                                            .TextBoxVarFrom.BackColor = Color.White
                                            day_OK = True
                                            If IsNumeric(.TextBoxDayFrom.Text) Then
                                                If (CInt(.TextBoxDayFrom.Text) > 0 And day_OK) Then
                                                    Dim max_date = DateSerial(this_year_from, this_var_from, 1)

                                                    ' Days in the chosen month come from the first of
                                                    ' the next month minus the first of this month, so
                                                    ' DateAdd handles month lengths and leap years.
                                                    ' Example: month 2 of a leap year gives 29, so day
                                                    ' 29 passes and day 30 turns red.
                                                    Dim delta As TimeSpan = DateAdd("m", 1, DateSerial(this_year_from, this_var_from, 1)) - DateSerial(this_year_from, this_var_from, 1)
                                                    If Not (CInt(.TextBoxDayFrom.Text) > delta.Days) Then
                                                        this_day_from = CInt(.TextBoxDayFrom.Text)
                                                        .TextBoxDayFrom.BackColor = Color.White
                                                        day_OK = True
                                                    Else
                                                        .TextBoxDayFrom.BackColor = Color.Red
                                                        day_OK = False
                                                    End If
                                                Else
                                                    .TextBoxDayFrom.BackColor = Color.Red
                                                    day_OK = False
                                                End If
                                            Else
                                                .TextBoxDayFrom.BackColor = Color.Red
                                                day_OK = False
                                            End If
                                        Else
                                            .TextBoxVarFrom.BackColor = Color.Red
                                            day_OK = False
                                        End If
                                    Else
                                        .TextBoxVarFrom.BackColor = Color.Red
                                        day_OK = False
                                    End If
                                Else
                                    .TextBoxYearFrom.BackColor = Color.Red
                                    day_OK = False
                                End If
                            Else
                                .TextBoxYearFrom.BackColor = Color.Red
                                day_OK = False
                            End If
                    End Select
                    ' The default value is checked only when its box is visible; a hidden box
                    ' counts as valid. A visible value must parse as a number above 0, so 0 or -1
                    ' is rejected.
                    If .TextBoxDefaultValue.Visible Then
                        If IsNumeric(.TextBoxDefaultValue.Text) Then
                            If (CDbl(.TextBoxDefaultValue.Text) > 0) Then
                                .TextBoxDefaultValue.BackColor = Color.White
                                default_value_OK = True
                            Else
                                .TextBoxDefaultValue.BackColor = Color.Red
                                default_value_OK = False
                            End If
                        Else
                            .TextBoxDefaultValue.BackColor = Color.Red
                            default_value_OK = False
                        End If
                    Else
                        default_value_OK = True
                    End If

                    '* finish here
                    If day_OK And number_of_buckets_OK And default_value_OK Then
                        ' GetTimePeriod receives the bucket index, the start fields and the bucket
                        ' count. Start fields that the chosen index does not use keep their
                        ' default of 0.
                        Dim time_period = GetTimePeriod(.ComboBoxTimeBucket.SelectedIndex, this_year_from, this_var_from, this_day_from, this_col)
                        ' Tag picks one of eleven operations, numbered 0 to 10. Those that take a
                        ' default value get the raw text, not a parsed number. A Tag outside that
                        ' range runs none of them but still closes the dialog with OK.
                        Select Case Me.Tag
                            Case 0
                                ' Only the main build receives the selected bucket's display text
                                ' instead of a default value.
                                BuildRollingPlanMain(ComboBoxTimeBucket.SelectedItem.ToString, time_period)
                            Case 1
                                BuildWCConstraints(time_period, TextBoxDefaultValue.Text)
                            Case 2
                                BuildDemand(time_period, TextBoxDefaultValue.Text)
                            Case 3
                                AddWCConstraints(time_period, TextBoxDefaultValue.Text)
                            Case 4
                                Add2Demand(time_period, TextBoxDefaultValue.Text)
                            Case 5
                                BuildStocks(time_period)
                            Case 6
                                Add2Stocks(time_period)
                            Case 7
                                BuildParams(time_period)
                            Case 8
                                Add2Params(time_period)
                            Case 9
                                BuildParamsConstraints(time_period, TextBoxDefaultValue.Text)
                            Case 10
                                Add2ParamsConstraints(time_period, TextBoxDefaultValue.Text)
                        End Select
                        ' DialogResult OK is set only on this fully valid path; otherwise the form
                        ' stays open with the red fields showing.
                        Me.DialogResult = DialogResult.OK
                        Me.Close()
                    End If
                End With
                ' Calculation is set back to automatic whenever Excel is available, whether or not
                ' validation passed.
                xlApp.Calculation = Microsoft.Office.Interop.Excel.XlCalculation.xlCalculationAutomatic
                ReleaseComObject(xlApp)
            End If
        Catch ex As Exception
            ' Any exception, including interop failures and input too large for CInt, closes the
            ' dialog and shows the message. The forced collection and finalizer wait let .NET
            ' release COM wrappers still held by local variables.
            Me.Close()
            Me.Cursor = Cursors.Default
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Cancel only sets the result and closes; it does not touch the workbook.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Int rounds toward negative infinity, so leaving the box with "3.7" stores "3" and "-2.5"
    ''' stores "-3". Non-numeric text is left as it is for the OK handler to mark red.
    ''' </summary>
    Private Sub TextBoxNumberOfBuckets_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxNumberOfBuckets.Leave
        If IsNumeric(TextBoxNumberOfBuckets.Text) Then
            TextBoxNumberOfBuckets.Text = Int(TextBoxNumberOfBuckets.Text)
        End If
    End Sub

    ''' <summary>
    ''' Applies the same truncation to the year, so "1999.9" becomes "1999" before OK checks the
    ''' range.
    ''' </summary>
    Private Sub TextBoxYearFrom_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxYearFrom.Leave
        If IsNumeric(TextBoxYearFrom.Text) Then
            TextBoxYearFrom.Text = Int(TextBoxYearFrom.Text)
        End If
    End Sub

    ''' <summary>
    ''' Truncates the second start field so that the range checks in OK compare whole numbers.
    ''' </summary>
    Private Sub TextBoxVarFrom_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxVarFrom.Leave
        If IsNumeric(TextBoxVarFrom.Text) Then
            TextBoxVarFrom.Text = Int(TextBoxVarFrom.Text)
        End If
    End Sub

    ''' <summary>
    ''' Truncates the day field; without this, CInt in OK would round halves to even, turning "2.5"
    ''' into 2 but "3.5" into 4.
    ''' </summary>
    Private Sub TextBoxDayFrom_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBoxDayFrom.Leave
        If IsNumeric(TextBoxDayFrom.Text) Then
            TextBoxDayFrom.Text = Int(TextBoxDayFrom.Text)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the visible start fields in step with the case checks in OK. Indexes 1 to 5 show the
    ''' second field, labelled with the selected item's text, and only index 5 also shows the day
    ''' field.
    ''' </summary>
    Private Sub ComboBoxTimeBucket_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxTimeBucket.SelectedIndexChanged
        With Me
            Select Case .ComboBoxTimeBucket.SelectedIndex
                Case 0 '* case YEAR only
                    .LabelYear.Visible = True
                    .TextBoxYearFrom.Visible = True
                    .LabelVar.Visible = False
                    .TextBoxVarFrom.Visible = False
                    .LabelDay.Visible = False
                    .TextBoxDayFrom.Visible = False
                Case 1 '* case YEAR AND DAY
                    .LabelYear.Visible = True
                    .TextBoxYearFrom.Visible = True
                    .LabelVar.Visible = True
                    .LabelVar.Text = .ComboBoxTimeBucket.SelectedItem.ToString
                    .TextBoxVarFrom.Visible = True
                    .LabelDay.Visible = False
                    .TextBoxDayFrom.Visible = False
                Case 2 '* case YEAR, DAY AND HOUR
                    .LabelYear.Visible = True
                    .TextBoxYearFrom.Visible = True
                    .LabelVar.Visible = True
                    .LabelVar.Text = .ComboBoxTimeBucket.SelectedItem.ToString
                    .TextBoxVarFrom.Visible = True
                    .LabelDay.Visible = False
                    .TextBoxDayFrom.Visible = False
                Case 3 '* case YEAR, DAY, HOUR and QUARTER
                    .LabelYear.Visible = True
                    .TextBoxYearFrom.Visible = True
                    .LabelVar.Visible = True
                    .LabelVar.Text = .ComboBoxTimeBucket.SelectedItem.ToString
                    .TextBoxVarFrom.Visible = True
                    .LabelDay.Visible = False
                    .TextBoxDayFrom.Visible = False
                Case 4 '* case YEAR, DAY, WEEK
                    .LabelYear.Visible = True
                    .TextBoxYearFrom.Visible = True
                    .LabelVar.Visible = True
                    .LabelVar.Text = .ComboBoxTimeBucket.SelectedItem.ToString
                    .TextBoxVarFrom.Visible = True
                    .LabelDay.Visible = False
                    .TextBoxDayFrom.Visible = False
                Case 5 '* case YEAR, DAY, WEEK and DAY
                    .LabelYear.Visible = True
                    .TextBoxYearFrom.Visible = True
                    .LabelVar.Visible = True
                    ' For index 5 the second field is labelled with the text of item 3, whose case
                    ' also accepts 1 to 12, instead of the selected item's own text.
                    .LabelVar.Text = .ComboBoxTimeBucket.Items(3).ToString
                    .TextBoxVarFrom.Visible = True
                    .LabelDay.Visible = True
                    .TextBoxDayFrom.Visible = True
            End Select
        End With
    End Sub
End Class
