''' <summary>
''' Lets the user pick work centers and time buckets on a rolling-plan sheet, then either blanks
''' those cells or fills them with SUMIFS results from a reference sheet. Before the form is shown,
''' the caller sets the sheet names, the block-end rows (WC), the bucket columns (plnCols) and the
''' range size, because ClearRollingPlanMain reads all of them. OK_Button_Click treats an empty list
''' as "everything" and then runs ClearRollingPlanMain. That method matches the list selections
''' against labels on the sheet, turns the chosen blocks into row runs, writes one anchor formula
''' and copies it over every run and bucket column. The form's own Tag picks the mode: above zero
''' keeps the SUMIFS results as values, and otherwise an empty formula is spread, which blanks the
''' cells.
''' </summary>
Public Class UserFormClearPlan

    'inputs, global variables
    Private _Worksheet_Name As String
    ''' <summary>
    ''' Name of the sheet used, unquoted, in every SUMIFS range: its column G is summed where its
    ''' columns A to E match the criteria cells built in ClearRollingPlanMain.
    ''' </summary>
    Public Property ref_Worksheet_Name() As String
        Get
            Return _ref_Worksheet_Name
        End Get
        Set(ByVal value As String)
            _ref_Worksheet_Name = value
        End Set
    End Property

    ''' <summary>
    ''' The rolling-plan sheet that ClearRollingPlanMain reads and writes. Its name also prefixes
    ''' the criteria cells C4 and C3, the bucket header cell and the column A/B label cells inside
    ''' the formula.
    ''' </summary>
    Public Property Worksheet_Name() As String
        Get
            Return _Worksheet_Name
        End Get
        Set(ByVal value As String)
            _Worksheet_Name = value
        End Set
    End Property

    Public Property Worksheet_Worksheet_Name() As String
        Get
            Return _Worksheet_Worksheet_Name
        End Get
        Set(ByVal value As String)
            _Worksheet_Worksheet_Name = value
        End Set
    End Property


    Public Property Dictionary_Worksheet_Name() As String
        Get
            Return _Dictionary_Worksheet_Name
        End Get
        Set(ByVal value As String)
            _Dictionary_Worksheet_Name = value
        End Set
    End Property

    Private _ref_Worksheet_Name As String
    Private _Worksheet_Worksheet_Name As String
    Private _Dictionary_Worksheet_Name As String
    Private _OpenStocks_Worksheet_Name As String
    Private _Demand_Worksheet_Name As String
    Private _Param_Worksheet_Name As String
    Private _ParamConstraints_Worksheet_Name As String

    ''' <summary>
    ''' Sheet column numbers of the time buckets. Row 2 of each of these columns holds the header
    ''' text that is compared with the items of ListBoxTimeBuckets.
    ''' </summary>
    Private _arrPlannedCols() As Long
    ''' <summary>
    ''' Sheet row numbers that end each work-center block. Entry k - 1 is used as the top boundary
    ''' of block k, so entries follow sheet order. The label compared with ListBoxWorkCenters sits
    ''' in column A one row below each entry.
    ''' </summary>
    Private _arrWorkCenters() As Long

    ''' <summary>
    ''' Last column and last row of the range read into data, which starts at row 2, column 1.
    ''' Unless rows exceed 4 and columns exceed 3, nothing is read or written.
    ''' </summary>
    Private _numCols As Long
    Private _numRows As Long

    Private _Result As Object

    ''' <summary>
    ''' Separator placed between SUMIFS arguments when the formula string is assembled.
    ''' </summary>
    Private LD As String

    Public Property OpenStocks_Worksheet_Name() As String
        Get
            Return _OpenStocks_Worksheet_Name
        End Get
        Set(ByVal value As String)
            _OpenStocks_Worksheet_Name = value
        End Set
    End Property

    Public Property Demand_Worksheet_Name() As String
        Get
            Return _Demand_Worksheet_Name
        End Get
        Set(ByVal value As String)
            _Demand_Worksheet_Name = value
        End Set
    End Property

    Public Property Param_Worksheet_Name() As String
        Get
            Return _Param_Worksheet_Name
        End Get
        Set(ByVal value As String)
            _Param_Worksheet_Name = value
        End Set
    End Property

    Public Property ParamConstraints_Worksheet_Name() As String
        Get
            Return _ParamConstraints_Worksheet_Name
        End Get
        Set(ByVal value As String)
            _ParamConstraints_Worksheet_Name = value
        End Set
    End Property

    ''' <summary>
    ''' ClearRollingPlanMain assigns LD itself before building formulas, so a value set here does
    ''' not reach the SUMIFS text.
    ''' </summary>
    Public Property ListSeparator() As String
        Get
            Return LD
        End Get
        Set(ByVal value As String)
            LD = value
        End Set
    End Property

    Public Property Result() As Object
        Get
            Return _Result
        End Get
        Set(ByVal value As Object)
            _Result = value
        End Set
    End Property

    ''' <summary>
    ''' Copies the caller's values into a new array of the same upper bound. Because Long elements
    ''' are copied, later edits to the caller's array do not reach this form. LBound of a .NET array
    ''' is 0, so copying starts at slot 0.
    ''' </summary>
    Public WriteOnly Property plnCols() As Long()
        Set(value() As Long)
            ReDim _arrPlannedCols(UBound(value))
            value.CopyTo(_arrPlannedCols, LBound(value))
        End Set
    End Property

    ''' <summary>
    ''' Same copy-on-set as plnCols, but for the block-end row numbers that ClearRollingPlanMain
    ''' turns into row runs.
    ''' </summary>
    Public WriteOnly Property WC() As Long()
        Set(value() As Long)
            ReDim _arrWorkCenters(UBound(value))
            value.CopyTo(_arrWorkCenters, LBound(value))
        End Set
    End Property

    Public Property RollingPlan_NumCols() As Long
        Get
            Return _numCols
        End Get
        Set(ByVal value As Long)
            _numCols = value
        End Set
    End Property

    Public Property RollingPlan_NumRows() As Long
        Get
            Return _numRows
        End Get
        Set(ByVal value As Long)
            _numRows = value
        End Set
    End Property


#Region "Form Controls Click Events"
    ''' <summary>
    ''' An empty list counts as "all", so pressing OK with nothing chosen processes every work
    ''' center and every bucket. The sheet is touched only when both lists end up with a selection,
    ''' which fails only for a list with no items; the dialog still returns OK in that case.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try
            With Me
                If .ListBoxWorkCenters.SelectedItems.Count = 0 Then
                    ' Selecting here matters because ClearRollingPlanMain reads SelectedItems
                    ' directly and has no notion of "nothing chosen means everything".
                    SelectAll(0, .ListBoxWorkCenters)
                End If
                If .ListBoxTimeBuckets.SelectedItems.Count = 0 Then
                    SelectAll(0, .ListBoxTimeBuckets)
                End If
                If .ListBoxTimeBuckets.SelectedItems.Count > 0 AndAlso .ListBoxWorkCenters.SelectedItems.Count > 0 Then
                    ClearRollingPlanMain()
                End If
            End With
            DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Clear Rolling Plan")
            ' Forcing a collection and waiting for finalizers lets any COM wrappers left by the
            ' failed call be finalized before the form closes. The same pattern repeats in every
            ' handler below.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            DialogResult = Windows.Forms.DialogResult.Cancel
            Me.Close()
        End Try
    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Tag 0 selects every work center and any other value clears them; changeButtonState then flips
    ''' the tag and label for the next click.
    ''' </summary>
    Private Sub ToggleButtonSelectAll_Click(sender As Object, e As EventArgs) Handles ToggleButtonSelectAll.Click
        ' The current tag is used before changeButtonState flips it, so the action performed
        ' matches the label the user clicked.
        Try
            SelectAll(sender.tag, ListBoxWorkCenters)
            changeButtonState(sender)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Clear Rolling Plan")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same toggle as ToggleButtonSelectAll_Click, applied to the time-bucket list. Each button
    ''' keeps its own Tag, so the two toggles never affect each other's state.
    ''' </summary>
    Private Sub ToggleButtonSelectAllBuckets_Click(sender As Object, e As EventArgs) Handles ToggleButtonSelectAllBuckets.Click
        Try
            SelectAll(sender.tag, ListBoxTimeBuckets)
            changeButtonState(sender)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Clear Rolling Plan")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Maps a tag to the label for the next click: 0 shows "Select All" and 1 shows "Unselect All".
    ''' Any other value leaves the text unchanged.
    ''' </summary>
    Private Sub setButtonsText(tg As Integer, ByRef btn As Button)
        Try
            Select Case tg
                Case 0
                    btn.Text = "Select All"
                Case 1
                    btn.Text = "Unselect All"
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Clear Rolling Plan")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Flips Tag between 0 and 1 and relabels to match. After a select-all click (tag 0), the
    ''' button carries tag 1 and reads "Unselect All". A Tag other than 0 or 1 keeps both its value
    ''' and its text.
    ''' </summary>
    Private Sub changeButtonState(ByRef btn As Button)
        Try
            With btn
                Select Case .Tag
                    Case 0
                        .Tag = 1
                        setButtonsText(.Tag, btn)
                    Case 1
                        .Tag = 0
                        setButtonsText(.Tag, btn)
                End Select
            End With
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Clear Rolling Plan")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' tg 0 selects every item and any other value deselects them all, with one SetSelected call
    ''' per index. A list with no items is left as it is.
    ''' </summary>
    Private Sub SelectAll(tg As Integer, ByRef lst As ListBox)
        Try
            Dim flg As Boolean = True
            If tg = 0 Then
                flg = True
            Else
                flg = False
            End If
            With lst
                Dim i As Integer
                For i = 0 To .Items.Count - 1
                    .SetSelected(i, flg)
                Next
            End With
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Clear Rolling Plan")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The stages depend on each other in order: read the sheet into data, collect the selected
    ''' block indexes, turn them into coded boundary rows, collect the selected bucket indexes,
    ''' write the anchor formula, paste it down each run of the first bucket column, copy those runs
    ''' across the other buckets, recalculate, and in Tag above zero mode paste the results back as
    ''' values. All copying goes through the clipboard, so each Copy must directly precede its
    ''' PasteSpecial.
    ''' </summary>
    Private Sub ClearRollingPlanMain()
        Try
            Dim idx As Integer
            Dim j As Integer

            Dim targetPos As Long

            Dim arrWCpositions() As Long
            Dim arrWCpositionsSE() As Long
            Dim isFirstBlock As Boolean

            'get the rolling plan vars
            Dim WCrow As Integer = 5
            ' Used only to place the final cell selection.
            Dim leftPadding As Integer = 4

            Dim data(,) As Object

            ' LD ends up as a comma, so every formula built below uses commas between arguments,
            ' whatever ListSeparator held.
            LD = ""
            LD = ","

            'validate the list separator
            If LD <> "" Then
                Dim xlApp As Microsoft.Office.Interop.Excel.Application
                ' The Excel instance comes from the add-in. Without one the method does nothing,
                ' and the OK handler still closes the form.
                xlApp = AddinRollingPlan.CurrentInstance.ExcelApp
                If xlApp IsNot Nothing Then
                    Dim shtRlngPln As Object
                    ' Looked up by name in the active workbook, so the plan must be in whichever
                    ' workbook is active when OK is pressed.
                    shtRlngPln = xlApp.ActiveWorkbook.Worksheets(_Worksheet_Name)
                    If shtRlngPln IsNot Nothing Then

                        Dim obj As Object = shtRlngPln

                        'Turn off the filter, if it's on.
                        If obj.FilterMode = True Then
                            ' Showing all rows lets the copies and pastes below cover every row of
                            ' a run; Excel copies only visible cells from a filtered range.
                            obj.ShowAllData()
                        End If

                        'set the rolling plan data
                        If _numRows > 4 AndAlso _numCols > 3 Then
                            ' data comes back 1-based and starts at sheet row 2, so data(r, c) is
                            ' sheet row r + 1, column c. data(1, c) is therefore the header row 2.
                            With obj.range(obj.Cells(2, 1), obj.Cells(_numRows, _numCols))
                                data = .Value
                            End With

                            If data IsNot Nothing Then
                                'Identify the Work Centers selected and add the respective index to the list
                                Dim targetWorkCenters() As Long
                                ' Holds indexes into _arrWorkCenters of the matched blocks, in
                                ' ascending order. The first match fills slot 0 and each later
                                ' match grows the array by one.
                                ReDim Preserve targetWorkCenters(0)
                                Dim isFirstMatch As Boolean
                                isFirstMatch = True
                                For idx = LBound(_arrWorkCenters) To UBound(_arrWorkCenters)
                                    ' The label compared lies in column A one row below the
                                    ' block's end row. For example, an entry of 10 reads data(10,
                                    ' 1), which is cell A11.
                                    If ListBoxWorkCenters.SelectedItems.Contains(data(_arrWorkCenters(idx), 1)) Then
                                        'set target work center position
                                        If isFirstMatch Then
                                            targetWorkCenters(0) = idx
                                            isFirstMatch = False
                                        Else
                                            ReDim Preserve targetWorkCenters(UBound(targetWorkCenters) + 1)
                                            targetWorkCenters(UBound(targetWorkCenters)) = idx
                                        End If
                                    End If
                                Next

                                ' arrWCpositions holds boundary rows, and arrWCpositionsSE holds
                                ' a code at the same index. Code 1 starts a segment that runs from
                                ' two rows below this boundary down to the next entry. Code 2 only
                                ' ends a segment. Code 3 ends one segment and starts the next.
                                ' Adjacent selected blocks share a boundary, which is how they
                                ' merge into one run.
                                ReDim Preserve arrWCpositions(0)
                                ReDim Preserve arrWCpositionsSE(0)

                                isFirstBlock = True

                                Dim boundarySlot As Long

                                ' Example with _arrWorkCenters = {10, 20, 30, 40} and indexes 0, 1
                                ' and 3 selected. Index 0 gives rows {5, 10} with codes {1, 2}.
                                ' Index 1 finds 10, recodes it to 3 and appends 20 with code 2.
                                ' Index 3 finds no 30, so it appends 30 with code 1 and 40 with
                                ' code 2. The result is rows {5, 10, 20, 30, 40} with codes {1, 3,
                                ' 2, 1, 2}, so the writes cover rows 6 to 10, 12 to 20 and 32 to
                                ' 40.
                                For targetPos = LBound(targetWorkCenters) To UBound(targetWorkCenters)
                                    'Step 1
                                    If targetWorkCenters(targetPos) = 0 Then
                                        arrWCpositions(0) = WCrow
                                        arrWCpositionsSE(0) = 1
                                        ReDim Preserve arrWCpositions(UBound(arrWCpositions) + 1)
                                        arrWCpositions(UBound(arrWCpositions)) = _arrWorkCenters(targetWorkCenters(targetPos))
                                        ReDim Preserve arrWCpositionsSE(UBound(arrWCpositionsSE) + 1)
                                        arrWCpositionsSE(UBound(arrWCpositionsSE)) = 2
                                        isFirstBlock = False
                                    Else
                                        'Step 1
                                        If isFirstBlock Then
                                            arrWCpositions(0) = _arrWorkCenters(targetWorkCenters(targetPos) - 1)
                                            arrWCpositionsSE(0) = 1
                                            ReDim Preserve arrWCpositions(UBound(arrWCpositions) + 1)
                                            arrWCpositions(UBound(arrWCpositions)) = _arrWorkCenters(targetWorkCenters(targetPos))
                                            ReDim Preserve arrWCpositionsSE(UBound(arrWCpositionsSE) + 1)
                                            arrWCpositionsSE(UBound(arrWCpositionsSE)) = 2
                                            isFirstBlock = False
                                        Else
                                            'Step2 (or combination steps 1 & 2 )
                                            'current item deletion for targetWorkCenters(targetPos) - 1
                                            boundarySlot = IsInVarArr1(arrWCpositions, _arrWorkCenters(targetWorkCenters(targetPos) - 1))
                                            If boundarySlot >= 0 Then
                                                arrWCpositionsSE(boundarySlot) = 3
                                            Else
                                                ReDim Preserve arrWCpositions(UBound(arrWCpositions) + 1)
                                                arrWCpositions(UBound(arrWCpositions)) = _arrWorkCenters(targetWorkCenters(targetPos) - 1)
                                                ReDim Preserve arrWCpositionsSE(UBound(arrWCpositionsSE) + 1)
                                                arrWCpositionsSE(UBound(arrWCpositionsSE)) = 1
                                            End If
                                            'current item deletion for targetWorkCenters(targetPos)
                                            boundarySlot = IsInVarArr1(arrWCpositions, _arrWorkCenters(targetWorkCenters(targetPos)))
                                            If boundarySlot >= 0 Then
                                                arrWCpositionsSE(boundarySlot) = 3
                                            Else
                                                ReDim Preserve arrWCpositions(UBound(arrWCpositions) + 1)
                                                arrWCpositions(UBound(arrWCpositions)) = _arrWorkCenters(targetWorkCenters(targetPos))
                                                ReDim Preserve arrWCpositionsSE(UBound(arrWCpositionsSE) + 1)
                                                arrWCpositionsSE(UBound(arrWCpositionsSE)) = 2
                                            End If
                                        End If
                                    End If
                                Next

                                'Determine Time Buckets
                                Dim targetBuckets() As Long
                                isFirstMatch = True
                                ' Indexes into _arrPlannedCols of buckets whose row-2 header is
                                ' selected. targetBuckets(0) is the column that receives the
                                ' anchor formula and serves as the copy source for the other
                                ' buckets.
                                ReDim Preserve targetBuckets(0)
                                For idx = LBound(_arrPlannedCols) To UBound(_arrPlannedCols)
                                    If ListBoxTimeBuckets.SelectedItems.Contains(data(1, _arrPlannedCols(idx))) Then
                                        If isFirstMatch Then
                                            targetBuckets(0) = idx
                                            isFirstMatch = False
                                        Else
                                            ReDim Preserve targetBuckets(UBound(targetBuckets) + 1)
                                            targetBuckets(UBound(targetBuckets)) = idx
                                        End If

                                    End If
                                Next

                                'calculate the array where the summary of the focused calculation will go

                                Dim sumifsFormula As String = ""

                                ' With Tag above zero the formula is built. Otherwise
                                ' sumifsFormula stays empty, so writing it below empties the
                                ' anchor cell, and the pastes spread that empty cell over the
                                ' selected rows, clearing them.
                                Dim fltdRng As String

                                If Me.Tag > 0 Then

                                    ' Address returns text such as "$H$2". Dropping the first
                                    ' character gives "H$2", whose column follows the formula when
                                    ' it is pasted into another bucket column while the row stays
                                    ' on the header.
                                    fltdRng = obj.range(obj.Cells(2, _arrPlannedCols(targetBuckets(0))), _
                                        obj.Cells(2, _arrPlannedCols(targetBuckets(0)))).Address.Substring(1)

                                    ' Both branches build the same SUMIFS: sum reference column G
                                    ' where A matches C4, B matches C3, C matches the bucket
                                    ' header, and D and E match columns A and B of the anchor row.
                                    ' $A6 keeps its column fixed but lets the row follow each
                                    ' pasted row. Only the anchor row differs: WCrow + 1 (row 6)
                                    ' for a run starting at WCrow, otherwise boundary + 2.
                                    If arrWCpositions(LBound(arrWCpositions)) = WCrow Then
                                        sumifsFormula = "=SUMIFS(" & _
                                            _ref_Worksheet_Name & _
                                            "!$G:$G" & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$A:$A" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$C$4" & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$B:$B" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$C$3" & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$C:$C" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!" & _
                                            fltdRng & LD & _
                                            _ref_Worksheet_Name & _
                                            "!$D:$D" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$A" & arrWCpositions(0) + 1 & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$E:$E" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$B" & arrWCpositions(0) + 1 & _
                                            ")"
                                    Else
                                        sumifsFormula = "=SUMIFS(" & _
                                            _ref_Worksheet_Name & _
                                            "!$G:$G" & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$A:$A" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$C$4" & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$B:$B" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$C$3" & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$C:$C" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!" & _
                                            fltdRng & LD & _
                                            _ref_Worksheet_Name & _
                                            "!$D:$D" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$A" & arrWCpositions(0) + 2 & _
                                            LD & _
                                            _ref_Worksheet_Name & _
                                            "!$E:$E" & _
                                            LD & _
                                            _Worksheet_Name & _
                                            "!$B" & arrWCpositions(0) + 2 & _
                                            ")"
                                    End If
                                End If

                                'determine the right indexes
                                If arrWCpositions(LBound(arrWCpositions)) = WCrow Then
                                    ' The anchor is the first row of the first run in the first
                                    ' selected bucket column. Copying it right after writing lets
                                    ' the next loop paste its formula.
                                    obj.range(obj.Cells(arrWCpositions(0) + 1, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(0) + 1, _arrPlannedCols(targetBuckets(0)))).Formula = sumifsFormula
                                    obj.range(obj.Cells(arrWCpositions(0) + 1, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(0) + 1, _arrPlannedCols(targetBuckets(0)))).copy()
                                Else
                                    obj.range(obj.Cells(arrWCpositions(0) + 2, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(0) + 2, _arrPlannedCols(targetBuckets(0)))).Formula = sumifsFormula

                                    obj.range(obj.Cells(arrWCpositions(0) + 2, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(0) + 2, _arrPlannedCols(targetBuckets(0)))).copy()
                                End If

                                ' The upper bound stops one short because each start boundary
                                ' pairs with the following entry as its end row. Only codes 1 and
                                ' 3 open a run, so unselected blocks between runs are skipped.
                                ' Rows start at boundary + 2 even for the WCrow run, whose row 6
                                ' already holds the anchor.
                                For idx = LBound(arrWCpositions) To UBound(arrWCpositions) - 1
                                    If arrWCpositionsSE(idx) = 1 Or arrWCpositionsSE(idx) = 3 Then
                                        obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(0)))).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteFormulas, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                                        ' Recalculating only the pasted range keeps the work
                                        ' limited to the rows just written.
                                        obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(0)))).Calculate()
                                    End If
                                Next

                                ' With more than one bucket, each run of the first bucket column
                                ' is copied, including row 6 for the WCrow run. Its formulas are
                                ' then pasted into the same rows of every other selected bucket
                                ' column, where the relative header reference shifts to that
                                ' column.
                                If UBound(targetBuckets) > 0 Then
                                    isFirstBlock = True
                                    For idx = LBound(arrWCpositions) To UBound(arrWCpositions) - 1
                                        If arrWCpositionsSE(idx) = 1 Or arrWCpositionsSE(idx) = 3 Then
                                            If arrWCpositions(LBound(arrWCpositions)) = WCrow Then
                                                If arrWCpositions(idx) = WCrow Then
                                                    obj.range(obj.Cells(arrWCpositions(idx) + 1, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(0)))).Copy()
                                                Else
                                                    obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(0)))).Copy()
                                                End If
                                            Else
                                                obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(0))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(0)))).Copy()
                                            End If

                                            'Paste copied np to the next columns (on the right)
                                            For j = LBound(targetBuckets) + 1 To UBound(targetBuckets)
                                                If arrWCpositions(LBound(arrWCpositions)) = WCrow Then
                                                    If arrWCpositions(idx) = WCrow Then
                                                        obj.range(obj.Cells(arrWCpositions(idx) + 1, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteFormulas, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                                                        obj.range(obj.Cells(arrWCpositions(idx) + 1, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).Calculate()
                                                    Else
                                                        obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteFormulas, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)

                                                        obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).Calculate()
                                                    End If
                                                Else
                                                    obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteFormulas, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)

                                                    obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).Calculate()
                                                End If
                                            Next
                                        End If
                                    Next
                                End If

                                ' Whole-sheet recalculation, so every pasted SUMIFS holds a
                                ' current result before the values are frozen.
                                shtRlngPln.Calculate()

                                'The addendum to the original mailly to handle multiple line entry rows

                                If Me.Tag > 0 Then
                                    For j = LBound(targetBuckets) To UBound(targetBuckets)
                                        'Step 1
                                        isFirstBlock = True
                                        For idx = LBound(arrWCpositions) To UBound(arrWCpositions) - 1
                                            If arrWCpositionsSE(idx) = 1 Or arrWCpositionsSE(idx) = 3 Then
                                                If arrWCpositions(LBound(arrWCpositions)) = WCrow Then
                                                    If arrWCpositions(idx) = WCrow Then
                                                        obj.range(obj.Cells(arrWCpositions(idx) + 1, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).Copy()
                                                    Else
                                                        obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).Copy()
                                                    End If
                                                Else
                                                    obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).Copy()
                                                End If
                                                If arrWCpositions(LBound(arrWCpositions)) = WCrow Then
                                                    If arrWCpositions(idx) = WCrow Then
                                                        obj.range(obj.Cells(arrWCpositions(idx) + 1, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteValues, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                                                    Else
                                                        obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteValues, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                                                    End If
                                                Else
                                                    obj.range(obj.Cells(arrWCpositions(idx) + 2, _arrPlannedCols(targetBuckets(j))), obj.Cells(arrWCpositions(idx + 1), _arrPlannedCols(targetBuckets(j)))).PasteSpecial(Microsoft.Office.Interop.Excel.XlPasteType.xlPasteValues, Microsoft.Office.Interop.Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                                                End If
                                            End If
                                        Next
                                    Next
                                End If
                            End If
                        End If
                        ' WCrow + 1 and leftPadding + 2 give row 6, column 6, which is cell F6.
                        obj.Cells(WCrow + 1, leftPadding + 2).Select()

                        ' obj and shtRlngPln refer to the same sheet. Both are let go only after
                        ' every write and paste has finished.
                        obj = Nothing
                        ReleaseComObject(shtRlngPln)

                    End If
                    ReleaseComObject(xlApp)
                End If

            Else
                MsgBox("Roling Plan cannot be loaded as Formula List Delimiter is not correctly specified!", MsgBoxStyle.Exclamation, "Rolling Plan")
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()
                Me.Close()
            End If

        Catch ex As Exception
            ' Any stage can fail here. Writes made before the failure stay on the sheet, because
            ' nothing is undone.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Linear search that stops at the first string equal to vl. It returns False when nothing
    ''' matches.
    ''' </summary>
    Private Function IsInVarArr(ByRef varArr() As String, ByVal vl As String) As Boolean
        Dim idx As Integer
        Dim ret As Boolean = False
        For idx = LBound(varArr) To UBound(varArr)
            If varArr(idx) = vl Then
                ret = True
                Exit For
            End If
        Next
        IsInVarArr = ret
    End Function

    ''' <summary>
    ''' Returns the index of the first entry equal to vl, or -1 when there is none, which is why
    ''' callers test boundarySlot &gt;= 0. Each call scans from the start, so the cost grows with
    ''' the number of boundaries already stored.
    ''' </summary>
    Private Function IsInVarArr1(ByRef varArr() As Long, ByVal vl As Long) As Long
        Dim idx As Integer
        Dim ret As Long = -1
        For idx = LBound(varArr) To UBound(varArr)
            If varArr(idx) = vl Then
                ret = idx
                Exit For
            End If
        Next
        IsInVarArr1 = ret
    End Function

End Class
