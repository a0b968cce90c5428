' Stand-in for Excel's object model: pivot caches and pivot tables, computed from their source data.
' A cache snapshots its source when it is added (first row = field names). A table lays out its output in the
' classic tabular layout (page fields above, a caption row, a header row of field names and column items, one row
' per row-field combination with outer labels only on the first row of their group, the Grand Total row) and writes
' it to its sheet with ClosedXML each time its layout changes, until Cells.Delete / Cells.Clear removes it.
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    ''' <summary>What Workbook.PivotCaches() returns.</summary>
    Public Class PivotCaches
        Private ReadOnly _wb As Workbook

        Friend Sub New(wb As Workbook)
            _wb = wb
        End Sub

        ''' <summary>SourceData: the name of a workbook range (e.g. "rngChache") or a Range.</summary>
        Public Function Add(SourceType As XlPivotTableSourceType, Optional SourceData As Object = Nothing) As PivotCache
            If SourceType <> XlPivotTableSourceType.xlDatabase Then Throw PivotSupport.ExcelError("The PivotTable source type is not supported.")
            Dim src As Range = PivotSupport.ResolveRange(_wb, SourceData)
            If src Is Nothing Then Throw PivotSupport.ExcelError("Reference isn't valid.")
            Return New PivotCache(_wb, src)
        End Function
    End Class

    Public Class PivotCache
        Friend ReadOnly Book As Workbook
        ''' <summary>Field names, taken verbatim from the source's first row.</summary>
        Friend ReadOnly FieldNames As New List(Of String)
        ''' <summary>One array per source row below the header: Double, String, Boolean, Date or Nothing.</summary>
        Friend ReadOnly Records As New List(Of Object())
        ''' <summary>Per field: its items in ascending order.</summary>
        Friend ReadOnly Items As New List(Of List(Of PivotItemValue))
        ''' <summary>Per field, per record: the position of the record's item in Items(field).</summary>
        Friend ReadOnly ItemOf As New List(Of Integer())

        Friend Sub New(wb As Workbook, source As Range)
            Book = wb
            Dim a As RangeArea = source.Area
            Dim xs As IXLWorksheet = source.Sheet.XL
            For c As Integer = a.Col1 To a.Col2
                Dim v As Object = PivotSupport.CellValue(xs.Cell(a.Row1, c))
                Dim name As String = If(v Is Nothing, "", If(TypeOf v Is Double, CDbl(v).ToString(Globalization.CultureInfo.CurrentCulture), CStr(v)))
                If name.Length = 0 Then Throw PivotSupport.ExcelError("The PivotTable field name is not valid. To create a PivotTable report, you must use data that is organized as a list with labeled columns.")
                FieldNames.Add(name)
            Next
            For r As Integer = a.Row1 + 1 To a.Row2
                Dim rec(a.Col2 - a.Col1) As Object
                For c As Integer = a.Col1 To a.Col2
                    rec(c - a.Col1) = PivotSupport.CellValue(xs.Cell(r, c))
                Next
                Records.Add(rec)
            Next
            For f As Integer = 0 To FieldNames.Count - 1
                BuildItems(f)
            Next
        End Sub

        ''' <summary>Groups the field's values into items (text case-insensitively, the first casing met) and sorts them.</summary>
        Private Sub BuildItems(f As Integer)
            Dim found As New List(Of PivotItemValue)
            Dim byKey As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            Dim firstPos(Records.Count - 1) As Integer
            For i As Integer = 0 To Records.Count - 1
                Dim it As New PivotItemValue(Records(i)(f))
                Dim pos As Integer
                If Not byKey.TryGetValue(it.Key, pos) Then
                    pos = found.Count
                    byKey.Add(it.Key, pos)
                    found.Add(it)
                End If
                firstPos(i) = pos
            Next
            Dim order As List(Of Integer) = Enumerable.Range(0, found.Count).ToList()
            order.Sort(Function(x, y)
                           Dim d As Integer = PivotItemValue.Compare(found(x), found(y))
                           Return If(d <> 0, d, x.CompareTo(y))
                       End Function)
            Dim rank(found.Count - 1) As Integer
            Dim sorted As New List(Of PivotItemValue)
            For k As Integer = 0 To order.Count - 1
                rank(order(k)) = k
                sorted.Add(found(order(k)))
            Next
            Dim per(Records.Count - 1) As Integer
            For i As Integer = 0 To Records.Count - 1
                per(i) = rank(firstPos(i))
            Next
            Items.Add(sorted)
            ItemOf.Add(per)
        End Sub

        ''' <summary>Creates the table at TableDestination (a Range or the name of one); nothing is shown until fields are placed.</summary>
        Public Function CreatePivotTable(TableDestination As Object, Optional TableName As Object = Nothing, Optional ReadData As Object = Nothing, Optional DefaultVersion As Object = Nothing) As PivotTable
            Dim dest As Range = PivotSupport.ResolveRange(Book, TableDestination)
            If dest Is Nothing Then Throw PivotSupport.ExcelError("Reference isn't valid.")
            Dim name As String = CStr(TableName)
            Dim ws As Worksheet = dest.Sheet
            Dim r0 As Integer = dest.Area.Row1, c0 As Integer = dest.Area.Col1
            For Each t As PivotTable In ws.PivotTables
                If String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) Then Throw PivotSupport.ExcelError("A PivotTable report with that name already exists on the destination sheet.")
                If t.Covers(r0, c0) Then Throw PivotSupport.ExcelError("A PivotTable report cannot overlap another PivotTable report.")
            Next
            Dim pt As New PivotTable(Me, ws, r0, c0, name)
            ws.PivotTables.Add(pt)
            pt.Refresh()
            Return pt
        End Function
    End Class

    Public Class PivotTable
        Friend ReadOnly Cache As PivotCache
        Friend ReadOnly Sheet As Worksheet
        Friend ReadOnly Name As String
        Private ReadOnly _destRow As Integer
        Private ReadOnly _destCol As Integer
        Private ReadOnly _fields As New List(Of PivotField)
        Private ReadOnly _rowFields As New List(Of PivotField)
        Private ReadOnly _columnFields As New List(Of PivotField)
        Private ReadOnly _pageFields As New List(Of PivotField)
        Private _dataField As PivotField
        ''' <summary>The cells the current output occupies (to empty them when the layout changes).</summary>
        Private _written As New List(Of (Row As Integer, Col As Integer))

        Friend Sub New(cache As PivotCache, ws As Worksheet, row As Integer, col As Integer, tableName As String)
            Me.Cache = cache
            Sheet = ws
            Name = tableName
            _destRow = row
            _destCol = col
            For f As Integer = 0 To cache.FieldNames.Count - 1
                _fields.Add(New PivotField(Me, f, cache.FieldNames(f)))
            Next
        End Sub

        ''' <summary>With Index (a field name): that source field. Without: all source fields.</summary>
        Public Function PivotFields(Optional Index As Object = Nothing) As Object
            If PivotSupport.IsOmitted(Index) Then Return New PivotFields(_fields)
            Dim f As PivotField = _fields.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            If f IsNot Nothing Then Return f
            Throw PivotSupport.ExcelError("Unable to get the PivotFields property of the PivotTable class")
        End Function

        ''' <summary>The stand-in always lays out the classic tabular form that the add-in asks for.</summary>
        Public Sub RowAxisLayout(RowLayout As XlLayoutRowType)
        End Sub
        Public Property InGridDropZones As Boolean
        Public Property EnableFieldList As Boolean = True

        ''' <summary>Removes every field from the layout.</summary>
        Public Sub ClearTable()
            _rowFields.Clear()
            _columnFields.Clear()
            _pageFields.Clear()
            If _dataField IsNot Nothing Then _dataField.IsData = False
            _dataField = Nothing
            Refresh()
        End Sub

        Private Function AxisList(o As XlPivotFieldOrientation) As List(Of PivotField)
            Select Case o
                Case XlPivotFieldOrientation.xlRowField : Return _rowFields
                Case XlPivotFieldOrientation.xlColumnField : Return _columnFields
                Case XlPivotFieldOrientation.xlPageField : Return _pageFields
            End Select
            Return Nothing
        End Function

        Friend Function AxisOf(f As PivotField) As XlPivotFieldOrientation
            If _rowFields.Contains(f) Then Return XlPivotFieldOrientation.xlRowField
            If _columnFields.Contains(f) Then Return XlPivotFieldOrientation.xlColumnField
            If _pageFields.Contains(f) Then Return XlPivotFieldOrientation.xlPageField
            If f.IsData Then Return XlPivotFieldOrientation.xlDataField
            Return XlPivotFieldOrientation.xlHidden
        End Function

        ''' <summary>Row/column/page: places or moves the field (appended to that area). Data: adds a data field and
        ''' leaves the field where it is.</summary>
        Friend Sub SetOrientation(f As PivotField, o As XlPivotFieldOrientation)
            Select Case o
                Case XlPivotFieldOrientation.xlRowField, XlPivotFieldOrientation.xlColumnField, XlPivotFieldOrientation.xlPageField
                    Dim target As List(Of PivotField) = AxisList(o)
                    If Not target.Contains(f) Then
                        If o = XlPivotFieldOrientation.xlColumnField AndAlso _columnFields.Count > 0 Then
                            Throw New NotSupportedException("The pivot-table stand-in lays out at most one column field.")
                        End If
                        _rowFields.Remove(f) : _columnFields.Remove(f) : _pageFields.Remove(f)
                        target.Add(f)
                    End If
                Case XlPivotFieldOrientation.xlDataField
                    If _dataField IsNot Nothing Then Throw New NotSupportedException("The pivot-table stand-in lays out one data field.")
                    f.IsData = True
                    f.DataFunction = DefaultFunction(f)
                    _dataField = f
                Case XlPivotFieldOrientation.xlHidden
                    _rowFields.Remove(f) : _columnFields.Remove(f) : _pageFields.Remove(f)
                    If _dataField Is f Then
                        f.IsData = False
                        _dataField = Nothing
                    End If
                Case Else
                    Throw PivotSupport.ExcelError("Unable to set the Orientation property of the PivotField class")
            End Select
            Refresh()
        End Sub

        ''' <summary>Excel's default summary: Sum when every value of the field is a number, otherwise Count.</summary>
        Private Function DefaultFunction(f As PivotField) As XlConsolidationFunction
            For Each rec As Object() In Cache.Records
                Dim v As Object = rec(f.SourceIndex)
                If Not (TypeOf v Is Double OrElse TypeOf v Is Date) Then Return XlConsolidationFunction.xlCount
            Next
            Return XlConsolidationFunction.xlSum
        End Function

        Friend Function PositionOf(f As PivotField) As Integer
            Dim o As XlPivotFieldOrientation = AxisOf(f)
            Dim list As List(Of PivotField) = AxisList(o)
            If list IsNot Nothing Then Return list.IndexOf(f) + 1
            If o = XlPivotFieldOrientation.xlDataField Then Return 1
            Throw PivotSupport.ExcelError("Unable to get the Position property of the PivotField class")
        End Function

        Friend Sub SetPosition(f As PivotField, pos As Integer)
            Dim list As List(Of PivotField) = AxisList(AxisOf(f))
            If list Is Nothing Then
                If f.IsData AndAlso pos = 1 Then Return
                Throw PivotSupport.ExcelError("Unable to set the Position property of the PivotField class")
            End If
            If pos < 1 OrElse pos > list.Count Then Throw PivotSupport.ExcelError("Unable to set the Position property of the PivotField class")
            list.Remove(f)
            list.Insert(pos - 1, f)
            Refresh()
        End Sub

        ''' <summary>True if the cell lies in the table's current output (its destination cell included).</summary>
        Friend Function Covers(row As Integer, col As Integer) As Boolean
            Dim r1 As Integer = _destRow, r2 As Integer = _destRow, c1 As Integer = _destCol, c2 As Integer = _destCol
            For Each rc In _written
                r1 = Math.Min(r1, rc.Row) : r2 = Math.Max(r2, rc.Row)
                c1 = Math.Min(c1, rc.Col) : c2 = Math.Max(c2, rc.Col)
            Next
            Return row >= r1 AndAlso row <= r2 AndAlso col >= c1 AndAlso col <= c2
        End Function

        ''' <summary>Rewrites the output on the sheet: cells of the old layout that the new one does not use are emptied.
        ''' A table the sheet no longer holds (Cells.Delete / Cells.Clear) writes nothing.</summary>
        Friend Sub Refresh()
            If Not Sheet.PivotTables.Contains(Me) Then Return
            Dim cells As Dictionary(Of (Row As Integer, Col As Integer), Object) = Layout()
            Dim xs As IXLWorksheet = Sheet.XL
            For Each rc In _written
                If Not cells.ContainsKey(rc) Then xs.Cell(rc.Row, rc.Col).Value = Blank.Value
            Next
            For Each kv In cells
                Dim cell As IXLCell = xs.Cell(kv.Key.Row, kv.Key.Col)
                Dim v As Object = kv.Value
                If TypeOf v Is Double Then
                    cell.Value = CDbl(v)
                ElseIf TypeOf v Is Date Then
                    cell.Value = CDate(v)
                ElseIf TypeOf v Is Boolean Then
                    cell.Value = CBool(v)
                Else
                    cell.Value = CStr(v)
                End If
            Next
            _written = cells.Keys.ToList()
        End Sub

        ''' <summary>The classic tabular layout of the current fields: cell → value (empty cells are absent).</summary>
        Private Function Layout() As Dictionary(Of (Row As Integer, Col As Integer), Object)
            Dim out As New Dictionary(Of (Row As Integer, Col As Integer), Object)
            Dim put As Action(Of Integer, Integer, Object) = Sub(rr, cc, v)
                                                                 If v IsNot Nothing Then out((rr, cc)) = v
                                                             End Sub
            Dim nRec As Integer = Cache.Records.Count
            Dim p As Integer = _pageFields.Count, r As Integer = _rowFields.Count, c As Integer = _columnFields.Count
            Dim data As PivotField = _dataField
            ' Page fields sit above the body with one blank row between; the body moves down if they have no room.
            Dim r0 As Integer = If(p > 0, Math.Max(_destRow, p + 2), _destRow), c0 As Integer = _destCol
            For k As Integer = 1 To p
                put(r0 - p - 2 + k, c0, _pageFields(k - 1).Name)
                put(r0 - p - 2 + k, c0 + 1, "(All)")
            Next
            If r = 0 AndAlso c = 0 AndAlso data Is Nothing Then Return out

            ' Leaf rows: the row-field item combinations that occur, in ascending order.
            Dim leafOf(nRec - 1) As Integer
            Dim leaves As New List(Of Integer())
            Dim leafIndex As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For i As Integer = 0 To nRec - 1
                Dim key(r - 1) As Integer
                For k As Integer = 0 To r - 1
                    key(k) = Cache.ItemOf(_rowFields(k).SourceIndex)(i)
                Next
                Dim ks As String = String.Join(",", key)
                If Not leafIndex.ContainsKey(ks) Then
                    leafIndex.Add(ks, leaves.Count)
                    leaves.Add(key)
                End If
            Next
            leaves.Sort(Function(x, y)
                            For k As Integer = 0 To x.Length - 1
                                If x(k) <> y(k) Then Return x(k).CompareTo(y(k))
                            Next
                            Return 0
                        End Function)
            For li As Integer = 0 To leaves.Count - 1
                leafIndex(String.Join(",", leaves(li))) = li
            Next
            For i As Integer = 0 To nRec - 1
                Dim key(r - 1) As Integer
                For k As Integer = 0 To r - 1
                    key(k) = Cache.ItemOf(_rowFields(k).SourceIndex)(i)
                Next
                leafOf(i) = leafIndex(String.Join(",", key))
            Next
            Dim n As Integer = leaves.Count

            ' Column items that occur, in ascending order.
            Dim colItems As New List(Of Integer)
            Dim colPos() As Integer = Nothing
            If c = 1 Then
                Dim cf As Integer = _columnFields(0).SourceIndex
                colItems = Enumerable.Range(0, nRec).Select(Function(i) Cache.ItemOf(cf)(i)).Distinct().OrderBy(Function(x) x).ToList()
                ReDim colPos(Cache.Items(cf).Count - 1)
                For j As Integer = 0 To colItems.Count - 1
                    colPos(colItems(j)) = j
                Next
            End If
            Dim m As Integer = colItems.Count
            Dim rowLabel As Func(Of Integer, Integer, Object) = Function(li, k) Cache.Items(_rowFields(k).SourceIndex)(leaves(li)(k)).Display
            Dim colLabel As Func(Of Integer, Object) = Function(j) Cache.Items(_columnFields(0).SourceIndex)(colItems(j)).Display
            ' Is leaf li the first of its group at level k (0-based)?
            Dim groupStarts As Func(Of Integer, Integer, Boolean) = Function(li, k)
                                                                        If li = 0 Then Return True
                                                                        For q As Integer = 0 To k
                                                                            If leaves(li)(q) <> leaves(li - 1)(q) Then Return True
                                                                        Next
                                                                        Return False
                                                                    End Function
            Dim dc As Integer = c0 + r   ' first data (or column-item) column

            If data Is Nothing Then
                ' No data field: the field names and items, without values or totals.
                If c = 1 Then
                    put(r0, dc, _columnFields(0).Name)
                    For j As Integer = 0 To m - 1
                        put(r0 + 1, dc + j, colLabel(j))
                    Next
                End If
                For k As Integer = 0 To r - 1
                    put(r0 + 1, c0 + k, _rowFields(k).Name)
                Next
                If r > 0 Then
                    For li As Integer = 0 To n - 1
                        For k As Integer = 0 To r - 1
                            If k = r - 1 OrElse groupStarts(li, k) Then put(r0 + 2 + li, c0 + k, rowLabel(li, k))
                        Next
                    Next
                End If
                Return out
            End If

            ' Aggregates: acc(leaf, j) for column item j, acc(leaf, m) for the row's total.
            Dim fn As XlConsolidationFunction = data.DataFunction
            Dim acc(Math.Max(n, 1) - 1, m) As PivotAccumulator
            For li As Integer = 0 To Math.Max(n, 1) - 1
                For j As Integer = 0 To m
                    acc(li, j) = New PivotAccumulator()
                Next
            Next
            For i As Integer = 0 To nRec - 1
                Dim v As Object = Cache.Records(i)(data.SourceIndex)
                If c = 1 Then acc(leafOf(i), colPos(Cache.ItemOf(_columnFields(0).SourceIndex)(i))).Add(v)
                acc(leafOf(i), m).Add(v)
            Next
            Dim sumLeaves As Func(Of Integer, Integer, Integer, Object) = Function(first, last, j)
                                                                             Dim t As New PivotAccumulator()
                                                                             For li As Integer = first To last
                                                                                 t.Merge(acc(li, j))
                                                                             Next
                                                                             Return t.Result(fn)
                                                                         End Function
            Dim caption As String = If(fn = XlConsolidationFunction.xlSum, "Sum of ", If(fn = XlConsolidationFunction.xlMax, "Max of ", "Count of ")) & data.Name

            If r = 0 Then
                put(r0, c0, caption)
                If c = 0 Then
                    put(r0 + 1, c0, sumLeaves(0, n - 1, 0))
                Else
                    put(r0, c0 + 1, _columnFields(0).Name)
                    For j As Integer = 0 To m - 1
                        put(r0 + 1, c0 + 1 + j, colLabel(j))
                    Next
                    put(r0 + 1, c0 + 1 + m, "Grand Total")
                    put(r0 + 2, c0, "Total")
                    For j As Integer = 0 To m
                        put(r0 + 2, c0 + 1 + j, sumLeaves(0, n - 1, j))
                    Next
                End If
                Return out
            End If

            ' Caption row and header row.
            put(r0, c0, caption)
            If c = 1 Then put(r0, dc, _columnFields(0).Name)
            For k As Integer = 0 To r - 1
                put(r0 + 1, c0 + k, _rowFields(k).Name)
            Next
            If c = 1 Then
                For j As Integer = 0 To m - 1
                    put(r0 + 1, dc + j, colLabel(j))
                Next
                put(r0 + 1, dc + m, "Grand Total")
            Else
                put(r0 + 1, dc, "Total")
            End If
            ' The data columns of a row: the column items and the total (c=1), or the single value column (c=0).
            Dim firstJ As Integer = If(c = 1, 0, m)
            Dim row As Integer = r0 + 2
            Dim groupFirst(r - 1) As Integer
            For li As Integer = 0 To n - 1
                For k As Integer = 0 To r - 1
                    If groupStarts(li, k) Then groupFirst(k) = li
                    If k = r - 1 OrElse groupStarts(li, k) Then put(row, c0 + k, rowLabel(li, k))
                Next
                For j As Integer = firstJ To m
                    put(row, dc + j - firstJ, acc(li, j).Result(fn))
                Next
                row += 1
                ' Subtotal rows of the outer fields whose group ends here (innermost first).
                For k As Integer = r - 2 To 0 Step -1
                    If Not _rowFields(k).SubtotalsOn Then Continue For
                    If li < n - 1 AndAlso Not groupStarts(li + 1, k) Then Continue For
                    put(row, c0 + k, PivotSupport.DisplayText(rowLabel(li, k)) & " Total")
                    For j As Integer = firstJ To m
                        put(row, dc + j - firstJ, sumLeaves(groupFirst(k), li, j))
                    Next
                    row += 1
                Next
            Next
            put(row, c0, "Grand Total")
            For j As Integer = firstJ To m
                put(row, dc + j - firstJ, sumLeaves(0, n - 1, j))
            Next
            Return out
        End Function
    End Class

    ' What PivotTable.PivotFields() returns when called WITHOUT an index (PIA: Object -> PivotFields).
    ' Only iterated with For Each (late-bound IEnumerable), elements are PivotField: the source fields, no data fields.
    Public Class PivotFields
        Implements System.Collections.IEnumerable
        Private ReadOnly _fields As List(Of PivotField)

        Friend Sub New(fields As List(Of PivotField))
            _fields = fields
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _fields.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>A source field of a pivot table; PivotFields(name) returns the same object each time.</summary>
    Public Class PivotField
        Friend ReadOnly Table As PivotTable
        Friend ReadOnly SourceIndex As Integer
        Friend ReadOnly Name As String
        ''' <summary>True once the field has been added as the data field (it may also stay a row or column field).</summary>
        Friend IsData As Boolean
        Friend DataFunction As XlConsolidationFunction = XlConsolidationFunction.xlSum
        ''' <summary>Subtotals(1..12); (1) = Automatic, on by default.</summary>
        Private ReadOnly _subtotals(11) As Boolean

        Friend Sub New(table As PivotTable, index As Integer, fieldName As String)
            Me.Table = table
            SourceIndex = index
            Name = fieldName
            _subtotals(0) = True
        End Sub

        Friend ReadOnly Property SubtotalsOn As Boolean
            Get
                Return _subtotals.Any(Function(b) b)
            End Get
        End Property

        Public Property Orientation As XlPivotFieldOrientation   ' LATE
            Get
                Return Table.AxisOf(Me)
            End Get
            Set(value As XlPivotFieldOrientation)
                Table.SetOrientation(Me, value)
            End Set
        End Property

        Public Property Position As Object   ' LATE
            Get
                Return Table.PositionOf(Me)
            End Get
            Set(value As Object)
                Table.SetPosition(Me, CInt(value))
            End Set
        End Property

        ''' <summary>The summary function of the field's data field; a field that is not a data field refuses it.</summary>
        Public Property [Function] As XlConsolidationFunction   ' LATE
            Get
                Return DataFunction
            End Get
            Set(value As XlConsolidationFunction)
                If Not IsData Then Throw PivotSupport.ExcelError("Unable to set the Function property of the PivotField class")
                If value <> XlConsolidationFunction.xlCount AndAlso value <> XlConsolidationFunction.xlSum AndAlso value <> XlConsolidationFunction.xlMax Then
                    Throw New NotSupportedException("The pivot-table stand-in computes Count, Sum and Max only.")
                End If
                DataFunction = value
                Table.Refresh()
            End Set
        End Property

        Public Property Subtotals(Optional Index As Object = Nothing) As Object
            Get
                If PivotSupport.IsOmitted(Index) Then Return _subtotals.Cast(Of Object)().ToArray()
                Return _subtotals(SubtotalIndex(Index))
            End Get
            Set(value As Object)
                If PivotSupport.IsOmitted(Index) Then
                    Dim vals As Object() = CType(value, IEnumerable).Cast(Of Object)().ToArray()
                    For i As Integer = 0 To 11
                        _subtotals(i) = i < vals.Length AndAlso CBool(vals(i))
                    Next
                Else
                    Dim i As Integer = SubtotalIndex(Index)
                    Dim b As Boolean = CBool(value)
                    If b AndAlso i = 0 Then
                        Array.Clear(_subtotals, 0, 12)
                    ElseIf b Then
                        _subtotals(0) = False
                    End If
                    _subtotals(i) = b
                End If
                Table.Refresh()
            End Set
        End Property

        Private Shared Function SubtotalIndex(index As Object) As Integer
            Dim i As Integer = CInt(index)
            If i < 1 OrElse i > 12 Then Throw PivotSupport.ExcelError("Unable to set the Subtotals property of the PivotField class")
            Return i - 1
        End Function
    End Class

    ''' <summary>An item of a cache field: its sort rank and display value ("(blank)" for empty cells).</summary>
    Friend Class PivotItemValue
        ''' <summary>0 number or date, 1 text, 2 logical, 3 blank.</summary>
        Friend ReadOnly Rank As Integer
        Friend ReadOnly Num As Double
        Friend ReadOnly Text As String
        Friend ReadOnly Display As Object
        Friend ReadOnly Key As String
        Private Shared ReadOnly TextOrder As Globalization.CompareInfo = Globalization.CultureInfo.InvariantCulture.CompareInfo

        Friend Sub New(v As Object)
            Display = v
            If v Is Nothing Then
                Rank = 3 : Display = "(blank)" : Key = "E"
            ElseIf TypeOf v Is Double Then
                Rank = 0 : Num = CDbl(v) : Key = "N" & Num.ToString("R", Globalization.CultureInfo.InvariantCulture)
            ElseIf TypeOf v Is Date Then
                Rank = 0 : Num = CDate(v).ToOADate() : Key = "D" & CDate(v).Ticks
            ElseIf TypeOf v Is Boolean Then
                Rank = 2 : Num = If(CBool(v), 1, 0) : Key = "B" & Num
            Else
                Rank = 1 : Text = CStr(v) : Key = "T" & Text.ToUpperInvariant()
            End If
        End Sub

        ''' <summary>Ascending: numbers by value, then text ignoring case, then FALSE/TRUE, then (blank).</summary>
        Friend Shared Function Compare(a As PivotItemValue, b As PivotItemValue) As Integer
            If a.Rank <> b.Rank Then Return a.Rank.CompareTo(b.Rank)
            If a.Rank = 1 Then
                Dim d As Integer = TextOrder.Compare(a.Text, b.Text, Globalization.CompareOptions.IgnoreCase)
                If d <> 0 Then Return d
                Return StringComparer.OrdinalIgnoreCase.Compare(a.Text, b.Text)
            End If
            Return a.Num.CompareTo(b.Num)
        End Function
    End Class

    ''' <summary>Count (non-empty values), Sum and Max (numbers) of the records falling in one cell of the output.</summary>
    Friend Class PivotAccumulator
        Private _count As Integer
        Private _sum As Double
        Private _max As Double?

        Friend Sub Add(v As Object)
            If v Is Nothing Then Return
            _count += 1
            If TypeOf v Is Double Then
                _sum += CDbl(v)
                _max = Math.Max(If(_max, CDbl(v)), CDbl(v))
            ElseIf TypeOf v Is Date Then
                _sum += CDate(v).ToOADate()
            End If
        End Sub

        Friend Sub Merge(o As PivotAccumulator)
            _count += o._count
            _sum += o._sum
            If o._max.HasValue Then _max = Math.Max(If(_max, o._max.Value), o._max.Value)
        End Sub

        ''' <summary>Nothing (an empty cell) when no record with a value falls here.</summary>
        Friend Function Result(fn As XlConsolidationFunction) As Object
            If _count = 0 Then Return Nothing
            If fn = XlConsolidationFunction.xlCount Then Return CDbl(_count)
            If fn = XlConsolidationFunction.xlMax Then Return If(_max, 0.0)
            Return _sum
        End Function
    End Class

    Friend Module PivotSupport
        ''' <summary>The error Excel raises for a refused call (0x800A03EC).</summary>
        Friend Function ExcelError(message As String) As Exception
            Return New COMException(message, &H800A03EC)
        End Function

        Friend Function IsOmitted(v As Object) As Boolean
            Return v Is Nothing OrElse TypeOf v Is System.Reflection.Missing
        End Function

        ''' <summary>A Range, or the name of a workbook range.</summary>
        Friend Function ResolveRange(wb As Workbook, v As Object) As Range
            If TypeOf v Is Range Then Return CType(v, Range)
            If TypeOf v Is String Then
                Dim s As String = CStr(v).Trim()
                If s.StartsWith("=") Then s = s.Substring(1)
                Dim found As Range = Nothing
                If wb.DefinedNames.TryGetValue(s, found) AndAlso found IsNot Nothing AndAlso found.Sheet IsNot Nothing AndAlso found.Areas.Count > 0 Then Return found
            End If
            Return Nothing
        End Function

        ''' <summary>A cell's value as Range.Value gives it: Double, String, Boolean, Date, or Nothing when empty.</summary>
        Friend Function CellValue(cell As IXLCell) As Object
            Dim v As XLCellValue
            Try
                v = cell.Value
            Catch ex As Exception
                v = cell.CachedValue
            End Try
            Select Case v.Type
                Case XLDataType.Blank : Return Nothing
                Case XLDataType.Boolean : Return v.GetBoolean()
                Case XLDataType.Number : Return v.GetNumber()
                Case XLDataType.Text : Return v.GetText()
                Case XLDataType.DateTime : Return v.GetDateTime()
                Case XLDataType.TimeSpan : Return v.GetTimeSpan().TotalDays
                Case Else : Return v.ToString()
            End Select
        End Function

        Friend Function DisplayText(v As Object) As String
            If TypeOf v Is Double Then Return CDbl(v).ToString(Globalization.CultureInfo.CurrentCulture)
            Return CStr(v)
        End Function
    End Module

End Namespace
