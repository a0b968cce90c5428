Imports Microsoft.Office.Interop.Excel

Public Class SavePlanTests

    <Fact>
    Public Sub SavesEveryBucketAndPlanRowUnderTheNameAndRefusesTheSameNameAgain()
        Using s As New Session()
            s.BehindLicence()
            Dim ws As Worksheet = BuildExamplePlan(s)
            TypeExampleQuantities(ws)
            s.Press("AdxRibbonButtonSavePlan")
            Assert.Equal("Rolling Plan named 'Rolling_Plan' of type Month is saved.", s.Messages.Last())
            Dim plans As Worksheet = s.Sheet("Main.Plans")
            ' Columns are name, bucket type, bucket, work centre, SKU, description and quantity,
            ' then two numbers; 1001's eighth column scales with quantity, 0.625 at 50 and 1.125
            ' at 90, both 0.0125 per unit.
            Assert.Equal(New Object() {"Rolling_Plan", "Month", "2025-M01", "WC1", "1001", "Widget A", 50.0, 0.625, 45.0}, Row(plans, 3))
            Assert.Equal(New Object() {"Rolling_Plan", "Month", "2025-M01", "WC1", "1002", "Widget B", 30.0, 0.6, 20.0}, Row(plans, 4))
            Assert.Equal(New Object() {"Rolling_Plan", "Month", "2025-M01", "WC2", "1003", "Widget C", 150.0, 0.8333, 75.0}, Row(plans, 6))
            Assert.Equal(New Object() {"Rolling_Plan", "Month", "2025-M02", "WC1", "1001", "Widget A", 90.0, 1.125, 50.0}, Row(plans, 8))
            ' Rows 3 to 22 are 4 buckets × 5 plan rows each, total rows included, which is why the
            ' second bucket starts at row 8; row 23 must stay empty.
            Assert.Equal("2025-M04", Value(plans, 22, 3))
            Assert.Null(Value(plans, 23, 1))

            s.Press("AdxRibbonButtonSavePlan")
            Assert.Equal("Existing Rolling Plan Name! Please, change the name of the Rolling Plan you would like to save!", s.Messages.Last())
            ' The refused second save appends nothing, so row 23 is still empty.
            Assert.Null(Value(plans, 23, 1))
        End Using
    End Sub

    ' A row of Main.Plans, numbers rounded to 4 places and SKU ids as text.
    Private Shared Function Row(ws As Worksheet, r As Integer) As Object()
        Return Enumerable.Range(1, 9).Select(Function(c)
                                                  Dim v As Object = Value(ws, r, c)
                                                  ' Column 5 is handled before the Double check, so a
                                                  ' numeric SKU id becomes text instead of being
                                                  ' rounded.
                                                  If c = 5 Then Return CStr(v)
                                                  If TypeOf v Is Double Then Return Math.Round(CDbl(v), 4)
                                                  Return v
                                              End Function).ToArray()
    End Function

End Class
