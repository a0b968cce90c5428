' Stand-in for Excel's object model: ranges and cells. Cell contents, formulas and formats live in the
' sheet's ClosedXML worksheet; this file adds Excel's addressing, the parsing of typed text, Copy and
' PasteSpecial, AutoFilter, Sort, RemoveDuplicates, names and sheet protection.
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports ClosedXML.Excel
Imports ClosedXML.Parser

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Worksheet
        ''' <summary>The AutoFilter's range (header row first) while the sheet has one; Nothing otherwise.</summary>
        Friend FilterArea As RangeArea?
        ''' <summary>AutoFilter criteria in force: field (1-based, from the filter's left) to its criteria.</summary>
        Friend ReadOnly FilterCriteria As New Dictionary(Of Integer, String())
        ''' <summary>Protection kept as given; the Allow* options live in XL.Protection.AllowedElements.</summary>
        Friend ProtectionPassword As String
        Friend ProtectionUIOnly As Boolean
        Friend ProtectionContents As Boolean = True

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, MaxRows, MaxCols)
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, {New RangeArea(1, 1, MaxRows, MaxCols)}, RangeMode.Rows)
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, {New RangeArea(1, 1, MaxRows, MaxCols)}, RangeMode.Columns)
            End Get
        End Property
        ''' <summary>The bounding rectangle of Cell1 and Cell2 (Ranges or A1 addresses), corners in either order.</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first As List(Of RangeArea) = AreasOf(Cell1)
                If IsMissing(Cell2) Then Return New Range(Me, first, RangeMode.Cells)
                Dim a As RangeArea = first(0), b As RangeArea = AreasOf(Cell2)(0)
                Return New Range(Me, Math.Min(a.Row1, b.Row1), Math.Min(a.Col1, b.Col1), Math.Max(a.Row2, b.Row2), Math.Max(a.Col2, b.Col2))
            End Get
        End Property

        Private Function AreasOf(cell As Object) As List(Of RangeArea)
            Dim r As Range = TryCast(cell, Range)
            If r IsNot Nothing Then
                If r.Sheet IsNot Me Then Throw XlFailure("Method 'Range' of object '_Worksheet' failed")
                Return r.Areas.ToList()
            End If
            If TypeOf cell Is String Then
                Dim text As String = CStr(cell)
                Dim parsed As List(Of RangeArea) = ParseAddress(text)
                If parsed IsNot Nothing Then Return parsed
                Dim named As Range = Nothing
                If Book.DefinedNames.TryGetValue(text, named) AndAlso named.Sheet Is Me Then Return named.Areas.ToList()
            End If
            Throw XlFailure("Method 'Range' of object '_Worksheet' failed")
        End Function

        Public Property AutoFilterMode As Boolean   ' LATE
            Get
                Return FilterArea.HasValue
            End Get
            Set(value As Boolean)
                If value Then Throw New NotImplementedException("AutoFilterMode can only be set to False.")
                RemoveAutoFilter()
            End Set
        End Property
        Public ReadOnly Property FilterMode As Boolean
            Get
                Return FilterArea.HasValue AndAlso FilterCriteria.Count > 0
            End Get
        End Property
        ''' <summary>Clears the AutoFilter's criteria and shows its rows; raises when no criteria are in force.</summary>
        Public Sub ShowAllData()
            If Not FilterMode Then Throw XlFailure("ShowAllData method of Worksheet class failed")
            FilterCriteria.Clear()
            ApplyFilter()
        End Sub
        Public Sub Calculate()
            XL.RecalculateAllFormulas()
        End Sub

        ''' <summary>Excel's positional arguments. The state, the password and the options are kept (and written to the
        ''' .xlsx); the password is never compared (see Unprotect).</summary>
        Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = Nothing, Optional Contents As Object = Nothing, Optional Scenarios As Object = Nothing, Optional UserInterfaceOnly As Object = Nothing, Optional AllowFormattingCells As Object = Nothing, Optional AllowFormattingColumns As Object = Nothing, Optional AllowFormattingRows As Object = Nothing, Optional AllowInsertingColumns As Object = Nothing, Optional AllowInsertingRows As Object = Nothing, Optional AllowInsertingHyperlinks As Object = Nothing, Optional AllowDeletingColumns As Object = Nothing, Optional AllowDeletingRows As Object = Nothing, Optional AllowSorting As Object = Nothing, Optional AllowFiltering As Object = Nothing, Optional AllowUsingPivotTables As Object = Nothing)
            Dim allowed As XLSheetProtectionElements = XLSheetProtectionElements.SelectEverything
            If Not Flag(DrawingObjects, True) Then allowed = allowed Or XLSheetProtectionElements.EditObjects
            If Not Flag(Scenarios, True) Then allowed = allowed Or XLSheetProtectionElements.EditScenarios
            If Flag(AllowFormattingCells, False) Then allowed = allowed Or XLSheetProtectionElements.FormatCells
            If Flag(AllowFormattingColumns, False) Then allowed = allowed Or XLSheetProtectionElements.FormatColumns
            If Flag(AllowFormattingRows, False) Then allowed = allowed Or XLSheetProtectionElements.FormatRows
            If Flag(AllowInsertingColumns, False) Then allowed = allowed Or XLSheetProtectionElements.InsertColumns
            If Flag(AllowInsertingRows, False) Then allowed = allowed Or XLSheetProtectionElements.InsertRows
            If Flag(AllowInsertingHyperlinks, False) Then allowed = allowed Or XLSheetProtectionElements.InsertHyperlinks
            If Flag(AllowDeletingColumns, False) Then allowed = allowed Or XLSheetProtectionElements.DeleteColumns
            If Flag(AllowDeletingRows, False) Then allowed = allowed Or XLSheetProtectionElements.DeleteRows
            If Flag(AllowSorting, False) Then allowed = allowed Or XLSheetProtectionElements.Sort
            If Flag(AllowFiltering, False) Then allowed = allowed Or XLSheetProtectionElements.AutoFilter
            If Flag(AllowUsingPivotTables, False) Then allowed = allowed Or XLSheetProtectionElements.PivotTables
            ProtectionPassword = If(IsMissing(Password), Nothing, CStr(Password))
            ProtectionUIOnly = Flag(UserInterfaceOnly, False)
            ProtectionContents = Flag(Contents, True)
            ResetXLProtection()
            If String.IsNullOrEmpty(ProtectionPassword) Then
                XL.Protect(allowed)
            Else
                XL.Protect(ProtectionPassword, XLProtectionAlgorithm.DefaultProtectionAlgorithm, allowed)
            End If
        End Sub
        ''' <summary>Accepts any password: the add-in's passwords include placeholders, so none is compared.</summary>
        Public Sub Unprotect(Optional Password As Object = Nothing)
            ResetXLProtection()
            ProtectionPassword = Nothing
            ProtectionUIOnly = False
            ProtectionContents = True
        End Sub

        Private Shared _blankProtection As IXLSheetProtection
        Private Sub ResetXLProtection()
            If Not XL.Protection.IsProtected Then Return
            If _blankProtection Is Nothing Then _blankProtection = New XLWorkbook().AddWorksheet("x").Protection
            XL.Protection.CopyFrom(_blankProtection)
        End Sub

        ''' <summary>Excel's read-only flag: the sheet is protected with Contents (the default). Read by the tests.</summary>
        Friend ReadOnly Property IsProtected As Boolean
            Get
                Return XL.Protection.IsProtected
            End Get
        End Property
        Friend Function Allows(element As XLSheetProtectionElements) As Boolean
            Return (XL.Protection.AllowedElements And element) = element
        End Function

        ''' <summary>Raises as Excel does when code changes locked cells of a sheet protected without UserInterfaceOnly.
        ''' allow: an Allow* option that permits the change anyway (None for contents).</summary>
        Friend Sub CheckChange(a As RangeArea, allow As XLSheetProtectionElements)
            If Not IsProtected OrElse ProtectionUIOnly OrElse Not ProtectionContents Then Return
            If allow <> XLSheetProtectionElements.None AndAlso Allows(allow) Then Return
            Dim r2 As Integer = a.Row2, c2 As Integer = a.Col2
            If CLng(a.Height) * a.Width > SmallArea Then
                ' Cells past the used range share the style of their row, column or sheet: one more row / column stands for them.
                Dim used As RangeArea = UsedArea(XLCellsUsedOptions.All)
                r2 = Math.Min(a.Row2, Math.Max(used.Row2, a.Row1) + 1)
                c2 = Math.Min(a.Col2, Math.Max(used.Col2, a.Col1) + 1)
            End If
            For r As Integer = a.Row1 To r2
                For c As Integer = a.Col1 To c2
                    If XL.Cell(r, c).Style.Protection.Locked Then Throw ProtectedFailure()
                Next
            Next
        End Sub
        Friend Sub CheckAlways()
            If IsProtected AndAlso Not ProtectionUIOnly Then Throw ProtectedFailure()
        End Sub
        Private Shared Function ProtectedFailure() As COMException
            Return XlFailure("The cell or chart you're trying to change is on a protected sheet. To make a change, unprotect the sheet.")
        End Function

        ''' <summary>The rectangle from A1 to the last used row and column (A1 alone on an empty sheet).</summary>
        Friend Function UsedArea(options As XLCellsUsedOptions) As RangeArea
            Dim used As IXLRange = XL.RangeUsed(options)
            If used Is Nothing Then Return New RangeArea(1, 1, 1, 1)
            Return New RangeArea(1, 1, used.RangeAddress.LastAddress.RowNumber, used.RangeAddress.LastAddress.ColumnNumber)
        End Function

        ''' <summary>Hides the data rows of the AutoFilter that fail a criterion and shows the others.</summary>
        Friend Sub ApplyFilter()
            If Not FilterArea.HasValue Then Return
            Dim a As RangeArea = FilterArea.Value
            For r As Integer = a.Row1 + 1 To a.Row2
                Dim row As Integer = r
                Dim show As Boolean = FilterCriteria.All(Function(kv) kv.Value.All(Function(crit) CriterionMatches(XL.Cell(row, a.Col1 + kv.Key - 1), crit)))
                If show Then
                    If XL.Row(r).IsHidden Then XL.Row(r).Unhide()
                ElseIf Not XL.Row(r).IsHidden Then
                    XL.Row(r).Hide()
                End If
            Next
        End Sub

        Friend Sub RemoveAutoFilter()
            If FilterMode Then
                FilterCriteria.Clear()
                ApplyFilter()
            End If
            FilterCriteria.Clear()
            FilterArea = Nothing
        End Sub

        ''' <summary>An AutoFilter criterion as Excel reads it: "=", "&lt;&gt;", "&lt;", "&gt;", "&lt;=", "&gt;=" in front are
        ''' operators, the rest compares with the cell's displayed text, case-insensitively, with * ? ~ as wildcards.</summary>
        Private Shared Function CriterionMatches(cell As IXLCell, crit As String) As Boolean
            Dim op As String = "="
            For Each p As String In {"<>", ">=", "<=", "=", ">", "<"}
                If crit.StartsWith(p, StringComparison.Ordinal) Then op = p : crit = crit.Substring(p.Length) : Exit For
            Next
            Dim value As XLCellValue = cell.Value
            If op = "=" OrElse op = "<>" Then
                Dim eq As Boolean
                If crit.Length = 0 Then
                    eq = value.IsBlank OrElse (value.IsText AndAlso value.GetText().Length = 0)
                Else
                    eq = WildcardRegex(crit).IsMatch(ShownText(cell))
                End If
                Return If(op = "=", eq, Not eq)
            End If
            If value.IsBlank Then Return False
            Dim d As Double, cmp As Integer
            If value.IsUnifiedNumber AndAlso Double.TryParse(crit, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                cmp = value.GetUnifiedNumber().CompareTo(d)
            ElseIf value.IsText AndAlso Not Double.TryParse(crit, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then
                cmp = String.Compare(value.GetText(), crit, StringComparison.InvariantCultureIgnoreCase)
            Else
                Return False
            End If
            Select Case op
                Case ">" : Return cmp > 0
                Case "<" : Return cmp < 0
                Case ">=" : Return cmp >= 0
                Case Else : Return cmp <= 0
            End Select
        End Function
    End Class

    ''' <summary>One rectangle of cells, 1-based, inclusive.</summary>
    Friend Structure RangeArea
        Public Row1 As Integer
        Public Col1 As Integer
        Public Row2 As Integer
        Public Col2 As Integer
        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Row1 = Math.Min(r1, r2) : Row2 = Math.Max(r1, r2)
            Col1 = Math.Min(c1, c2) : Col2 = Math.Max(c1, c2)
        End Sub
        Public ReadOnly Property Height As Integer
            Get
                Return Row2 - Row1 + 1
            End Get
        End Property
        Public ReadOnly Property Width As Integer
            Get
                Return Col2 - Col1 + 1
            End Get
        End Property
        Public ReadOnly Property FullRows As Boolean
            Get
                Return Col1 = 1 AndAlso Col2 = MaxCols
            End Get
        End Property
        Public ReadOnly Property FullColumns As Boolean
            Get
                Return Row1 = 1 AndAlso Row2 = MaxRows
            End Get
        End Property
        Public Function Intersect(other As RangeArea) As RangeArea?
            Dim r1 As Integer = Math.Max(Row1, other.Row1), r2 As Integer = Math.Min(Row2, other.Row2)
            Dim c1 As Integer = Math.Max(Col1, other.Col1), c2 As Integer = Math.Min(Col2, other.Col2)
            If r1 > r2 OrElse c1 > c2 Then Return Nothing
            Return New RangeArea(r1, c1, r2, c2)
        End Function
    End Structure

    ''' <summary>What the default member and Count of a range work on: cells, or whole rows / columns (a range
    ''' returned by Rows, Columns, EntireRow or EntireColumn).</summary>
    Friend Enum RangeMode
        Cells
        Rows
        Columns
    End Enum

    Partial Public Class Range
        Friend ReadOnly Sheet As Worksheet
        ''' <summary>The range's areas; most ranges have one. Rows, Value and Address read the first.</summary>
        Friend ReadOnly Areas As New List(Of RangeArea)
        Friend ReadOnly Mode As RangeMode

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.Sheet = sheet
            Areas.Add(New RangeArea(r1, c1, r2, c2))
        End Sub

        Friend Sub New(sheet As Worksheet, areas As IEnumerable(Of RangeArea), mode As RangeMode)
            Me.Sheet = sheet
            Me.Areas.AddRange(areas)
            Me.Mode = mode
        End Sub

        Friend ReadOnly Property Area As RangeArea
            Get
                Return Areas(0)
            End Get
        End Property

        Private ReadOnly Property XL As IXLWorksheet
            Get
                Return Sheet.XL
            End Get
        End Property

        ''' <summary>Cells(r, c) relative to the top-left (may lie outside the range); with one argument the n-th row or
        ''' column of a rows/columns range, or the n-th cell (row by row) of another range. Setting it sets Value.</summary>
        ' PIA: both parameters optional; VB source requires one required parameter on a Default property.
        Default Public Property _Default(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Return Item(RowIndex, ColumnIndex)
            End Get
            Set(value As Object)
                Item(RowIndex, ColumnIndex).Value = value
            End Set
        End Property

        Friend Function Item(RowIndex As Object, ColumnIndex As Object) As Range
            Dim a As RangeArea = Area
            If IsMissing(ColumnIndex) Then
                Dim n As Integer = ToIndex(RowIndex, False)
                Select Case Mode
                    Case RangeMode.Rows
                        Return New Range(Sheet, {New RangeArea(a.Row1 + n - 1, a.Col1, a.Row1 + n - 1, a.Col2)}, RangeMode.Rows).Checked()
                    Case RangeMode.Columns
                        Return New Range(Sheet, {New RangeArea(a.Row1, a.Col1 + n - 1, a.Row2, a.Col1 + n - 1)}, RangeMode.Columns).Checked()
                    Case Else
                        Dim r As Integer = a.Row1 + (n - 1) \ a.Width, c As Integer = a.Col1 + (n - 1) Mod a.Width
                        Return New Range(Sheet, r, c, r, c).Checked()
                End Select
            End If
            Dim row As Integer = a.Row1 + ToIndex(RowIndex, False) - 1, col As Integer = a.Col1 + ToIndex(ColumnIndex, True) - 1
            Return New Range(Sheet, row, col, row, col).Checked()
        End Function

        Private Function Checked() As Range
            For Each a As RangeArea In Areas
                If a.Row1 < 1 OrElse a.Col1 < 1 OrElse a.Row2 > MaxRows OrElse a.Col2 > MaxCols Then Throw XlFailure("Application-defined or object-defined error")
            Next
            Return Me
        End Function

        Private Shared Function ToIndex(index As Object, column As Boolean) As Integer
            If TypeOf index Is Range Then index = CType(index, Range).Value
            If column AndAlso TypeOf index Is String AndAlso Regex.IsMatch(CStr(index), "^[A-Za-z]{1,3}$") Then Return ColumnNumber(CStr(index))
            Return CInt(index)
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Areas, RangeMode.Cells)
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Areas, RangeMode.Rows)
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Areas, RangeMode.Columns)
            End Get
        End Property
        Public ReadOnly Property EntireColumn As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New RangeArea(1, a.Col1, MaxRows, a.Col2)), RangeMode.Columns)
            End Get
        End Property
        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(Sheet, Areas.Select(Function(a) New RangeArea(a.Row1, 1, a.Row2, MaxCols)), RangeMode.Rows)
            End Get
        End Property

        ''' <summary>One cell: its value as a scalar; several: a 1-based Object(,) of the first area. Numbers are Double,
        ''' text String, empty Nothing, errors Excel's Int32 codes.</summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                If Not IsMissing(RangeValueDataType) AndAlso CInt(RangeValueDataType) <> XlRangeValueDataType.xlRangeValueDefault Then
                    ' This stub accepts only xlRangeValueDefault and throws for any other data
                    ' type, unlike Excel, which also returns the range in its other
                    ' XlRangeValueDataType forms.
                    Throw New NotImplementedException("Range.Value with a data type other than xlRangeValueDefault")
                End If
                Return ReadBlock(Function(cell) ExcelValue(cell), Nothing)
            End Get
            Set(value As Object)
                If Not IsMissing(RangeValueDataType) AndAlso CInt(RangeValueDataType) <> XlRangeValueDataType.xlRangeValueDefault Then
                    Throw New NotImplementedException("Range.Value with a data type other than xlRangeValueDefault")
                End If
                WriteAll(value, False)
            End Set
        End Property

        ''' <summary>The formula with its leading "=", a constant as text, an empty cell as "". Writing parses the text
        ''' as if typed; a formula written to several cells is adjusted for each as if copied from the first.</summary>
        Public Property Formula As Object
            Get
                Return ReadBlock(Function(cell) FormulaText(cell), "")
            End Get
            Set(value As Object)
                WriteAll(value, True)
            End Set
        End Property

        Private Function ReadBlock(read As Func(Of IXLCell, Object), empty As Object) As Object
            Dim a As RangeArea = Area
            If a.Row1 = a.Row2 AndAlso a.Col1 = a.Col2 Then Return read(XL.Cell(a.Row1, a.Col1))
            Dim result(,) As Object = CType(Array.CreateInstance(GetType(Object), {a.Height, a.Width}, {1, 1}), Object(,))
            If empty IsNot Nothing Then
                For i As Integer = 1 To a.Height
                    For j As Integer = 1 To a.Width
                        result(i, j) = empty
                    Next
                Next
            End If
            If CLng(a.Height) * a.Width <= SmallArea Then
                For i As Integer = 1 To a.Height
                    For j As Integer = 1 To a.Width
                        Dim cell As IXLCell = XL.Cell(a.Row1 + i - 1, a.Col1 + j - 1)
                        If Not cell.IsEmpty() Then result(i, j) = read(cell)
                    Next
                Next
                Return result
            End If
            Dim used As RangeArea? = a.Intersect(Sheet.UsedArea(XLCellsUsedOptions.Contents))
            If used.HasValue Then
                For Each cell As IXLCell In XLRange(used.Value).CellsUsed(XLCellsUsedOptions.Contents)
                    result(cell.Address.RowNumber - a.Row1 + 1, cell.Address.ColumnNumber - a.Col1 + 1) = read(cell)
                Next
            End If
            Return result
        End Function

        Private Sub WriteAll(value As Object, asFormula As Boolean)
            ' This stub throws when an array is written, unlike Excel, which writes a
            ' two-dimensional array into the range cell by cell.
            If TypeOf value Is Array Then Throw New NotImplementedException("Writing an array to a range")
            If TypeOf value Is Range Then value = CType(value, Range).Value
            For Each a As RangeArea In Areas
                Sheet.CheckChange(a, XLSheetProtectionElements.None)
                If IsMissing(value) OrElse (TypeOf value Is String AndAlso CStr(value).Length = 0) Then
                    ClearArea(a, XLClearOptions.Contents)
                    Continue For
                End If
                Dim text As String = TryCast(value, String)
                Dim isFormula As Boolean = text IsNot Nothing AndAlso text.Length > 1 AndAlso text(0) = "="c
                For r As Integer = a.Row1 To a.Row2
                    For c As Integer = a.Col1 To a.Col2
                        If isFormula Then
                            XL.Cell(r, c).FormulaA1 = ShiftFormula(text.Substring(1), a.Row1, a.Col1, r, c)
                        Else
                            WriteCell(XL.Cell(r, c), value)
                        End If
                    Next
                Next
            Next
        End Sub

        ''' <summary>Setting defines or redefines a workbook name (case-insensitive) that refers to this range.</summary>
        Public Property Name As Object
            Get
                ' Reading always throws in this stub, unlike Excel, which returns the Name object
                ' for a named range.
                Throw New NotImplementedException("Reading Range.Name")
            End Get
            Set(value As Object)
                Dim text As String = CStr(value)
                If String.IsNullOrEmpty(text) OrElse Not Regex.IsMatch(text, "^[A-Za-z_\\][A-Za-z0-9_.\\]*$") OrElse ParseAddress(text) IsNot Nothing Then
                    Throw XlFailure("The name that you entered is not valid.")
                End If
                Sheet.Book.DefinedNames(text) = New Range(Sheet, Areas, RangeMode.Cells)
            End Set
        End Property

        Public WriteOnly Property HorizontalAlignment As Object
            Set(value As Object)
                ' This stub accepts only xlHAlignCenter and throws for every other value, unlike
                ' Excel, which applies its other XlHAlign values.
                If CInt(value) <> XlHAlign.xlHAlignCenter Then Throw New NotImplementedException("HorizontalAlignment " & CInt(value))
                For Each a As RangeArea In Areas
                    Sheet.CheckChange(a, XLSheetProtectionElements.FormatCells)
                    StyleOf(a).Alignment.Horizontal = XLAlignmentHorizontalValues.Center
                Next
            End Set
        End Property
        Public WriteOnly Property VerticalAlignment As Object
            Set(value As Object)
                ' This stub accepts only xlVAlignCenter and throws for every other value, unlike
                ' Excel, which applies its other XlVAlign values.
                If CInt(value) <> XlVAlign.xlVAlignCenter Then Throw New NotImplementedException("VerticalAlignment " & CInt(value))
                For Each a As RangeArea In Areas
                    Sheet.CheckChange(a, XLSheetProtectionElements.FormatCells)
                    StyleOf(a).Alignment.Vertical = XLAlignmentVerticalValues.Center
                Next
            End Set
        End Property
        Public Property Locked As Object
            Get
                ' This stub returns the first cell's flag only, unlike Excel, which returns Null
                ' when the cells of the range differ.
                Return XL.Cell(Area.Row1, Area.Col1).Style.Protection.Locked
            End Get
            Set(value As Object)
                Sheet.CheckAlways()
                For Each a As RangeArea In Areas
                    StyleOf(a).Protection.Locked = CBool(value)
                Next
            End Set
        End Property

        ''' <summary>Whole rows or whole columns only, as in Excel.</summary>
        Public WriteOnly Property Hidden As Object
            Set(value As Object)
                Dim hide As Boolean = CBool(value)
                For Each a As RangeArea In Areas
                    If HidesColumns(a) Then
                        If Sheet.IsProtected AndAlso Not Sheet.ProtectionUIOnly AndAlso Not Sheet.Allows(XLSheetProtectionElements.FormatColumns) Then Sheet.CheckAlways()
                        If hide Then XL.Columns(a.Col1, a.Col2).Hide() Else XL.Columns(a.Col1, a.Col2).Unhide()
                    ElseIf a.FullRows Then
                        If Sheet.IsProtected AndAlso Not Sheet.ProtectionUIOnly AndAlso Not Sheet.Allows(XLSheetProtectionElements.FormatRows) Then Sheet.CheckAlways()
                        If hide Then XL.Rows(a.Row1, a.Row2).Hide() Else XL.Rows(a.Row1, a.Row2).Unhide()
                    Else
                        Throw XlFailure("Unable to set the Hidden property of the Range class")
                    End If
                Next
            End Set
        End Property

        Private Function HidesColumns(a As RangeArea) As Boolean
            Return a.FullColumns AndAlso (Mode = RangeMode.Columns OrElse Not a.FullRows)
        End Function

        ''' <summary>The first area's address, absolute by default: "$H$2", "$L$6:$L$8", "$A:$A", "$5:$5".</summary>
        Public ReadOnly Property Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                ' This stub throws for R1C1 style and External:=True and ignores RelativeTo,
                ' unlike Excel, which supports all three.
                If ReferenceStyle <> XlReferenceStyle.xlA1 Then Throw New NotImplementedException("Range.Address in R1C1 style")
                If Not IsMissing(External) AndAlso CBool(External) Then Throw New NotImplementedException("Range.Address with External:=True")
                Dim rowAbs As Boolean = IsMissing(RowAbsolute) OrElse CBool(RowAbsolute)
                Dim colAbs As Boolean = IsMissing(ColumnAbsolute) OrElse CBool(ColumnAbsolute)
                Dim rp As String = If(rowAbs, "$", ""), cp As String = If(colAbs, "$", "")
                Dim a As RangeArea = Area
                If a.FullColumns AndAlso Not a.FullRows Then Return cp & ColumnLetters(a.Col1) & ":" & cp & ColumnLetters(a.Col2)
                If a.FullRows Then Return rp & a.Row1 & ":" & rp & a.Row2
                Dim first As String = cp & ColumnLetters(a.Col1) & rp & a.Row1
                If a.Row1 = a.Row2 AndAlso a.Col1 = a.Col2 Then Return first
                Return first & ":" & cp & ColumnLetters(a.Col2) & rp & a.Row2
            End Get
        End Property
        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Dim dr As Integer = If(IsMissing(RowOffset), 0, CInt(RowOffset)), dc As Integer = If(IsMissing(ColumnOffset), 0, CInt(ColumnOffset))
                Return New Range(Sheet, Areas.Select(Function(a) New RangeArea(a.Row1 + dr, a.Col1 + dc, a.Row2 + dr, a.Col2 + dc)), RangeMode.Cells).Checked()
            End Get
        End Property
        Public ReadOnly Property Borders As Borders
            Get
                Return New Borders(Me)
            End Get
        End Property
        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property
        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property
        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Return New FormatConditions(Me)
            End Get
        End Property

        ''' <summary>Cells, or rows / columns of the first area for a rows / columns range.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Dim n As Long = CLng(CountLarge)
                If n > Integer.MaxValue Then Throw New OverflowException("Range.Count overflows; use CountLarge.")
                Return CInt(n)
            End Get
        End Property
        Public ReadOnly Property CountLarge As Object
            Get
                Select Case Mode
                    Case RangeMode.Rows : Return CLng(Area.Height)
                    Case RangeMode.Columns : Return CLng(Area.Width)
                    Case Else : Return Areas.Sum(Function(a) CLng(a.Height) * a.Width)
                End Select
            End Get
        End Property
        ''' <summary>Column widths are not modelled, so there is nothing to compute.</summary>
        Public Function AutoFit() As Object
            Return Nothing
        End Function
        ''' <summary>Raises unless the range's sheet is the active sheet of the active workbook.</summary>
        Public Function [Select]() As Object
            If Sheet.Book.App.ActiveWorkbook IsNot Sheet.Book OrElse Sheet.Book.ActiveSheet IsNot Sheet Then
                Throw XlFailure("Select method of Range class failed")
            End If
            XL.SelectedRanges.RemoveAll()
            For Each a As RangeArea In Areas
                XL.SelectedRanges.Add(XLRange(a))
            Next
            Return Nothing
        End Function

        ''' <summary>xlCellTypeVisible: one area per run of visible rows (and columns), top to bottom. A single cell
        ''' stands for the used range. Raises when no cell is visible.</summary>
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' This stub handles only xlCellTypeVisible and ignores Value, unlike Excel, which also
            ' finds constants, formulas, blanks and other cell types.
            If Type <> XlCellType.xlCellTypeVisible Then Throw New NotImplementedException("SpecialCells other than xlCellTypeVisible")
            Dim hiddenRows As New HashSet(Of Integer)(XL.Rows().Where(Function(x) x.IsHidden).Select(Function(x) x.RowNumber()))
            Dim hiddenCols As New HashSet(Of Integer)(XL.Columns().Where(Function(x) x.IsHidden).Select(Function(x) x.ColumnNumber()))
            Dim result As New List(Of RangeArea)
            For Each a0 As RangeArea In Areas
                Dim a As RangeArea = a0
                If a.Height = 1 AndAlso a.Width = 1 Then a = Sheet.UsedArea(XLCellsUsedOptions.All)
                Dim colRuns As List(Of Integer()) = Runs(a.Col1, a.Col2, hiddenCols)
                For Each rr As Integer() In Runs(a.Row1, a.Row2, hiddenRows)
                    For Each cr As Integer() In colRuns
                        result.Add(New RangeArea(rr(0), cr(0), rr(1), cr(1)))
                    Next
                Next
            Next
            If result.Count = 0 Then Throw XlFailure("No cells were found.")
            Return New Range(Sheet, result, RangeMode.Cells)
        End Function

        Private Shared Function Runs(first As Integer, last As Integer, hidden As HashSet(Of Integer)) As List(Of Integer())
            Dim result As New List(Of Integer())
            Dim start As Integer = -1
            For i As Integer = first To last
                If hidden.Contains(i) Then
                    If start >= 0 Then result.Add({start, i - 1}) : start = -1
                ElseIf start < 0 Then
                    start = i
                End If
            Next
            If start >= 0 Then result.Add({start, last})
            Return result
        End Function

        ''' <summary>Keeps the first row of each combination of the given columns (compared on the displayed text,
        ''' case-insensitively) and shifts the kept rows up within the range; the bottom rows become empty.</summary>
        Public Sub RemoveDuplicates(Optional Columns As Object = Nothing, Optional Header As XlYesNoGuess = XlYesNoGuess.xlNo)
            Sheet.CheckAlways()
            Dim a As RangeArea = Area
            Dim cols As New List(Of Integer)
            If IsMissing(Columns) Then
                cols.AddRange(Enumerable.Range(1, a.Width))
            ElseIf TypeOf Columns Is Array Then
                For Each c As Object In CType(Columns, Array)
                    cols.Add(CInt(c))
                Next
            Else
                cols.Add(CInt(Columns))
            End If
            If cols.Any(Function(c) c < 1 OrElse c > a.Width) Then Throw XlFailure("RemoveDuplicates method of Range class failed")
            ' This stub treats xlGuess as no header, unlike Excel, which guesses whether the first
            ' row is a header.
            Dim first As Integer = a.Row1 + If(Header = XlYesNoGuess.xlYes, 1, 0)
            Dim seen As New HashSet(Of String)
            Dim kept As New List(Of Integer)
            For r As Integer = first To a.Row2
                Dim row As Integer = r
                Dim key As String = String.Join(ChrW(0), cols.Select(Function(c) ShownText(XL.Cell(row, a.Col1 + c - 1)).ToUpperInvariant()))
                If seen.Add(key) Then kept.Add(r)
            Next
            If kept.Count = a.Row2 - first + 1 Then Return
            MoveLines(kept, first, a.Col1, a.Col2, True)
            If first + kept.Count <= a.Row2 Then XL.Range(first + kept.Count, a.Col1, a.Row2, a.Col2).Clear(XLClearOptions.All)
        End Sub

        ''' <summary>Rewrites lines (rows when byRows, else columns) so that line start+k gets the contents, formulas
        ''' (adjusted as if copied) and formats of line order(k); the other coordinate runs from p1 to p2.</summary>
        Private Sub MoveLines(order As List(Of Integer), start As Integer, p1 As Integer, p2 As Integer, byRows As Boolean)
            Dim snaps As New List(Of CellSnap())
            For Each line As Integer In order
                Dim l As Integer = line
                snaps.Add(Enumerable.Range(p1, p2 - p1 + 1).Select(Function(p) Snap(If(byRows, XL.Cell(l, p), XL.Cell(p, l)), False)).ToArray())
            Next
            For k As Integer = 0 To order.Count - 1
                For Each s As CellSnap In snaps(k)
                    Dim r As Integer = If(byRows, start + k, s.Row), c As Integer = If(byRows, s.Col, start + k)
                    PutSnap(XL.Cell(r, c), s, r, c, XlPasteType.xlPasteAll)
                Next
            Next
        End Sub

        Public Function ClearOutline() As Object
            For Each a As RangeArea In Areas
                If a.FullRows Then
                    For Each row As IXLRow In XL.Rows().Where(Function(x) x.RowNumber() >= a.Row1 AndAlso x.RowNumber() <= a.Row2 AndAlso x.OutlineLevel > 0).ToList()
                        row.OutlineLevel = 0
                    Next
                End If
                If a.FullColumns Then
                    For Each col As IXLColumn In XL.Columns().Where(Function(x) x.ColumnNumber() >= a.Col1 AndAlso x.ColumnNumber() <= a.Col2 AndAlso x.OutlineLevel > 0).ToList()
                        col.OutlineLevel = 0
                    Next
                End If
            Next
            Return Nothing
        End Function
        Public Function ClearNotes() As Object
            Return ClearWith(XLClearOptions.Comments, XLSheetProtectionElements.None)
        End Function
        Public Function ClearComments() As Object
            Return ClearWith(XLClearOptions.Comments, XLSheetProtectionElements.None)
        End Function
        ''' <summary>Formats, conditional formats and merges.</summary>
        Public Function ClearFormats() As Object
            Return ClearWith(XLClearOptions.AllFormats Or XLClearOptions.MergedRanges, XLSheetProtectionElements.FormatCells)
        End Function
        ''' <summary>Contents, formats and merges; row and column hiding stays. On the whole sheet the pivot tables go too.</summary>
        Public Function Clear() As Object
            Return ClearWith(XLClearOptions.All, XLSheetProtectionElements.None)
        End Function
        Private Function ClearWith(options As XLClearOptions, allow As XLSheetProtectionElements) As Object
            For Each a As RangeArea In Areas
                Sheet.CheckChange(a, allow)
                ClearArea(a, options)
            Next
            Return Nothing
        End Function

        Private Sub ClearArea(a As RangeArea, options As XLClearOptions)
            If a.FullRows AndAlso a.FullColumns Then
                XL.Clear(options)
                If (options And XLClearOptions.NormalFormats) <> 0 Then
                    XL.Style = XLWorkbook.DefaultStyle
                    For Each row As IXLRow In XL.Rows()
                        row.Style = XLWorkbook.DefaultStyle
                    Next
                    For Each col As IXLColumn In XL.Columns()
                        col.Style = XLWorkbook.DefaultStyle
                    Next
                End If
                If options = XLClearOptions.All Then Sheet.PivotTables.Clear()
            ElseIf a.FullRows Then
                XL.Rows(a.Row1, a.Row2).Clear(options)
            ElseIf a.FullColumns Then
                XL.Columns(a.Col1, a.Col2).Clear(options)
            Else
                XLRange(a).Clear(options)
            End If
        End Sub

        Public Function Calculate() As Object
            For Each a As RangeArea In Areas
                Dim used As RangeArea? = a.Intersect(Sheet.UsedArea(XLCellsUsedOptions.Contents))
                If Not used.HasValue Then Continue For
                For Each cell As IXLCell In XLRange(used.Value).CellsUsed(XLCellsUsedOptions.Contents, Function(x) x.HasFormula)
                    cell.InvalidateFormula()
                    Dim computed As XLCellValue = cell.Value
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>The whole sheet (ws.Cells.Delete, with or without xlShiftUp): leaves an empty sheet (contents,
        ''' formats, merges, hiding, sizes, filter and pivot tables go).</summary>
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            For Each a As RangeArea In Areas
                Sheet.CheckChange(a, XLSheetProtectionElements.None)
                If a.FullRows AndAlso a.FullColumns Then
                    ClearArea(a, XLClearOptions.All)
                    For Each row As IXLRow In XL.Rows().ToList()
                        row.Unhide() : row.ClearHeight() : row.OutlineLevel = 0
                    Next
                    For Each col As IXLColumn In XL.Columns().ToList()
                        col.Unhide() : col.Width = XL.ColumnWidth : col.OutlineLevel = 0
                    Next
                    Sheet.FilterCriteria.Clear()
                    Sheet.FilterArea = Nothing
                    Sheet.PivotTables.Clear()
                Else
                    ' This stub throws for anything but the whole sheet and ignores Shift, unlike
                    ' Excel, which deletes part of a sheet and shifts the neighbouring cells up or
                    ' left.
                    Throw New NotImplementedException("Range.Delete of part of a sheet")
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>Remembers the range on the application until the next Copy (every PasteSpecial reads it).</summary>
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            ' This stub throws when a Destination is given, unlike Excel, which pastes straight
            ' into it without using the clipboard.
            If Not IsMissing(Destination) Then Throw New NotImplementedException("Range.Copy with a Destination")
            Sheet.Book.App.Clipboard = New Range(Sheet, Areas, RangeMode.Cells)
            Return Nothing
        End Function

        ''' <summary>Pastes the copied range: one copy when this is a single cell, tiled when this range is a multiple
        ''' of the (transposed) source, else one copy at the top-left. Formulas are adjusted as Excel does.</summary>
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            ' This stub throws for an arithmetic Operation and for SkipBlanks:=True, unlike Excel,
            ' which supports both.
            If Operation <> XlPasteSpecialOperation.xlPasteSpecialOperationNone Then Throw New NotImplementedException("PasteSpecial with an Operation")
            If Not IsMissing(SkipBlanks) AndAlso CBool(SkipBlanks) Then Throw New NotImplementedException("PasteSpecial with SkipBlanks:=True")
            Dim source As Range = Sheet.Book.App.Clipboard
            If source Is Nothing Then Throw XlFailure("PasteSpecial method of Range class failed")
            PasteFrom(source, Paste, Not IsMissing(Transpose) AndAlso CBool(Transpose))
            Return Nothing
        End Function

        Friend Sub PasteFrom(source As Range, paste As XlPasteType, transpose As Boolean)
            Select Case paste
                Case XlPasteType.xlPasteAll, XlPasteType.xlPasteFormulas, XlPasteType.xlPasteValues, XlPasteType.xlPasteFormats
                Case Else
                    ' This stub supports only these four paste types, unlike Excel, which also
                    ' pastes comments, validation, column widths and other parts.
                    Throw New NotImplementedException("PasteSpecial type " & CInt(paste))
            End Select
            Dim src As RangeArea = source.Area
            Dim srcXL As IXLWorksheet = source.Sheet.XL
            Dim snaps(src.Height - 1, src.Width - 1) As CellSnap
            For i As Integer = 0 To src.Height - 1
                For j As Integer = 0 To src.Width - 1
                    snaps(i, j) = Snap(srcXL.Cell(src.Row1 + i, src.Col1 + j), paste = XlPasteType.xlPasteValues)
                Next
            Next
            Dim h As Integer = If(transpose, src.Width, src.Height), w As Integer = If(transpose, src.Height, src.Width)
            Dim dest As RangeArea = Area
            If (dest.Height Mod h <> 0 OrElse dest.Width Mod w <> 0) Then dest = New RangeArea(dest.Row1, dest.Col1, dest.Row1 + h - 1, dest.Col1 + w - 1)
            CheckOnGrid(dest)
            Sheet.CheckChange(dest, If(paste = XlPasteType.xlPasteFormats, XLSheetProtectionElements.FormatCells, XLSheetProtectionElements.None))
            Dim formats As Boolean = paste = XlPasteType.xlPasteAll OrElse paste = XlPasteType.xlPasteFormats
            If formats Then
                For Each m As IXLRange In XL.MergedRanges.Where(Function(x) Overlaps(x, dest)).ToList()
                    m.Unmerge()
                Next
            End If
            For r As Integer = dest.Row1 To dest.Row2
                For c As Integer = dest.Col1 To dest.Col2
                    Dim i As Integer = (r - dest.Row1) Mod h, j As Integer = (c - dest.Col1) Mod w
                    PutSnap(XL.Cell(r, c), If(transpose, snaps(j, i), snaps(i, j)), r, c, paste)
                Next
            Next
            If Not formats Then Return
            ' Merged areas and conditional formats wholly or partly inside the source travel with the formats.
            Dim mapped As Func(Of RangeArea, Boolean, List(Of RangeArea)) =
                Function(part, spanAll) MapToTiles(part, src, dest, h, w, transpose, spanAll)
            For Each m As IXLRange In srcXL.MergedRanges.ToList()
                Dim ma As RangeArea = AreaOf(m)
                If ma.Intersect(src).HasValue AndAlso ma.Intersect(src).Value.Equals(ma) Then
                    For Each t As RangeArea In mapped(ma, False)
                        XLRange(t).Merge()
                    Next
                End If
            Next
            Dim parts As New List(Of Tuple(Of IXLConditionalFormat, RangeArea))
            For Each cf As IXLConditionalFormat In srcXL.ConditionalFormats
                For Each cfRange As IXLRange In cf.Ranges
                    Dim part As RangeArea? = AreaOf(cfRange).Intersect(src)
                    If part.HasValue Then parts.Add(Tuple.Create(cf, part.Value))
                Next
            Next
            XLRange(dest).Clear(XLClearOptions.ConditionalFormats)
            For Each p As Tuple(Of IXLConditionalFormat, RangeArea) In parts
                For Each t As RangeArea In mapped(p.Item2, True)
                    CopyConditionalFormat(p.Item1, XLRange(t))
                Next
            Next
        End Sub

        ''' <summary>Where a part of the source lands in each tile of the destination. With spanAll, parts that cover the
        ''' source's whole height (width) are joined across the tiles into one rectangle.</summary>
        Private Shared Function MapToTiles(part As RangeArea, src As RangeArea, dest As RangeArea, h As Integer, w As Integer, transpose As Boolean, spanAll As Boolean) As List(Of RangeArea)
            Dim i1 As Integer = part.Row1 - src.Row1, i2 As Integer = part.Row2 - src.Row1
            Dim j1 As Integer = part.Col1 - src.Col1, j2 As Integer = part.Col2 - src.Col1
            If transpose Then
                Dim t1 As Integer = i1, t2 As Integer = i2
                i1 = j1 : i2 = j2 : j1 = t1 : j2 = t2
            End If
            Dim rowSpans As New List(Of Integer())
            If spanAll AndAlso i1 = 0 AndAlso i2 = h - 1 Then
                rowSpans.Add({dest.Row1, dest.Row2})
            Else
                For t As Integer = dest.Row1 To dest.Row2 Step h
                    rowSpans.Add({t + i1, t + i2})
                Next
            End If
            Dim colSpans As New List(Of Integer())
            If spanAll AndAlso j1 = 0 AndAlso j2 = w - 1 Then
                colSpans.Add({dest.Col1, dest.Col2})
            Else
                For t As Integer = dest.Col1 To dest.Col2 Step w
                    colSpans.Add({t + j1, t + j2})
                Next
            End If
            Dim result As New List(Of RangeArea)
            For Each rs As Integer() In rowSpans
                For Each cs As Integer() In colSpans
                    result.Add(New RangeArea(rs(0), cs(0), rs(1), cs(1)))
                Next
            Next
            Return result
        End Function

        Private Shared Sub CopyConditionalFormat(cf As IXLConditionalFormat, target As IXLRange)
            ' This stub pastes only "cell value less than" conditional formats and throws for
            ' every other kind, unlike Excel, which copies every conditional format with the
            ' cells.
            If cf.ConditionalFormatType <> XLConditionalFormatType.CellIs OrElse cf.Operator <> XLCFOperator.LessThan Then Throw New NotImplementedException("Pasting a conditional format other than cell value less than")
            Dim copy As IXLConditionalFormat = target.AddConditionalFormat()
            copy.WhenLessThan(cf.Values(1).Value)
            copy.Style = cf.Style
            copy.SetStopIfTrue(cf.StopIfTrue)
        End Sub

        Private Shared Function Overlaps(r As IXLRange, a As RangeArea) As Boolean
            Return AreaOf(r).Intersect(a).HasValue
        End Function

        Private Shared Function AreaOf(r As IXLRange) As RangeArea
            Return New RangeArea(r.RangeAddress.FirstAddress.RowNumber, r.RangeAddress.FirstAddress.ColumnNumber, r.RangeAddress.LastAddress.RowNumber, r.RangeAddress.LastAddress.ColumnNumber)
        End Function

        Private Shared Sub CheckOnGrid(a As RangeArea)
            If a.Row1 < 1 OrElse a.Col1 < 1 OrElse a.Row2 > MaxRows OrElse a.Col2 > MaxCols Then Throw XlFailure("Application-defined or object-defined error")
        End Sub

        Public Sub Merge(Optional Across As Object = Nothing)
            Sheet.CheckAlways()
            For Each a As RangeArea In Areas
                If Not IsMissing(Across) AndAlso CBool(Across) Then
                    For r As Integer = a.Row1 To a.Row2
                        If a.Width > 1 Then XL.Range(r, a.Col1, r, a.Col2).Merge()
                    Next
                ElseIf a.Height > 1 OrElse a.Width > 1 Then
                    XLRange(a).Merge()
                End If
            Next
        End Sub

        ''' <summary>Without criteria: installs the drop-downs (a one-row range is widened down to its data). With
        ''' Criteria1 (and Criteria2, both to hold): hides the data rows whose field does not match.</summary>
        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As XlAutoFilterOperator = XlAutoFilterOperator.xlAnd, Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            If IsMissing(Field) AndAlso IsMissing(Criteria1) AndAlso IsMissing(Criteria2) Then
                If Sheet.FilterArea.HasValue Then Sheet.RemoveAutoFilter() Else Sheet.FilterArea = FilterRegion()
                Return Nothing
            End If
            ' This stub throws for any operator but xlAnd and ignores VisibleDropDown, unlike
            ' Excel, which also filters with xlOr, top-ten, value lists and colours.
            If [Operator] <> XlAutoFilterOperator.xlAnd Then Throw New NotImplementedException("AutoFilter operator " & CInt([Operator]))
            If Not Sheet.FilterArea.HasValue OrElse Not Sheet.FilterArea.Value.Intersect(Area).HasValue Then
                Sheet.RemoveAutoFilter()
                Sheet.FilterArea = FilterRegion()
            End If
            Dim f As Integer = CInt(Field)
            If f < 1 OrElse f > Sheet.FilterArea.Value.Width Then Throw XlFailure("AutoFilter method of Range class failed")
            Dim crits As New List(Of String)
            If Not IsMissing(Criteria1) Then crits.Add(CStr(Criteria1))
            If Not IsMissing(Criteria2) Then crits.Add(CStr(Criteria2))
            If crits.Count > 0 Then
                Sheet.FilterCriteria(f) = crits.ToArray()
                Sheet.ApplyFilter()
            ElseIf Sheet.FilterCriteria.Remove(f) Then
                Sheet.ApplyFilter()
            End If
            Return Nothing
        End Function

        Private Function FilterRegion() As RangeArea
            Dim a As RangeArea = Area
            If a.Height > 1 Then Return a
            If a.FullRows Then
                Dim used As RangeArea = Sheet.UsedArea(XLCellsUsedOptions.Contents)
                a = New RangeArea(a.Row1, 1, a.Row1, used.Col2)
            End If
            Dim last As Integer = a.Row1
            Dim lastUsed As Integer = Sheet.UsedArea(XLCellsUsedOptions.Contents).Row2
            While last < lastUsed AndAlso Enumerable.Range(a.Col1, a.Width).Any(Function(c) Not XL.Cell(last + 1, c).IsEmpty())
                last += 1
            End While
            Return New RangeArea(a.Row1, a.Col1, last, a.Col2)
        End Function

        ''' <summary>Stable sort of the lines below the header by up to three keys; Orientation xlSortColumns (1) sorts
        ''' rows top to bottom, xlSortRows (2) columns left to right. Descending: errors, logicals, text, numbers; blanks
        ''' always last. Text compares case-insensitively.</summary>
        Public Function Sort(Optional Key1 As Object = Nothing, Optional Order1 As XlSortOrder = XlSortOrder.xlAscending, Optional Key2 As Object = Nothing, Optional Type As Object = Nothing, Optional Order2 As XlSortOrder = XlSortOrder.xlAscending, Optional Key3 As Object = Nothing, Optional Order3 As XlSortOrder = XlSortOrder.xlAscending, Optional Header As XlYesNoGuess = XlYesNoGuess.xlNo, Optional OrderCustom As Object = Nothing, Optional MatchCase As Object = Nothing, Optional Orientation As XlSortOrientation = XlSortOrientation.xlSortRows, Optional SortMethod As XlSortMethod = XlSortMethod.xlPinYin, Optional DataOption1 As Integer = 0, Optional DataOption2 As Integer = 0, Optional DataOption3 As Integer = 0) As Object
            ' This stub throws for xlGuess and MatchCase:=True and ignores OrderCustom, Type,
            ' SortMethod and the DataOption arguments, unlike Excel, which uses them all.
            If Header <> XlYesNoGuess.xlYes AndAlso Header <> XlYesNoGuess.xlNo Then Throw New NotImplementedException("Sort with Header:=xlGuess")
            If Not IsMissing(MatchCase) AndAlso CBool(MatchCase) Then Throw New NotImplementedException("Sort with MatchCase:=True")
            Dim a As RangeArea = Area
            Sheet.CheckChange(a, XLSheetProtectionElements.None)
            If Sheet.IsProtected AndAlso Not Sheet.ProtectionUIOnly AndAlso Not Sheet.Allows(XLSheetProtectionElements.Sort) Then Sheet.CheckAlways()
            Dim byRows As Boolean = Orientation = XlSortOrientation.xlSortColumns
            Dim first As Integer = If(byRows, a.Row1, a.Col1) + If(Header = XlYesNoGuess.xlYes, 1, 0)
            Dim last As Integer = If(byRows, a.Row2, a.Col2)
            If last <= first Then Return Nothing
            Dim keys As New List(Of Integer), orders As New List(Of Boolean)
            For Each k As Tuple(Of Object, XlSortOrder) In {Tuple.Create(Key1, Order1), Tuple.Create(Key2, Order2), Tuple.Create(Key3, Order3)}
                If IsMissing(k.Item1) Then Continue For
                Dim keyArea As RangeArea = If(TypeOf k.Item1 Is String, Sheet.Range(k.Item1).Area, CType(k.Item1, Range).Area)
                keys.Add(If(byRows, keyArea.Col1, keyArea.Row1))
                orders.Add(k.Item2 = XlSortOrder.xlDescending)
            Next
            If keys.Count = 0 Then Throw XlFailure("Sort method of Range class failed")
            Dim values As New Dictionary(Of Integer, Object())
            For line As Integer = first To last
                Dim l As Integer = line
                values(line) = keys.Select(Function(p) ExcelValue(If(byRows, XL.Cell(l, p), XL.Cell(p, l)))).ToArray()
            Next
            Dim order As List(Of Integer) = Enumerable.Range(first, last - first + 1).OrderBy(Function(l) l, New LineComparer(values, orders)).ToList()
            MoveLines(order, first, If(byRows, a.Col1, a.Row1), If(byRows, a.Col2, a.Row2), byRows)
            Return Nothing
        End Function

        Private Class LineComparer
            Implements IComparer(Of Integer)
            Private ReadOnly _values As Dictionary(Of Integer, Object()), _descending As List(Of Boolean)
            Public Sub New(values As Dictionary(Of Integer, Object()), descending As List(Of Boolean))
                _values = values : _descending = descending
            End Sub
            Public Function Compare(x As Integer, y As Integer) As Integer Implements IComparer(Of Integer).Compare
                For k As Integer = 0 To _descending.Count - 1
                    Dim c As Integer = CompareForSort(_values(x)(k), _values(y)(k), _descending(k))
                    If c <> 0 Then Return c
                Next
                Return 0
            End Function
        End Class

        ''' <summary>Excel's sort order of two cell values (as Value returns them).</summary>
        Friend Shared Function CompareForSort(x As Object, y As Object, descending As Boolean) As Integer
            If x Is Nothing OrElse y Is Nothing Then Return If(x Is Nothing, 1, 0) - If(y Is Nothing, 1, 0)
            Dim rx As Integer = SortRank(x), ry As Integer = SortRank(y)
            Dim c As Integer
            If rx <> ry Then
                c = rx.CompareTo(ry)
            ElseIf rx = 0 Then
                c = ToNumber(x).CompareTo(ToNumber(y))
            ElseIf rx = 1 Then
                c = String.Compare(CStr(x), CStr(y), StringComparison.InvariantCultureIgnoreCase)
            Else
                c = CInt(Math.Sign(Convert.ToDouble(x) - Convert.ToDouble(y)))
            End If
            Return If(descending, -c, c)
        End Function
        Private Shared Function SortRank(v As Object) As Integer
            If TypeOf v Is String Then Return 1
            If TypeOf v Is Boolean Then Return 2
            If TypeOf v Is Integer Then Return 3   ' error codes
            Return 0
        End Function
        Private Shared Function ToNumber(v As Object) As Double
            If TypeOf v Is DateTime Then Return CDate(v).ToOADate()
            Return Convert.ToDouble(v)
        End Function

        Friend Function XLRange(a As RangeArea) As IXLRange
            Return XL.Range(a.Row1, a.Col1, a.Row2, a.Col2)
        End Function

        ''' <summary>The style to change for an area: the sheet's, whole rows', whole columns' or the cells'.</summary>
        Friend Function StyleOf(a As RangeArea) As IXLStyle
            If a.FullRows AndAlso a.FullColumns Then Return XL.Style
            If a.FullRows Then Return XL.Rows(a.Row1, a.Row2).Style
            If a.FullColumns Then Return XL.Columns(a.Col1, a.Col2).Style
            Return XLRange(a).Style
        End Function

    End Class

    Public Class Borders
        Private ReadOnly _range As Range
        Friend Sub New(range As Range)
            _range = range
        End Sub
        ''' <summary>All edges and inside lines of the range: xlContinuous (thin), xlLineStyleNone.</summary>
        Public WriteOnly Property LineStyle As Object
            Set(value As Object)
                Dim style As XLBorderStyleValues
                Select Case CInt(value)
                    Case XlLineStyle.xlContinuous : style = XLBorderStyleValues.Thin
                    Case -4142 : style = XLBorderStyleValues.None
                    ' This stub handles only xlContinuous and none and throws for other styles
                    ' such as xlDash or xlDot, unlike Excel, which draws them all.
                    Case Else : Throw New NotImplementedException("LineStyle " & CInt(value))
                End Select
                For Each a As RangeArea In _range.Areas
                    _range.Sheet.CheckChange(a, XLSheetProtectionElements.FormatCells)
                    Dim s As IXLStyle = _range.StyleOf(a)
                    s.Border.OutsideBorder = style
                    s.Border.InsideBorder = style
                Next
            End Set
        End Property
    End Class
    ''' <summary>A range's fill, or the fill of a conditional format.</summary>
    Public Class Interior
        Private ReadOnly _range As Range
        Private ReadOnly _conditions As List(Of IXLConditionalFormat)
        Friend Sub New(range As Range)
            _range = range
        End Sub
        Friend Sub New(conditions As List(Of IXLConditionalFormat))
            _conditions = conditions
        End Sub
        ''' <summary>A System.Drawing.Color or an OLE colour number.</summary>
        Public WriteOnly Property Color As Object
            Set(value As Object)
                Dim c As XLColor = ToXLColor(value)
                If _range IsNot Nothing Then
                    For Each a As RangeArea In _range.Areas
                        _range.Sheet.CheckChange(a, XLSheetProtectionElements.FormatCells)
                        _range.StyleOf(a).Fill.BackgroundColor = c
                    Next
                Else
                    For Each cf As IXLConditionalFormat In _conditions
                        cf.Style.Fill.BackgroundColor = c
                    Next
                End If
            End Set
        End Property
        ''' <summary>
        ''' These two properties only store what is set; nothing reaches the ClosedXML fill, unlike
        ''' Excel, where both change the displayed pattern and shade.
        ''' </summary>
        Public Property PatternColorIndex As Object   ' LATE (via FormatCondition.Interior)
        Public Property TintAndShade As Object   ' LATE (via FormatCondition.Interior)
    End Class
    Public Class Font
        Private ReadOnly _range As Range
        Friend Sub New(range As Range)
            _range = range
        End Sub
        Public WriteOnly Property Bold As Object
            Set(value As Object)
                For Each a As RangeArea In _range.Areas
                    _range.Sheet.CheckChange(a, XLSheetProtectionElements.FormatCells)
                    _range.StyleOf(a).Font.Bold = CBool(value)
                Next
            End Set
        End Property
        Public WriteOnly Property Size As Object
            Set(value As Object)
                For Each a As RangeArea In _range.Areas
                    _range.Sheet.CheckChange(a, XLSheetProtectionElements.FormatCells)
                    _range.StyleOf(a).Font.FontSize = CDbl(value)
                Next
            End Set
        End Property
    End Class
    ''' <summary>A cell-value rule added by FormatConditions.Add, kept in the sheet's ClosedXML conditional formats
    ''' (one per area of the range).</summary>
    Public Class FormatCondition
        Friend ReadOnly Conditions As List(Of IXLConditionalFormat)
        Private ReadOnly _interior As Interior
        Friend Sub New(conditions As List(Of IXLConditionalFormat))
            Me.Conditions = conditions
            _interior = New Interior(conditions)
        End Sub
        Public ReadOnly Property Interior As Interior
            Get
                Return _interior
            End Get
        End Property
        Public WriteOnly Property StopIfTrue As Boolean
            Set(value As Boolean)
                For Each cf As IXLConditionalFormat In Conditions
                    cf.SetStopIfTrue(value)
                Next
            End Set
        End Property
    End Class
    Public Class FormatConditions
        Private ReadOnly _range As Range
        Friend Sub New(range As Range)
            _range = range
        End Sub
        ''' <summary>The xlCellValue / xlLess rule the add-in adds.</summary>
        Public Function Add(Type As XlFormatConditionType, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing, Optional [String] As Object = Nothing, Optional TextOperator As Object = Nothing, Optional DateOperator As Object = Nothing, Optional ScopeType As Object = Nothing) As Object
            ' This stub supports only xlCellValue with xlLess and throws for every other type or
            ' operator, unlike Excel, which adds them all.
            If Type <> XlFormatConditionType.xlCellValue Then Throw New NotImplementedException("FormatConditions.Add of type " & CInt(Type))
            If CInt([Operator]) <> XlFormatConditionOperator.xlLess Then Throw New NotImplementedException("FormatConditions.Add operator " & CInt([Operator]))
            Dim list As New List(Of IXLConditionalFormat)
            For Each a As RangeArea In _range.Areas
                _range.Sheet.CheckChange(a, XLSheetProtectionElements.FormatCells)
                Dim cf As IXLConditionalFormat = _range.XLRange(a).AddConditionalFormat()
                cf.WhenLessThan(FormulaOperand(Formula1))
                list.Add(cf)
            Next
            Return New FormatCondition(list)
        End Function
        Private Shared Function FormulaOperand(v As Object) As String
            If IsMissing(v) Then Return Nothing
            Dim s As String = CStr(v)
            Return If(s.StartsWith("=", StringComparison.Ordinal), s.Substring(1), s)
        End Function
    End Class

    ''' <summary>Conversions between Excel's values and ClosedXML's cells, shared by the stand-in's classes.</summary>
    Friend Module CellValues
        Friend Const MaxRows As Integer = 1048576
        Friend Const MaxCols As Integer = 16384
        ''' <summary>Areas up to this many cells are walked cell by cell; larger ones only within the used range.</summary>
        Friend Const SmallArea As Integer = 20000
        Private ReadOnly EnUS As CultureInfo = CultureInfo.GetCultureInfo("en-US")

        Friend Function IsMissing(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is System.Reflection.Missing
        End Function
        Friend Function Flag(v As Object, defaultValue As Boolean) As Boolean
            Return If(IsMissing(v), defaultValue, CBool(v))
        End Function

        ''' <summary>Excel's run-time error 1004 / 0x800A03EC with Excel's message.</summary>
        Friend Function XlFailure(message As String) As COMException
            Return New COMException(message, &H800A03EC)
        End Function

        ''' <summary>Excel's Value for a ClosedXML value: Double, String, Boolean, DateTime, Nothing, or Int32 error code.</summary>
        Friend Function ToExcelValue(v As XLCellValue) As Object
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.Error : Return ErrorCode(v.GetError())
                Case XLDataType.DateTime : Return v.GetDateTime()
                Case Else : Return v.GetUnifiedNumber()
            End Select
        End Function

        ''' <summary>A cell's Value as Excel returns it (a formula is computed first).</summary>
        Friend Function ExcelValue(cell As IXLCell) As Object
            Return ToExcelValue(cell.Value)
        End Function

        Friend Function ErrorCode(e As XLError) As Integer
            Select Case e
                Case XLError.NullValue : Return -2146826288
                Case XLError.DivisionByZero : Return -2146826281
                Case XLError.IncompatibleValue : Return -2146826273
                Case XLError.CellReference : Return -2146826265
                Case XLError.NameNotRecognized : Return -2146826259
                Case XLError.NumberInvalid : Return -2146826252
                Case Else : Return -2146826246   ' #N/A
            End Select
        End Function

        ''' <summary>Range.Formula of one cell: "=" and the formula, a constant as text, an empty cell "".</summary>
        Friend Function FormulaText(cell As IXLCell) As String
            If cell.HasFormula Then Return "=" & cell.FormulaA1
            Dim v As XLCellValue = cell.Value
            Select Case v.Type
                Case XLDataType.Blank : Return ""
                Case XLDataType.Boolean : Return If(v.GetBoolean(), "TRUE", "FALSE")
                Case XLDataType.Number : Return v.GetNumber().ToString("G15", CultureInfo.InvariantCulture)
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.DateTime
                    Dim d As DateTime = v.GetDateTime()
                    Return d.ToString(If(d.TimeOfDay = TimeSpan.Zero, "M/d/yyyy", "M/d/yyyy H:mm:ss"), CultureInfo.InvariantCulture)
                Case Else : Return v.ToString(CultureInfo.InvariantCulture)
            End Select
        End Function

        ''' <summary>The cell's text as displayed (en-US), used where Excel compares displayed values.</summary>
        Friend Function ShownText(cell As IXLCell) As String
            Return cell.GetFormattedString(EnUS)
        End Function

        ''' <summary>Writes a value as Excel's Range.Value does: text is parsed as if typed (see WriteTyped).</summary>
        Friend Sub WriteCell(cell As IXLCell, value As Object)
            If TypeOf value Is Range Then value = CType(value, Range).Value
            If IsMissing(value) OrElse TypeOf value Is DBNull Then
                cell.Value = Blank.Value
                Return
            End If
            Select System.Type.GetTypeCode(value.GetType())
                Case TypeCode.String, TypeCode.Char : WriteTyped(cell, value.ToString())
                Case TypeCode.Boolean : cell.Value = CBool(value)
                Case TypeCode.DateTime : cell.Value = CDate(value)
                Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                    cell.Value = Convert.ToDouble(value)
                Case Else
                    Throw New NotImplementedException("Writing a value of type " & value.GetType().FullName)
            End Select
        End Sub

        Private ReadOnly NumberPattern As New Regex("^[+-]?(\d+\.?\d*|\.\d+)([eE][+-]?\d+)?$")
        Private ReadOnly ThousandsPattern As New Regex("^[+-]?\d{1,3}(,\d{3})+(\.\d*)?$")
        Private ReadOnly DateFormats As String() = {"yyyy-M-d", "yyyy/M/d", "M/d/yyyy", "M/d/yy", "d-MMM-yyyy", "d-MMM-yy", "d MMM yyyy", "MMM d, yyyy", "MMMM d, yyyy"}

        ''' <summary>Text as if typed into the cell: "" empties it, "=..." is a formula, a leading apostrophe keeps text,
        ''' numbers (also with thousands separators), TRUE/FALSE and dates are converted; anything else stays text.</summary>
        Friend Sub WriteTyped(cell As IXLCell, text As String)
            If text.Length = 0 Then cell.Value = Blank.Value : Return
            If text.Length > 1 AndAlso text(0) = "="c Then cell.FormulaA1 = text.Substring(1) : Return
            If text(0) = "'"c Then cell.Value = text.Substring(1) : Return
            Dim t As String = text.Trim()
            ' This stub recognises only plain and thousands-separated numbers, unlike Excel, which
            ' also converts typed text such as "50%" to 0.5 and currency amounts to numbers.
            If NumberPattern.IsMatch(t) Then cell.Value = Double.Parse(t, NumberStyles.Float, CultureInfo.InvariantCulture) : Return
            If ThousandsPattern.IsMatch(t) Then cell.Value = Double.Parse(t.Replace(",", ""), NumberStyles.Float, CultureInfo.InvariantCulture) : Return
            If String.Equals(t, "TRUE", StringComparison.OrdinalIgnoreCase) Then cell.Value = True : Return
            If String.Equals(t, "FALSE", StringComparison.OrdinalIgnoreCase) Then cell.Value = False : Return
            Dim d As DateTime
            ' This stub recognises only the listed date formats, unlike Excel, which also turns
            ' typed text such as "12:30" into a time and "1-Jan" into a date in the current year.
            If DateTime.TryParseExact(t, DateFormats, EnUS, DateTimeStyles.None, d) Then cell.Value = d : Return
            cell.Value = text
        End Sub

        ''' <summary>An A1 formula (without "=") written at (fromRow, fromCol) as it reads when copied to (toRow, toCol):
        ''' relative parts move, $ parts stay, sheet-qualified references alike; off the grid gives #REF!.</summary>
        Friend Function ShiftFormula(formula As String, fromRow As Integer, fromCol As Integer, toRow As Integer, toCol As Integer) As String
            If fromRow = toRow AndAlso fromCol = toCol Then Return formula
            Return FormulaConverter.ToA1(FormulaConverter.ToR1C1(formula, fromRow, fromCol), toRow, toCol)
        End Function

        Friend Function ColumnLetters(col As Integer) As String
            Dim s As String = ""
            While col > 0
                Dim m As Integer = (col - 1) Mod 26
                s = ChrW(65 + m) & s
                col = (col - 1) \ 26
            End While
            Return s
        End Function
        Friend Function ColumnNumber(letters As String) As Integer
            Dim n As Integer = 0
            For Each ch As Char In letters.ToUpperInvariant()
                n = n * 26 + (AscW(ch) - 64)
            Next
            Return n
        End Function

        Private ReadOnly CellRef As New Regex("^\$?([A-Za-z]{1,3})\$?(\d+)$")
        Private ReadOnly ColRef As New Regex("^\$?([A-Za-z]{1,3})$")
        Private ReadOnly RowRef As New Regex("^\$?(\d+)$")

        ''' <summary>Areas of an A1 address such as "L$2", "$A$2:$G$10", "A:A", "5:5" or "A1:B2,D4"; Nothing if it is none.</summary>
        Friend Function ParseAddress(text As String) As List(Of RangeArea)
            Dim result As New List(Of RangeArea)
            For Each part As String In text.Split(","c)
                Dim ends As String() = part.Trim().Split(":"c)
                If ends.Length > 2 Then Return Nothing
                Dim m1 As Match = CellRef.Match(ends(0)), m2 As Match = CellRef.Match(ends(ends.Length - 1))
                If m1.Success AndAlso m2.Success Then
                    result.Add(New RangeArea(CInt(m1.Groups(2).Value), ColumnNumber(m1.Groups(1).Value), CInt(m2.Groups(2).Value), ColumnNumber(m2.Groups(1).Value)))
                ElseIf ends.Length = 2 AndAlso ColRef.IsMatch(ends(0)) AndAlso ColRef.IsMatch(ends(1)) Then
                    result.Add(New RangeArea(1, ColumnNumber(ends(0).TrimStart("$"c)), MaxRows, ColumnNumber(ends(1).TrimStart("$"c))))
                ElseIf ends.Length = 2 AndAlso RowRef.IsMatch(ends(0)) AndAlso RowRef.IsMatch(ends(1)) Then
                    result.Add(New RangeArea(CInt(ends(0).TrimStart("$"c)), 1, CInt(ends(1).TrimStart("$"c)), MaxCols))
                Else
                    Return Nothing
                End If
                Dim a As RangeArea = result(result.Count - 1)
                If a.Row1 < 1 OrElse a.Col1 < 1 OrElse a.Row2 > MaxRows OrElse a.Col2 > MaxCols Then Return Nothing
            Next
            Return result
        End Function

        ''' <summary>A colour as the add-in passes it: System.Drawing.Color or an OLE number (BGR).</summary>
        Friend Function ToXLColor(value As Object) As XLColor
            If TypeOf value Is System.Drawing.Color Then Return XLColor.FromColor(CType(value, System.Drawing.Color))
            If IsNumeric(value) Then
                Dim ole As Integer = CInt(value)
                Return XLColor.FromArgb(ole And &HFF, (ole >> 8) And &HFF, (ole >> 16) And &HFF)
            End If
            Throw New InvalidCastException("Type mismatch: a colour is a System.Drawing.Color or a number.")
        End Function

        Private ReadOnly WildcardCache As New Dictionary(Of String, Regex)
        ''' <summary>Excel's wildcards: * any run, ? one character, ~ escapes; whole text, case-insensitive.</summary>
        Friend Function WildcardRegex(pattern As String) As Regex
            Dim rx As Regex = Nothing
            If WildcardCache.TryGetValue(pattern, rx) Then Return rx
            Dim sb As New Text.StringBuilder("^")
            Dim i As Integer = 0
            While i < pattern.Length
                Dim ch As Char = pattern(i)
                If ch = "~"c AndAlso i + 1 < pattern.Length Then
                    i += 1 : sb.Append(Regex.Escape(pattern(i).ToString()))
                ElseIf ch = "*"c Then
                    sb.Append(".*")
                ElseIf ch = "?"c Then
                    sb.Append(".")
                Else
                    sb.Append(Regex.Escape(ch.ToString()))
                End If
                i += 1
            End While
            sb.Append("$")
            rx = New Regex(sb.ToString(), RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant Or RegexOptions.Singleline)
            WildcardCache(pattern) = rx
            Return rx
        End Function

        ''' <summary>What a cell holds, taken before a paste, sort or shift rewrites cells.</summary>
        Friend Structure CellSnap
            Public Row As Integer
            Public Col As Integer
            Public Formula As String        ' A1 without "=", or Nothing for a constant
            Public Value As XLCellValue     ' the constant, or the formula's result when taken for a values paste
            Public Style As IXLStyle
        End Structure

        Friend Function Snap(cell As IXLCell, computed As Boolean) As CellSnap
            Dim s As New CellSnap With {.Row = cell.Address.RowNumber, .Col = cell.Address.ColumnNumber, .Style = cell.Style}
            If cell.HasFormula AndAlso Not computed Then
                s.Formula = cell.FormulaA1
            Else
                s.Value = cell.Value
            End If
            Return s
        End Function

        ''' <summary>Writes a snapshot to the cell at (row, col): xlPasteAll = contents and formats, xlPasteFormulas =
        ''' contents, xlPasteValues = values, xlPasteFormats = formats. Formulas are adjusted; empty empties.</summary>
        Friend Sub PutSnap(cell As IXLCell, s As CellSnap, row As Integer, col As Integer, paste As XlPasteType)
            If paste <> XlPasteType.xlPasteFormats Then
                If s.Formula IsNot Nothing Then
                    cell.FormulaA1 = ShiftFormula(s.Formula, s.Row, s.Col, row, col)
                ElseIf s.Value.IsBlank Then
                    cell.Value = Blank.Value
                ElseIf s.Value.IsDateTime AndAlso paste <> XlPasteType.xlPasteAll Then
                    cell.Value = s.Value.GetUnifiedNumber()
                Else
                    cell.Value = s.Value
                End If
            End If
            If paste = XlPasteType.xlPasteAll OrElse paste = XlPasteType.xlPasteFormats Then cell.Style = s.Style
        End Sub
    End Module

End Namespace
