' Stand-in for Excel's object model: ranges and cells.
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Worksheet
        Public ReadOnly Property Cells As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property AutoFilterMode As Boolean   ' LATE
        Public ReadOnly Property FilterMode As Boolean
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub ShowAllData()
            Throw New NotImplementedException()
        End Sub
        Public Sub Calculate()
            Throw New NotImplementedException()
        End Sub
        Public Sub Protect(Optional Password As Object = Nothing, Optional DrawingObjects As Object = Nothing, Optional Contents As Object = Nothing, Optional Scenarios As Object = Nothing, Optional UserInterfaceOnly As Object = Nothing, Optional AllowFormattingCells As Object = Nothing, Optional AllowFormattingColumns As Object = Nothing, Optional AllowFormattingRows As Object = Nothing, Optional AllowInsertingColumns As Object = Nothing, Optional AllowInsertingRows As Object = Nothing, Optional AllowInsertingHyperlinks As Object = Nothing, Optional AllowDeletingColumns As Object = Nothing, Optional AllowDeletingRows As Object = Nothing, Optional AllowSorting As Object = Nothing, Optional AllowFiltering As Object = Nothing, Optional AllowUsingPivotTables As Object = Nothing)
            Throw New NotImplementedException()
        End Sub
        Public Sub Unprotect(Optional Password As Object = Nothing)
            Throw New NotImplementedException()
        End Sub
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
    End Structure

    Partial Public Class Range
        Friend ReadOnly Sheet As Worksheet
        ''' <summary>The range's areas; most ranges have one. Rows, Value and Address read the first.</summary>
        Friend ReadOnly Areas As New List(Of RangeArea)

        Friend Sub New(sheet As Worksheet, r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.Sheet = sheet
            Areas.Add(New RangeArea(r1, c1, r2, c2))
        End Sub

        Friend ReadOnly Property Area As RangeArea
            Get
                Return Areas(0)
            End Get
        End Property
        ' PIA: both parameters optional; VB source requires one required parameter on a Default property.
        Default Public Property _Default(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Object)
            End Set
        End Property
        Public ReadOnly Property Cells As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Rows As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Columns As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property EntireColumn As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property EntireRow As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Throw New NotImplementedException()
            End Get
            Set(value As Object)
            End Set
        End Property
        Public Property Formula As Object
        Public Property Name As Object
        Public Property HorizontalAlignment As Object
        Public Property Locked As Object
        Public ReadOnly Property Address(Optional RowAbsolute As Object = Nothing, Optional ColumnAbsolute As Object = Nothing, Optional ReferenceStyle As XlReferenceStyle = XlReferenceStyle.xlA1, Optional External As Object = Nothing, Optional RelativeTo As Object = Nothing) As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Offset(Optional RowOffset As Object = Nothing, Optional ColumnOffset As Object = Nothing) As Range
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Borders As Borders
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Interior As Interior
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Font As Font
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FormatConditions As FormatConditions
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Hidden As Object
        Public Property VerticalAlignment As Object
        Public ReadOnly Property Count As Integer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property CountLarge As Object
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function AutoFit() As Object
            Throw New NotImplementedException()
        End Function
        Public Function [Select]() As Object
            Throw New NotImplementedException()
        End Function
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            Throw New NotImplementedException()
        End Function
        Public Sub RemoveDuplicates(Optional Columns As Object = Nothing, Optional Header As XlYesNoGuess = XlYesNoGuess.xlNo)
            Throw New NotImplementedException()
        End Sub
        Public Function ClearOutline() As Object
            Throw New NotImplementedException()
        End Function
        Public Function ClearNotes() As Object
            Throw New NotImplementedException()
        End Function
        Public Function ClearFormats() As Object
            Throw New NotImplementedException()
        End Function
        Public Function ClearComments() As Object
            Throw New NotImplementedException()
        End Function
        Public Function Calculate() As Object
            Throw New NotImplementedException()
        End Function
        Public Function Clear() As Object
            Throw New NotImplementedException()
        End Function
        Public Function Delete(Optional Shift As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function Copy(Optional Destination As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function PasteSpecial(Optional Paste As XlPasteType = XlPasteType.xlPasteAll, Optional Operation As XlPasteSpecialOperation = XlPasteSpecialOperation.xlPasteSpecialOperationNone, Optional SkipBlanks As Object = Nothing, Optional Transpose As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Sub Merge(Optional Across As Object = Nothing)
            Throw New NotImplementedException()
        End Sub
        Public Function AutoFilter(Optional Field As Object = Nothing, Optional Criteria1 As Object = Nothing, Optional [Operator] As XlAutoFilterOperator = XlAutoFilterOperator.xlAnd, Optional Criteria2 As Object = Nothing, Optional VisibleDropDown As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
        Public Function Sort(Optional Key1 As Object = Nothing, Optional Order1 As XlSortOrder = XlSortOrder.xlAscending, Optional Key2 As Object = Nothing, Optional Type As Object = Nothing, Optional Order2 As XlSortOrder = XlSortOrder.xlAscending, Optional Key3 As Object = Nothing, Optional Order3 As XlSortOrder = XlSortOrder.xlAscending, Optional Header As XlYesNoGuess = XlYesNoGuess.xlNo, Optional OrderCustom As Object = Nothing, Optional MatchCase As Object = Nothing, Optional Orientation As XlSortOrientation = XlSortOrientation.xlSortRows, Optional SortMethod As XlSortMethod = XlSortMethod.xlPinYin, Optional DataOption1 As Integer = 0, Optional DataOption2 As Integer = 0, Optional DataOption3 As Integer = 0) As Object
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class Borders
        Public Property LineStyle As Object
    End Class
    Public Class Interior
        Public Property Color As Object
        Public Property PatternColorIndex As Object   ' LATE (via FormatCondition.Interior)
        Public Property TintAndShade As Object   ' LATE (via FormatCondition.Interior)
    End Class
    Public Class Font
        Public Property Bold As Object
        Public Property Size As Object
    End Class
    ' Returned (as Object) by FormatConditions.Add; all members LATE.
    Public Class FormatCondition
        Public ReadOnly Property Interior As Interior
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property StopIfTrue As Boolean
    End Class
    Public Class FormatConditions
        Public Function Add(Type As XlFormatConditionType, Optional [Operator] As Object = Nothing, Optional Formula1 As Object = Nothing, Optional Formula2 As Object = Nothing, Optional [String] As Object = Nothing, Optional TextOperator As Object = Nothing, Optional DateOperator As Object = Nothing, Optional ScopeType As Object = Nothing) As Object
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
