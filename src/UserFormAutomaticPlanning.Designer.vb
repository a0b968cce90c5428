Imports Newtonsoft.Json

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class UserFormAutomaticPlanning
    Inherits System.Windows.Forms.Form

#Region "Variables"

    'Global variables
    Private _Worksheet_Name As String
    Private _ref_Worksheet_Name As String
    Private _Worksheet_Worksheet_Name As String
    Private _Dictionary_Worksheet_Name As String
    Private _OpenStocks_Worksheet_Name As String
    Private _Demand_Worksheet_Name As String
    Private _Param_Worksheet_Name As String
    Private _ParamConstraints_Worksheet_Name As String
    Private _arrPlannedCols As Long()
    Private _arrWorkCenters As Long()
    Private _arrReqTimes As Long()
    Private _numCols As Long
    Private _numRows As Long
    Private _Result As Object
    Private LD As String

    'Automated planning variables
    ''' <summary>
    ''' These defaults refill the precision boxes whenever their constraint is unchecked.
    ''' </summary>
    Private Const defaultCapConstrPrec As Single = 0.05F    'precision of capacity constraints for automated planning (can be modified by user in UserForm)
    Private Const defaultGlobConstrPrec As Single = 10      'precision of global constraints for automated planning (can be modified by user in UserForm)
    Private dblCapConstrPrecision As Single = defaultCapConstrPrec
    Private dblGlobConstrPrecision As Single = defaultGlobConstrPrec
    Private arrRollingPlan1(,) As Object = Nothing          '2D-array containing our rolling plan
    Private arrCapacityRows() As Long                       'Array to record which rows of the rolling_plan contain capacity constraints
    Private arrCapacityRowsIndx() As Long                   'Array to record the index of the rows in the rolling_plan containing capacity constraints
    Private arrCapacityRowsSE() As Long = Nothing           'Array mapping work center and time range of capacity constraints
    Private arrPlannedCols1() As Long = Nothing             'Array with columns that have been planned
    Private arrPivotSkusAndLines(,) As Object = Nothing     'Array with unique skus and lines of all WCs passed first to the procedure
    Private arrClosingStocks() As Single = Nothing           'Array to store the closing stocks at a certain precision (95% or 100%)
    Private arrClosingStocks1() As Single = Nothing          'Array to store the closing stocks considering a ref_precision (100%)
    Private arrPlanningSteps() As Single = Nothing           'Array to store the planning steps
    Private lstCol As Long
    Private maxIndxPivotSkusAndLines As Long = 0
    Private capacityConstraint As Integer = 0
    Private stockConstraint As Integer = 0
    Private globalConstraint As Integer = 0
    Private multiplicity As Integer = 0 'multiplicity set to false
    Private rUp As Integer = 0
    Private noStockOuts As Integer = 0
    Private CapConstrPrec As Single = 0
    Private GlobalConstrPrec As Single = 0
    Private Const SKUS_AND_LINES_LIMIT As Long = 5000
    Private Const ITERATION_LIMIT As Integer = 10

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.PageWC = New System.Windows.Forms.TabPage()
        Me.ListBoxWorkCenters = New System.Windows.Forms.ListBox()
        Me.ToggleButtonSelectAll = New System.Windows.Forms.Button()
        Me.PageParameters = New System.Windows.Forms.TabPage()
        Me.GroupBoxParameters = New System.Windows.Forms.GroupBox()
        Me.CheckBoxRoundUp = New System.Windows.Forms.CheckBox()
        Me.CheckBoxMultiplicity = New System.Windows.Forms.CheckBox()
        Me.CheckBoxNoStockOuts = New System.Windows.Forms.CheckBox()
        Me.LabelGlobalConstraintPrecision = New System.Windows.Forms.Label()
        Me.TextBoxGlobalConstraintPrecision = New System.Windows.Forms.TextBox()
        Me.CheckBoxGlobalConstraint = New System.Windows.Forms.CheckBox()
        Me.CheckBoxStockConstraint = New System.Windows.Forms.CheckBox()
        Me.LabelCapacityConstraintPrecision = New System.Windows.Forms.Label()
        Me.TextBoxCapacityConstraintPrecision = New System.Windows.Forms.TextBox()
        Me.CheckBoxCapacityConstraint = New System.Windows.Forms.CheckBox()
        Me.GroupBoxPeriod = New System.Windows.Forms.GroupBox()
        Me.ListBoxTimeBuckets = New System.Windows.Forms.ListBox()
        Me.ToggleButtonSelectAllBuckets = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.PageWC.SuspendLayout()
        Me.PageParameters.SuspendLayout()
        Me.GroupBoxParameters.SuspendLayout()
        Me.GroupBoxPeriod.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(172, 407)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Cancel"
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.PageWC)
        Me.TabControl1.Controls.Add(Me.PageParameters)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(322, 401)
        Me.TabControl1.TabIndex = 1
        '
        'PageWC
        '
        Me.PageWC.Controls.Add(Me.ListBoxWorkCenters)
        Me.PageWC.Controls.Add(Me.ToggleButtonSelectAll)
        Me.PageWC.Location = New System.Drawing.Point(4, 22)
        Me.PageWC.Name = "PageWC"
        Me.PageWC.Padding = New System.Windows.Forms.Padding(3)
        Me.PageWC.Size = New System.Drawing.Size(314, 375)
        Me.PageWC.TabIndex = 0
        Me.PageWC.Text = "Work Centers"
        Me.PageWC.UseVisualStyleBackColor = True
        '
        'ListBoxWorkCenters
        '
        Me.ListBoxWorkCenters.FormattingEnabled = True
        Me.ListBoxWorkCenters.Location = New System.Drawing.Point(8, 35)
        Me.ListBoxWorkCenters.Name = "ListBoxWorkCenters"
        Me.ListBoxWorkCenters.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBoxWorkCenters.Size = New System.Drawing.Size(300, 329)
        Me.ListBoxWorkCenters.TabIndex = 2
        '
        'ToggleButtonSelectAll
        '
        Me.ToggleButtonSelectAll.Location = New System.Drawing.Point(8, 6)
        Me.ToggleButtonSelectAll.Name = "ToggleButtonSelectAll"
        Me.ToggleButtonSelectAll.Size = New System.Drawing.Size(300, 23)
        Me.ToggleButtonSelectAll.TabIndex = 0
        Me.ToggleButtonSelectAll.Text = "Select All"
        Me.ToggleButtonSelectAll.UseVisualStyleBackColor = True
        '
        'PageParameters
        '
        Me.PageParameters.Controls.Add(Me.GroupBoxParameters)
        Me.PageParameters.Controls.Add(Me.GroupBoxPeriod)
        Me.PageParameters.Location = New System.Drawing.Point(4, 22)
        Me.PageParameters.Name = "PageParameters"
        Me.PageParameters.Padding = New System.Windows.Forms.Padding(3)
        Me.PageParameters.Size = New System.Drawing.Size(314, 375)
        Me.PageParameters.TabIndex = 1
        Me.PageParameters.Text = "Parameters"
        Me.PageParameters.UseVisualStyleBackColor = True
        '
        'GroupBoxParameters
        '
        Me.GroupBoxParameters.Controls.Add(Me.CheckBoxRoundUp)
        Me.GroupBoxParameters.Controls.Add(Me.CheckBoxMultiplicity)
        Me.GroupBoxParameters.Controls.Add(Me.CheckBoxNoStockOuts)
        Me.GroupBoxParameters.Controls.Add(Me.LabelGlobalConstraintPrecision)
        Me.GroupBoxParameters.Controls.Add(Me.TextBoxGlobalConstraintPrecision)
        Me.GroupBoxParameters.Controls.Add(Me.CheckBoxGlobalConstraint)
        Me.GroupBoxParameters.Controls.Add(Me.CheckBoxStockConstraint)
        Me.GroupBoxParameters.Controls.Add(Me.LabelCapacityConstraintPrecision)
        Me.GroupBoxParameters.Controls.Add(Me.TextBoxCapacityConstraintPrecision)
        Me.GroupBoxParameters.Controls.Add(Me.CheckBoxCapacityConstraint)
        Me.GroupBoxParameters.Location = New System.Drawing.Point(6, 235)
        Me.GroupBoxParameters.Name = "GroupBoxParameters"
        Me.GroupBoxParameters.Size = New System.Drawing.Size(302, 134)
        Me.GroupBoxParameters.TabIndex = 3
        Me.GroupBoxParameters.TabStop = False
        Me.GroupBoxParameters.Text = "Parameters"
        '
        'CheckBoxRoundUp
        '
        Me.CheckBoxRoundUp.AutoSize = True
        Me.CheckBoxRoundUp.Location = New System.Drawing.Point(182, 111)
        Me.CheckBoxRoundUp.Name = "CheckBoxRoundUp"
        Me.CheckBoxRoundUp.Size = New System.Drawing.Size(92, 17)
        Me.CheckBoxRoundUp.TabIndex = 9
        Me.CheckBoxRoundUp.Text = "Round to Unit"
        Me.CheckBoxRoundUp.UseVisualStyleBackColor = True
        '
        'CheckBoxMultiplicity
        '
        Me.CheckBoxMultiplicity.AutoSize = True
        Me.CheckBoxMultiplicity.Location = New System.Drawing.Point(6, 111)
        Me.CheckBoxMultiplicity.Name = "CheckBoxMultiplicity"
        Me.CheckBoxMultiplicity.Size = New System.Drawing.Size(74, 17)
        Me.CheckBoxMultiplicity.TabIndex = 8
        Me.CheckBoxMultiplicity.Text = "Multiplicity"
        Me.CheckBoxMultiplicity.UseVisualStyleBackColor = True
        '
        'CheckBoxNoStockOuts
        '
        Me.CheckBoxNoStockOuts.AutoSize = True
        Me.CheckBoxNoStockOuts.Location = New System.Drawing.Point(6, 88)
        Me.CheckBoxNoStockOuts.Name = "CheckBoxNoStockOuts"
        Me.CheckBoxNoStockOuts.Size = New System.Drawing.Size(91, 17)
        Me.CheckBoxNoStockOuts.TabIndex = 7
        Me.CheckBoxNoStockOuts.Text = "No Stockouts"
        Me.CheckBoxNoStockOuts.UseVisualStyleBackColor = True
        '
        'LabelGlobalConstraintPrecision
        '
        Me.LabelGlobalConstraintPrecision.AutoSize = True
        Me.LabelGlobalConstraintPrecision.Location = New System.Drawing.Point(179, 16)
        Me.LabelGlobalConstraintPrecision.Name = "LabelGlobalConstraintPrecision"
        Me.LabelGlobalConstraintPrecision.Size = New System.Drawing.Size(50, 13)
        Me.LabelGlobalConstraintPrecision.TabIndex = 6
        Me.LabelGlobalConstraintPrecision.Text = "Precision"
        '
        'TextBoxGlobalConstraintPrecision
        '
        Me.TextBoxGlobalConstraintPrecision.Location = New System.Drawing.Point(238, 12)
        Me.TextBoxGlobalConstraintPrecision.Name = "TextBoxGlobalConstraintPrecision"
        Me.TextBoxGlobalConstraintPrecision.Size = New System.Drawing.Size(58, 20)
        Me.TextBoxGlobalConstraintPrecision.TabIndex = 4
        Me.TextBoxGlobalConstraintPrecision.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CheckBoxGlobalConstraint
        '
        Me.CheckBoxGlobalConstraint.AutoSize = True
        Me.CheckBoxGlobalConstraint.Location = New System.Drawing.Point(6, 15)
        Me.CheckBoxGlobalConstraint.Name = "CheckBoxGlobalConstraint"
        Me.CheckBoxGlobalConstraint.Size = New System.Drawing.Size(123, 17)
        Me.CheckBoxGlobalConstraint.TabIndex = 3
        Me.CheckBoxGlobalConstraint.Text = "Top Line Constraints"
        Me.CheckBoxGlobalConstraint.UseVisualStyleBackColor = True
        '
        'CheckBoxStockConstraint
        '
        Me.CheckBoxStockConstraint.AutoSize = True
        Me.CheckBoxStockConstraint.Location = New System.Drawing.Point(6, 65)
        Me.CheckBoxStockConstraint.Name = "CheckBoxStockConstraint"
        Me.CheckBoxStockConstraint.Size = New System.Drawing.Size(109, 17)
        Me.CheckBoxStockConstraint.TabIndex = 2
        Me.CheckBoxStockConstraint.Text = "Stock Constraints"
        Me.CheckBoxStockConstraint.UseVisualStyleBackColor = True
        '
        'LabelCapacityConstraintPrecision
        '
        Me.LabelCapacityConstraintPrecision.AutoSize = True
        Me.LabelCapacityConstraintPrecision.Location = New System.Drawing.Point(179, 41)
        Me.LabelCapacityConstraintPrecision.Name = "LabelCapacityConstraintPrecision"
        Me.LabelCapacityConstraintPrecision.Size = New System.Drawing.Size(50, 13)
        Me.LabelCapacityConstraintPrecision.TabIndex = 2
        Me.LabelCapacityConstraintPrecision.Text = "Precision"
        '
        'TextBoxCapacityConstraintPrecision
        '
        Me.TextBoxCapacityConstraintPrecision.Location = New System.Drawing.Point(238, 37)
        Me.TextBoxCapacityConstraintPrecision.Name = "TextBoxCapacityConstraintPrecision"
        Me.TextBoxCapacityConstraintPrecision.Size = New System.Drawing.Size(58, 20)
        Me.TextBoxCapacityConstraintPrecision.TabIndex = 1
        Me.TextBoxCapacityConstraintPrecision.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'CheckBoxCapacityConstraint
        '
        Me.CheckBoxCapacityConstraint.AutoSize = True
        Me.CheckBoxCapacityConstraint.Location = New System.Drawing.Point(6, 40)
        Me.CheckBoxCapacityConstraint.Name = "CheckBoxCapacityConstraint"
        Me.CheckBoxCapacityConstraint.Size = New System.Drawing.Size(122, 17)
        Me.CheckBoxCapacityConstraint.TabIndex = 0
        Me.CheckBoxCapacityConstraint.Text = "Capacity Constraints"
        Me.CheckBoxCapacityConstraint.UseVisualStyleBackColor = True
        '
        'GroupBoxPeriod
        '
        Me.GroupBoxPeriod.Controls.Add(Me.ListBoxTimeBuckets)
        Me.GroupBoxPeriod.Controls.Add(Me.ToggleButtonSelectAllBuckets)
        Me.GroupBoxPeriod.Location = New System.Drawing.Point(6, 6)
        Me.GroupBoxPeriod.Name = "GroupBoxPeriod"
        Me.GroupBoxPeriod.Size = New System.Drawing.Size(302, 223)
        Me.GroupBoxPeriod.TabIndex = 0
        Me.GroupBoxPeriod.TabStop = False
        Me.GroupBoxPeriod.Text = "Planning Periods"
        '
        'ListBoxTimeBuckets
        '
        Me.ListBoxTimeBuckets.FormattingEnabled = True
        Me.ListBoxTimeBuckets.HorizontalScrollbar = True
        Me.ListBoxTimeBuckets.Location = New System.Drawing.Point(6, 51)
        Me.ListBoxTimeBuckets.Name = "ListBoxTimeBuckets"
        Me.ListBoxTimeBuckets.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBoxTimeBuckets.Size = New System.Drawing.Size(290, 160)
        Me.ListBoxTimeBuckets.TabIndex = 3
        '
        'ToggleButtonSelectAllBuckets
        '
        Me.ToggleButtonSelectAllBuckets.Location = New System.Drawing.Point(6, 19)
        Me.ToggleButtonSelectAllBuckets.Name = "ToggleButtonSelectAllBuckets"
        Me.ToggleButtonSelectAllBuckets.Size = New System.Drawing.Size(290, 23)
        Me.ToggleButtonSelectAllBuckets.TabIndex = 1
        Me.ToggleButtonSelectAllBuckets.Text = "Select All"
        Me.ToggleButtonSelectAllBuckets.UseVisualStyleBackColor = True
        '
        'UserFormAutomaticPlanning
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(322, 445)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserFormAutomaticPlanning"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Automated Planning"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.PageWC.ResumeLayout(False)
        Me.PageParameters.ResumeLayout(False)
        Me.GroupBoxParameters.ResumeLayout(False)
        Me.GroupBoxParameters.PerformLayout()
        Me.GroupBoxPeriod.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents PageWC As System.Windows.Forms.TabPage
    Friend WithEvents ToggleButtonSelectAll As System.Windows.Forms.Button
    Friend WithEvents PageParameters As System.Windows.Forms.TabPage
    Friend WithEvents GroupBoxParameters As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBoxRoundUp As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxMultiplicity As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxNoStockOuts As System.Windows.Forms.CheckBox
    Friend WithEvents LabelGlobalConstraintPrecision As System.Windows.Forms.Label
    Friend WithEvents TextBoxGlobalConstraintPrecision As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxGlobalConstraint As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBoxStockConstraint As System.Windows.Forms.CheckBox
    Friend WithEvents LabelCapacityConstraintPrecision As System.Windows.Forms.Label
    Friend WithEvents TextBoxCapacityConstraintPrecision As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxCapacityConstraint As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBoxPeriod As System.Windows.Forms.GroupBox
    Friend WithEvents ToggleButtonSelectAllBuckets As System.Windows.Forms.Button
    Friend WithEvents ListBoxWorkCenters As System.Windows.Forms.ListBox
    Friend WithEvents ListBoxTimeBuckets As System.Windows.Forms.ListBox
End Class
