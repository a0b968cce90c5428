Imports Microsoft.Office.Interop.Excel

' Build Template (Constraints group) on the data sheets, buckets 2025-M01… from the dialog.
Public Class DataTemplateTests

    ''' <summary>
    ''' Rows run bucket by bucket, with the SKUs in order inside each bucket. For m = 1 and k = 2,
    ''' row 3 + 3 + 2 = 8 holds 2025-M02 and 1003. The SKU ID reads back as a Double, and the
    ''' quantity and stock constraint cells stay empty.
    ''' </summary>
    <Fact>
    Public Sub DemandGetsOneRowPerBucketAndSkuWithTheDefaultCoefficient()
        Using s As Session = Built("Basic.Demand", "4", "0.5")
            Dim ws As Worksheet = s.Sheet("Basic.Demand")
            Dim skus As Object(,) = {{1001, "Widget A"}, {1002, "Widget B"}, {1003, "Widget C"}}
            For m As Integer = 0 To 3
                For k As Integer = 0 To 2
                    Dim r As Integer = 3 + m * 3 + k
                    Assert.Equal(New Object() {"2025-M0" & (m + 1), CDbl(skus(k, 0)), skus(k, 1), Nothing, 0.5, Nothing}, RowValues(ws, r, 6))
                Next
            Next
            ' Four buckets × three SKUs fill exactly rows 3 to 14.
            Assert.Null(Value(ws, 15, 1))
        End Using
    End Sub

    <Fact>
    Public Sub WorkCentersConstraintsGetOneRowPerBucketAndDistinctWorkCentre()
        Using s As Session = Built("Basic.WorkCentersConstraints", "4", "1.5")
            Dim ws As Worksheet = s.Sheet("Basic.WorkCentersConstraints")
            For r As Integer = 3 To 10
                ' WC1 sits on odd rows and WC2 on even rows, and the bucket is (r - 3) \ 2 + 1.
                ' For r = 6 that gives 3 \ 2 + 1 = 2, so row 6 is 2025-M02 on WC2. The 1.5 in
                ' column C comes from the dialog's default.
                Assert.Equal(New Object() {"2025-M0" & ((r - 3) \ 2 + 1), If(r Mod 2 = 1, "WC1", "WC2"), 1.5}, RowValues(ws, r, 3))
            Next
            ' Four buckets × two distinct work centres give exactly eight rows.
            Assert.Null(Value(ws, 11, 1))
        End Using
    End Sub

    ''' <summary>
    ''' One bucket and no default value, so only the three SKU rows are expected.
    ''' </summary>
    <Fact>
    Public Sub OpenStocksGetTheSkuIdInColumnB()
        Using s As Session = Built("Basic.OpenStocks", "1", Nothing)
            Dim ws As Worksheet = s.Sheet("Basic.OpenStocks")
            Assert.Equal(New Object() {"2025-M01", 1001.0, "Widget A"}, RowValues(ws, 3, 3))
            Assert.Equal(New Object() {"2025-M01", 1002.0, "Widget B"}, RowValues(ws, 4, 3))
            Assert.Equal(New Object() {"2025-M01", 1003.0, "Widget C"}, RowValues(ws, 5, 3))
            Assert.Null(Value(ws, 6, 1))
        End Using
    End Sub

    ' One SKU on two work centres, typed with another description there: the pivot shows the SKU ID only on its
    ' first row, and every SKU/description pair still gets its row with its SKU ID.
    <Theory>
    <InlineData("Basic.Demand", "0.5")>
    <InlineData("Basic.OpenStocks", Nothing)>
    <InlineData("Basic.Param", Nothing)>
    Public Sub AnSkuWithTwoDescriptionsGetsARowPerPairAndTheLaterSkusAreKept(sheet As String, defaultValue As String)
        Using s As Session = New Session().BehindLicence()
            BuildFile(s)
            TypeWorkCentersAndSkus(s)
            ' Row 6 follows the three rows typed by TypeWorkCentersAndSkus and adds SKU 1001 on
            ' WC2 with a different description.
            TypeRows(s.Sheet("Basic.WorkCentersAndSkus"), 6, {{"WC2", 1001, "Widget A on WC2", 100, 1, 1, 50}})
            s.Activate(sheet)
            ' Bucket type 3 is Month, with a count of "1", so there is one bucket.
            s.Answering("OK").Filling(Buckets(3, "2025", "1", "1", defaultValue)).Press("AdxRibbonButtonBuildConstrTemplate")
            Dim ws As Worksheet = s.Sheet(sheet)
            ' SKU 1001 gets two rows, one per description, and 1002 and 1003 still follow. Row 7
            ' stays empty.
            Assert.Equal(New Object() {"2025-M01", 1001.0, "Widget A"}, RowValues(ws, 3, 3))
            Assert.Equal(New Object() {"2025-M01", 1001.0, "Widget A on WC2"}, RowValues(ws, 4, 3))
            Assert.Equal(New Object() {"2025-M01", 1002.0, "Widget B"}, RowValues(ws, 5, 3))
            Assert.Equal(New Object() {"2025-M01", 1003.0, "Widget C"}, RowValues(ws, 6, 3))
            Assert.Null(Value(ws, 7, 1))
        End Using
    End Sub

    ''' <summary>The example file with its master data, then Build Template (OK) on the sheet with monthly buckets from 2025-M01.</summary>
    Friend Shared Function Built(sheet As String, count As String, defaultValue As String) As Session
        ' BehindLicence returns the same session. The caller owns the returned session and
        ' disposes it through Using.
        Dim s As Session = New Session().BehindLicence()
        BuildFile(s)
        TypeWorkCentersAndSkus(s)
        s.Activate(sheet)
        s.Answering("OK").Filling(Buckets(3, "2025", "1", count, defaultValue)).Press("AdxRibbonButtonBuildConstrTemplate")
        Return s
    End Function

End Class
