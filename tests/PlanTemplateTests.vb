Imports Microsoft.Office.Interop.Excel

Public Class PlanTemplateTests

    <Fact>
    Public Sub BuildsTheExampleGridWithFormulasOverTheBasicSheets()
        Using s As New Session()
            s.BehindLicence()
            Dim ws As Worksheet = BuildExamplePlan(s)
            ' Bucket labels sit in every second column from 6, and column 14 holds the first label
            ' again, heading the block whose column 15 holds the available times checked below.
            Assert.Equal({"2025-M01", "2025-M02", "2025-M03", "2025-M04"}, {Value(ws, 2, 6), Value(ws, 2, 8), Value(ws, 2, 10), Value(ws, 2, 12)})
            Assert.Equal("2025-M01", Value(ws, 2, 14))
            Assert.Equal("Month", Value(ws, 3, 3))
            Assert.Equal("Planned Qtties", Value(ws, 5, 6))
            Assert.Equal("Stock Constraints", Value(ws, 5, 21))
            Dim total As String = "Remaining Capacity, Total Required Time, Available Time"
            ' Rows 6 to 10 hold WC1's two SKUs, WC1's total row, WC2's single SKU and WC2's total
            ' row; column B of each total row carries the three-part caption.
            Assert.Equal(New Object() {"WC1", "WC1", "WC1", "WC2", "WC2"}, Enumerable.Range(6, 5).Select(Function(r) Value(ws, r, 1)).ToArray())
            ' CStr turns numeric SKU ids into text, so they compare with the expected strings.
            Assert.Equal(New Object() {"1001", "1002", total, "1003", total}, Enumerable.Range(6, 5).Select(Function(r) CStr(Value(ws, r, 2))).ToArray())
            Assert.Equal(1.5, CDbl(Value(ws, 8, 15)))       ' available time of WC1 in 2025-M01
            Assert.Equal(1.0, CDbl(Value(ws, 10, 15)))      ' of WC2
            Assert.Equal(30.0, CDbl(Value(ws, 6, 5)))       ' open stock of 1001
            Assert.Equal(-50.0, CDbl(Value(ws, 6, 7)))      ' 30 - demand 80
            Assert.Equal(45.0, CDbl(Value(ws, 6, 15)))      ' stock constraint of 1001 in 2025-M01
            ' The double negation turns each "G9 > 0" test into 1 or 0, so only positive
            ' quantities add time D9 × G9; the range covers only row 9 because WC2 has one SKU,
            ' and the $ signs fix column D and row 9.
            Assert.Equal("=SUMPRODUCT(--(G$9:G$9>0),$D9:$D9,G$9:G$9)", CType(ws.Cells(10, 7), Range).Formula)
            ' A SKU row's planned cell is left unlocked for typing, while the total row under it
            ' stays locked.
            Assert.False(CBool(CType(ws.Cells(9, 6), Range).Locked))
            Assert.True(CBool(CType(ws.Cells(10, 6), Range).Locked))
        End Using
    End Sub

    <Fact>
    Public Sub AYearOutsideTheRangeTurnsRedAndTheDialogStaysOpen()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            TypeWorkCentersAndSkus(s)
            Dim year As Drawing.Color, stayed As Boolean
            s.Answering("OK").Filling(Sub(dialog)
                                          ' Buckets is called directly so that the year box colour
                                          ' and the dialog's visibility can be read before Cancel
                                          ' is clicked; 1900 is the year expected to be refused.
                                          Buckets(3, "1900", "1", "4")(dialog)
                                          year = Session.Find(Of TextBox)(dialog, "TextBoxYearFrom").BackColor
                                          stayed = dialog.Visible
                                          Session.Find(Of Button)(dialog, "Cancel_Button").PerformClick()
                                      End Sub).Press("AdxRibbonButtonBuildRolPlanTemp")
            Assert.Equal(Drawing.Color.Red, year)
            Assert.True(stayed)
            Dim ws As Worksheet = s.Sheet("Main.RollingPlan")
            ' The header and first work-centre cells are still empty, so no grid was written.
            Assert.Null(Value(ws, 2, 6))
            Assert.Null(Value(ws, 6, 1))
        End Using
    End Sub

    ' Weekly buckets, weeks as the dialog's own week function counts them (Monday first, first four-day week).
    <Theory>
    <InlineData("2027", "1", "2027-W01", "2027-W02")>  ' 1 January 2027 is a Friday: week 1 begins on Monday 4 January
    <InlineData("2026", "53", "2026-W53", "2027-W01")> ' 2026 has 53 weeks, and 1 January 2027 still lies in its week 53
    Public Sub WeeklyBucketsAreLabelledWithTheirYearAndWeek(year As String, week As String, first As String, second As String)
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            TypeWorkCentersAndSkus(s)
            s.Answering("OK").Filling(Buckets(4, year, week, "2")).Press("AdxRibbonButtonBuildRolPlanTemp")
            Dim ws As Worksheet = s.Sheet("Main.RollingPlan")
            ' The first two bucket labels sit in columns 6 and 8; in the second case the year
            ' changes after week 53.
            Assert.Equal({first, second}, {Value(ws, 2, 6), Value(ws, 2, 8)})
        End Using
    End Sub

    ' A work centre typed as a number next to one typed as text stops the build with a message; the reference
    ' sheet, unprotected for the build, is protected again.
    <Fact>
    Public Sub AFailedBuildLeavesTheReferenceSheetProtected()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            ' Data starts at row 3; the first row has the number 100 as its work centre, and the
            ' second has the text "WC2".
            TypeRows(s.Sheet("Basic.WorkCentersAndSkus"), 3, {{100, 1001, "Widget A", 100, 0.8, 1, 50}, {"WC2", 1003, "Widget C", 200, 0.9, 1, 100}})
            ' Counting first lets the check below search only the messages raised by the build.
            Dim shown As Integer = s.Messages.Count
            s.Answering("OK").Filling(Buckets(3, "2025", "1", "4")).Press("AdxRibbonButtonBuildRolPlanTemp")
            Assert.Contains(s.Messages.Skip(shown), Function(m) m.Contains("WC2"))
            ' Protection is read from a saved copy through ClosedXML, not through the live Excel
            ' objects.
            Dim saved As String = IO.Path.Combine(IO.Path.GetTempPath(), "failedbuild.xlsx")
            s.App.ActiveWorkbook.SaveAs(saved)
            Using book As New ClosedXML.Excel.XLWorkbook(saved)
                Assert.True(book.Worksheet("Basic.WorkCentersAndSkus").IsProtected)
            End Using
        End Using
    End Sub

End Class
