' Stand-in for Add-in Express (AddinExpress.MSO), which cannot be had here: only the members the add-in uses,
' plus what Office's loader does for it (Connect, Disconnect, pressing a ribbon button). It draws no ribbon;
' the host shows the ribbon components' captions and Enabled/Visible state.
Imports System.ComponentModel
Imports Microsoft.Office.Interop.Excel

Namespace AddinExpress.MSO

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    Public Class ADXHostBeforeActionEventArgs
        Inherits EventArgs
        Public Property Cancel As Boolean
    End Class

    Public Delegate Sub ADXRibbonOnAction_EventHandler(sender As Object, control As IRibbonControl, pressed As Boolean)
    Public Delegate Sub ADXHostActiveObject_EventHandler(sender As Object, hostObj As Object)
    Public Delegate Sub ADXHostBeforeAction_EventHandler(sender As Object, e As ADXHostBeforeActionEventArgs)
    Public Delegate Sub ADXHostWindow_EventHandler(sender As Object, hostObj As Object, window As Object)

    Public Enum ADXRibbons
        msrExcelWorkbook = 524288
    End Enum
    Public Enum ADXRibbonXControlSize
        adxRibbonXControlSizeRegular = 0
        adxRibbonXControlSizeLarge = 1
    End Enum
    Public Enum ADXRibbonXBoxStyle
        adxHorizontal = 0
        adxVertical = 1
    End Enum
    Public Enum ADXOfficeHostApp
        ohaExcel = 1
    End Enum

    ''' <summary>The add-in module. The host hands it Excel with Connect and ends it with Disconnect.</summary>
    Public Class ADXAddinModule
        Inherits Component

        Private Shared _current As ADXAddinModule
        Private _host As Object

        Public Event AddinInitialize As EventHandler
        Public Event AddinFinalize As EventHandler

        Public Shared ReadOnly Property CurrentInstance As ADXAddinModule
            Get
                Return _current
            End Get
        End Property

        Public ReadOnly Property HostApplication As Object
            Get
                Return _host
            End Get
        End Property

        Public Property AddinName As String
        Public Property SupportedApps As ADXOfficeHostApp

        Public Overridable Function GetContainer() As IContainer
            Return Nothing
        End Function

        Public Overridable Sub UninstallControls()
        End Sub

        ' Nothing is registered here: there is no COM registry.
        Public Shared Sub ADXRegister(t As Type)
        End Sub
        ''' <summary>
        ''' This stub unregisters nothing, just as ADXRegister registers nothing, whereas Add-in
        ''' Express's ADXUnregister removes the add-in's Office registration.
        ''' </summary>
        Public Shared Sub ADXUnregister(t As Type)
        End Sub

        ''' <summary>What Office's loader does: hands over the application, makes this the current
        ''' module, raises AddinInitialize, then lets the module's event components forward Excel's events.</summary>
        Public Sub Connect(application As Object)
            _host = application
            _current = Me
            RaiseEvent AddinInitialize(Me, EventArgs.Empty)
            For Each c As ADXExcelAppEvents In ModuleComponents.OfType(Of ADXExcelAppEvents)()
                c.Attach(TryCast(application, Application))
            Next
        End Sub

        Public Sub Disconnect()
            For Each c As ADXExcelAppEvents In ModuleComponents.OfType(Of ADXExcelAppEvents)()
                c.Attach(Nothing)
            Next
            RaiseEvent AddinFinalize(Me, EventArgs.Empty)
            UninstallControls()
            If _current Is Me Then _current = Nothing
        End Sub

        ''' <summary>The module's components, as its designer container holds them.</summary>
        Public ReadOnly Property ModuleComponents As IEnumerable(Of Object)
            Get
                Dim container As IContainer = GetContainer()
                If container Is Nothing Then Return New Object() {}
                Return container.Components.Cast(Of Object)()
            End Get
        End Property
    End Class

    Public Class ADXRibbonControlCollection
        Inherits List(Of Object)
        Public Shadows Function Add(c As Object) As Integer
            MyBase.Add(c)
            Return Count - 1
        End Function
    End Class

    Public MustInherit Class ADXRibbonComponentBase
        Inherits Component
        Implements IRibbonControl

        Public Sub New(c As IContainer)
            If c IsNot Nothing Then c.Add(Me)
        End Sub
        Public Property Id As String Implements IRibbonControl.Id
        Public Property Ribbons As ADXRibbons
        Public ReadOnly Property Controls As New ADXRibbonControlCollection
    End Class

    Public Class ADXRibbonTab
        Inherits ADXRibbonComponentBase
        Public Sub New(c As IContainer)
            MyBase.New(c)
        End Sub
        Public Property Caption As String
    End Class

    Public Class ADXRibbonGroup
        Inherits ADXRibbonComponentBase
        Public Sub New(c As IContainer)
            MyBase.New(c)
        End Sub
        Public Property Caption As String
        Public Property Visible As Boolean = True
        Public Property ImageTransparentColor As System.Drawing.Color
    End Class

    Public Class ADXRibbonBox
        Inherits ADXRibbonComponentBase
        Public Sub New(c As IContainer)
            MyBase.New(c)
        End Sub
        Public Property BoxStyle As ADXRibbonXBoxStyle
    End Class

    Public Class ADXRibbonSeparator
        Inherits ADXRibbonComponentBase
        Public Sub New(c As IContainer)
            MyBase.New(c)
        End Sub
    End Class

    Public Class ADXRibbonButton
        Inherits ADXRibbonComponentBase
        Public Sub New(c As IContainer)
            MyBase.New(c)
        End Sub
        Public Event OnClick As ADXRibbonOnAction_EventHandler
        Public Property Caption As String
        Public Property Enabled As Boolean = True
        Public Property Image As Integer
        Public Property ImageList As System.Windows.Forms.ImageList
        Public Property ImageTransparentColor As System.Drawing.Color
        Public Property ScreenTip As String
        Public Property SuperTip As String
        Public Property Size As ADXRibbonXControlSize
        Public Property Tag As Object

        ''' <summary>What Office does when the user clicks the button.</summary>
        Public Sub PerformClick()
            RaiseEvent OnClick(Me, Me, False)
        End Sub
    End Class

    ''' <summary>Forwards the events of the application it is attached to.</summary>
    Public Class ADXExcelAppEvents
        Inherits Component

        Private WithEvents _app As Application

        Public Sub New(c As IContainer)
            If c IsNot Nothing Then c.Add(Me)
        End Sub

        Public Event SheetActivate As ADXHostActiveObject_EventHandler
        Public Event NewWorkbook As ADXHostActiveObject_EventHandler
        Public Event WorkbookOpen As ADXHostActiveObject_EventHandler
        Public Event WorkbookActivate As ADXHostActiveObject_EventHandler
        Public Event WorkbookBeforeClose As ADXHostBeforeAction_EventHandler
        Public Event WindowActivate As ADXHostWindow_EventHandler

        Friend Sub Attach(app As Application)
            _app = app
        End Sub

        Private Sub OnSheetActivate(sh As Object) Handles _app.SheetActivate
            RaiseEvent SheetActivate(Me, sh)
        End Sub
        Private Sub OnNewWorkbook(wb As Workbook) Handles _app.NewWorkbook
            RaiseEvent NewWorkbook(Me, wb)
        End Sub
        Private Sub OnWorkbookOpen(wb As Workbook) Handles _app.WorkbookOpen
            RaiseEvent WorkbookOpen(Me, wb)
        End Sub
        Private Sub OnWorkbookActivate(wb As Workbook) Handles _app.WorkbookActivate
            RaiseEvent WorkbookActivate(Me, wb)
        End Sub
        Private Sub OnWindowActivate(wb As Workbook, wn As Window) Handles _app.WindowActivate
            RaiseEvent WindowActivate(Me, wb, wn)
        End Sub
        Private Sub OnWorkbookBeforeClose(wb As Workbook, ByRef cancel As Boolean) Handles _app.WorkbookBeforeClose
            Dim e As New ADXHostBeforeActionEventArgs With {.Cancel = cancel}
            RaiseEvent WorkbookBeforeClose(Me, e)
            cancel = e.Cancel
        End Sub
    End Class

End Namespace

Namespace AddinExpress.XL
    ' Imported by the add-in's files; it uses nothing from it.
    Public Class NamespacePlaceholder
    End Class
End Namespace

Namespace AddinExpress.CP
    ' Imported by the add-in's files; it uses nothing from it.
    Public Class NamespacePlaceholder
    End Class
End Namespace
