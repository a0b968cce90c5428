Imports Microsoft.Office.Interop.Excel

' Automated Planning (jobs map J12, dialog D3) on the worked example's plan grid:
' rows 6-7 WC1 (1001, 1002), row 8 WC1 total, row 9 WC2 (1003), row 10 WC2 total; planned columns F, H, J, L.
Public Class AutoPlanTests

    ' Fills dialog D3: ticks the named check boxes (Round to Unit stays ticked), types their precision, presses OK.
    ' CheckState is set as a click sets it (Mono raises CheckStateChanged, which enables the precision box, only then).
    Private Shared Function Options(ParamArray boxesAndTexts As String()) As Action(Of Form)
        Return Sub(dialog)
                   For i As Integer = 0 To boxesAndTexts.Length - 1 Step 2
                       Session.Find(Of CheckBox)(dialog, boxesAndTexts(i)).CheckState = CheckState.Checked
                       If boxesAndTexts(i + 1) IsNot Nothing Then
                           Session.Find(Of TextBox)(dialog, boxesAndTexts(i).Replace("CheckBox", "TextBox") & "Precision").Text = boxesAndTexts(i + 1)
                       End If
                   Next
                   Session.Find(Of Button)(dialog, "OK_Button").PerformClick()
               End Sub
    End Function

    Private Shared Function Planned(ws As Worksheet, row As Integer) As Double()
        Return {6, 8, 10, 12}.Select(Function(c) CDbl(Value(ws, row, c))).ToArray()
    End Function

    <Fact>
    Public Sub PlansEachBucketsNetRequirementWithoutOptions()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s)
            Dim before As Integer = s.Messages.Count
            s.Answering("OK").Filling(Options()).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal({"All selected data on this worksheet will be deleted! Would you like to proceed?"}, s.Messages.Skip(before))
            Assert.Equal({50.0, 90, 100, 70}, Planned(plan, 6))
            Assert.Equal({30.0, 40, 40, 40}, Planned(plan, 7))
            Assert.Equal({150.0, 150, 150, 150}, Planned(plan, 9))
            Assert.Equal({0.0, 0, 0, 0}, Closing(plan, 6))
            Assert.Equal(1.225, CDbl(Value(plan, 8, 14)), 3)
            Assert.Equal(18.33, CDbl(Value(plan, 8, 6)), 2)
        End Using
    End Sub

    <Fact>
    Public Sub CapacityConstraintsCutAWorkCentreBackWithinThePrecision()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s, wc1Capacity:=1.0)
            s.Answering("OK").Filling(Options("CheckBoxCapacityConstraint", "0.05")).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal(41.0, CDbl(Value(plan, 6, 6)))
            Assert.Equal(24.0, CDbl(Value(plan, 7, 6)))
            Assert.Equal({150.0, 150, 150, 150}, Planned(plan, 9))
            For Each timeCol As Integer In {14, 16, 18, 20}
                Assert.InRange(CDbl(Value(plan, 8, timeCol)), 0.9, CDbl(Value(plan, 8, timeCol + 1)) + 0.05)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StockConstraintsRaiseClosingStocksToTheirTarget()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s)
            s.Answering("OK").Filling(Options("CheckBoxStockConstraint", Nothing)).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal({95.0, 95, 85, 35}, Planned(plan, 6))
            Assert.Equal({45.0, 50, 35, 0}, Closing(plan, 6))
            Assert.Equal({20.0, 20, 20, 0}, Closing(plan, 7))
            Assert.Equal({75.0, 75, 75, 0}, Closing(plan, 9))
        End Using
    End Sub

    ' With No Stockouts every shortfall is planned whatever the capacity, and a work centre's free time goes
    ' to rows below their stock target; a bucket with free time and no target left (M04) keeps its shortfall planned.
    <Fact>
    Public Sub NoStockOutsPlansEveryShortfallAndFillsFreeCapacityTowardsTheStockTarget()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s, wc1Capacity:=1.0)
            s.Answering("OK").Filling(Options("CheckBoxCapacityConstraint", "0.05", "CheckBoxStockConstraint", Nothing, "CheckBoxNoStockOuts", Nothing)).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal({50.0, 90, 100, 70}, Planned(plan, 6))
            Assert.Equal({180.0, 180, 165, 75}, Planned(plan, 9))
            Assert.Equal({30.0, 60, 75, 0}, Closing(plan, 9))
        End Using
    End Sub

    ' Top Line: M01's limit 400 is exceeded (1001 and 1003 make up to their stock targets, 1002 needs nothing
    ' from its opening stock of 100), so the producing rows are cut in proportion to their param-weighted output.
    <Fact>
    Public Sub TopLineCutsOnlyTheRowsThatProduce()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s)
            s.Sheet("Basic.OpenStocks").Cells(4, 4) = 100
            s.Sheet("Basic.ParamConstraints").Cells(3, 2) = 400
            s.Activate("Main.RollingPlan")
            s.Answering("OK").Filling(Options("CheckBoxGlobalConstraint", "10", "CheckBoxStockConstraint", Nothing)).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal(80.0, CDbl(Value(plan, 6, 6)))
            Assert.Equal(0.0, CDbl(Value(plan, 7, 6)))
            Assert.Equal(190.0, CDbl(Value(plan, 9, 6)))
            Assert.InRange(CDbl(Value(plan, 4, 7)), 390.0, 410.0)
        End Using
    End Sub

    ' Every SKU made on both work centres (rows 6-7 WC1, 9-10 WC2): each SKU's requirement is planned once over its lines.
    <Fact>
    Public Sub SkusMadeOnTwoWorkCentresArePlannedOnceOverTheirLines()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s, workCentersAndSkus:={{"WC1", 1001, "Widget A", 100, 0.8, 1, 50}, {"WC1", 1002, "Widget B", 50, 1, 1, 20},
                                                                             {"WC2", 1001, "Widget A", 200, 0.9, 1, 100}, {"WC2", 1002, "Widget B", 50, 1, 1, 20}})
            s.Answering("OK").Filling(Options()).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal({50.0, 90, 100, 70}, Planned(plan, 6).Zip(Planned(plan, 9), Function(a, b) a + b))
            Assert.Equal({30.0, 40, 40, 40}, Planned(plan, 7).Zip(Planned(plan, 10), Function(a, b) a + b))
        End Using
    End Sub

    ' Top Line with no usable limit for 2025-M02 (text in I3, or no Basic.ParamConstraints value): that bucket is planned as without it.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub TopLineLeavesABucketWithoutANumericLimitAsPlanned(textLimit As Boolean)
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s)
            If textLimit Then plan.Cells(3, 9) = "none" Else s.Sheet("Basic.ParamConstraints").Cells(4, 2) = Nothing
            s.Activate("Main.RollingPlan")
            Dim before As Integer = s.Messages.Count
            s.Answering("OK").Filling(Options("CheckBoxGlobalConstraint", "10")).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal(1, s.Messages.Count - before)
            Assert.Equal({50.0, 90, 100, 70}, Planned(plan, 6))
            Assert.Equal({30.0, 40, 40, 40}, Planned(plan, 7))
            Assert.Equal({150.0, 150, 150, 150}, Planned(plan, 9))
        End Using
    End Sub

    <Fact>
    Public Sub NonNumericPrecisionTurnsRedAndKeepsTheDialogOpen()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s)
            Dim before As Integer = s.Messages.Count
            Dim colour As Drawing.Color
            Dim stayedOpen As Boolean
            s.Answering("OK").Filling(Sub(dialog)
                                          Session.Find(Of CheckBox)(dialog, "CheckBoxCapacityConstraint").CheckState = CheckState.Checked
                                          Dim box As TextBox = Session.Find(Of TextBox)(dialog, "TextBoxCapacityConstraintPrecision")
                                          box.Text = "abc"
                                          Session.Find(Of Button)(dialog, "OK_Button").PerformClick()
                                          colour = box.BackColor
                                          stayedOpen = dialog.Visible AndAlso dialog.DialogResult = DialogResult.None
                                          Session.Find(Of Button)(dialog, "Cancel_Button").PerformClick()
                                      End Sub).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal(Drawing.Color.Red.ToArgb(), colour.ToArgb())
            Assert.True(stayedOpen)
            Assert.Equal(1, s.Messages.Count - before)
            Assert.Null(Value(plan, 6, 6))
        End Using
    End Sub

    ' A Top Line precision rejected (-1) and then unticked: the capacity constraint still cuts WC1 back.
    <Fact>
    Public Sub TopLinePrecisionRejectedThenUntickedLeavesCapacityPlanning()
        Using s As New Session()
            s.BehindLicence()
            Dim plan As Worksheet = BuildExamplePlan(s, wc1Capacity:=1.0)
            s.Answering("OK").Filling(Sub(dialog)
                                          Dim topLine As CheckBox = Session.Find(Of CheckBox)(dialog, "CheckBoxGlobalConstraint")
                                          topLine.CheckState = CheckState.Checked
                                          Session.Find(Of TextBox)(dialog, "TextBoxGlobalConstraintPrecision").Text = "-1"
                                          Session.Find(Of Button)(dialog, "OK_Button").PerformClick()
                                          topLine.CheckState = CheckState.Unchecked
                                          Options("CheckBoxCapacityConstraint", "0.05")(dialog)
                                      End Sub).Press("AdxRibbonButtonAutoPlan")
            Assert.Equal(41.0, CDbl(Value(plan, 6, 6)))
            Assert.Equal(24.0, CDbl(Value(plan, 7, 6)))
        End Using
    End Sub

    Private Shared Function Closing(ws As Worksheet, row As Integer) As Double()
        Return {7, 9, 11, 13}.Select(Function(c) Math.Round(CDbl(Value(ws, row, c)), 6)).ToArray()
    End Function

End Class
