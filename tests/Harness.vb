' The test harness: the add-in loaded through the host's path into a new Excel stand-in, message boxes
' answered and dialogs filled from a WinForms timer, ribbon buttons pressed, cells read back.
Imports System.Reflection
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop.Excel

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public NotInheritable Class Session
    Implements IDisposable

    Public ReadOnly App As Microsoft.Office.Interop.Excel.Application
    Public ReadOnly Addin As ADXAddinModule
    ''' <summary>The text of every message box shown, in order.</summary>
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly _answers As New Queue(Of String)
    Private ReadOnly _dialogs As New Queue(Of Action(Of Form))
    Private ReadOnly _seen As New HashSet(Of Form)
    Private ReadOnly _timer As New Timer With {.Interval = 50}

    ''' <summary>Opens a new workbook and loads the add-in; its licence check's message boxes get OK.</summary>
    Public Sub New()
        AddHandler _timer.Tick, AddressOf Answer
        _timer.Start()
        App = RollingPlanHost.Program.OpenExcel(Nothing)
        Addin = RollingPlanHost.Program.LoadAddin(App)
    End Sub

    ''' <summary>Runs what AddinInitialize runs once the licence check passes (it cannot pass here).</summary>
    Public Function BehindLicence() As Session
        For Each routine As String In {"FillInTimePeriods", "BuildButtonEnableMatrix", "FillInFileStructure"}
            Addin.GetType().GetMethod(routine, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic).Invoke(Addin, Nothing)
        Next
        Return Me
    End Function

    ''' <summary>Answers the next message boxes with these buttons (OK, Cancel, Yes, No); later ones get OK.</summary>
    Public Function Answering(ParamArray buttons As String()) As Session
        For Each b As String In buttons
            _answers.Enqueue(b)
        Next
        Return Me
    End Function

    ''' <summary>Handles the next dialog that opens (fill its controls, press its buttons).</summary>
    Public Function Filling(dialog As Action(Of Form)) As Session
        _dialogs.Enqueue(dialog)
        Return Me
    End Function

    ' A ribbon component of the module by its WithEvents name, e.g. AdxRibbonButtonBuildRolPlanFile.
    Public Function Component(name As String) As Object
        Return Addin.GetType().GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(Addin)
    End Function

    Public Function Button(name As String) As ADXRibbonButton
        Return CType(Component(name), ADXRibbonButton)
    End Function

    Public Function Group(name As String) As ADXRibbonGroup
        Return CType(Component(name), ADXRibbonGroup)
    End Function

    Public Sub Press(name As String)
        Button(name).PerformClick()
    End Sub

    Public Function Sheet(name As String) As Worksheet
        Return CType(App.ActiveWorkbook.Worksheets(name), Worksheet)
    End Function

    Public Function Activate(name As String) As Worksheet
        Dim ws As Worksheet = Sheet(name)
        ws.Activate()
        Return ws
    End Function

    Public Function SheetNames() As String()
        Dim names As New List(Of String)
        For i As Integer = 1 To App.ActiveWorkbook.Worksheets.Count
            names.Add(CType(App.ActiveWorkbook.Worksheets(i), Worksheet).Name)
        Next
        Return names.ToArray()
    End Function

    Public Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    Private Sub Answer(sender As Object, e As EventArgs)
        For Each f As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
            If _seen.Contains(f) OrElse Not f.Visible Then Continue For
            If f.GetType().Name = "MessageBoxForm" Then
                _seen.Add(f)
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f)))
                Dim answer As String = If(_answers.Count > 0, _answers.Dequeue(), "OK")
                Dim buttons As Button() = CType(f.GetType().GetField("buttons", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(f), Button())
                buttons.First(Function(b) b IsNot Nothing AndAlso b.Text = answer).PerformClick()
            ElseIf f.Modal AndAlso _dialogs.Count > 0 Then
                _seen.Add(f)
                Dim fill As Action(Of Form) = _dialogs.Dequeue()
                f.BeginInvoke(Sub() fill(f)) ' outside the Tick, so that message boxes the dialog raises are answered too
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Stop()
        Addin.Disconnect()
    End Sub

End Class
