Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Each test builds the rolling-plan file from the ribbon and reads back the sheet order, a few
''' header cells, the protection of the sheets and what a rebuild or a Cancel leaves behind.
''' </summary>
Public Class BuildFileTests

    ''' <summary>
    ''' The ten sheets expected at the front of the workbook, in this order. The tests compare only
    ''' the first ten names and count eleven in all. Skip(1).Take(7) below relies on this order to
    ''' pick the sheets that must be protected.
    ''' </summary>
    Private Shared ReadOnly PlanSheets As String() = {"Main.RollingPlan", "Main.Plans", "Basic.WorkCentersAndSkus", "Basic.WorkCentersConstraints",
        "Basic.Demand", "Basic.OpenStocks", "Basic.Param", "Basic.ParamConstraints", "Worksheet", "Dictionary"}

    <Fact>
    Public Sub BuildsTheTenSheetsWithDictionaryHeadersAndProtection()
        Using s As New Session()
            s.BehindLicence()
            ' Puts data into the workbook's starting sheet, so the build runs on a workbook that
            ' is not empty.
            s.Sheet("Sheet1").Cells(1, 1) = "old data"
            BuildFile(s)
            Dim names As String() = s.SheetNames()
            Assert.Equal(PlanSheets, names.Take(10).ToArray())
            Assert.Equal(11, names.Length)
            Dim dict As Worksheet = s.Sheet("Dictionary")
            ' Spot-checks three Dictionary rows in column C: rows 9, 14 and 69.
            Assert.Equal("Planned Qtties", Value(dict, 9, 3))
            Assert.Equal("Remaining Capacity, Total Required Time, Available Time", Value(dict, 14, 3))
            Assert.Equal("Param. Constraint", Value(dict, 69, 3))
            Assert.Equal(New Object() {"Time Bucket ID", "SKU ID", "SKU Description", "Qtty (Units)", "Stock Constraints Coeff.", "Stock Constraints"},
                         RowValues(s.Sheet("Basic.Demand"), 2, 6))
            Assert.Equal(New Object() {"PlanName", "Plan Type", "Time Bucket ID", "Work Center", "SKU ID", "SKU Description", "Qtty(Units)", "Time Required", "Constraints"},
                         RowValues(s.Sheet("Main.Plans"), 2, 9))
            Assert.Equal("Plan Name", Value(s.Sheet("Main.RollingPlan"), 4, 2))
            Assert.Equal("Rolling_Plan", Value(s.Sheet("Main.RollingPlan"), 4, 3))
            ' Protection is read back by saving to a fixed temp path and opening the saved copy
            ' with ClosedXML. Each run overwrites that file.
            Dim saved As String = IO.Path.Combine(IO.Path.GetTempPath(), "buildfile.xlsx")
            s.App.ActiveWorkbook.SaveAs(saved)
            Using book As New ClosedXML.Excel.XLWorkbook(saved)
                ' Skip(1).Take(7) is Main.Plans through Basic.ParamConstraints. Main.RollingPlan,
                ' Worksheet and Dictionary are not checked for protection.
                For Each name As String In PlanSheets.Skip(1).Take(7)
                    Assert.True(book.Worksheet(name).IsProtected, name)
                Next
            End Using
            ' The first data row stays unlocked while the header row is locked, so data can be
            ' typed into a protected sheet.
            Assert.False(CBool(CType(s.Sheet("Basic.Demand").Cells(3, 1), Range).Locked))
            Assert.True(CBool(CType(s.Sheet("Basic.Demand").Cells(2, 1), Range).Locked))
        End Using
    End Sub

    <Fact>
    Public Sub RebuildsAFileWhoseSheetsHoldDataOneHidden()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            TypeWorkCentersAndSkus(s)
            s.Sheet("Basic.Demand").Cells(3, 1) = "2025-M01"
            ' The sheet is hidden before the rebuild, so the rebuild must still handle a sheet
            ' that is not visible and put it back in its place in the order.
            s.Sheet("Worksheet").Visible = CType(0, XlSheetVisibility)   ' hidden
            s.Activate("Basic.Demand")
            ' The count is taken after the first build, so Skip(shown) leaves only the rebuild's
            ' messages. Exactly one confirmation is expected.
            Dim shown As Integer = s.Messages.Count
            BuildFile(s)
            Assert.Equal({"All Worksheets in this workbook will be deleted! Would you like to proceed?"}, s.Messages.Skip(shown).ToArray())
            Dim names As String() = s.SheetNames()
            Assert.Equal(PlanSheets, names.Take(10).ToArray())
            Assert.Equal(11, names.Length)
            Assert.Null(Value(s.Sheet("Basic.WorkCentersAndSkus"), 3, 1))
            Assert.Null(Value(s.Sheet("Basic.Demand"), 3, 1))
            Assert.Equal("Work Center", Value(s.Sheet("Basic.WorkCentersAndSkus"), 2, 1))
        End Using
    End Sub

    <Fact>
    Public Sub CancelLeavesTheWorkbookAsItWas()
        Using s As New Session()
            s.BehindLicence()
            s.Sheet("Sheet1").Cells(1, 1) = "old data"
            s.Answering("Cancel").Press("AdxRibbonButtonBuildRolPlanFile")
            Assert.Equal({"Sheet1"}, s.SheetNames())
            Assert.Equal("old data", Value(s.Sheet("Sheet1"), 1, 1))
        End Using
    End Sub

End Class
