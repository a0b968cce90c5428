Imports Microsoft.Office.Interop.Excel

' Calculate Stocks on Basic.Demand: F = next bucket's demand of the same SKU × the record's coefficient.
Public Class CalcStocksTests

    <Fact>
    Public Sub StockConstraintIsTheNextBucketsDemandTimesTheCoefficient()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            TypeDemand(s)
            Dim ws As Worksheet = s.Activate("Basic.Demand")
            ws.Cells(12, 6) = 7
            s.Press("AdxRibbonButtonCalcStocks")
            Assert.Contains("Stock Constraints calculation done!", s.Messages)
            ' rows 3-14: M01 1001, 1002, 1003, then M02, M03, M04
            Dim expected As Object() = {45.0, 20.0, 75.0, 50.0, 20.0, 75.0, 35.0, 20.0, 75.0, 7.0}
            Assert.Equal(expected, Enumerable.Range(3, 10).Select(Function(r) Value(ws, r, 6)).ToArray())
            ' G3 stays empty, so nothing is written past column F.
            Assert.Null(Value(ws, 3, 7))
        End Using
    End Sub

    <Fact>
    Public Sub OneBucketLeavesTheStockConstraintsAsTheyWere()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim ws As Worksheet = s.Activate("Basic.Demand")
            TypeRows(ws, 3, {{"2025-M01", 1001, "Widget A", 80, 0.5, 12}, {"2025-M01", 1002, "Widget B", 40, 0.5, 3}})
            s.Press("AdxRibbonButtonCalcStocks")
            Assert.Contains("Stock Constraints calculation done!", s.Messages)
            Assert.Equal(12.0, Value(ws, 3, 6))
            Assert.Equal(3.0, Value(ws, 4, 6))
        End Using
    End Sub

    <Fact>
    Public Sub TwoRecordsOfOneSkuAndBucketLeaveTheOtherRowsAlone()
        Using s As New Session()
            s.BehindLicence()
            BuildFile(s)
            Dim ws As Worksheet = s.Activate("Basic.Demand")
            TypeRows(ws, 3, {{"2025-M01", 1001, "Widget A", 80, 0.5, 1}, {"2025-M01", 1001, "Widget A", 20, 0.5, 2}, {"2025-M02", 1001, "Widget A", 90, 0.5, 7}})
            s.Press("AdxRibbonButtonCalcStocks")
            Assert.Contains("Stock Constraints calculation done!", s.Messages)
            Assert.Equal(45.0, Value(ws, 4, 6))
            Assert.Equal(7.0, Value(ws, 5, 6))
        End Using
    End Sub

End Class
