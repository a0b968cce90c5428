' The start: plays Excel and the Add-in Express loader. It opens the .xlsx named on its command line
' (a new workbook when none), loads the add-in by its ProgId as Office does, connects it, and shows the
' add-in's ribbon and the workbook's sheets in one window.
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Opens an Excel workbook and connects the add-in before any window exists, so the add-in sees an
''' open workbook from the start. Then runs a form that turns each ribbon group into a GroupBox and
''' each ribbon button under it into a Button that forwards clicks. A 300 ms timer copies captions,
''' Enabled and Visible back from the add-in's components and keeps a combo box of sheet names
''' matched to the active workbook. Picking a sheet activates it in Excel. Closing the form stops
''' the timer, closes the active workbook and disconnects the add-in, in that order.
''' </summary>
Public Module Program

    ''' <summary>Loads the add-in as Office does and hands it the application.</summary>
    Public Function LoadAddin(app As Microsoft.Office.Interop.Excel.Application) As ADXAddinModule
        ' The add-in's assembly must be loaded for its ProgId to be found.
        System.Reflection.Assembly.Load("rollingPlan1_0")
        ' CreateObject resolves the ProgId. The cast throws if the object it returns is not an
        ' ADXAddinModule.
        Dim addin As ADXAddinModule = CType(CreateObject("rollingPlan1_0.AddinModule"), ADXAddinModule)
        addin.Connect(app)
        Return addin
    End Function

    ''' <summary>The Excel stand-in with the named workbook open, or a new one.</summary>
    Public Function OpenExcel(path As String) As Microsoft.Office.Interop.Excel.Application
        Dim app As New Microsoft.Office.Interop.Excel.Application()
        ' A path naming a missing file gets a new workbook. HostWindow still keeps that path, so
        ' Save writes the new workbook there without asking.
        If String.IsNullOrEmpty(path) OrElse Not IO.File.Exists(path) Then
            app.Workbooks.Add()
        Else
            ' GetFullPath resolves a relative argument against this process's working directory
            ' before Excel sees it.
            app.Workbooks.Open(IO.Path.GetFullPath(path))
        End If
        Return app
    End Function

    Public Sub Main(args As String())
        Dim path As String = If(args.Length > 0, args(0), Nothing)
        Dim app As Microsoft.Office.Interop.Excel.Application = OpenExcel(path)
        Dim addin As ADXAddinModule = LoadAddin(app)
        ' Run blocks until the window closes. Shutdown is done in OnFormClosed, not here.
        System.Windows.Forms.Application.Run(New HostWindow(app, addin, path))
    End Sub

End Module

