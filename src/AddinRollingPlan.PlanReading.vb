' Reads the rolling plan workbook into memory for the add-in and handles the ribbon's license
' registration button. GetRollingPlan takes a lookup column from the dictionary worksheet. It then
' copies the plan worksheet into a 1-based two-dimensional array and records which columns hold
' planned values, which hold required times, and which rows are work centres, by comparing cells
' with fixed dictionary entries. The index arrays it returns are positions in that array, not
' sheet numbers. GetDemandAddress does a similar lookup over a demand array and returns the row
' matching a bucket and SKU. Both finders turn numeric values into whole-number text before
' comparing, so 12 and "12.0" count as equal.
Imports System.IO
Imports AddinExpress.MSO
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop.Excel
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Net.Mail
Imports System.Security
Imports System.Data.OleDb
Imports System.Net.NetworkInformation


Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule


    'Demand ID
    Function GetDemandAddress(ByVal skuID, ByVal BucketID, ByRef arrDmnd) As Object


        ' Zero doubles as the not-found result, which callers can tell apart from a hit when the
        ' array is 1-based, as arrays read from an Excel range are.
        Dim DmndAddress As Long = 0

        Dim strSKU As String
        Dim strBucket As String
        Dim strTmpBucket As String
        Dim strTmpSKU As String

        'Loop through array
        DmndAddress = 0

        ' Arrays whose first upper bound is below 1 are not searched.
        If UBound(arrDmnd, 1) >= 1 Then
            ' Linear scan that stops at the first row whose bucket (column 1) and SKU (column 2)
            ' both match, so with duplicate rows the earliest index wins.
            For i As Integer = LBound(arrDmnd, 1) To UBound(arrDmnd, 1)
                If Not skuID Is Nothing And Not BucketID Is Nothing Then

                    ' Numeric keys are rounded to Long and turned into text, so a SKU passed as
                    ' 1001.0 becomes "1001" and matches a cell holding 1001; CLng rounds halves to
                    ' even, so 2.5 becomes "2".
                    If IsNumeric(skuID) Then
                        strSKU = CLng(skuID)
                    Else
                        strSKU = skuID.ToString()
                    End If
                    If IsNumeric(BucketID) Then
                        strBucket = CLng(BucketID)
                    Else
                        strBucket = BucketID.ToString()
                    End If

                    'Copy values
                    If Not arrDmnd Is Nothing Then

                        'Get bucket
                        If IsNumeric(arrDmnd(i, 1)) Then
                            strTmpBucket = CLng(arrDmnd(i, 1))
                        Else
                            strTmpBucket = arrDmnd(i, 1)
                        End If
                        'Get sku
                        If IsNumeric(arrDmnd(i, 2)) Then
                            strTmpSKU = CLng(arrDmnd(i, 2))
                        Else
                            strTmpSKU = arrDmnd(i, 2)
                        End If
                        'compare values exiting loop if found
                        If (strTmpBucket = strBucket) And (strTmpSKU = strSKU) Then
                            'Assign value
                            DmndAddress = i
                            Exit For
                        End If

                    End If

                End If
            Next
        End If
        'Return address
        Return DmndAddress

    End Function


    ''' <summary>
    ''' Returns True only when both sheets load and at least one planned column, one required-time
    ''' column and one work-centre row are found; every other path returns False, most after a
    ''' message box, and the ByRef outputs may already be partly filled when it does.
    ''' </summary>
    Function GetRollingPlan(ByRef arrRollingPlan As Object(,), _
    ByRef arrDictionary As Object(,), _
    ByRef arrWorkCenters() As Long, _
    ByRef arrPlannedCols() As Long, _
    ByRef arrReqTimes() As Long, _
    ByRef NumRows As Long, _
    ByRef NumCols As Long) As Boolean

        Dim Row As Integer
        Dim strCell As String
        Dim lngCell As Long
        ' Sheet row 5 holds the column headers; because the copied array starts at sheet row 2,
        ' array row 4 is that header row, and array rows from 5 on are sheet rows from 6 on.
        Dim intHeaderStartRow As Integer = 5
        Dim intHeaderRow As Integer = 4

        Dim bPlanHdrFound As Boolean
        Dim bReqHdrFound As Boolean
        Dim bWorkCentre As Boolean

        Dim bPlanInit As Boolean
        Dim bReqInit As Boolean
        Dim bWCInit As Boolean


        Try

            'Get lookups
            Dim xlDictionary = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(9))

            If Not xlDictionary Is Nothing Then

                With xlDictionary

                    ' Column C, rows 1 to 69, becomes a 69-by-1 array indexed as (n, 1); entries
                    ' 9, 18 and 14 are the labels matched below.
                    arrDictionary = .Range(.Cells(1, 3), .Cells(69, 3)).Value

                End With
                ReleaseComObject(xlDictionary)

            Else

                MsgBox("There seems to bee a problem with Dictionary! Please, rebuild the file!", vbOKOnly, "Rolling Plan")
                Return False

            End If


            'get rolling plan data
            Dim xlRollingPlan = ExcelApp.ActiveWorkbook.Worksheets(arrWorksheetNames(0))

            If Not xlRollingPlan Is Nothing Then


                With xlRollingPlan

                    If .FilterMode = True Then

                        ' Clears any AutoFilter so that hidden rows are counted and copied as
                        ' well.
                        .ShowAllData()

                    End If

                    ' A1 and C1 are overwritten with counting formulas on every call: A1 counts
                    ' non-empty cells in column B, C1 counts non-empty cells in header row 5, and
                    ' only these cells are recalculated.
                    .Range(.Cells(1, 1), .Cells(1, 1)).Formula = "=IFERROR(COUNTA(B:B),0)"
                    .Range(.Cells(1, 3), .Cells(1, 3)).Formula = "=IFERROR(COUNTA(" & intHeaderStartRow & ":" & intHeaderStartRow & "),0)"
                    .Range(.Cells(1, 1), .cells(1, 3)).Calculate()

                    If IsNumeric(.Cells(1, 1).value) Then
                        If IsNumeric(.cells(1, 3).Value) Then

                            NumRows = .Cells(1, 1).Value
                            NumCols = .Cells(1, 3).Value

                            ' Requires more than 4 filled cells in column B and more than 3
                            ' headers; smaller sheets are rejected.
                            If NumRows > 4 And NumCols > 3 Then

                                ' Copies from sheet row 2 to row NumRows+2 and from column 1 to
                                ' column NumCols+1; with NumRows 10 and NumCols 20 that is A2:U12,
                                ' an array of 11 rows by 21 columns whose column indexes equal
                                ' sheet columns.
                                arrRollingPlan = .Range(.Cells(2, 1), .Cells(CLng(.Cells(1, 1).Value + 2), CLng(.Cells(1, 3).Value + 1))).Value
                                ReleaseComObject(xlRollingPlan)

                                If Not arrRollingPlan Is Nothing Then


                                    bReqHdrFound = False
                                    bPlanHdrFound = False
                                    bWorkCentre = False

                                    bReqInit = True
                                    bPlanInit = True
                                    bWCInit = True

                                    ' Each list starts with one slot; the first hit fills slot 0
                                    ' and later hits are appended, so when nothing matches the
                                    ' list still holds a single 0 and only the found flags show
                                    ' the miss.
                                    ReDim arrPlannedCols(0)
                                    ReDim arrReqTimes(0)

                                    ' Scans header cells from column 5 rightward; a header equal
                                    ' to dictionary entry 9 marks a planned column and one equal
                                    ' to entry 18 a required-time column, while all other headers
                                    ' are ignored.
                                    For Row = intHeaderRow + 1 To UBound(arrRollingPlan, 2)

                                        If arrRollingPlan(4, Row) = arrDictionary(9, 1) Then

                                            If bPlanInit = True Then
                                                arrPlannedCols(0) = Row
                                                bPlanInit = False
                                                bPlanHdrFound = True
                                            Else
                                                ReDim Preserve arrPlannedCols(UBound(arrPlannedCols, 1) + 1)
                                                arrPlannedCols(UBound(arrPlannedCols, 1)) = Row
                                            End If

                                        ElseIf arrRollingPlan(4, Row) = arrDictionary(18, 1) Then

                                            If bReqInit = True Then
                                                arrReqTimes(0) = Row
                                                bReqInit = False
                                                bReqHdrFound = True
                                            Else
                                                ReDim Preserve arrReqTimes(UBound(arrReqTimes, 1) + 1)
                                                arrReqTimes(UBound(arrReqTimes, 1)) = Row
                                            End If

                                        End If

                                    Next Row

                                    'workcentres
                                    bWCInit = True
                                    ' Resizing to one slot with Preserve keeps whatever slot 0
                                    ' already held until the first work-centre row overwrites it.
                                    ReDim Preserve arrWorkCenters(0)
                                    ' Walks array rows from 5 (sheet row 6) down, normalising
                                    ' column B as GetDemandAddress does, so a cell holding 3.0
                                    ' compares as "3"; rows whose text equals dictionary entry 14
                                    ' are stored as work centres.
                                    For Row = intHeaderStartRow To UBound(arrRollingPlan, 1)

                                        If IsNumeric(arrRollingPlan(Row, 2)) Then
                                            lngCell = CLng(arrRollingPlan(Row, 2))
                                            strCell = lngCell.ToString()
                                        Else
                                            strCell = CStr(arrRollingPlan(Row, 2))
                                        End If
                                        If strCell = arrDictionary(14, 1) Then
                                            If bWCInit = True Then
                                                arrWorkCenters(0) = Row
                                                bWCInit = False
                                                bWorkCentre = True
                                            Else
                                                ReDim Preserve arrWorkCenters(UBound(arrWorkCenters, 1) + 1)
                                                arrWorkCenters(UBound(arrWorkCenters, 1)) = Row
                                            End If
                                        End If
                                    Next Row

                                    ' All three lists must be non-empty; a sheet missing any of
                                    ' them is treated as needing a rebuild.
                                    If bPlanHdrFound = False Or bReqHdrFound = False Or bWorkCentre = False Then
                                        MsgBox("Please, rebuild Rolling Plan as no Work Centers could be found or headers' definitions do not match entries in the Dictionary!", vbOKOnly, "Rolling Plan")
                                        Return False
                                    Else
                                        GetRollingPlan = True
                                        Exit Function
                                    End If

                                Else
                                    Return False
                                End If


                            Else
                                ReleaseComObject(xlRollingPlan)
                                Return False
                            End If

                        End If
                    End If

                    ReleaseComObject(xlRollingPlan)
                    Return False

                End With

            Else
                Return False
            End If

        Catch ex As Exception

            MsgBox(ex.Message, MsgBoxStyle.Exclamation, title:="Rolling Plan")
            ' Forcing a collection and waiting for finalizers lets the runtime release COM
            ' wrappers for Excel objects still held when the error occurred.
            GC.Collect()
            GC.WaitForPendingFinalizers()

            Return False

        End Try


    End Function


    Private Sub AdxRibbonButtonRegister_OnClick(ByVal sender As Object, ByVal control As AddinExpress.MSO.IRibbonControl, ByVal pressed As Boolean) Handles AdxRibbonButtonRegister.OnClick
        'opens dialogue to input key
        'validates then saves key on number of users sheet 
        Dim krVerify As UserFormLicenseKeyVerification
        Dim intLicenceCount As Integer


        Try

            ' Nothing happens while IsEditing reports True.
            If Not IsEditing() Then

                ' Answering Yes only opens the web page in the default browser; the key dialog
                ' appears only on No.
                If MsgBox("Would you like to obtain a License Key?", MsgBoxStyle.YesNo, "Rolling Plan") = MsgBoxResult.Yes Then
                    Call System.Diagnostics.Process.Start("https://vendor.example/downloadableproducts/")
                Else

                    krVerify = New UserFormLicenseKeyVerification

                    If Not krVerify Is Nothing Then

                        With krVerify

                            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                                ' The trimmed key is passed to RibbonLicenseManager with the
                                ' argument 2; a cancelled dialog skips this call.
                                intLicenceCount = RibbonLicenseManager(krVerify.TextBoxLicenseKey.Text.Trim(), 2)
                            End If

                        End With

                        krVerify = Nothing
                        GC.Collect()
                        GC.WaitForPendingFinalizers()

                    End If

                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, title:="Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try


    End Sub

End Class
