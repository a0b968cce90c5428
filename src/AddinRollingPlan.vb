#Region "Imports statement"
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports Newtonsoft.Json
#End Region

<ProgId("rollingPlan1_0.AddinModule"), Guid("51774131-5B02-46DD-B566-ECA8DA3DA3CB")>
Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' WithEvents lets methods subscribe to these ribbon controls through Handles clauses, so
    ''' renaming a field breaks every Handles clause that names it.
    ''' </summary>
    Friend WithEvents AdxRibbonTabRollingPlan As AddinExpress.MSO.ADXRibbonTab
    Friend WithEvents AdxRibbonGroupRollingPlan As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents AdxRibbonBoxBuildRollingPlan As AddinExpress.MSO.ADXRibbonBox
    Friend WithEvents AdxRibbonButtonBuildRolPlanFile As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonButtonBuildRolPlanTemp As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator1 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents AdxRibbonBoxRollingPlanIO As AddinExpress.MSO.ADXRibbonBox
    Friend WithEvents AdxRibbonButtonSavePlan As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonButtonLoadPlan As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonButtonClearPlan As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonSeparator2 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents AdxRibbonBoxAutoPlan As AddinExpress.MSO.ADXRibbonBox
    Friend WithEvents AdxRibbonButtonAutoPlan As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonGroupConstraints As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents AdxRibbonBoxConstrIO As AddinExpress.MSO.ADXRibbonBox
    Friend WithEvents AdxRibbonSeparator3 As AddinExpress.MSO.ADXRibbonSeparator
    Friend WithEvents AdxRibbonBoxCalcStocks As AddinExpress.MSO.ADXRibbonBox
    Friend WithEvents AdxRibbonButtonBuildConstrTemplate As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonButtonAddConstr As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents AdxRibbonButtonClearConstr As AddinExpress.MSO.ADXRibbonButton
    Friend WithEvents ImageListRollingPlan As System.Windows.Forms.ImageList
    Friend WithEvents AdxRibbonButtonCalcStocks As AddinExpress.MSO.ADXRibbonButton
    ''' <summary>
    ''' Excel's workbook, sheet and window events arrive through this WithEvents field, so their
    ''' handlers are declared as Handles adxExcelEvents.&lt;event&gt;; changing its name or type
    ''' detaches them all.
    ''' </summary>
    Friend WithEvents adxExcelEvents As AddinExpress.MSO.ADXExcelAppEvents
    Friend WithEvents AdxRibbonGroupLicense As AddinExpress.MSO.ADXRibbonGroup
    Friend WithEvents AdxRibbonButtonRegister As AddinExpress.MSO.ADXRibbonButton

    ''' <summary>
    ''' An IContainer tracks the components added to it and disposes them when it is itself
    ''' disposed.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

#Region "Variables"

    ''' <summary>
    ''' VB gives the upper bound, not the length, so this holds 10 strings at indices 0 to 9, the
    ''' same bound as arrWorksheetColors below, and each is Nothing until assigned.
    ''' </summary>
    Private arrWorksheetNames(9) As String
    Private arrWorksheetColors(9) As Color
    ''' <summary>
    ''' The bounds (11, 1) give 12 rows by 2 columns of Integer, indices 0 to 11 and 0 to 1; the 12
    ''' rows match the 12 entries of arrColorRangesColors.
    ''' </summary>
    Private arrColorRanges(11, 1) As Integer
    Private arrColorRangesColors(11) As Color
    ''' <summary>
    ''' A 10 by 10 grid of Booleans, indices 0 to 9 in each dimension, in which every cell starts as
    ''' False until set.
    ''' </summary>
    Private arrButtonEnableMatrix(9, 9) As Boolean
    ''' <summary>
    ''' Six strings, indices 0 to 5.
    ''' </summary>
    Private strCombo(5) As String
    ''' <summary>
    ''' A Boolean field starts as False, so anything reading it before it is set sees False.
    ''' </summary>
    Private blnRibbonVisible As Boolean
    ''' <summary>
    ''' Until assigned, this holds the Date type's default value rather than a real time, so reading
    ''' it early gives that default.
    ''' </summary>
    Private dtExcelStart As Date

#End Region


End Class
