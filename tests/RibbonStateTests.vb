Imports Microsoft.Office.Interop.Excel

Public Class RibbonStateTests

    ''' <summary>
    ''' The order of this array defines the matrix columns: index 0 is the file-build button and 6
    ''' to 9 are the last four. Every expected array in these tests depends on this order.
    ''' </summary>
    Private Shared ReadOnly Buttons As String() = {"AdxRibbonButtonBuildRolPlanFile", "AdxRibbonButtonBuildRolPlanTemp", "AdxRibbonButtonSavePlan",
        "AdxRibbonButtonLoadPlan", "AdxRibbonButtonClearPlan", "AdxRibbonButtonAutoPlan", "AdxRibbonButtonBuildConstrTemplate",
        "AdxRibbonButtonAddConstr", "AdxRibbonButtonClearConstr", "AdxRibbonButtonCalcStocks"}

    ' The matrix columns of the enabled buttons.
    Private Shared Function Enabled(s As Session) As Integer()
        ' Indices come back in ascending order, so they compare directly with the expected arrays.
        Return Enumerable.Range(0, Buttons.Length).Where(Function(i) s.Button(Buttons(i)).Enabled).ToArray()
    End Function

    <Fact>
    Public Sub ActivatingASheetEnablesItsRowOfTheMatrix()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim shown As Integer = s.Messages.Count
            ' The last sheet name is taken before any activation; activating that sheet enables
            ' only column 0 and turns alerts back on.
            Dim leftover As String = s.SheetNames().Last()
            s.Activate("Basic.Demand")
            Assert.Equal({6, 7, 8, 9}, Enabled(s))
            Assert.False(s.App.DisplayAlerts)
            s.Activate("Dictionary")
            Assert.Equal({0, 6}, Enabled(s))
            s.Activate(leftover)
            Assert.Equal({0}, Enabled(s))
            Assert.True(s.App.DisplayAlerts)
            s.Activate("Main.RollingPlan")
            Assert.Equal({0, 1, 2, 3, 4, 5}, Enabled(s))
            Assert.False(s.App.DisplayAlerts)
            ' Switching sheets must not raise any message.
            Assert.Empty(s.Messages.Skip(shown))
        End Using
    End Sub

    <Fact>
    Public Sub OpeningAddingAndClosingWorkbooksFollowTheActiveSheet()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim shown As Integer = s.Messages.Count
            s.Activate("Basic.Demand")
            Dim saved As String = IO.Path.Combine(IO.Path.GetTempPath(), "ribbonstate.xlsx")
            s.App.ActiveWorkbook.SaveAs(saved)
            s.App.ActiveWorkbook.Close()
            ' With the workbook closed, and again after a blank one is added, only the file-build
            ' button stays enabled.
            Assert.Equal({0}, Enabled(s))
            s.App.Workbooks.Add()
            Assert.Equal({0}, Enabled(s))
            s.App.Workbooks.Open(saved)
            ' Excel reopens the copy on Basic.Demand, the sheet that was active when it was saved,
            ' so that sheet's row comes back.
            Assert.Equal({6, 7, 8, 9}, Enabled(s))
            Assert.Empty(s.Messages.Skip(shown))
        End Using
    End Sub

End Class
