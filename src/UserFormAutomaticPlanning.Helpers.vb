' Looks up SKUs in a pivot array whose first column holds SKU keys and whose inner cells hold row
' numbers into a rolling-plan array, then sums, tests or stamps those cells. SKU keys are compared
' as strings, with numeric values passed through CLng first, so a Double 1001.0 and the text
' "1001" both become "1001". SumAllProduction and IsMultiLineProd scan the rows after the header
' row, up to maxIndex, and stop at the first row that matches. MarkCurrentSKU writes a
' rolling-plan row number into the cell for a given SKU and production line. On an exception, the
' two pivot readers show a message, close the form and return -1 or False. Two linear searches
' find a value in a String or Long array.
Partial Public Class UserFormAutomaticPlanning
    Inherits Form

    Public Function SumAllProduction(ByVal skuID As Object, ByVal ColIndx As Long, ByVal maxIndex As Long, ByRef arrPivot As Object(,), ByRef arrRollingPlan As Object(,)) As Double
        Try
            Dim totalProduction As Double
            Dim skuID_Str As String = ""
            Dim pivotSku As String = ""
            Dim i As Long
            Dim j As Integer
            totalProduction = 0

            ' Both dimensions must reach past index 0 and maxIndex must be positive; otherwise the
            ' total stays 0.
            If UBound(arrPivot, 1) > 0 And UBound(arrPivot, 2) > 0 And maxIndex > 0 Then

                If IsNumeric(skuID) Then
                    skuID_Str = CStr(CLng(skuID))
                Else
                    skuID_Str = CStr(skuID)
                End If

                'AP 9.0: maxIndex is only the max index of the rows (lines) of production for specific SKU.
                For i = LBound(arrPivot, 1) + 1 To maxIndex
                    If IsNumeric(arrPivot(i, 1)) Then
                        pivotSku = CStr(CLng(arrPivot(i, 1)))
                    Else
                        pivotSku = CStr(arrPivot(i, 1))
                    End If

                    If pivotSku = skuID_Str Then
                        ' The key column and the last column are skipped. Each positive cell in
                        ' between is a row of arrRollingPlan, so a cell holding 12 adds
                        ' arrRollingPlan(12, ColIndx) to the total.
                        For j = LBound(arrPivot, 2) + 1 To UBound(arrPivot, 2) - 1
                            If Not IsNothing(arrPivot(i, j)) Then
                                If arrPivot(i, j) > 0 Then
                                    totalProduction = totalProduction + arrRollingPlan(arrPivot(i, j), ColIndx)
                                End If
                            End If
                        Next
                        ' Only the first row with this SKU is summed, and later rows with the same
                        ' SKU are ignored.
                        Exit For
                    End If
                Next
            End If

            SumAllProduction = totalProduction
        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Automated Planning")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Me.Close()
            ' -1 marks the failure to the caller, and the form has already been closed by this
            ' point.
            SumAllProduction = -1
        End Try
    End Function

    Private Function IsMultiLineProd(ByVal skuID As Object, ByVal maxIndex As Long, ByRef arrPivot As Object(,)) As Boolean
        Try
            Dim skuID_Str As String = ""
            Dim pivotSku As String = ""
            Dim i As Long

            IsMultiLineProd = False

            If UBound(arrPivot, 1) > 0 And UBound(arrPivot, 2) > 0 And maxIndex > 0 Then

                If IsNumeric(skuID) Then
                    skuID_Str = CStr(CLng(skuID))
                Else
                    skuID_Str = CStr(skuID)
                End If

                For i = LBound(arrPivot, 1) + 1 To maxIndex
                    If IsNumeric(arrPivot(i, 1)) Then
                        pivotSku = CStr(CLng(arrPivot(i, 1)))
                    Else
                        pivotSku = CStr(arrPivot(i, 1))
                    End If

                    ' The result becomes True as soon as any scanned row carries the SKU, and no
                    ' production cells are read.
                    If pivotSku = skuID_Str Then
                        IsMultiLineProd = True
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbExclamation, "Automated Planning")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Me.Close()
            IsMultiLineProd = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True on the first equal element; an empty array with UBound -1 skips the loop and
    ''' gives False.
    ''' </summary>
    Private Function IsInVarArr(ByRef varArr As String(), ByVal vl As String) As Boolean
        Dim i As Integer

        IsInVarArr = False

        For i = LBound(varArr) To UBound(varArr)
            If varArr(i) = vl Then
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Returns the index of the first element equal to vl, or -1 when none matches, as with an
    ''' empty array.
    ''' </summary>
    Private Function IsInVarArr1(ByRef varArr As Long(), ByVal vl As Long) As Long
        Dim i As Integer

        IsInVarArr1 = -1

        For i = LBound(varArr) To UBound(varArr)
            If varArr(i) = vl Then
                Return i
            End If
        Next
    End Function

    Private Sub MarkCurrentSKU(ByRef arr As Object, ByVal sku_id As Object, ByVal prodLine As Object, ByVal maxIndex As Object, ByVal rowIndx As Object)
        Try

            Dim j As Integer
            Dim skuKey, lineKey As String
            Dim pivotSku, pivotLine As String
            Dim h As Object
            Dim LB_row, LB_col As Integer

            ' Each dimension needs an upper bound above 1; smaller arrays are left unchanged.
            If UBound(arr, 1) > 1 And UBound(arr, 2) > 1 Then

                LB_row = LBound(arr, 1)
                LB_col = LBound(arr, 2)
                If IsNumeric(sku_id) Then
                    ' Assigning the CLng result to a String stores its text, so 1001.0 and "1001"
                    ' both give the key "1001".
                    skuKey = CLng(sku_id)
                Else
                    skuKey = CStr(sku_id)
                End If

                If IsNumeric(prodLine) Then
                    lineKey = CLng(prodLine)
                Else
                    lineKey = CStr(prodLine)
                End If

                For h = LB_row + 1 To maxIndex
                    ' SKU keys are read from the column whose index equals the lower row bound,
                    ' and line headers from the row whose index equals the lower column bound.
                    If IsNumeric(arr(h, LB_row)) Then
                        pivotSku = CLng(arr(h, LB_row))
                    Else
                        pivotSku = arr(h, LB_row)
                    End If

                    If pivotSku = skuKey Then
                        For j = LBound(arr, 2) + 1 To UBound(arr, 2) - 1
                            If IsNumeric(arr(LB_col, j)) Then
                                pivotLine = CLng(arr(LB_col, j))
                            Else
                                pivotLine = arr(LB_col, j)
                            End If

                            ' The search stops at the first column whose header matches the line,
                            ' and only a cell that is not Nothing is overwritten.
                            If pivotLine = lineKey Then
                                If Not IsNothing(arr(h, j)) Then
                                    arr(h, j) = rowIndx
                                    Exit For
                                Else
                                    Exit For
                                End If
                            End If
                        Next

                        Exit For
                    End If
                Next

            End If
        Catch ex As Exception
            ' A failure here shows a message but, unlike the pivot readers, leaves the form open.
            MsgBox(ex.Message, vbExclamation, "Build Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub


End Class
