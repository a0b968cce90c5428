Imports Microsoft.Office.Interop.Excel

''' <summary>
''' Clear Data runs on the active sheet after a confirmation. These tests check what it empties,
''' what it keeps and that Cancel leaves everything as it was.
''' </summary>
Public Class ClearDataTests

    ' Basic.Demand of the worked example (rows 3-14) and one stock constraint in F14.
    Private Shared Function TypeDemandRows(s As Session) As Worksheet
        TypeDemand(s)
        Dim ws As Worksheet = s.Sheet("Basic.Demand")
        ' F14, the last typed row, gets a value in column F, so the clear is shown to reach both
        ' the last column and the last row.
        ws.Cells(14, 6) = 12
        Return ws
    End Function

    <Fact>
    Public Sub ClearEmptiesTheDataRowsAndKeepsTheHeaders()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim ws As Worksheet = TypeDemandRows(s)
            s.Activate("Basic.Demand")
            ' The count taken before the press lets Skip return only the clear's own prompt.
            Dim shown As Integer = s.Messages.Count
            s.Answering("OK").Press("AdxRibbonButtonClearConstr")
            Assert.Equal({"All data in this worksheet will be deleted! Would you like to proceed?"}, s.Messages.Skip(shown).ToArray())
            ' Rows 3 to 14 and columns A to F cover every cell typed by TypeDemandRows.
            For r As Integer = 3 To 14
                For c As Integer = 1 To 6
                    Assert.Null(Value(ws, r, c))
                Next
            Next
            Assert.Equal(New Object() {"Time Bucket ID", "SKU ID", "SKU Description", "Qtty (Units)", "Stock Constraints Coeff.", "Stock Constraints"},
                         RowValues(ws, 2, 6))
            ' The cleared sheet is saved and reopened with ClosedXML to show it is still
            ' protected. The lock checks then show that row 3 is still open for typing and the
            ' header row is still locked.
            Dim saved As String = IO.Path.Combine(IO.Path.GetTempPath(), "cleardata.xlsx")
            s.App.ActiveWorkbook.SaveAs(saved)
            Using book As New ClosedXML.Excel.XLWorkbook(saved)
                Assert.True(book.Worksheet("Basic.Demand").IsProtected)
            End Using
            Assert.False(CBool(CType(ws.Cells(3, 1), Range).Locked))
            Assert.True(CBool(CType(ws.Cells(2, 1), Range).Locked))
        End Using
    End Sub

    <Fact>
    Public Sub ParamConstraintsCountsColumnAFromB1()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim ws As Worksheet = s.Sheet("Basic.ParamConstraints")
            TypeRows(ws, 3, New Object(,) {{"2025-M01", 1000}, {"2025-M02", 1000}})
            s.Activate("Basic.ParamConstraints")
            s.Answering("OK").Press("AdxRibbonButtonClearConstr")
            Assert.Equal("=COUNTA(A:A)+1", CType(ws.Cells(1, 2), Range).Formula)
            Assert.Null(Value(ws, 1, 1))
            Assert.Null(Value(ws, 4, 1))
            Assert.Null(Value(ws, 4, 2))
            Assert.Equal("Time Bucket ID", Value(ws, 2, 1))
        End Using
    End Sub

    <Fact>
    Public Sub CancelClearsNothing()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim ws As Worksheet = TypeDemandRows(s)
            s.Activate("Basic.Demand")
            s.Answering("Cancel").Press("AdxRibbonButtonClearConstr")
            Assert.Equal("2025-M01", Value(ws, 3, 1))
            Assert.Equal(70, CInt(Value(ws, 12, 4)))
            Assert.Equal(12, CInt(Value(ws, 14, 6)))
        End Using
    End Sub

End Class
