' Stand-in for Excel's object model (Microsoft.Office.Interop.Excel): the application, its workbooks and
' sheets. Cell contents, formulas and .xlsx files are handed on to ClosedXML; the events are raised by the
' stand-in's own operations, as Excel raises them.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Public Delegate Sub AppEvents_SheetActivateEventHandler(Sh As Object)
    Public Delegate Sub AppEvents_WorkbookEventHandler(Wb As Workbook)
    Public Delegate Sub AppEvents_WindowActivateEventHandler(Wb As Workbook, Wn As Window)
    Public Delegate Sub AppEvents_WorkbookBeforeCloseEventHandler(Wb As Workbook, ByRef Cancel As Boolean)

    Public Class _Application
        Friend ReadOnly OpenBooks As New List(Of Workbook)
        Private _activeBook As Workbook

        Public Event SheetActivate As AppEvents_SheetActivateEventHandler
        Public Event NewWorkbook As AppEvents_WorkbookEventHandler
        Public Event WorkbookOpen As AppEvents_WorkbookEventHandler
        Public Event WorkbookActivate As AppEvents_WorkbookEventHandler
        Public Event WindowActivate As AppEvents_WindowActivateEventHandler
        Public Event WorkbookBeforeClose As AppEvents_WorkbookBeforeCloseEventHandler

        ''' <summary>The range of the last Range.Copy(); every PasteSpecial reads it until the next Copy.</summary>
        Friend Clipboard As Range

        ''' <summary>
        ''' Calculation, DisplayAlerts and Interactive only store the value in this stub; no code
        ''' here reads them, whereas Excel changes its recalculation mode, its prompts and its
        ''' response to user input when they are set.
        ''' </summary>
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public Property DisplayAlerts As Boolean = True
        Public Property Interactive As Boolean = True

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return New Workbooks(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return _activeBook
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                If _activeBook Is Nothing Then Return Nothing
                Return _activeBook.ActiveSheet
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                If _activeBook Is Nothing Then Return Nothing
                Return _activeBook.Window
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                If _activeBook Is Nothing Then Throw New InvalidOperationException("No workbook is open.")
                Return _activeBook.Worksheets
            End Get
        End Property

        Friend Sub AddBook(wb As Workbook, opened As Boolean)
            OpenBooks.Add(wb)
            _activeBook = wb   ' Excel raises NewWorkbook and WorkbookOpen with the new book already active
            If opened Then
                RaiseEvent WorkbookOpen(wb)
            Else
                RaiseEvent NewWorkbook(wb)
            End If
            ActivateBook(wb)
        End Sub

        Friend Sub ActivateBook(wb As Workbook)
            _activeBook = wb
            If wb Is Nothing Then Return
            RaiseEvent WorkbookActivate(wb)
            RaiseEvent WindowActivate(wb, wb.Window)
        End Sub

        Friend Sub OnSheetActivate(ws As Worksheet)
            RaiseEvent SheetActivate(ws)
        End Sub

        Friend Function CloseBook(wb As Workbook) As Boolean
            Dim cancel As Boolean = False
            RaiseEvent WorkbookBeforeClose(wb, cancel)
            If cancel Then Return False
            OpenBooks.Remove(wb)
            If _activeBook Is wb Then ActivateBook(OpenBooks.LastOrDefault())
            Return True
        End Function
    End Class

    Public Class Application
        Inherits _Application
    End Class

    ''' <summary>A workbook's window: the add-in only tests that one exists.</summary>
    Public Class Window
    End Class

    Public Class Workbooks
        Private ReadOnly _app As _Application
        Friend Sub New(app As _Application)
            _app = app
        End Sub

        ''' <summary>A new workbook with one sheet, Sheet1.</summary>
        Public Function Add() As Workbook
            Dim xl As New XLWorkbook()
            xl.Worksheets.Add("Sheet1")
            Dim wb As New Workbook(_app, xl)
            _app.AddBook(wb, False)
            Return wb
        End Function

        Public Function Open(Filename As String) As Workbook
            Dim wb As New Workbook(_app, New XLWorkbook(Filename))
            _app.AddBook(wb, True)
            Return wb
        End Function
    End Class

    Public Class Workbook
        Friend ReadOnly App As _Application
        Friend ReadOnly XL As XLWorkbook
        Friend ReadOnly Sheets As New List(Of Worksheet)
        Friend ReadOnly Window As Window
        ''' <summary>Workbook names defined with Range.Name = "x".</summary>
        Friend ReadOnly DefinedNames As New Dictionary(Of String, Range)(StringComparer.OrdinalIgnoreCase)
        Private _active As Worksheet
        Private _sheetCounter As Integer

        Friend Sub New(app As _Application, xl As XLWorkbook)
            Me.App = app
            Me.XL = xl
            Window = New Window()
            For Each xs As IXLWorksheet In xl.Worksheets.OrderBy(Function(w) w.Position)
                Sheets.Add(New Worksheet(Me, xs))
            Next
            _sheetCounter = Sheets.Count
            _active = Sheets.FirstOrDefault(Function(s) s.XL.TabActive)
            If _active Is Nothing Then _active = Sheets.FirstOrDefault()
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets(Me)
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return _active
            End Get
        End Property

        Friend Sub SetActive(ws As Worksheet)
            If ws Is _active Then Return
            _active = ws
            If ws IsNot Nothing AndAlso App.ActiveWorkbook Is Me Then App.OnSheetActivate(ws)
        End Sub

        Friend Function NextSheetName() As String
            Do
                _sheetCounter += 1
                Dim name As String = "Sheet" & _sheetCounter
                If Not Sheets.Any(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase)) Then Return name
            Loop
        End Function

        Public Function PivotCaches() As PivotCaches
            Return New PivotCaches(Me)
        End Function

        Public Sub Activate()
            App.ActivateBook(Me)
        End Sub

        Public Sub SaveAs(Filename As String)
            For Each ws As Worksheet In Sheets
                ws.XL.TabActive = ws Is _active
                ws.XL.TabSelected = ws Is _active
            Next
            XL.SaveAs(Filename)
        End Sub

        Public Sub Close()
            ' This stub's Close takes no SaveChanges or Filename argument and never prompts, so
            ' unsaved changes are simply dropped; Excel asks about unsaved changes while
            ' DisplayAlerts is True.
            App.CloseBook(Me)
        End Sub
    End Class

    ''' <summary>The worksheets of a workbook in tab order; what Worksheets returns.</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly _wb As Workbook
        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _wb.Sheets.Count
            End Get
        End Property

        ''' <summary>By 1-based index or by name (case-insensitive); anything else is out of range.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then
                    Dim found As Worksheet = _wb.Sheets.FirstOrDefault(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    ' An unknown name or an out-of-range index raises IndexOutOfRangeException in
                    ' this stub; Excel's interop raises a COMException with DISP_E_BADINDEX
                    ' instead.
                    If found Is Nothing Then Throw New IndexOutOfRangeException("Subscript out of range")
                    Return found
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > _wb.Sheets.Count Then Throw New IndexOutOfRangeException("Subscript out of range")
                Return _wb.Sheets(i - 1)
            End Get
        End Property

        ''' <summary>Inserts a new sheet before the active one and activates it.</summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            ' Before, After, Count and Type are ignored in this stub, so exactly one worksheet is
            ' always inserted before the active sheet; Excel places the sheet relative to Before
            ' or After and adds Count sheets.
            Dim active As Worksheet = TryCast(_wb.ActiveSheet, Worksheet)
            Dim pos As Integer = If(active Is Nothing, 0, _wb.Sheets.IndexOf(active))
            Dim name As String = _wb.NextSheetName()
            Dim xs As IXLWorksheet = _wb.XL.Worksheets.Add(name, pos + 1)
            Dim ws As New Worksheet(_wb, xs)
            _wb.Sheets.Insert(pos, ws)
            _wb.SetActive(ws)
            Return ws
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _wb.Sheets.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Tab
        Private ReadOnly _sheet As Worksheet
        Friend Sub New(sheet As Worksheet)
            _sheet = sheet
        End Sub
        ''' <summary>A System.Drawing.Color or an OLE colour number.</summary>
        Public WriteOnly Property Color As Object
            Set(value As Object)
                _sheet.XL.TabColor = ToXLColor(value)
            End Set
        End Property
    End Class

    Partial Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Friend ReadOnly XL As IXLWorksheet
        Private ReadOnly _tab As Tab
        ''' <summary>Pivot tables whose output lies on this sheet; Cells.Delete and Cells.Clear remove them.</summary>
        Friend ReadOnly PivotTables As New List(Of PivotTable)

        Friend Sub New(wb As Workbook, xs As IXLWorksheet)
            Book = wb
            XL = xs
            _tab = New Tab(Me)
        End Sub

        Public Property Name As String
            Get
                Return XL.Name
            End Get
            Set(value As String)
                If String.IsNullOrEmpty(value) OrElse value.Length > 31 OrElse value.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 OrElse value.StartsWith("'") OrElse value.EndsWith("'") Then
                    Throw XlFailure("The name you typed is not valid for a sheet.")
                End If
                If Book.Sheets.Any(Function(s) s IsNot Me AndAlso String.Equals(s.Name, value, StringComparison.OrdinalIgnoreCase)) Then
                    Throw XlFailure("That name is already taken. Try a different one.")
                End If
                XL.Name = value
            End Set
        End Property

        ''' <summary>xlSheetVisible, or 0 (hidden) while another sheet stays visible.</summary>
        Public WriteOnly Property Visible As XlSheetVisibility
            Set(value As XlSheetVisibility)
                Dim v As XLWorksheetVisibility
                Select Case CInt(value)
                    Case XlSheetVisibility.xlSheetVisible : v = XLWorksheetVisibility.Visible
                    Case 0 : v = XLWorksheetVisibility.Hidden
                    ' Only xlSheetVisible and 0 (Excel's xlSheetHidden) are accepted in this stub;
                    ' xlSheetVeryHidden (2), which Excel accepts, throws here.
                    Case Else : Throw New NotImplementedException("Visible " & CInt(value))
                End Select
                If v <> XLWorksheetVisibility.Visible AndAlso Not Book.Sheets.Any(Function(s) s IsNot Me AndAlso s.XL.Visibility = XLWorksheetVisibility.Visible) Then
                    Throw XlFailure("Unable to set the Visible property of the Worksheet class")
                End If
                XL.Visibility = v
            End Set
        End Property

        Public ReadOnly Property Tab As Tab
            Get
                Return _tab
            End Get
        End Property

        Public Sub Activate()
            Book.SetActive(Me)
        End Sub

        ''' <summary>Deletes the sheet without asking; a deleted active sheet hands the focus to its neighbour.</summary>
        Public Sub Delete()
            ' DisplayAlerts is not consulted in this stub; Excel asks for confirmation before
            ' deleting a non-empty sheet while DisplayAlerts is True.
            If Not Book.Sheets.Any(Function(s) s IsNot Me AndAlso s.XL.Visibility = XLWorksheetVisibility.Visible) Then
                Throw XlFailure("A workbook must contain at least one visible worksheet.")
            End If
            If Book.App.Clipboard IsNot Nothing AndAlso Book.App.Clipboard.Sheet Is Me Then Book.App.Clipboard = Nothing
            Dim i As Integer = Book.Sheets.IndexOf(Me)
            Dim wasActive As Boolean = Book.ActiveSheet Is Me
            Book.Sheets.RemoveAt(i)
            XL.Delete()
            If wasActive Then Book.SetActive(Book.Sheets(Math.Min(i, Book.Sheets.Count - 1)))
        End Sub
    End Class

End Namespace
