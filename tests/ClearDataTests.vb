Imports Microsoft.Office.Interop.Excel

Public Class ClearDataTests

    ' Basic.Demand of the worked example: 1001-1003 over 2025-M01..M04, stock coefficient 0.5, demand in D.
    Private Shared Function TypeDemand(s As Session) As Worksheet
        Dim ws As Worksheet = s.Sheet("Basic.Demand")
        Dim demand As Integer(,) = {{80, 90, 100, 70}, {40, 40, 40, 40}, {150, 150, 150, 150}}
        Dim rows(11, 4) As Object
        For m As Integer = 0 To 3
            For k As Integer = 0 To 2
                Dim r As Integer = 3 * m + k
                rows(r, 0) = "2025-M0" & (m + 1)
                rows(r, 1) = 1001 + k
                rows(r, 2) = {"Widget A", "Widget B", "Widget C"}(k)
                rows(r, 3) = demand(k, m)
                rows(r, 4) = 0.5
            Next
        Next
        TypeRows(ws, 3, rows)
        ws.Cells(14, 6) = 12
        Return ws
    End Function

    <Fact>
    Public Sub ClearEmptiesTheDataRowsAndKeepsTheHeaders()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim ws As Worksheet = TypeDemand(s)
            s.Activate("Basic.Demand")
            Dim shown As Integer = s.Messages.Count
            s.Answering("OK").Press("AdxRibbonButtonClearConstr")
            Assert.Equal({"All data in this worksheet will be deleted! Would you like to proceed?"}, s.Messages.Skip(shown).ToArray())
            For r As Integer = 3 To 14
                For c As Integer = 1 To 6
                    Assert.Null(Value(ws, r, c))
                Next
            Next
            Assert.Equal(New Object() {"Time Bucket ID", "SKU ID", "SKU Description", "Qtty (Units)", "Stock Constraints Coeff.", "Stock Constraints"},
                         Enumerable.Range(1, 6).Select(Function(c) Value(ws, 2, c)).ToArray())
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
            Dim ws As Worksheet = TypeDemand(s)
            s.Activate("Basic.Demand")
            s.Answering("Cancel").Press("AdxRibbonButtonClearConstr")
            Assert.Equal("2025-M01", Value(ws, 3, 1))
            Assert.Equal(70, CInt(Value(ws, 12, 4)))
            Assert.Equal(12, CInt(Value(ws, 14, 6)))
        End Using
    End Sub

End Class
