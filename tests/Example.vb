' The worked example of the jobs map, typed in the way a user would: the file built by the add-in's own
' job, then master data written into its cells.
Imports Microsoft.Office.Interop.Excel

Public Module Example

    ''' <summary>Builds the rolling-plan file from the ribbon (answering OK) and leaves Main.RollingPlan active.</summary>
    Public Function BuildFile(s As Session) As Session
        s.Answering("OK").Press("AdxRibbonButtonBuildRolPlanFile")
        Return s
    End Function

    ''' <summary>Basic.WorkCentersAndSkus: WC1 makes 1001 and 1002, WC2 makes 1003.</summary>
    Public Sub TypeWorkCentersAndSkus(s As Session)
        Dim ws As Worksheet = s.Sheet("Basic.WorkCentersAndSkus")
        Dim rows As Object(,) = {{"WC1", 1001, "Widget A", 100, 0.8, 1, 50},
                                 {"WC1", 1002, "Widget B", 50, 1, 1, 20},
                                 {"WC2", 1003, "Widget C", 200, 0.9, 1, 100}}
        TypeRows(ws, 3, rows)
    End Sub

    ''' <summary>The example's file and master data (work-centre time WC1 1.5, or as given, and WC2 1.0 a month, demand,
    ''' stock constraints as Calculate Stocks fills them, open stocks, params and their limits), then the plan grid
    ''' built from the ribbon: Month / 2025 / 1 / 4 buckets; other Basic.WorkCentersAndSkus rows if given.
    ''' Returns Main.RollingPlan, left active.</summary>
    Public Function BuildExamplePlan(s As Session, Optional wc1Capacity As Double = 1.5, Optional workCentersAndSkus As Object(,) = Nothing) As Worksheet
        BuildFile(s)
        If workCentersAndSkus Is Nothing Then TypeWorkCentersAndSkus(s) Else TypeRows(s.Sheet("Basic.WorkCentersAndSkus"), 3, workCentersAndSkus)
        TypeDemand(s)
        Dim months As String() = {"2025-M01", "2025-M02", "2025-M03", "2025-M04"}
        For m As Integer = 0 To 3
            TypeRows(s.Sheet("Basic.WorkCentersConstraints"), 3 + 2 * m, {{months(m), "WC1", wc1Capacity}, {months(m), "WC2", 1.0}})
            TypeRows(s.Sheet("Basic.ParamConstraints"), 3 + m, {{months(m), 1000}})
        Next
        ' Stock constraint = coefficient 0.5 x next month's demand; the last month has none.
        Dim stockTargets As Integer() = {45, 20, 75, 50, 20, 75, 35, 20, 75}
        For i As Integer = 0 To stockTargets.Length - 1
            s.Sheet("Basic.Demand").Cells(3 + i, 6) = stockTargets(i)
        Next
        TypeRows(s.Sheet("Basic.OpenStocks"), 3, {{"2025-M01", 1001, "Widget A", 30}, {"2025-M01", 1002, "Widget B", 10}, {"2025-M01", 1003, "Widget C", 0}})
        TypeRows(s.Sheet("Basic.Param"), 3, {{"2025-M01", 1001, "Widget A", 2}, {"2025-M01", 1002, "Widget B", 5}, {"2025-M01", 1003, "Widget C", 1}})
        s.Activate("Main.RollingPlan")
        s.Answering("OK").Filling(Buckets(3, "2025", "1", "4")).Press("AdxRibbonButtonBuildRolPlanTemp")
        Return s.Sheet("Main.RollingPlan")
    End Function

    ''' <summary>Planned quantities of the example plan typed into Main.RollingPlan: 2025-M01 (F) 50, 30, 150 and
    ''' 2025-M02 (H) 90, 40, 150 for 1001, 1002 (rows 6, 7) and 1003 (row 9).</summary>
    Public Sub TypeExampleQuantities(ws As Worksheet)
        For Each q As Integer() In {New Integer() {6, 50, 90}, New Integer() {7, 30, 40}, New Integer() {9, 150, 150}}
            ws.Cells(q(0), 6) = q(1)
            ws.Cells(q(0), 8) = q(2)
        Next
    End Sub

    Public Sub TypeRows(ws As Worksheet, firstRow As Integer, rows As Object(,))
        For r As Integer = 0 To rows.GetUpperBound(0)
            For c As Integer = 0 To rows.GetUpperBound(1)
                ws.Cells(firstRow + r, c + 1) = rows(r, c)
            Next
        Next
    End Sub

    ''' <summary>Fills UserFormBuildRollingPlan: bucket type (index in Year, Half Year, Quarter, Month, Week, Day),
    ''' first year and period, number of buckets and, where the sheet has one, the default value; then OK.</summary>
    Public Function Buckets(bucketType As Integer, year As String, first As String, count As String, Optional defaultValue As String = Nothing) As Action(Of Form)
        Return Sub(dialog)
                   Session.Find(Of ComboBox)(dialog, "ComboBoxTimeBucket").SelectedIndex = bucketType
                   Session.Find(Of TextBox)(dialog, "TextBoxYearFrom").Text = year
                   Session.Find(Of TextBox)(dialog, "TextBoxVarFrom").Text = first
                   Session.Find(Of TextBox)(dialog, "TextBoxNumberOfBuckets").Text = count
                   If defaultValue IsNot Nothing Then Session.Find(Of TextBox)(dialog, "TextBoxDefaultValue").Text = defaultValue
                   Session.Find(Of Button)(dialog, "OK_Button").PerformClick()
               End Sub
    End Function

    ''' <summary>Basic.Demand typed as in the worked example: 2025-M01…M04 × 1001-1003, coefficient 0.5;
    ''' quantities 1001: 80, 90, 100, 70; 1002: 40 each; 1003: 150 each.</summary>
    Public Sub TypeDemand(s As Session)
        Dim qtty As Integer()() = {New Integer() {80, 40, 150}, New Integer() {90, 40, 150}, New Integer() {100, 40, 150}, New Integer() {70, 40, 150}}
        Dim skus As Object(,) = {{1001, "Widget A"}, {1002, "Widget B"}, {1003, "Widget C"}}
        Dim rows(11, 4) As Object
        For m As Integer = 0 To 3
            For k As Integer = 0 To 2
                Dim r As Integer = m * 3 + k
                rows(r, 0) = "2025-M0" & (m + 1) : rows(r, 1) = skus(k, 0) : rows(r, 2) = skus(k, 1)
                rows(r, 3) = qtty(m)(k) : rows(r, 4) = 0.5
            Next
        Next
        TypeRows(s.Sheet("Basic.Demand"), 3, rows)
    End Sub

    Public Function Value(ws As Worksheet, row As Integer, col As Integer) As Object
        Return CType(ws.Cells(row, col), Range).Value
    End Function

    ' The values of the first count cells of a row.
    Public Function RowValues(ws As Worksheet, row As Integer, count As Integer) As Object()
        Return Enumerable.Range(1, count).Select(Function(c) Value(ws, row, c)).ToArray()
    End Function

End Module