''' <summary>The add-in's ribbon (groups and buttons, Enabled and Visible kept current) and the sheets.</summary>
Public Class HostWindow
    Inherits Form

    Private ReadOnly _app As Microsoft.Office.Interop.Excel.Application
    Private ReadOnly _addin As ADXAddinModule
    Private _path As String
    Private ReadOnly _ribbon As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Private ReadOnly _sheets As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 300}
    ''' <summary>
    ''' Keys are the add-in's components and values the controls mirroring them. RefreshView walks
    ''' these pairs on every tick.
    ''' </summary>
    Private ReadOnly _groups As New Dictionary(Of ADXRibbonGroup, GroupBox)
    Private ReadOnly _buttons As New Dictionary(Of ADXRibbonButton, Button)
    Private ReadOnly _timer As New Timer With {.Interval = 300}
    ''' <summary>
    ''' True while RefreshView sets the combo's selection, so ActivateSheet ignores the
    ''' SelectedIndexChanged this raises.
    ''' </summary>
    Private _refreshing As Boolean

    Public Sub New(app As Microsoft.Office.Interop.Excel.Application, addin As ADXAddinModule, path As String)
        _app = app
        _addin = addin
        _path = path
        Text = "Rolling Plan host"
        Size = New Size(1100, 450)
        Dim save As New Button With {.Text = "Save workbook", .AutoSize = True}
        AddHandler save.Click, AddressOf SaveWorkbook
        Dim bottom As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        bottom.Controls.Add(New Label With {.Text = "Sheet:", .AutoSize = True})
        bottom.Controls.Add(_sheets)
        bottom.Controls.Add(save)
        Controls.Add(bottom)
        Controls.Add(_ribbon)
        ' Only groups directly under a tab get a box. Buttons nested deeper inside a group are
        ' flattened into it by ButtonsOf.
        For Each tab As ADXRibbonTab In addin.ModuleComponents.OfType(Of ADXRibbonTab)()
            For Each group As ADXRibbonGroup In tab.Controls.OfType(Of ADXRibbonGroup)()
                Dim box As New GroupBox With {.Text = group.Caption, .AutoSize = True}
                Dim flow As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .AutoSize = True}
                box.Controls.Add(flow)
                For Each b As ADXRibbonButton In ButtonsOf(group)
                    ' Text stays empty until RefreshView copies Caption. Name keeps the caption as
                    ' it was at build time.
                    Dim ui As New Button With {.AutoSize = True, .Name = b.Caption}
                    Dim target As ADXRibbonButton = b
                    AddHandler ui.Click, Sub() target.PerformClick()
                    flow.Controls.Add(ui)
                    _buttons(b) = ui
                Next
                _ribbon.Controls.Add(box)
                _groups(group) = box
            Next
        Next
        AddHandler _sheets.SelectedIndexChanged, AddressOf ActivateSheet
        AddHandler _timer.Tick, Sub() RefreshView()
        ' The first refresh runs before the timer starts, so captions and sheets show at once.
        RefreshView()
        _timer.Start()
    End Sub

    ''' <summary>
    ''' Walks depth-first and yields buttons in the order their containers list them. Children that
    ''' are neither buttons nor ribbon components are skipped.
    ''' </summary>
    Private Shared Iterator Function ButtonsOf(parent As ADXRibbonComponentBase) As IEnumerable(Of ADXRibbonButton)
        For Each c As Object In parent.Controls
            If TypeOf c Is ADXRibbonButton Then
                Yield CType(c, ADXRibbonButton)
            ElseIf TypeOf c Is ADXRibbonComponentBase Then
                For Each b As ADXRibbonButton In ButtonsOf(CType(c, ADXRibbonComponentBase))
                    Yield b
                Next
            End If
        Next
    End Function

    Private Sub RefreshView()
        _refreshing = True
        For Each pair In _groups
            pair.Value.Visible = pair.Key.Visible
        Next
        For Each pair In _buttons
            pair.Value.Text = pair.Key.Caption
            pair.Value.Enabled = pair.Key.Enabled
        Next
        ' With no active workbook the name list stays empty, and the combo is cleared.
        Dim book As Workbook = _app.ActiveWorkbook
        Dim names As New List(Of String)
        If book IsNot Nothing Then
            For i As Integer = 1 To book.Worksheets.Count
                names.Add(CType(book.Worksheets(i), Worksheet).Name)
            Next
        End If
        ' Items are rebuilt only when names or their order differ. With {Sheet1, Sheet2}
        ' unchanged, a tick leaves the list and an open drop-down alone.
        If Not names.SequenceEqual(_sheets.Items.Cast(Of String)()) Then
            _sheets.Items.Clear()
            _sheets.Items.AddRange(names.ToArray())
        End If
        ' A chart sheet fails the TryCast, so the previous selection is left as it was.
        Dim active As Worksheet = If(book Is Nothing, Nothing, TryCast(book.ActiveSheet, Worksheet))
        If active IsNot Nothing Then _sheets.SelectedItem = active.Name
        _refreshing = False
    End Sub

    Private Sub ActivateSheet(sender As Object, e As EventArgs)
        If _refreshing OrElse _sheets.SelectedItem Is Nothing Then Return
        CType(_app.ActiveWorkbook.Worksheets(CStr(_sheets.SelectedItem)), Worksheet).Activate()
    End Sub

    Private Sub SaveWorkbook(sender As Object, e As EventArgs)
        ' A path picked once is kept, so later saves reuse it without the dialog.
        If String.IsNullOrEmpty(_path) Then
            Using dlg As New SaveFileDialog With {.Filter = "Excel workbook|*.xlsx"}
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
                _path = dlg.FileName
            End Using
        End If
        _app.ActiveWorkbook.SaveAs(IO.Path.GetFullPath(_path))
    End Sub

    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ' The timer is stopped first so no tick reads Excel while the workbook closes and the
        ' add-in disconnects.
        _timer.Stop()
        If _app.ActiveWorkbook IsNot Nothing Then _app.ActiveWorkbook.Close()
        _addin.Disconnect()
        MyBase.OnFormClosed(e)
    End Sub

End Class
