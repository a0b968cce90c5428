Imports Microsoft.Office.Interop.Excel

' Add (Constraints group) on the data sheets: only the missing bucket rows are appended.
Public Class AddRecordsTests

    ''' <summary>
    ''' Pressing Add must keep the existing 2025-M04 rows and append only the one missing bucket,
    ''' 2025-M05, with one row per SKU.
    ''' </summary>
    <Fact>
    Public Sub AddOnDemandAppendsOnlyTheMissingBucketAndSkuRows()
        Using s As Session = DataTemplateTests.Built("Basic.Demand", "4", "0.5")
            Dim ws As Worksheet = s.Sheet("Basic.Demand")
            ' A hand-typed value in row 14 checks that rows already present are left as they are
            ' and not rewritten.
            ws.Cells(14, 4) = 150
            s.Filling(Buckets(3, "2025", "4", "2", "0.25")).Press("AdxRibbonButtonAddConstr")
            ' Row 14 still holds 150 and 0.5, not the newly filled 0.25, so the existing row was
            ' untouched.
            Assert.Equal(New Object() {"2025-M04", 1003.0, "Widget C", 150.0, 0.5}, RowValues(ws, 14, 5))
            Assert.Equal(New Object() {"2025-M05", 1001.0, "Widget A", Nothing, 0.25}, RowValues(ws, 15, 5))
            Assert.Equal(New Object() {"2025-M05", 1002.0, "Widget B", Nothing, 0.25}, RowValues(ws, 16, 5))
            Assert.Equal(New Object() {"2025-M05", 1003.0, "Widget C", Nothing, 0.25}, RowValues(ws, 17, 5))
            ' An empty row 18 shows that exactly three rows were appended, one for each SKU.
            Assert.Null(Value(ws, 18, 1))
        End Using
    End Sub

    ''' <summary>
    ''' On this sheet the rows have no SKU columns, so a single row per bucket is expected.
    ''' </summary>
    <Fact>
    Public Sub AddOnParamConstraintsAppendsOnlyTheMissingBuckets()
        Using s As Session = DataTemplateTests.Built("Basic.ParamConstraints", "4", "1000")
            Dim ws As Worksheet = s.Sheet("Basic.ParamConstraints")
            s.Filling(Buckets(3, "2025", "3", "3", "900")).Press("AdxRibbonButtonAddConstr")
            Assert.Equal(New Object() {"2025-M04", 1000.0}, RowValues(ws, 6, 2))
            Assert.Equal(New Object() {"2025-M05", 900.0}, RowValues(ws, 7, 2))
            ' An empty row 8 means only 2025-M05 was appended.
            Assert.Null(Value(ws, 8, 1))
            ' Any session message containing "Function" fails the test.
            Assert.Empty(s.Messages.Where(Function(m) m.Contains("Function")))
        End Using
    End Sub

    ' The reference sheet gets the SKU 1001 a second time, on WC2 with another description: pairs already there
    ' (2025-M01) are found by their SKU ID, and the new bucket gets every pair with its SKU ID.
    <Theory>
    <InlineData("Basic.Demand", "0.5")>
    <InlineData("Basic.OpenStocks", Nothing)>
    <InlineData("Basic.Param", Nothing)>
    Public Sub AnSkuWithTwoDescriptionsIsFoundByItsIdAndAddedWithItForEachPair(sheet As String, defaultValue As String)
        Using s As Session = DataTemplateTests.Built(sheet, "1", defaultValue)
            ' Adds a second reference row for SKU 1001 with a different description.
            TypeRows(s.Sheet("Basic.WorkCentersAndSkus"), 6, {{"WC2", 1001, "Widget A on WC2", 100, 1, 1, 50}})
            Dim ws As Worksheet = s.Sheet(sheet)
            s.Filling(Buckets(3, "2025", "1", "2", defaultValue)).Press("AdxRibbonButtonAddConstr")
            Assert.Equal(New Object() {"2025-M02", 1001.0, "Widget A"}, RowValues(ws, 6, 3))
            ' SKU 1001 gets a row for each of its descriptions, ordered directly after its first
            ' one.
            Assert.Equal(New Object() {"2025-M02", 1001.0, "Widget A on WC2"}, RowValues(ws, 7, 3))
            Assert.Equal(New Object() {"2025-M02", 1002.0, "Widget B"}, RowValues(ws, 8, 3))
            Assert.Equal(New Object() {"2025-M02", 1003.0, "Widget C"}, RowValues(ws, 9, 3))
            ' An empty row 10 shows that no rows beyond the four pairs were added.
            Assert.Null(Value(ws, 10, 1))
        End Using
    End Sub

End Class
