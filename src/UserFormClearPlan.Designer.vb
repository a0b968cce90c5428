<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UserFormClearPlan
    Inherits System.Windows.Forms.Form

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
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.PageWC = New System.Windows.Forms.TabPage()
        Me.ToggleButtonSelectAll = New System.Windows.Forms.Button()
        Me.PageParameters = New System.Windows.Forms.TabPage()
        Me.GroupBoxPeriod = New System.Windows.Forms.GroupBox()
        Me.ListBoxTimeBuckets = New System.Windows.Forms.ListBox()
        Me.ToggleButtonSelectAllBuckets = New System.Windows.Forms.Button()
        Me.ListBoxWorkCenters = New System.Windows.Forms.ListBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.PageWC.SuspendLayout()
        Me.PageParameters.SuspendLayout()
        Me.GroupBoxPeriod.SuspendLayout()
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
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(172, 407)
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
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "OK"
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
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.PageWC)
        Me.TabControl1.Controls.Add(Me.PageParameters)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Top
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(322, 401)
        Me.TabControl1.TabIndex = 2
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
        Me.PageParameters.Controls.Add(Me.GroupBoxPeriod)
        Me.PageParameters.Location = New System.Drawing.Point(4, 22)
        Me.PageParameters.Name = "PageParameters"
        Me.PageParameters.Padding = New System.Windows.Forms.Padding(3)
        Me.PageParameters.Size = New System.Drawing.Size(314, 375)
        Me.PageParameters.TabIndex = 1
        Me.PageParameters.Text = "Parameters"
        Me.PageParameters.UseVisualStyleBackColor = True
        '
        'GroupBoxPeriod
        '
        Me.GroupBoxPeriod.Controls.Add(Me.ListBoxTimeBuckets)
        Me.GroupBoxPeriod.Controls.Add(Me.ToggleButtonSelectAllBuckets)
        Me.GroupBoxPeriod.Location = New System.Drawing.Point(6, 6)
        Me.GroupBoxPeriod.Name = "GroupBoxPeriod"
        Me.GroupBoxPeriod.Size = New System.Drawing.Size(302, 363)
        Me.GroupBoxPeriod.TabIndex = 0
        Me.GroupBoxPeriod.TabStop = False
        Me.GroupBoxPeriod.Text = "Planning Periods"
        '
        'ListBoxTimeBuckets
        '
        Me.ListBoxTimeBuckets.FormattingEnabled = True
        Me.ListBoxTimeBuckets.HorizontalScrollbar = True
        Me.ListBoxTimeBuckets.Location = New System.Drawing.Point(6, 48)
        Me.ListBoxTimeBuckets.Name = "ListBoxTimeBuckets"
        Me.ListBoxTimeBuckets.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBoxTimeBuckets.Size = New System.Drawing.Size(290, 303)
        Me.ListBoxTimeBuckets.TabIndex = 2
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
        'ListBoxWorkCenters
        '
        Me.ListBoxWorkCenters.FormattingEnabled = True
        Me.ListBoxWorkCenters.Location = New System.Drawing.Point(8, 35)
        Me.ListBoxWorkCenters.Name = "ListBoxWorkCenters"
        Me.ListBoxWorkCenters.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.ListBoxWorkCenters.Size = New System.Drawing.Size(300, 329)
        Me.ListBoxWorkCenters.TabIndex = 1
        '
        'UserFormClearPlan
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
        Me.Name = "UserFormClearPlan"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Clear Plan"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TabControl1.ResumeLayout(False)
        Me.PageWC.ResumeLayout(False)
        Me.PageParameters.ResumeLayout(False)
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
    Friend WithEvents GroupBoxPeriod As System.Windows.Forms.GroupBox
    Friend WithEvents ToggleButtonSelectAllBuckets As System.Windows.Forms.Button
    Friend WithEvents ListBoxTimeBuckets As System.Windows.Forms.ListBox
    Friend WithEvents ListBoxWorkCenters As System.Windows.Forms.ListBox
End Class
