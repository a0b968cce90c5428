Imports System.Windows.Forms.Form
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports System.Reflection

Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Fills the cache sheet with one row per bucket and pivot row label: bucket, label, constr. If
    ''' arrBuckets(0) is Nothing, nothing is written, but the StartTo sheet is still cleared.
    ''' </summary>
    Public Sub BuildWCConstraints(ByRef arrBuckets As Object, ByVal constr As Single)

        'create a pivot table from rngChache and copy content from to the PvtTbl.StartTo cell

        'arrBuckets contains the the time buckets(dates)

        '.rngChache is the output from the steps in  Macro1

        '.StartTo range defined as TargetRange/pivotFilters are the columns of pivot table 

        'the columns of pivot table are: (BackOrder	DelReq	DefQty WC)
        'thePivotFields are displayed below these header on rows 3 and 4

        Dim rngSource As Excel.Range
        Dim ItemsRng2D(,) As Object  'the range converted to an array base 1

        Try

            Dim xlApp As Excel.Application 'current viewed excel app
            ' This throws when no Excel instance is running. The Catch below reports it.
            xlApp = AddinRollingPlan.CurrentInstance.ExcelApp
            If Not xlApp Is Nothing Then

                '--------------------------------------
                'get the reference to the worksheets
                '--------------------------------------
                Dim wsRef As Excel.Worksheet 'reference worksheet to populate data
                Dim wsCache As Excel.Worksheet 'rngCache Worksheet
                Dim wsStartTo As Excel.Worksheet 'worksheet .StartTo

                wsRef = xlApp.ActiveWorkbook.Worksheets(Me._ref_Worksheet_Name)
                If Not wsRef Is Nothing Then

                    wsCache = xlApp.ActiveWorkbook.Worksheets(Me._Worksheet_Name)
                    If Not wsCache Is Nothing Then

                        wsStartTo = xlApp.ActiveWorkbook.Worksheets(Me._Worksheet_Worksheet_Name)
                        If Not wsStartTo Is Nothing Then

                            '--------------------------------------
                            'prepare data before pivot
                            '--------------------------------------
                            Dim BeginsRowIndex As Integer = 3 'the index where the range to display begins
                            Dim BeginsColumnIndex As Integer = 1 'the index where the range to display begins

                            ' The sheet is emptied first so the COUNTA formulas in row 3 only see
                            ' this pivot's output.
                            wsStartTo.Cells.Delete(Excel.XlDirection.xlUp) 'delete all content from startto worksheet and shift up

                            'do not continue without any buckets value
                            If Not IsNothing(arrBuckets(0)) Then

                                ' Filters are cleared so the sheets are read in full.
                                If wsCache.FilterMode Then wsCache.ShowAllData()

                                If wsRef.FilterMode Then wsRef.ShowAllData()

                                'the range of the rngcache and put count the rows    - the cache range can not be used because it has blank rows
                                Dim rngRowCount As Excel.Range

                                rngRowCount = wsRef.Range(wsRef.Cells(1, 1), wsRef.Cells(1, 1)) 'get a range on the current worksheet

                                If Not rngRowCount Is Nothing Then
                                    ' A1 of the reference sheet is overwritten with a row count.
                                    ' With 10 filled cells in column B from row 2 on, rowCount is
                                    ' 11, so the range is A2:G11.
                                    rngRowCount.Cells(1, 1).Formula = "=COUNTA(B:B)+1" 'count the rows 
                                    rngRowCount.Calculate()

                                    'the count result
                                    Dim rowCount = rngRowCount.Cells(1, 1).value
                                    ' A count above 2 means the range holds the header row plus at
                                    ' least one data row.
                                    If IsNumeric(rowCount) AndAlso rowCount > 2 Then

                                        'create the range from the RngChache
                                        rngSource = wsRef.Range(wsRef.Cells(2, 1), wsRef.Cells(CLng(rowCount), 7)) 'the range to populate
                                        'this range has the name rngChache

                                        If Not rngSource Is Nothing Then

                                            ' The pivot cache below refers to this range by its
                                            ' name, so the two names must match.
                                            rngSource.Name = "rngChache" 'for the next steps
                                            'PivotCache from the rngChache
                                            Dim pvtCch As Excel.PivotCache
                                            pvtCch = xlApp.ActiveWorkbook.PivotCaches().Add(Excel.XlPivotTableSourceType.xlDatabase, "rngChache")

                                            If Not pvtCch Is Nothing Then

                                                Dim TargetRange As Excel.Range
                                                ' The pivot's top-left cell is A4, just below the
                                                ' count cells in row 3.
                                                TargetRange = wsStartTo.Range(wsStartTo.Cells(4, 1), wsStartTo.Cells(4, 1))

                                                If Not TargetRange Is Nothing Then

                                                    TargetRange.Name = "TargetRange"
                                                    'PivotTable from the Cache pvtCch
                                                    'from this Worksheet TargetRange->(TopLeftCell)
                                                    Dim pvtTbl As Excel.PivotTable = pvtCch.CreatePivotTable("TargetRange", "PivotTable3", Missing.Value, Missing.Value)

                                                    If Not pvtTbl Is Nothing Then
                                                        Dim pivotfield1, pivotfield2 As Object

                                                        ' Field names come from the header texts in the
                                                        ' first two columns. Column A becomes the row field
                                                        ' and column B is counted. An empty or unknown
                                                        ' header makes the PivotFields lookup throw.
                                                        pivotfield1 = rngSource.Cells(1, 1).value '"Back Order"
                                                        pivotfield2 = rngSource.Cells(1, 2).Value '"DelReq"

                                                        With pvtTbl.PivotFields(pivotfield1) ' stands for Back Order column
                                                            .Orientation = Excel.XlPivotFieldOrientation.xlRowField
                                                            .Position = 1
                                                        End With

                                                        With pvtTbl.PivotFields(pivotfield2) ' stands for DelReq column 
                                                            .Orientation = Excel.XlPivotFieldOrientation.xlDataField
                                                            .function = Excel.XlConsolidationFunction.xlCount
                                                        End With

                                                        'get the available Pivot filed Items
                                                        'retrieve the item value for the new pivot table
                                                        With wsStartTo
                                                            Dim pvtWCItemsRng As Excel.Range 'the range to load the items in
                                                            Dim pvtWCNameItemsRng As Excel.Range 'the range to load the items in

                                                            pvtWCItemsRng = .Range(.Cells(3, 2), .Cells(3, 2))

                                                            If Not pvtWCItemsRng Is Nothing Then

                                                                pvtWCNameItemsRng = .Range(.Cells(3, 3), .Cells(3, 3))

                                                                If Not pvtWCNameItemsRng Is Nothing Then

                                                                    ' B3 holds the last pivot row to read. It counts the
                                                                    ' non-blank cells in column A, where the pivot
                                                                    ' starts at A4, and adds 2. Six cells give 8, so
                                                                    ' rows 5 to 8 are read.
                                                                    pvtWCItemsRng.Formula = "=COUNTA(A:A)+2"
                                                                    ' C3 holds the number of columns to read: the count
                                                                    ' of non-blank cells in pivot row 5.
                                                                    pvtWCNameItemsRng.Formula = "=COUNTA(5:5)"

                                                                    pvtWCItemsRng.Calculate()
                                                                    pvtWCNameItemsRng.Calculate()

                                                                    'read the range in a 2D array
                                                                    ItemsRng2D = .Range(.Cells(5, 1), .Cells(.Cells(3, 2).value, .Cells(3, 3).value)).Value(Excel.XlRangeValueDataType.xlRangeValueDefault)


                                                                    'all buckets (lines ) are filled with WC constraints from pivot table
                                                                    If Not ItemsRng2D Is Nothing Then

                                                                        If ItemsRng2D.GetUpperBound(0) > 0 Then

                                                                            ' Output starts at row 3 of the cache sheet. Each
                                                                            ' bucket gets one block of rows, so 2 buckets with 3
                                                                            ' labels fill rows 3 to 8.
                                                                            Dim rowMin As Integer = BeginsRowIndex 'the firt row ->5 is reserved for the headers
                                                                            'there is one PivotField for every Work Center

                                                                            For bIndex = LBound(arrBuckets) To UBound(arrBuckets)

                                                                                ' The loop starts one past the lower bound, which
                                                                                ' skips pivot row 5. Only column 1, the row labels,
                                                                                ' is used.
                                                                                For WCIndex = ItemsRng2D.GetLowerBound(0) + 1 To ItemsRng2D.GetUpperBound(0) 'all WorkCenters minus the first 
                                                                                    'current bucket - name
                                                                                    wsCache.Cells(rowMin, 1) = arrBuckets(bIndex)
                                                                                    wsCache.Cells(rowMin, 2) = ItemsRng2D(WCIndex, 1) 'core cap value for the found WC
                                                                                    wsCache.Cells(rowMin, 3) = constr
                                                                                    rowMin = rowMin + 1 'the row value for the next WC for the same time range
                                                                                Next

                                                                            Next

                                                                        End If

                                                                    End If

                                                                    ' COM references are released from inner to outer,
                                                                    ' in reverse order of acquisition.
                                                                    ReleaseComObject(pvtWCNameItemsRng)
                                                                End If

                                                                ReleaseComObject(pvtWCItemsRng)
                                                            End If

                                                        End With

                                                        ReleaseComObject(pvtTbl)
                                                        '-------END PIVOT
                                                    End If
                                                    ReleaseComObject(TargetRange)
                                                End If
                                                ReleaseComObject(pvtCch)
                                            End If

                                            ReleaseComObject(rngSource)
                                        End If

                                    End If

                                    ReleaseComObject(rngRowCount)
                                End If

                            End If

                            ' The StartTo sheet is only scratch space. This removes the pivot
                            ' output and the count formulas.
                            wsStartTo.Cells.Delete() 'delete all content from startto worksheet and shift up

                            ReleaseComObject(wsStartTo)

                            ItemsRng2D = Nothing

                            ' Collecting after ReleaseComObject frees the remaining runtime
                            ' wrappers so Excel can drop its references.
                            GC.Collect()
                            GC.WaitForPendingFinalizers()

                        End If

                        wsCache.Cells.EntireColumn.AutoFit()

                        ReleaseComObject(wsCache)
                    End If

                    ReleaseComObject(wsRef)
                End If

                ReleaseComObject(xlApp)
            End If

        Catch ex As Exception
            ' On any failure, rows already written to the cache sheet stay in place.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Build Work Centers' Constraints")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub

End Class
