Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

    Private Sub InitializeComponent()
        '
        ' This method is required for Windows Forms designer support.
        ' Do not change the method contents inside the source code editor. The Forms designer might
        ' not be able to load this method if it was changed manually.
        '
    Me.components = New System.ComponentModel.Container
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AddinRollingPlan))
    Me.AdxRibbonTabRollingPlan = New AddinExpress.MSO.ADXRibbonTab(Me.components)
    Me.AdxRibbonGroupRollingPlan = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonBoxBuildRollingPlan = New AddinExpress.MSO.ADXRibbonBox(Me.components)
    Me.AdxRibbonButtonBuildRolPlanFile = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.ImageListRollingPlan = New System.Windows.Forms.ImageList(Me.components)
    Me.AdxRibbonButtonBuildRolPlanTemp = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator1 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonBoxRollingPlanIO = New AddinExpress.MSO.ADXRibbonBox(Me.components)
    Me.AdxRibbonButtonSavePlan = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonLoadPlan = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonClearPlan = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator2 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonBoxAutoPlan = New AddinExpress.MSO.ADXRibbonBox(Me.components)
    Me.AdxRibbonButtonAutoPlan = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonGroupConstraints = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonBoxConstrIO = New AddinExpress.MSO.ADXRibbonBox(Me.components)
    Me.AdxRibbonButtonBuildConstrTemplate = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonAddConstr = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonButtonClearConstr = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonSeparator3 = New AddinExpress.MSO.ADXRibbonSeparator(Me.components)
    Me.AdxRibbonBoxCalcStocks = New AddinExpress.MSO.ADXRibbonBox(Me.components)
    Me.AdxRibbonButtonCalcStocks = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.AdxRibbonGroupLicense = New AddinExpress.MSO.ADXRibbonGroup(Me.components)
    Me.AdxRibbonButtonRegister = New AddinExpress.MSO.ADXRibbonButton(Me.components)
    Me.adxExcelEvents = New AddinExpress.MSO.ADXExcelAppEvents(Me.components)
    '
    'AdxRibbonTabRollingPlan
    '
    Me.AdxRibbonTabRollingPlan.Caption = "Rolling Plan"
    Me.AdxRibbonTabRollingPlan.Controls.Add(Me.AdxRibbonGroupRollingPlan)
    Me.AdxRibbonTabRollingPlan.Controls.Add(Me.AdxRibbonGroupConstraints)
    Me.AdxRibbonTabRollingPlan.Controls.Add(Me.AdxRibbonGroupLicense)
    Me.AdxRibbonTabRollingPlan.Id = "adxRibbonTab_634e393f7e4a415e88e73af730d63927"
    Me.AdxRibbonTabRollingPlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonGroupRollingPlan
    '
    Me.AdxRibbonGroupRollingPlan.Caption = "Rolling Plan"
    Me.AdxRibbonGroupRollingPlan.Controls.Add(Me.AdxRibbonBoxBuildRollingPlan)
    Me.AdxRibbonGroupRollingPlan.Controls.Add(Me.AdxRibbonSeparator1)
    Me.AdxRibbonGroupRollingPlan.Controls.Add(Me.AdxRibbonBoxRollingPlanIO)
    Me.AdxRibbonGroupRollingPlan.Controls.Add(Me.AdxRibbonSeparator2)
    Me.AdxRibbonGroupRollingPlan.Controls.Add(Me.AdxRibbonBoxAutoPlan)
    Me.AdxRibbonGroupRollingPlan.Id = "adxRibbonGroup_5d1989eae32c41f7a610c06120944c88"
    Me.AdxRibbonGroupRollingPlan.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroupRollingPlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonBoxBuildRollingPlan
    '
    Me.AdxRibbonBoxBuildRollingPlan.Controls.Add(Me.AdxRibbonButtonBuildRolPlanFile)
    Me.AdxRibbonBoxBuildRollingPlan.Controls.Add(Me.AdxRibbonButtonBuildRolPlanTemp)
    Me.AdxRibbonBoxBuildRollingPlan.Id = "adxRibbonBox_863a299e87fb4d3cba96d74b061ca070"
    Me.AdxRibbonBoxBuildRollingPlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonBuildRolPlanFile
    '
    Me.AdxRibbonButtonBuildRolPlanFile.Caption = "Build Rolling Plan File"
    Me.AdxRibbonButtonBuildRolPlanFile.Id = "adxRibbonButton_fd6ed3cdbb42421cb5eeb380729bbc74"
    Me.AdxRibbonButtonBuildRolPlanFile.Image = 0
    Me.AdxRibbonButtonBuildRolPlanFile.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonBuildRolPlanFile.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonBuildRolPlanFile.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonBuildRolPlanFile.ScreenTip = "Build Rolling Plan File"
    Me.AdxRibbonButtonBuildRolPlanFile.Size = AddinExpress.MSO.ADXRibbonXControlSize.adxRibbonXControlSizeLarge
    Me.AdxRibbonButtonBuildRolPlanFile.SuperTip = "Click to build a rollingPlan file from scratch "
    '
    'ImageListRollingPlan
    '
    Me.ImageListRollingPlan.ImageStream = CType(resources.GetObject("ImageListRollingPlan.ImageStream"), System.Windows.Forms.ImageListStreamer)
    Me.ImageListRollingPlan.TransparentColor = System.Drawing.Color.Transparent
    Me.ImageListRollingPlan.Images.SetKeyName(0, "1383246753_48761.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(1, "1383246971_48742.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(2, "1383247130_48753.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(3, "1383247246_48755.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(4, "1383247250_48756.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(5, "1383247519_48743.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(6, "1383247904_48783.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(7, "1383247917_48785.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(8, "1383248209_48791.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(9, "1383248758_48757.ico")
    Me.ImageListRollingPlan.Images.SetKeyName(10, "1409568098_48745.ico")
    '
    'AdxRibbonButtonBuildRolPlanTemp
    '
    Me.AdxRibbonButtonBuildRolPlanTemp.Caption = "Build Rolling Plan Template"
    Me.AdxRibbonButtonBuildRolPlanTemp.Id = "adxRibbonButton_70a2efe3f20e4b6785e15db6df97e915"
    Me.AdxRibbonButtonBuildRolPlanTemp.Image = 5
    Me.AdxRibbonButtonBuildRolPlanTemp.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonBuildRolPlanTemp.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonBuildRolPlanTemp.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonBuildRolPlanTemp.ScreenTip = "Build Rolling Plan Template"
    Me.AdxRibbonButtonBuildRolPlanTemp.Size = AddinExpress.MSO.ADXRibbonXControlSize.adxRibbonXControlSizeLarge
    Me.AdxRibbonButtonBuildRolPlanTemp.SuperTip = "Click to build/rebuild a Rolling Plan Template"
    '
    'AdxRibbonSeparator1
    '
    Me.AdxRibbonSeparator1.Id = "adxRibbonSeparator_6c0db7ff11104b3887cddf943e79029f"
    Me.AdxRibbonSeparator1.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonBoxRollingPlanIO
    '
    Me.AdxRibbonBoxRollingPlanIO.BoxStyle = CType(1, AddinExpress.MSO.ADXRibbonXBoxStyle)
    Me.AdxRibbonBoxRollingPlanIO.Controls.Add(Me.AdxRibbonButtonSavePlan)
    Me.AdxRibbonBoxRollingPlanIO.Controls.Add(Me.AdxRibbonButtonLoadPlan)
    Me.AdxRibbonBoxRollingPlanIO.Controls.Add(Me.AdxRibbonButtonClearPlan)
    Me.AdxRibbonBoxRollingPlanIO.Id = "adxRibbonBox_c7747997e296411a9667de33bd5c7305"
    Me.AdxRibbonBoxRollingPlanIO.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonSavePlan
    '
    Me.AdxRibbonButtonSavePlan.Caption = "Save Plan"
    Me.AdxRibbonButtonSavePlan.Id = "adxRibbonButton_bc85a1e10d194daebb88baae75136011"
    Me.AdxRibbonButtonSavePlan.Image = 2
    Me.AdxRibbonButtonSavePlan.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonSavePlan.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonSavePlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonSavePlan.ScreenTip = "Save Plan"
    Me.AdxRibbonButtonSavePlan.SuperTip = "Click to Save a Named Rolling Plan"
    '
    'AdxRibbonButtonLoadPlan
    '
    Me.AdxRibbonButtonLoadPlan.Caption = "Load Plan"
    Me.AdxRibbonButtonLoadPlan.Id = "adxRibbonButton_d2df1fd4fc254d209cacf3df28aeb084"
    Me.AdxRibbonButtonLoadPlan.Image = 3
    Me.AdxRibbonButtonLoadPlan.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonLoadPlan.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonLoadPlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonLoadPlan.ScreenTip = "Load Plan"
    Me.AdxRibbonButtonLoadPlan.SuperTip = "Click to retrieve fully or partially a saved Named Rolling Plan"
    '
    'AdxRibbonButtonClearPlan
    '
    Me.AdxRibbonButtonClearPlan.Caption = "Clear Plan"
    Me.AdxRibbonButtonClearPlan.Id = "adxRibbonButton_b22bfd40b7904a1fa671ffe38237968c"
    Me.AdxRibbonButtonClearPlan.Image = 4
    Me.AdxRibbonButtonClearPlan.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonClearPlan.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonClearPlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonClearPlan.ScreenTip = "Clear Plan"
    Me.AdxRibbonButtonClearPlan.SuperTip = "Click to clear selectively the Planning Area"
    '
    'AdxRibbonSeparator2
    '
    Me.AdxRibbonSeparator2.Id = "adxRibbonSeparator_83cd4758f54e4cf0bc061bee3a11ea48"
    Me.AdxRibbonSeparator2.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonBoxAutoPlan
    '
    Me.AdxRibbonBoxAutoPlan.BoxStyle = CType(1, AddinExpress.MSO.ADXRibbonXBoxStyle)
    Me.AdxRibbonBoxAutoPlan.Controls.Add(Me.AdxRibbonButtonAutoPlan)
    Me.AdxRibbonBoxAutoPlan.Id = "adxRibbonBox_e2cd1eeeb1fd4e8795eb7a1f1ff641c2"
    Me.AdxRibbonBoxAutoPlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonAutoPlan
    '
    Me.AdxRibbonButtonAutoPlan.Caption = "Automated Planning"
    Me.AdxRibbonButtonAutoPlan.Id = "adxRibbonButton_b0de1dc8e1d647098eecb6a2fcea7f8a"
    Me.AdxRibbonButtonAutoPlan.Image = 8
    Me.AdxRibbonButtonAutoPlan.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonAutoPlan.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonAutoPlan.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonAutoPlan.ScreenTip = "Automated Planning"
    Me.AdxRibbonButtonAutoPlan.Size = AddinExpress.MSO.ADXRibbonXControlSize.adxRibbonXControlSizeLarge
    Me.AdxRibbonButtonAutoPlan.SuperTip = "Click to trigger Automated Planning Process"
    '
    'AdxRibbonGroupConstraints
    '
    Me.AdxRibbonGroupConstraints.Caption = "Constraints"
    Me.AdxRibbonGroupConstraints.Controls.Add(Me.AdxRibbonBoxConstrIO)
    Me.AdxRibbonGroupConstraints.Controls.Add(Me.AdxRibbonSeparator3)
    Me.AdxRibbonGroupConstraints.Controls.Add(Me.AdxRibbonBoxCalcStocks)
    Me.AdxRibbonGroupConstraints.Id = "adxRibbonGroup_e414244c5d4d44d3bb571fcd828d1845"
    Me.AdxRibbonGroupConstraints.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroupConstraints.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonBoxConstrIO
    '
    Me.AdxRibbonBoxConstrIO.BoxStyle = CType(1, AddinExpress.MSO.ADXRibbonXBoxStyle)
    Me.AdxRibbonBoxConstrIO.Controls.Add(Me.AdxRibbonButtonBuildConstrTemplate)
    Me.AdxRibbonBoxConstrIO.Controls.Add(Me.AdxRibbonButtonAddConstr)
    Me.AdxRibbonBoxConstrIO.Controls.Add(Me.AdxRibbonButtonClearConstr)
    Me.AdxRibbonBoxConstrIO.Id = "adxRibbonBox_ddcc0f70603343dda3bb972af75d5dce"
    Me.AdxRibbonBoxConstrIO.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonBuildConstrTemplate
    '
    Me.AdxRibbonButtonBuildConstrTemplate.Caption = "Build Template"
    Me.AdxRibbonButtonBuildConstrTemplate.Id = "adxRibbonButton_92d763d8df834a11b6ba3e7ffc124f8f"
    Me.AdxRibbonButtonBuildConstrTemplate.Image = 9
    Me.AdxRibbonButtonBuildConstrTemplate.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonBuildConstrTemplate.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonBuildConstrTemplate.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonBuildConstrTemplate.ScreenTip = "Build Template"
    Me.AdxRibbonButtonBuildConstrTemplate.SuperTip = "Click to build a template on the current Worksheet"
    '
    'AdxRibbonButtonAddConstr
    '
    Me.AdxRibbonButtonAddConstr.Caption = "Add"
    Me.AdxRibbonButtonAddConstr.Id = "adxRibbonButton_18eae2d9f12948ad8ff61c34f9863349"
    Me.AdxRibbonButtonAddConstr.Image = 6
    Me.AdxRibbonButtonAddConstr.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonAddConstr.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonAddConstr.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonAddConstr.ScreenTip = "Add"
    Me.AdxRibbonButtonAddConstr.SuperTip = "Click to Add records to the current table."
    '
    'AdxRibbonButtonClearConstr
    '
    Me.AdxRibbonButtonClearConstr.Caption = "Clear"
    Me.AdxRibbonButtonClearConstr.Id = "adxRibbonButton_b1da480b580f4cbb8f6936008c08e157"
    Me.AdxRibbonButtonClearConstr.Image = 7
    Me.AdxRibbonButtonClearConstr.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonClearConstr.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonClearConstr.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonClearConstr.ScreenTip = "Clear"
    Me.AdxRibbonButtonClearConstr.SuperTip = "Click to Clear data from the current table"
    '
    'AdxRibbonSeparator3
    '
    Me.AdxRibbonSeparator3.Id = "adxRibbonSeparator_779d5fbb0c6e4cd189d590255033ca23"
    Me.AdxRibbonSeparator3.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonBoxCalcStocks
    '
    Me.AdxRibbonBoxCalcStocks.BoxStyle = CType(1, AddinExpress.MSO.ADXRibbonXBoxStyle)
    Me.AdxRibbonBoxCalcStocks.Controls.Add(Me.AdxRibbonButtonCalcStocks)
    Me.AdxRibbonBoxCalcStocks.Id = "adxRibbonBox_fccb143c2de54b52b1d578c6810a3de1"
    Me.AdxRibbonBoxCalcStocks.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonCalcStocks
    '
    Me.AdxRibbonButtonCalcStocks.Caption = "Calculate Stocks"
    Me.AdxRibbonButtonCalcStocks.Id = "adxRibbonButton_5e788f2a0bfd4c7ca81bb102dcba802f"
    Me.AdxRibbonButtonCalcStocks.Image = 1
    Me.AdxRibbonButtonCalcStocks.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonCalcStocks.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonCalcStocks.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonCalcStocks.ScreenTip = "Calculate Stocks"
    Me.AdxRibbonButtonCalcStocks.Size = AddinExpress.MSO.ADXRibbonXControlSize.adxRibbonXControlSizeLarge
    Me.AdxRibbonButtonCalcStocks.SuperTip = "Click to calculate Closing Stocks on a basis of the next period's Demanded Quantit" & _
        "ies"
    '
    'AdxRibbonGroupLicense
    '
    Me.AdxRibbonGroupLicense.Caption = "License"
    Me.AdxRibbonGroupLicense.Controls.Add(Me.AdxRibbonButtonRegister)
    Me.AdxRibbonGroupLicense.Id = "adxRibbonGroup_b5f6dae0578c49668e9b5a8d18ac1ae5"
    Me.AdxRibbonGroupLicense.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonGroupLicense.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    '
    'AdxRibbonButtonRegister
    '
    Me.AdxRibbonButtonRegister.Caption = "Expired"
    Me.AdxRibbonButtonRegister.Id = "adxRibbonButton_2408ef797bbf426aab376a447ae32cbf"
    Me.AdxRibbonButtonRegister.Image = 10
    Me.AdxRibbonButtonRegister.ImageList = Me.ImageListRollingPlan
    Me.AdxRibbonButtonRegister.ImageTransparentColor = System.Drawing.Color.Transparent
    Me.AdxRibbonButtonRegister.Ribbons = CType(524288, AddinExpress.MSO.ADXRibbons)
    Me.AdxRibbonButtonRegister.ScreenTip = "License Key"
    Me.AdxRibbonButtonRegister.Size = AddinExpress.MSO.ADXRibbonXControlSize.adxRibbonXControlSizeLarge
    Me.AdxRibbonButtonRegister.SuperTip = "Click to Obtain or Enter a License Key. "
    '
    'AddinName
    '
    Me.AddinName = "rollingPlan1_0"
    Me.SupportedApps = AddinExpress.MSO.ADXOfficeHostApp.ohaExcel

    End Sub
    ''' <summary>
    ''' Creates the container on first use if it does not exist yet, so callers never get Nothing;
    ''' InitializeComponent normally creates it already, and the designer components are registered
    ''' with it.
    ''' </summary>
    Public Overrides Function GetContainer() As System.ComponentModel.IContainer
        If (components Is Nothing) Then
            components = New System.ComponentModel.Container
        End If
        GetContainer = components
    End Function

    ''' <summary>
    ''' Runs when the assembly is registered for COM and hands the type to the Add-in Express base
    ''' registration, which makes the module visible to Excel as an add-in.
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunctionAttribute()> _
        Public Shared Sub AddinRegister(ByVal t As Type)
        AddinExpress.MSO.ADXAddinModule.ADXRegister(t)
    End Sub
    ''' <summary>
    ''' Counterpart of AddinRegister; runs when the assembly is unregistered for COM.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunctionAttribute()> _
    Public Shared Sub AddinUnregister(ByVal t As Type)
        AddinExpress.MSO.ADXAddinModule.ADXUnregister(t)
    End Sub
    ''' <summary>
    ''' Adds nothing to the base behaviour; it only forwards to MyBase.
    ''' </summary>
    Public Overrides Sub UninstallControls()
        MyBase.UninstallControls()
    End Sub

    Public Sub New()
        MyBase.New()

        ' Called before InitializeComponent so forms created later draw with visual styles.
        System.Windows.Forms.Application.EnableVisualStyles()

        ' This call is required by the designer.
        Me.InitializeComponent()

    End Sub

    ''' <summary>
    ''' Casts the base module's shared instance to this class, so other code can reach the ribbon
    ''' controls and helpers without holding a reference.
    ''' </summary>
    Public Shared ReadOnly Property CurrentInstance() As AddinRollingPlan
        Get
            Return CType(AddinExpress.MSO.ADXAddinModule.CurrentInstance, AddinRollingPlan)
        End Get
    End Property

    ''' <summary>
    ''' Gives HostApplication the Excel interface type; the Excel calls in these files, such as
    ''' ActiveWorkbook and Interactive, go through it.
    ''' </summary>
    Public ReadOnly Property ExcelApp() As Microsoft.Office.Interop.Excel._Application
        Get
            Return HostApplication
        End Get
    End Property

    ''' <summary>
    ''' Setting Interactive throws while a cell is being edited, so a failed toggle is read as edit
    ''' mode. When Interactive is already False the check is skipped and False is returned.
    ''' </summary>
    Public Function IsEditing() As Boolean
        ' Manage Errors
        If ExcelApp.Interactive = False Then
            Return False
        End If
        ' On success the second assignment puts Interactive back to True, which matches the state
        ' checked above.
        Try
            ExcelApp.Interactive = False
            ExcelApp.Interactive = True
        Catch
            Return True
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Strips the workbook down to one fresh blank sheet; errors are shown in a message box and not
    ''' passed on to the caller.
    ''' </summary>
    Private Sub DeleteAllWorkSheets(ByVal wkbk As Microsoft.Office.Interop.Excel.Workbook)
        ' Declarations ----
        Dim wksh As Microsoft.Office.Interop.Excel.Worksheet
        Dim k As Integer

        Try
            ' A workbook without a Worksheets collection is left as it is.
            If (wkbk.Worksheets Is Nothing) Then Exit Sub
            With wkbk
                ' With zero sheets both loops are skipped, but the block below still adds a sheet
                ' and deletes whatever sits at index 2.
                If .Worksheets.Count() >= 1 Then
                    For k = 1 To .Worksheets.Count()
                        wksh = .Worksheets(k)
                        If Not (wksh) Is Nothing Then

                            ' Hidden sheets are made visible first, so the deletions below never
                            ' try to remove the last visible sheet.
                            wksh.Visible = Microsoft.Office.Interop.Excel.XlSheetVisibility.xlSheetVisible

                            ReleaseComObject(wksh)
                        End If
                    Next k

                    ' Index 1 is always deleted because indices shift after each delete. Count - 1
                    ' sheets go, since a workbook must keep one sheet.
                    For k = 1 To .Worksheets.Count() - 1
                        wksh = .Worksheets(1)
                        If Not (wksh) Is Nothing Then
                            wksh.Delete()
                            ReleaseComObject(wksh)
                        End If
                    Next k
                End If

                ' The new blank sheet replaces the leftover one. Whatever sits at index 2 is
                ' deleted, so this removes the old sheet only if AddNewSheet puts the new one
                ' before it.
                AddNewSheet("", Color.White)
                wksh = .Worksheets(2)
                If Not (wksh) Is Nothing Then
                    wksh.Delete()
                    ReleaseComObject(wksh)
                End If

            End With
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Rolling Plan File")
            ' Forces finalisers on released COM wrappers so Excel is not left holding references
            ' after an error.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
    ''' <summary>
    ''' Expects FillInFileStructure to have filled arrWorksheetNames and arrWorksheetColors index
    ''' for index, because each name is paired with the colour at the same position.
    ''' </summary>
    Private Sub BuildRollingPlanFile(ByVal wkbk As Microsoft.Office.Interop.Excel.Workbook)
        ' Declarations ----
        Dim i As Integer

        Try
            ' A missing workbook ends the call before any sheet is added.
            If (wkbk Is Nothing) Then Exit Sub

            With wkbk
                ' Sheets are added from the last index to the first. If each new sheet goes in
                ' front, the tabs end up in array order with "Main.RollingPlan" first.
                For i = UBound(arrWorksheetNames) To LBound(arrWorksheetNames) Step -1

                    AddNewSheet(arrWorksheetNames(i), arrWorksheetColors(i))

                Next i
            End With


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Rolling Plan File")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub

    ''' <summary>
    ''' Sets the fixed sheet layout used by the builders. The positions matter:
    ''' CalcDemandStockConstraints looks up index 4 as the demand sheet and index 8 as its helper
    ''' sheet, so reordering these entries changes which sheets it reads and clears.
    ''' </summary>
    Private Sub FillInFileStructure()

        Try

            ' Initialise
            arrWorksheetNames(0) = "Main.RollingPlan"
            arrWorksheetColors(0) = Color.Green

            arrWorksheetNames(1) = "Main.Plans"
            arrWorksheetColors(1) = Color.Green

            arrWorksheetNames(2) = "Basic.WorkCentersAndSkus"
            arrWorksheetColors(2) = Color.DarkRed

            arrWorksheetNames(3) = "Basic.WorkCentersConstraints"
            arrWorksheetColors(3) = Color.DarkRed

            ' Index 4 is the sheet that CalcDemandStockConstraints unprotects, reads and writes
            ' back to column F.
            arrWorksheetNames(4) = "Basic.Demand"
            arrWorksheetColors(4) = Color.Blue

            arrWorksheetNames(5) = "Basic.OpenStocks"
            arrWorksheetColors(5) = Color.Orange

            arrWorksheetNames(6) = "Basic.Param"
            arrWorksheetColors(6) = Color.Orange

            arrWorksheetNames(7) = "Basic.ParamConstraints"
            arrWorksheetColors(7) = Color.Orange

            ' Index 8 is the helper sheet that CalcDemandStockConstraints clears completely and
            ' uses for its pivot table.
            arrWorksheetNames(8) = "Worksheet"
            arrWorksheetColors(8) = Color.Violet

            arrWorksheetNames(9) = "Dictionary"
            arrWorksheetColors(9) = Color.Gray

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub

    ''' <summary>
    ''' Fills six period names from the longest period to the shortest; strCombo needs at least six
    ''' slots, with indexes 0 to 5.
    ''' </summary>
    Private Sub FillInTimePeriods()

        Try

            ' Initialise
            strCombo(0) = "Year"
            strCombo(1) = "Half Year"
            strCombo(2) = "Quarter"
            strCombo(3) = "Month"
            strCombo(4) = "Week"
            strCombo(5) = "Day"


        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub
End Class
