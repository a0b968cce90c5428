' Dialog that gathers planning options and, on OK, validates them and drives the automatic
' planning run through shared module-level state. The caller sets worksheet names, the list
' separator, the rolling-plan size and the column, work-center and time arrays through the
' properties before showing the form. OK_Button_Click checks the two precision text boxes,
' defaults empty list selections to every item, and then calls PrepareRollingPlan,
' Build_arrPivotSkusandLines and AutoPlanMain in that order. Each step runs only when the arrays
' filled by the step before it are not Nothing. The two toggle buttons keep their select or
' unselect state in their Tag, which SelectAll reads and changeButtonState flips.
Partial Public Class UserFormAutomaticPlanning
    Inherits System.Windows.Forms.Form

    Public Property OpenStocks_Worksheet_Name() As String
        Get
            Return Me._OpenStocks_Worksheet_Name
        End Get
        Set(ByVal Value As String)
            Me._OpenStocks_Worksheet_Name = Value
        End Set
    End Property

    Public Property Demand_Worksheet_Name() As String
        Get
            Return Me._Demand_Worksheet_Name
        End Get
        Set(ByVal Value As String)
            Me._Demand_Worksheet_Name = Value
        End Set
    End Property

    Public Property Param_Worksheet_Name() As String
        Get
            Return Me._Param_Worksheet_Name
        End Get
        Set(ByVal Value As String)
            Me._Param_Worksheet_Name = Value
        End Set
    End Property

    Public Property ParamConstraints_Worksheet_Name() As String
        Get
            Return Me._ParamConstraints_Worksheet_Name
        End Get
        Set(ByVal Value As String)
            Me._ParamConstraints_Worksheet_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' The separator is held in the LD field rather than a backing field named after the property,
    ''' so code that reads LD sees whatever the caller set here.
    ''' </summary>
    Public Property ListSeparator() As String
        Get
            Return Me.LD
        End Get
        Set(ByVal Value As String)
            Me.LD = Value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object, so any value can be stored and callers must cast it when they read it back.
    ''' </summary>
    Public Property Result() As Object
        Get
            Return Me._Result
        End Get
        Set(ByVal Value As Object)
            Me._Result = Value
        End Set
    End Property


    Public Property ref_Worksheet_Name() As String
        Get
            Return Me._ref_Worksheet_Name
        End Get
        Set(ByVal Value As String)
            Me._ref_Worksheet_Name = Value
        End Set
    End Property

    Public Property Worksheet_Name() As String
        Get
            Return Me._Worksheet_Name
        End Get

        Set(ByVal Value As String)
            Me._Worksheet_Name = Value
        End Set
    End Property

    Public Property Worksheet_Worksheet_Name() As String
        Get
            Return Me._Worksheet_Worksheet_Name
        End Get

        Set(ByVal Value As String)
            Me._Worksheet_Worksheet_Name = Value
        End Set
    End Property

    Public Property Dictionary_Worksheet_Name() As String
        Get
            Return Me._Dictionary_Worksheet_Name
        End Get

        Set(ByVal Value As String)
            Me._Dictionary_Worksheet_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only: the setter keeps its own array instead of the caller's. ReDim to UBound(value)
    ''' gives UBound+1 slots, and CopyTo starts at LBound. For a zero-based input of 3 items (0..2)
    ''' that is ReDim (2), three slots, filled from index 0.
    ''' </summary>
    Public WriteOnly Property plnCols() As Long()
        Set(ByVal value() As Long)
            ReDim _arrPlannedCols(UBound(value))
            value.CopyTo(_arrPlannedCols, LBound(value))
        End Set
    End Property


    ''' <summary>
    ''' Same copy pattern as plnCols, into the work-center array.
    ''' </summary>
    Public WriteOnly Property WC() As Long()
        Set(ByVal value() As Long)
            ReDim _arrWorkCenters(UBound(value))
            value.CopyTo(_arrWorkCenters, LBound(value))
        End Set
    End Property

    ''' <summary>
    ''' Same copy pattern as plnCols, into the required-times array.
    ''' </summary>
    Public WriteOnly Property ReqTimes() As Long()
        Set(ByVal value() As Long)
            ReDim _arrReqTimes(UBound(value))
            value.CopyTo(_arrReqTimes, LBound(value))
        End Set
    End Property

    Public Property RollingPlan_NumCols() As Long
        Get
            Return Me._numCols
        End Get
        Set(ByVal Value As Long)
            Me._numCols = Value
        End Set
    End Property


    Public Property RollingPlan_NumRows() As Long
        Get
            Return Me._numRows
        End Get
        Set(ByVal Value As Long)
            Me._numRows = Value
        End Set
    End Property

    ''' <summary>
    ''' Validates first and plans second. Both precision checks always run, so each bad box is
    ''' marked red on the same click. The dialog closes only when both precisions pass.
    ''' </summary>
    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Try


            Dim isCapacityPrecisionValid, isGlobalPrecisionValid As Boolean
            With Me
                isCapacityPrecisionValid = False
                isGlobalPrecisionValid = False

                ' A disabled box (constraint unchecked) counts as valid without parsing, because
                ' unchecking resets it to the default value.
                If .TextBoxCapacityConstraintPrecision.Enabled Then

                    If (IsNumeric(.TextBoxCapacityConstraintPrecision.Text)) Then

                        dblCapConstrPrecision = CDbl(.TextBoxCapacityConstraintPrecision.Text)

                        ' Text must be numeric and strictly positive. For example, "0.5" passes,
                        ' "0" parses but fails the > 0 test, and "abc" fails IsNumeric; both
                        ' failures paint the box red.
                        If dblCapConstrPrecision > 0 Then
                            isCapacityPrecisionValid = True
                        Else
                            .TextBoxCapacityConstraintPrecision.BackColor = System.Drawing.Color.Red
                            isCapacityPrecisionValid = False
                        End If

                    Else
                        .TextBoxCapacityConstraintPrecision.BackColor = System.Drawing.Color.Red
                        isCapacityPrecisionValid = False

                    End If
                Else
                    isCapacityPrecisionValid = True
                End If

                ' Same rule as the capacity precision, applied to the global-constraint box and
                ' its own stored value.
                If .TextBoxGlobalConstraintPrecision.Enabled Then


                    If (IsNumeric(.TextBoxGlobalConstraintPrecision.Text)) Then
                        dblGlobConstrPrecision = CDbl(.TextBoxGlobalConstraintPrecision.Text)
                        If dblGlobConstrPrecision > 0 Then
                            isGlobalPrecisionValid = True
                        Else
                            .TextBoxGlobalConstraintPrecision.BackColor = System.Drawing.Color.Red
                            isGlobalPrecisionValid = False
                        End If
                    Else
                        .TextBoxGlobalConstraintPrecision.BackColor = System.Drawing.Color.Red
                        isGlobalPrecisionValid = False

                    End If
                Else
                    isGlobalPrecisionValid = True
                End If


                If isCapacityPrecisionValid Then
                    If isGlobalPrecisionValid Then
                        ' An empty selection means "everything". SelectAll with tag 0 selects
                        ' every item, so later code always sees at least one selected item
                        ' whenever the list is not empty.
                        If .ListBoxWorkCenters.SelectedItems.Count = 0 Then SelectAll(0, .ListBoxWorkCenters)
                        If .ListBoxTimeBuckets.SelectedItems.Count = 0 Then SelectAll(0, .ListBoxTimeBuckets)

                        ' Planning is skipped only if a list has no items at all, since empty
                        ' selections were already expanded.
                        If .ListBoxWorkCenters.SelectedItems.Count > 0 AndAlso .ListBoxTimeBuckets.SelectedItems.Count > 0 Then

                            'preparation of the data to build rolling plan 1 and potentially ascertain the need op running a second df

                            PrepareRollingPlan()


                            ' PrepareRollingPlan reports failure by leaving these arrays as
                            ' Nothing. Every one of them must exist before the pivot is built.
                            If Not arrRollingPlan1 Is Nothing Then
                                If Not arrCapacityRows Is Nothing Then
                                    If Not arrCapacityRowsIndx Is Nothing Then
                                        If Not arrCapacityRowsSE Is Nothing Then
                                            If Not arrPlannedCols1 Is Nothing Then

                                                Build_arrPivotSkusandLines()

                                                ' Each option flag below is only ever set to 1 here
                                                ' when its box is checked. AutoPlanMain reads these
                                                ' shared flags after they are all set.
                                                If Not arrPivotSkusAndLines Is Nothing Then
                                                    If .CheckBoxCapacityConstraint.Checked = True Then
                                                        capacityConstraint = 1
                                                        ' The raw text is stored, not the parsed
                                                        ' dblCapConstrPrecision; validation above has
                                                        ' already confirmed it is numeric and positive.
                                                        CapConstrPrec = .TextBoxCapacityConstraintPrecision.Text
                                                    End If

                                                    If .CheckBoxGlobalConstraint.Checked = True Then
                                                        globalConstraint = 1
                                                        GlobalConstrPrec = .TextBoxGlobalConstraintPrecision.Text
                                                    End If

                                                    If .CheckBoxStockConstraint.Checked = True Then
                                                        stockConstraint = 1
                                                    End If

                                                    If .CheckBoxMultiplicity.Checked = True Then
                                                        multiplicity = 1
                                                    End If

                                                    If .CheckBoxNoStockOuts.Checked = True Then
                                                        noStockOuts = 1
                                                    End If

                                                    If .CheckBoxRoundUp.Checked = True Then
                                                        rUp = 1
                                                    End If
                                                    ' Runs only after the rolling plan and pivot arrays
                                                    ' exist and all option flags are set.
                                                    AutoPlanMain()

                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' OK is returned whenever both precisions are valid, including when one of
                        ' the preparation arrays came back Nothing and AutoPlanMain was not
                        ' called.
                        Me.DialogResult = System.Windows.Forms.DialogResult.OK
                        Me.Close()

                    End If

                End If

            End With
        Catch ex As Exception
            ' Any exception from validation or planning is shown to the user. Memory is then
            ' collected and the form closes with Cancel, so the caller can tell the run did not
            ' finish.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Automated Planning")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Cancel without touching any planning state.
    ''' </summary>
    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ToggleButtonSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToggleButtonSelectAll.Click
        Try
            ' SelectAll reads the tag before changeButtonState flips it. A tag of 0 selects
            ' everything, then the button changes to "Unselect All" with tag 1.
            SelectAll(sender.tag, Me.ListBoxWorkCenters)
            changeButtonState(sender)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Automated Planning")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Same tag handshake as the work-center toggle, applied to the time-bucket list.
    ''' </summary>
    Private Sub ToggleButtonSelectAllBuckets_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToggleButtonSelectAllBuckets.Click
        Try
            SelectAll(sender.tag, Me.ListBoxTimeBuckets)
            changeButtonState(sender)

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Automated Planning")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Tag 0 shows "Select All" and tag 1 shows "Unselect All". Any other value leaves the text
    ''' unchanged.
    ''' </summary>
    Private Sub setButtonsText(ByVal tg As Integer, ByRef btn As Button)
        Try
            Select Case tg

                Case 0
                    btn.Text = "Select All"
                Case 1
                    btn.Text = "Unselect All"

            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Automated Planning")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Flips the Tag between 0 and 1 and then relabels the button to match the new tag. A tag that
    ''' is neither 0 nor 1 matches no case, so both the tag and the text stay as they are.
    ''' </summary>
    Private Sub changeButtonState(ByRef btn As Button)
        Try
            Select Case btn.Tag
                Case 0
                    btn.Tag = 1
                    setButtonsText(btn.Tag, btn)
                Case 1
                    btn.Tag = 0
                    setButtonsText(btn.Tag, btn)
            End Select
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Automated Planning")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Tag 0 selects every item and any other value clears every selection. The button's tag is
    ''' passed in, so the same routine serves both the OK defaulting and the toggle buttons.
    ''' </summary>
    Private Sub SelectAll(ByVal tg As Integer, ByRef lst As ListBox)
        Try
            Dim bl As Boolean = True
            Dim i As Integer

            If tg = 0 Then
                bl = True
            Else
                bl = False
            End If

            With lst
                ' Sets each index one at a time with SetSelected. If the list's SelectionMode is
                ' None, this throws, and the handler below reports the error and closes the form.
                For i = 0 To .Items.Count - 1
                    .SetSelected(i, bl)
                Next

            End With

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Automated Planning")
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
            Me.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Checking only enables the precision box. Unchecking restores the default text, clears any
    ''' red error colour and disables the box, so OK then treats it as valid.
    ''' </summary>
    Private Sub CheckBoxCapacityConstraint_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxCapacityConstraint.CheckStateChanged

        If Me.CheckBoxCapacityConstraint.Checked Then
            Me.TextBoxCapacityConstraintPrecision.Enabled = True
        Else
            ' Resetting the text here keeps a stale invalid entry from surviving while the box is
            ' disabled.
            Me.TextBoxCapacityConstraintPrecision.Text = defaultCapConstrPrec
            Me.TextBoxCapacityConstraintPrecision.BackColor = System.Drawing.Color.White
            Me.TextBoxCapacityConstraintPrecision.Enabled = False
        End If


    End Sub

    ''' <summary>
    ''' Mirrors the capacity checkbox for the global precision box and its default value.
    ''' </summary>
    Private Sub CheckBoxGlobalConstraint_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBoxGlobalConstraint.CheckStateChanged

        If Me.CheckBoxGlobalConstraint.Checked Then
            Me.TextBoxGlobalConstraintPrecision.Enabled = True
        Else
            Me.TextBoxGlobalConstraintPrecision.Text = defaultGlobConstrPrec
            Me.TextBoxGlobalConstraintPrecision.BackColor = System.Drawing.Color.White
            Me.TextBoxGlobalConstraintPrecision.Enabled = False
        End If


    End Sub


End Class
