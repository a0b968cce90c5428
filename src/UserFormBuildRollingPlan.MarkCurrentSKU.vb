Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form

#Region "Adjust downstream main SKU"


    '****************************************************************************************************
    'Procedure:     MarkCurrentSKU
    'Parameters:    arr (ByRef)
    '                   2D array with list of cells to be substited to value
    'Is Optional:   False
    'Type:          Object

    'Parameters:    sku_id
    '                   active sku ID
    'Is Optional:   False
    'Type:          Object

    'Parameters:    prodLine
    '                   active product line ID
    'Is Optional:   False
    'Type:          Object

    'Parameters:    maxIndex
    '                   Maximum array index reached (ie going downstream and past the bottom of the array.
    'Is Optional:   False
    'Type:          Object

    'Parameters:    rowIndx
    '                   substitution row number where input SKU has already been allocated
    'Is Optional:   False
    'Type:          Object

    'Return Values: None, arr is updated in place
    '
    'Date:          10/06/2014
    'Notes:         This module find cell containing SKU_ID and ProdLine ID as value
    '               It marks the matching cell with RowIndx
    '****************************************************************************************************
    Private Sub MarkCurrentSKU(ByRef arr As Object, ByVal sku_id As Object, ByVal prodLine As Object, ByVal maxIndex As Object, ByVal rowIndx As Object)

        Try
            Dim firstRow As Integer
            Dim firstCol As Integer
            Dim skuID_Str As String
            Dim prodLine_Str As String
            Dim val1 As String
            Dim val2 As String

            ' Bounds above 1 are required in both dimensions, so an array without a header row and
            ' column plus at least one data row and column is left untouched.
            If UBound(arr, 1) > 1 And UBound(arr, 2) > 1 Then
                'Getting array bounds
                firstRow = LBound(arr, 1)
                firstCol = LBound(arr, 2)

                ' Numeric IDs go through CLng so that 1001.0 and "1001" compare equal. CLng rounds
                ' half to even, so 12.5 becomes "12". A value beyond Long range raises an error,
                ' which the Catch reports.
                If IsNumeric(sku_id) Then
                    skuID_Str = CStr(CLng(sku_id))
                Else
                    skuID_Str = CStr(sku_id)
                End If

                If IsNumeric(prodLine) Then
                    prodLine_Str = CStr(CLng(prodLine))
                Else
                    prodLine_Str = CStr(prodLine)
                End If

                ' Row firstRow holds headers. Only rows up to maxIndex are searched, and a
                ' maxIndex past the array's upper bound raises an error.
                For i = firstRow + 1 To maxIndex
                    'Get active column value
                    If IsNumeric(arr(i, firstRow)) Then
                        val1 = CStr(CLng(arr(i, firstRow)))
                    Else
                        val1 = CStr(arr(i, firstRow))
                    End If

                    ' Only the first row whose key matches is handled.
                    If val1 = skuID_Str Then
                        'Found active SubstitutionGroup In current row, now find values For substitution
                        For j = LBound(arr, 2) + 1 To UBound(arr, 2) - 1
                            'get Item In the downstream column

                            If IsNumeric(arr(firstCol, j)) Then
                                ' Header cells get the same numeric normalisation as the IDs, so
                                ' both sides compare in one form.
                                val2 = CStr(CLng(arr(firstCol, j)))
                            Else
                                val2 = CStr(arr(firstCol, j))
                            End If

                            'Find matching Item In the substitution row
                            If val2 = prodLine_Str Then
                                'Set indx as rowId (number) only where the cell already holds a value
                                If Not IsNothing(arr(i, j)) Then
                                    ' Empty (Nothing) cells stay empty. Only the first matching
                                    ' column is marked.
                                    arr(i, j) = rowIndx
                                End If

                                'stop looking In that column
                                Exit For
                            End If
                        Next

                        'Once item has been added, exit
                        'Per the above loop, ensure that loop variable is correcly changed in case it did not loop through all values (exit pre ifself)
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
            ' Any failure is shown to the user and the procedure returns without rethrowing.
            MsgBox(ex.Message(), MsgBoxStyle.Exclamation, "Build Rolling Plan")
            ' Forces a collection and waits for finalizers so that dropped Interop wrappers are
            ' cleaned up before returning.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Sub

#End Region
End Class
