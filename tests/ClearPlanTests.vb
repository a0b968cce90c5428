Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Clear Plan is tested on the plan grid, where it clears one work centre in one bucket, and on
''' Main.Plans, where it clears the stored rows.
''' </summary>
Public Class ClearPlanTests

    <Fact>
    Public Sub ClearsOneWorkCentreInOneBucketAndTheClosingStocksFollow()
        Using s As New Session()
            s.BehindLicence()
            Dim ws As Worksheet = BuildExamplePlan(s)
            TypeExampleQuantities(ws)
            Assert.Equal(0.0, CDbl(Value(ws, 9, 9)))     ' closing stock of 1003 in 2025-M02: 0 - 150 + 150 - 150 + 150
            ' WC2's total required time for 2025-M02 is checked before the clear, so the later 0
            ' shows that the total follows the cleared quantity.
            Assert.Equal(0.8333, Math.Round(CDbl(Value(ws, 10, 16)), 4))
            ' The dialog is given only WC2 and 2025-M02, so only H9 should be emptied.
            s.Answering("OK").Filling(LoadPlanTests.Choose({"WC2"}, {"2025-M02"})).Press("AdxRibbonButtonClearPlan")
            Assert.Null(Value(ws, 9, 8))
            ' With H9 empty, the closing stock becomes 0 - 150 + 150 - 150 = -150.
            Assert.Equal(-150.0, CDbl(Value(ws, 9, 9)))
            ' Checks the cells left alone: both WC1 rows in M01 and M02, and WC2 in M01.
            Assert.Equal({50.0, 30.0, 150.0, 90.0, 40.0}, {Value(ws, 6, 6), Value(ws, 7, 6), Value(ws, 9, 6), Value(ws, 6, 8), Value(ws, 7, 8)}.Select(Function(v) CDbl(v)).ToArray())
            Assert.Equal(0.0, CDbl(Value(ws, 10, 16)))   ' WC2's total required time in 2025-M02
        End Using
    End Sub

    <Fact>
    Public Sub OnMainPlansClearsTheStoredPlansAndKeepsTheHeaders()
        Using s As New Session()
            s.BehindLicence()
            TypeExampleQuantities(BuildExamplePlan(s))
            s.Press("AdxRibbonButtonSavePlan")
            Dim plans As Worksheet = s.Activate("Main.Plans")
            Assert.Equal("Rolling_Plan", Value(plans, 22, 1))
            s.Answering("OK").Press("AdxRibbonButtonClearPlan")
            Assert.Equal("All data in this worksheet will be deleted! Would you like to proceed?", s.Messages.Last())
            Assert.Equal("PlanName", Value(plans, 2, 1))
            Assert.Equal("Constraints", Value(plans, 2, 9))
            Assert.Null(Value(plans, 3, 1))
            Assert.Null(Value(plans, 22, 9))
        End Using
    End Sub

End Class
