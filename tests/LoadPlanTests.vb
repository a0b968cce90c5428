Imports Microsoft.Office.Interop.Excel

Public Class LoadPlanTests

    <Fact>
    Public Sub LoadsTheSavedQuantitiesBackAsValues()
        Using s As New Session()
            s.BehindLicence()
            Dim ws As Worksheet = SavedExamplePlan(s)
            ' Empty arrays in Choose select nothing in either list, and the quantities blanked by
            ' SavedExamplePlan must come back from the saved plan.
            s.Answering("OK").Filling(Choose({}, {})).Press("AdxRibbonButtonLoadPlan")
            Assert.Equal({50.0, 30.0, 150.0, 90.0, 40.0, 150.0}, {Planned(ws, 6, 6), Planned(ws, 7, 6), Planned(ws, 9, 6), Planned(ws, 6, 8), Planned(ws, 7, 8), Planned(ws, 9, 8)})
            ' Row 6, column 10 reads as 0 through Planned, whether the cell is empty or holds
            ' zero.
            Assert.Equal(0.0, Planned(ws, 6, 10))
            ' A loaded quantity is written as a plain value, so its formula text is just "50",
            ' while the row 8 cell keeps its formula.
            Assert.Equal("50", CType(ws.Cells(6, 6), Range).Formula)
            Assert.Equal("=IFERROR((1-N8/O8)*100,0)", CType(ws.Cells(8, 6), Range).Formula)
            ' The expected value mirrors that formula: (1 - 1.225/1.5) * 100 is about 18.33, and
            ' both sides are rounded to 2 places.
            Assert.Equal(Math.Round((1 - 1.225 / 1.5) * 100, 2), Math.Round(CDbl(Value(ws, 8, 6)), 2))
        End Using
    End Sub

    <Fact>
    Public Sub LoadsOneWorkCentreInOneBucketAndLeavesTheRest()
        Using s As New Session()
            s.BehindLicence()
            Dim ws As Worksheet = SavedExamplePlan(s)
            ' Only WC2 in 2025-M02 is chosen, so only row 9, column 8 is restored; the other cells
            ' blanked before stay at 0.
            s.Answering("OK").Filling(Choose({"WC2"}, {"2025-M02"})).Press("AdxRibbonButtonLoadPlan")
            Assert.Equal(150.0, Planned(ws, 9, 8))
            Assert.Equal(0.0, Planned(ws, 9, 6))
            Assert.Equal(0.0, Planned(ws, 6, 8))
            Assert.Equal(0.0, Planned(ws, 7, 6))
        End Using
    End Sub

    <Fact>
    Public Sub LoadsWithANoteTypedInColumnBBelowThePlan()
        Using s As New Session()
            s.BehindLicence()
            Dim ws As Worksheet = SavedExamplePlan(s)
            ' A note in column B at row 13 lies below the plan rows, and the load must still fill
            ' the same cells.
            ws.Cells(13, 2) = "checked"
            s.Answering("OK").Filling(Choose({}, {})).Press("AdxRibbonButtonLoadPlan")
            Assert.Equal({50.0, 150.0, 90.0}, {Planned(ws, 6, 6), Planned(ws, 9, 6), Planned(ws, 6, 8)})
        End Using
    End Sub

    ' The example plan with quantities, saved, then its planned cells emptied by hand.
    Private Shared Function SavedExamplePlan(s As Session) As Worksheet
        Dim ws As Worksheet = BuildExamplePlan(s)
        TypeExampleQuantities(ws)
        s.Press("AdxRibbonButtonSavePlan")
        ' Rows 6, 7 and 9 are the three SKU rows and columns 6 and 8 hold the first two buckets'
        ' quantities, while the total rows 8 and 10 keep their formulas.
        For Each r As Integer In {6, 7, 9}
            ws.Cells(r, 6) = Nothing
            ws.Cells(r, 8) = Nothing
        Next
        Return ws
    End Function

    ' Selects these work centres and buckets in UserFormClearPlan (none = all), then OK.
    Friend Shared Function Choose(workCentres As String(), buckets As String()) As Action(Of Form)
        Return Sub(dialog)
                   ' Each tuple pairs a list box name with the items to select in it; an empty
                   ' array leaves that list untouched.
                   For Each pick In {Tuple.Create("ListBoxWorkCenters", workCentres), Tuple.Create("ListBoxTimeBuckets", buckets)}
                       Dim list As ListBox = Session.Find(Of ListBox)(dialog, pick.Item1)
                       For Each item As String In pick.Item2
                           list.SelectedItems.Add(item)
                       Next
                   Next
                   Session.Find(Of Button)(dialog, "OK_Button").PerformClick()
               End Sub
    End Function

    Friend Shared Function Planned(ws As Worksheet, r As Integer, c As Integer) As Double
        Dim v As Object = Value(ws, r, c)
        ' Empty cells and empty strings count as 0, so blanked cells compare as numbers; any other
        ' value goes through CDbl, which throws on non-numeric text.
        Return If(v Is Nothing OrElse TypeOf v Is String AndAlso CStr(v) = "", 0.0, CDbl(v))
    End Function

End Class
