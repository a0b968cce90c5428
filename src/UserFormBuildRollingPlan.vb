<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' InitializeComponent must run first; every control field stays Nothing until it does.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The check is needed because components stays Nothing when the designer adds no
            ' non-control components, and disposing is False on the finalizer path, which skips
            ' releasing managed objects.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so the base form still releases its window handle even if disposing
            ' the component container throws.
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
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.ComboBoxTimeBucket = New System.Windows.Forms.ComboBox()
        Me.LabelTimeBucket = New System.Windows.Forms.Label()
        Me.TextBoxNumberOfBuckets = New System.Windows.Forms.TextBox()
        Me.LabelNumberOfBuckets = New System.Windows.Forms.Label()
        Me.GroupBoxInitialValues = New System.Windows.Forms.GroupBox()
        Me.LabelDay = New System.Windows.Forms.Label()
        Me.TextBoxDayFrom = New System.Windows.Forms.TextBox()
        Me.LabelVar = New System.Windows.Forms.Label()
        Me.TextBoxVarFrom = New System.Windows.Forms.TextBox()
        Me.LabelYear = New System.Windows.Forms.Label()
        Me.TextBoxYearFrom = New System.Windows.Forms.TextBox()
        Me.LabelDefaultValue = New System.Windows.Forms.Label()
        Me.TextBoxDefaultValue = New System.Windows.Forms.TextBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.GroupBoxInitialValues.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.OK_Button, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.Cancel_Button, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(118, 216)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(146, 29)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.OK_Button.Location = New System.Drawing.Point(3, 3)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(67, 23)
        Me.OK_Button.TabIndex = 13
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(76, 3)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(67, 23)
        Me.Cancel_Button.TabIndex = 15
        Me.Cancel_Button.Text = "Cancel"
        '
        'ComboBoxTimeBucket
        '
        Me.ComboBoxTimeBucket.AllowDrop = True
        Me.ComboBoxTimeBucket.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.SuggestAppend
        Me.ComboBoxTimeBucket.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.ComboBoxTimeBucket.FormattingEnabled = True
        Me.ComboBoxTimeBucket.Location = New System.Drawing.Point(84, 13)
        Me.ComboBoxTimeBucket.Name = "ComboBoxTimeBucket"
        Me.ComboBoxTimeBucket.Size = New System.Drawing.Size(180, 21)
        Me.ComboBoxTimeBucket.TabIndex = 1
        '
        'LabelTimeBucket
        '
        Me.LabelTimeBucket.AutoSize = True
        Me.LabelTimeBucket.Location = New System.Drawing.Point(12, 16)
        Me.LabelTimeBucket.Name = "LabelTimeBucket"
        Me.LabelTimeBucket.Size = New System.Drawing.Size(68, 13)
        Me.LabelTimeBucket.TabIndex = 2
        Me.LabelTimeBucket.Text = "Bucket Type"
        '
        'TextBoxNumberOfBuckets
        '
        Me.TextBoxNumberOfBuckets.Location = New System.Drawing.Point(212, 151)
        Me.TextBoxNumberOfBuckets.MaxLength = 4
        Me.TextBoxNumberOfBuckets.Name = "TextBoxNumberOfBuckets"
        Me.TextBoxNumberOfBuckets.Size = New System.Drawing.Size(52, 20)
        Me.TextBoxNumberOfBuckets.TabIndex = 9
        Me.TextBoxNumberOfBuckets.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelNumberOfBuckets
        '
        Me.LabelNumberOfBuckets.AutoSize = True
        Me.LabelNumberOfBuckets.Location = New System.Drawing.Point(12, 154)
        Me.LabelNumberOfBuckets.Name = "LabelNumberOfBuckets"
        Me.LabelNumberOfBuckets.Size = New System.Drawing.Size(98, 13)
        Me.LabelNumberOfBuckets.TabIndex = 4
        Me.LabelNumberOfBuckets.Text = "Number of Buckets"
        '
        'GroupBoxInitialValues
        '
        Me.GroupBoxInitialValues.Controls.Add(Me.LabelDay)
        Me.GroupBoxInitialValues.Controls.Add(Me.TextBoxDayFrom)
        Me.GroupBoxInitialValues.Controls.Add(Me.LabelVar)
        Me.GroupBoxInitialValues.Controls.Add(Me.TextBoxVarFrom)
        Me.GroupBoxInitialValues.Controls.Add(Me.LabelYear)
        Me.GroupBoxInitialValues.Controls.Add(Me.TextBoxYearFrom)
        Me.GroupBoxInitialValues.Location = New System.Drawing.Point(12, 40)
        Me.GroupBoxInitialValues.Name = "GroupBoxInitialValues"
        Me.GroupBoxInitialValues.Size = New System.Drawing.Size(252, 105)
        Me.GroupBoxInitialValues.TabIndex = 2
        Me.GroupBoxInitialValues.TabStop = False
        Me.GroupBoxInitialValues.Text = "Initial Values"
        '
        'LabelDay
        '
        Me.LabelDay.AutoSize = True
        Me.LabelDay.Location = New System.Drawing.Point(6, 74)
        Me.LabelDay.Name = "LabelDay"
        Me.LabelDay.Size = New System.Drawing.Size(26, 13)
        Me.LabelDay.TabIndex = 10
        Me.LabelDay.Text = "Day"
        '
        'TextBoxDayFrom
        '
        Me.TextBoxDayFrom.Location = New System.Drawing.Point(182, 71)
        Me.TextBoxDayFrom.MaxLength = 2
        Me.TextBoxDayFrom.Name = "TextBoxDayFrom"
        Me.TextBoxDayFrom.Size = New System.Drawing.Size(59, 20)
        Me.TextBoxDayFrom.TabIndex = 7
        Me.TextBoxDayFrom.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelVar
        '
        Me.LabelVar.AutoSize = True
        Me.LabelVar.Location = New System.Drawing.Point(6, 48)
        Me.LabelVar.Name = "LabelVar"
        Me.LabelVar.Size = New System.Drawing.Size(51, 13)
        Me.LabelVar.TabIndex = 8
        Me.LabelVar.Text = "Semester"
        '
        'TextBoxVarFrom
        '
        Me.TextBoxVarFrom.Location = New System.Drawing.Point(182, 45)
        Me.TextBoxVarFrom.MaxLength = 2
        Me.TextBoxVarFrom.Name = "TextBoxVarFrom"
        Me.TextBoxVarFrom.Size = New System.Drawing.Size(59, 20)
        Me.TextBoxVarFrom.TabIndex = 5
        Me.TextBoxVarFrom.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelYear
        '
        Me.LabelYear.AutoSize = True
        Me.LabelYear.Location = New System.Drawing.Point(6, 22)
        Me.LabelYear.Name = "LabelYear"
        Me.LabelYear.Size = New System.Drawing.Size(29, 13)
        Me.LabelYear.TabIndex = 6
        Me.LabelYear.Text = "Year"
        '
        'TextBoxYearFrom
        '
        Me.TextBoxYearFrom.Location = New System.Drawing.Point(182, 19)
        Me.TextBoxYearFrom.MaxLength = 4
        Me.TextBoxYearFrom.Name = "TextBoxYearFrom"
        Me.TextBoxYearFrom.Size = New System.Drawing.Size(59, 20)
        Me.TextBoxYearFrom.TabIndex = 3
        Me.TextBoxYearFrom.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'LabelDefaultValue
        '
        Me.LabelDefaultValue.AutoSize = True
        Me.LabelDefaultValue.Location = New System.Drawing.Point(12, 180)
        Me.LabelDefaultValue.Name = "LabelDefaultValue"
        Me.LabelDefaultValue.Size = New System.Drawing.Size(71, 13)
        Me.LabelDefaultValue.TabIndex = 7
        Me.LabelDefaultValue.Text = "Default Value"
        '
        'TextBoxDefaultValue
        '
        Me.TextBoxDefaultValue.Location = New System.Drawing.Point(118, 177)
        Me.TextBoxDefaultValue.Name = "TextBoxDefaultValue"
        Me.TextBoxDefaultValue.Size = New System.Drawing.Size(146, 20)
        Me.TextBoxDefaultValue.TabIndex = 11
        Me.TextBoxDefaultValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'UserFormBuildRollingPlan
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(276, 257)
        Me.Controls.Add(Me.LabelDefaultValue)
        Me.Controls.Add(Me.TextBoxDefaultValue)
        Me.Controls.Add(Me.GroupBoxInitialValues)
        Me.Controls.Add(Me.LabelNumberOfBuckets)
        Me.Controls.Add(Me.TextBoxNumberOfBuckets)
        Me.Controls.Add(Me.LabelTimeBucket)
        Me.Controls.Add(Me.ComboBoxTimeBucket)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserFormBuildRollingPlan"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Build Rolling Plan"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.GroupBoxInitialValues.ResumeLayout(False)
        Me.GroupBoxInitialValues.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    ''' <summary>
    ''' WithEvents lets other partial parts of the form handle control events with Handles clauses.
    ''' </summary>
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' OK_Button is the form's AcceptButton but sets no DialogResult, so pressing Enter or clicking
    ''' it closes the dialog only if a Click handler sets DialogResult or calls Close.
    ''' </summary>
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    ''' <summary>
    ''' Cancel_Button carries DialogResult.Cancel and is the form's CancelButton, so Esc or a click
    ''' closes the dialog with Cancel without any handler.
    ''' </summary>
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    ''' <summary>
    ''' InitializeComponent adds no items, so SuggestAppend autocomplete over ListItems offers
    ''' nothing until items are loaded.
    ''' </summary>
    Friend WithEvents ComboBoxTimeBucket As System.Windows.Forms.ComboBox
    Friend WithEvents LabelTimeBucket As System.Windows.Forms.Label
    ''' <summary>
    ''' MaxLength 4 caps typed input at four characters, such as 9999, but any characters are
    ''' accepted, so the Text must still be parsed and checked.
    ''' </summary>
    Friend WithEvents TextBoxNumberOfBuckets As System.Windows.Forms.TextBox
    Friend WithEvents LabelNumberOfBuckets As System.Windows.Forms.Label
    Friend WithEvents GroupBoxInitialValues As System.Windows.Forms.GroupBox
    Friend WithEvents LabelDay As System.Windows.Forms.Label
    ''' <summary>
    ''' The day and semester boxes allow two characters and the year box four; none of them
    ''' restricts input to digits.
    ''' </summary>
    Friend WithEvents TextBoxDayFrom As System.Windows.Forms.TextBox
    Friend WithEvents LabelVar As System.Windows.Forms.Label
    Friend WithEvents TextBoxVarFrom As System.Windows.Forms.TextBox
    Friend WithEvents LabelYear As System.Windows.Forms.Label
    Friend WithEvents TextBoxYearFrom As System.Windows.Forms.TextBox
    Friend WithEvents LabelDefaultValue As System.Windows.Forms.Label
    ''' <summary>
    ''' No MaxLength is set here, so the TextBox default limit applies to the default value text.
    ''' </summary>
    Friend WithEvents TextBoxDefaultValue As System.Windows.Forms.TextBox

    ''' <summary>
    ''' LD is Nothing until a caller assigns ListSeparator, which is its only setter.
    ''' </summary>
    Private LD As String  'List separator
    Private Const SKUS_AND_LINES_LIMIT As Long = 5000

    ''' <summary>
    ''' These sheet names are stored as given; nothing in this class checks that the sheets exist.
    ''' </summary>
    Public Property Worksheet_Name As String
    Public Property ref_Worksheet_Name As String
    Public Property Worksheet_Worksheet_Name As String
    Public Property Dictionary_Worksheet_Name As String
    Public Property WorkcentersConstraints_Worksheet_Name As String

    ''' <summary>
    ''' Like the sheet names above, these four are Nothing until a caller sets them.
    ''' </summary>
    Public Property OpenStocks_Worksheet_Name As String
    Public Property Demand_Worksheet_Name As String
    Public Property Param_Worksheet_Name As String
    Public Property ParamConstraints_Worksheet_Name As String

    ' Sets the List Separator, which is the segment separator for functions in excel (for this selected locale)
    Public Property ListSeparator As String
        Get
            ' ListSeparator only wraps LD, so reading or writing either gives the same value.
            Return LD
        End Get
        Set(ByVal value As String)
            LD = value
        End Set
    End Property

    ''' <summary>
    ''' _Result is typed Object so any value can be handed back, and it reads as Nothing until
    ''' assigned.
    ''' </summary>
    Private _Result As Object
    Public Property Result() As Object
        Get
            ' Assigning to the property name sets the getter's return value, so this returns
            ' _Result.
            Result = _Result
        End Get
        Set(ByVal value As Object)
            ' The value is stored as given, with no type or range check.
            _Result = value
        End Set
    End Property

End Class
