' Turns a start point and a count into an array of labels for consecutive time buckets, one label
' per bucket. GetTimePeriod picks the scheme from a numeric bucket type: 0 yearly, 1 half-year, 2
' quarterly, 3 monthly, 4 weekly, 5 daily. It builds yearly, weekly and daily labels itself. For
' the three sub-year schemes it passes GetBucketVar the number of periods per year and a letter.
' Both functions fill element 0 first, then grow the array by one slot for each further bucket. On
' an exception, each shows the message in a message box and returns the labels built so far.
Option Explicit On

Imports AddinExpress.MSO
Imports Microsoft.VisualBasic.FileIO
Imports System.Windows.Forms
Imports System.Security.Cryptography


Partial Public Class UserFormBuildRollingPlan
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Parameters are late-bound. iniVar is the half, quarter, month or week number for types 1 to
    ''' 4 and the month for type 5, and only type 5 uses iniDay. If the type is not 0 to 5, or a
    ''' required argument fails IsNumeric, no branch returns, so the final Return hands back the
    ''' one-element array with its entry unset.
    ''' </summary>
    Public Function GetTimePeriod(bucketType, iniYear, iniVar, iniDay, numBuckets)
        Dim timePeriod(0) As String
        Dim i As Object
        Dim maxVar As Object
        Dim yearSelected As Integer
        Dim datG As Date
        Dim stdate As Date
        Dim firstFlag As Boolean
        Dim curWeekPos As Integer
        Dim nxtWeekPos As Integer
        Dim firstFlagM As Boolean
        Dim curMonthPos As Integer
        Dim nxtMonthPos As Integer
        Dim bucketDay As String
        Dim bucketYear As Integer
        Dim firstFlagD As Boolean
        Dim bucketMonth As String

        Try
            Select Case bucketType
                Case 0 'Yearly
                    If IsNumeric(iniYear) And IsNumeric(numBuckets) Then
                        firstFlag = True
                        ' Yearly labels are the plain year numbers, so iniYear 2024 with 3 buckets
                        ' gives 2024, 2025 and 2026. With zero buckets the loop never runs and
                        ' element 0 stays unset.
                        For i = iniYear To ((iniYear + numBuckets) - 1)
                            If firstFlag = True Then
                                timePeriod(0) = i
                                firstFlag = False
                            Else
                                ReDim Preserve timePeriod(UBound(timePeriod) + 1)
                                timePeriod(UBound(timePeriod)) = i
                            End If
                        Next

                        Return timePeriod

                    End If
                Case 1 'Half Year
                    If IsNumeric(iniYear) And IsNumeric(iniVar) And IsNumeric(numBuckets) Then
                        ' Half years roll over after period 2, so year 2024, half 2 and three
                        ' buckets give 2024-H02, 2025-H01, 2025-H02.
                        Return GetBucketVar(iniYear, iniVar, numBuckets, 2, "H")
                    End If
                Case 2 'Quarterly
                    If IsNumeric(iniYear) And IsNumeric(iniVar) And IsNumeric(numBuckets) Then
                        Return GetBucketVar(iniYear, iniVar, numBuckets, 4, "Q")
                    End If
                Case 3 'Monthly
                    If IsNumeric(iniYear) And IsNumeric(iniVar) And IsNumeric(numBuckets) Then
                        ' Months use a two-digit number after M, so 2024-M12 is followed by
                        ' 2025-M01.
                        Return GetBucketVar(iniYear, iniVar, numBuckets, 12, "M")
                    End If
                Case 4 'Weekly
                    If IsNumeric(iniYear) And IsNumeric(iniVar) And IsNumeric(numBuckets) Then

                        ' Weekday with vbMonday counts Monday as 1, so day 5 minus the weekday of 4
                        ' January is the Monday of the week holding 4 January, which is week 1 (the
                        ' first week with at least four days in the new year). DateSerial rolls day
                        ' numbers below 1 back into December: if 4 January is a Sunday (7), week 1
                        ' starts at day -2, which is 29 December of the year before.
                        stdate = DateSerial(iniYear, 1, ((((iniVar - 1) * 7) + 5) - Weekday(DateSerial(iniYear, 1, 4), vbMonday)))


                        firstFlagM = True
                        ' The first pass labels stdate itself. Each later pass moves stdate
                        ' forward seven days before labelling it, so the buckets fall on
                        ' consecutive Mondays.
                        For j = 1 To numBuckets
                            If firstFlagM = True Then


                                ' For example, the Monday 29 December 2025 reports week 53 here,
                                ' but 1 January 2026 reports week 1, so the label becomes 2026-W01
                                ' rather than 2025-W53.
                                curWeekPos = DatePart("ww", stdate, vbMonday, vbFirstFourDays)
                                ' A week reported as 53 is relabelled with the week number and
                                ' year of the next 1 January, unless that 1 January is also in
                                ' week 53, which keeps the week's own year.
                                If curWeekPos = 53 Then
                                    nxtWeekPos = DatePart("ww", DateSerial(Year(stdate) + 1, 1, 1), vbMonday, vbFirstFourDays)
                                    If nxtWeekPos < curWeekPos Then
                                        curWeekPos = nxtWeekPos
                                        yearSelected = Year(DateSerial(Year(stdate) + 1, 1, 1))
                                    Else
                                        yearSelected = Year(stdate)
                                    End If
                                Else
                                    yearSelected = Year(stdate)
                                End If

                                ' Week numbers below 10 get a leading zero so labels keep a fixed
                                ' width, e.g. week 7 of 2024 becomes 2024-W07.
                                If curWeekPos > 9 Then
                                    timePeriod(0) = yearSelected & "-W" & curWeekPos
                                Else
                                    timePeriod(0) = yearSelected & "-W0" & curWeekPos
                                End If


                                firstFlagM = False
                            Else
                                ' The block below repeats the first bucket's labelling for each
                                ' later week, so any change to the label format has to be made in
                                ' both places.
                                ReDim Preserve timePeriod(UBound(timePeriod) + 1)
                                stdate = DateAdd("ww", 1, stdate)

                                curWeekPos = DatePart("ww", stdate, vbMonday, vbFirstFourDays)
                                If curWeekPos = 53 Then
                                    nxtWeekPos = DatePart("ww", DateSerial(Year(stdate) + 1, 1, 1), vbMonday, vbFirstFourDays)
                                    If nxtWeekPos < curWeekPos Then
                                        curWeekPos = nxtWeekPos
                                        yearSelected = Year(DateSerial(Year(stdate) + 1, 1, 1))
                                    Else
                                        yearSelected = Year(stdate)
                                    End If
                                Else
                                    yearSelected = Year(stdate)
                                End If

                                If curWeekPos > 9 Then
                                    timePeriod(UBound(timePeriod)) = yearSelected & "-W" & curWeekPos
                                Else
                                    timePeriod(UBound(timePeriod)) = yearSelected & "-W0" & curWeekPos
                                End If

                            End If
                        Next

                        Return timePeriod

                    End If
                Case 5 'Daily
                    If IsNumeric(iniYear) And IsNumeric(iniVar) And IsNumeric(iniDay) And IsNumeric(numBuckets) Then

                        ' DateSerial rolls an out-of-range month or day forward, so month 2, day
                        ' 30 of 2024 starts at 1 March 2024.
                        datG = DateSerial(iniYear, iniVar, iniDay)
                        firstFlagD = True
                        For j = 1 To numBuckets

                            If firstFlagD = True Then

                                If datG.Month > 9 Then
                                    bucketMonth = datG.Month
                                Else
                                    bucketMonth = "0" & datG.Month
                                End If

                                If datG.Day > 9 Then
                                    bucketDay = datG.Day
                                Else
                                    bucketDay = "0" & datG.Day
                                End If

                                ' Daily labels are year-month-day with month and day zero-padded
                                ' and a trailing period, e.g. 2024-03-01.
                                timePeriod(0) = datG.Year & "-" & bucketMonth & "-" & bucketDay & "."
                                firstFlagD = False
                            Else

                                ReDim Preserve timePeriod(UBound(timePeriod) + 1)
                                ' Stepping one day at a time lets month and year ends roll
                                ' naturally, so 31 December 2024 is followed by 2025-01-01.
                                datG = DateAdd(DateInterval.Day, 1, datG)

                                If datG.Month > 9 Then
                                    bucketMonth = datG.Month
                                Else
                                    bucketMonth = "0" & datG.Month
                                End If

                                If datG.Day > 9 Then
                                    bucketDay = datG.Day
                                Else
                                    bucketDay = "0" & datG.Day
                                End If

                                timePeriod(UBound(timePeriod)) = datG.Year & "-" & bucketMonth & "-" & bucketDay & "."
                            End If

                        Next
                        Return timePeriod

                    End If

            End Select

            Return timePeriod

        Catch ex As Exception
            ' The message box shows the exception text, and the labels stored so far are returned.
            ' Because the weekly and daily branches resize before they compute a label, the last
            ' slot may be unset.
            MsgBox(ex.Message, vbExclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Return timePeriod
        End Try

    End Function

    ''' <summary>
    ''' Builds labels of the form year-letter-number for a scheme with maxVar periods per year,
    ''' starting at period iniVar of year iniYear. varG holds the next period number to emit and
    ''' datG the year. When varG passes maxVar, the year advances and the count restarts at 1.
    ''' Rollover happens at most once per bucket, so an iniVar above maxVar makes the first label
    ''' period 1 of the following year.
    ''' </summary>
    Private Function GetBucketVar(iniYear, iniVar, numBuckets, maxVar, delSym)
        Dim timePeriod(0) As Object
        Dim datG As Object
        Dim varG As Object
        Dim i As Object
        datG = iniYear
        varG = iniVar
        Dim firstFlag As Boolean = True
        Dim bucketVar As String = ""
        Try

            For i = 1 To numBuckets

                ' Example with maxVar 4, year 2024, iniVar 3 and four buckets: 2024-Q03, 2024-Q04,
                ' then varG is 5, so this branch fails and the else branch emits 2025-Q01, leaving
                ' varG at 2 for 2025-Q02.
                If varG <= maxVar Then

                    If varG > 9 Then
                        bucketVar = datG & "-" & delSym & varG
                    Else
                        bucketVar = datG & "-" & delSym & "0" & varG
                    End If

                    varG = varG + 1

                Else

                    datG = datG + 1
                    varG = 1

                    If varG > 9 Then
                        bucketVar = datG & "-" & delSym & varG
                    Else
                        bucketVar = datG & "-" & delSym & "0" & varG
                    End If
                    varG = varG + 1
                End If

                If firstFlag = True Then
                    timePeriod(0) = bucketVar
                    firstFlag = False
                Else
                    ReDim Preserve timePeriod(UBound(timePeriod) + 1)
                    timePeriod(UBound(timePeriod)) = bucketVar
                End If

            Next i

            Return timePeriod

        Catch ex As Exception
            ' On error the labels built so far are returned, and GetTimePeriod passes them
            ' straight back to its caller.
            MsgBox(ex.Message, vbExclamation, "Rolling Plan")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Return timePeriod
        End Try

    End Function


End Class
