Imports AddinExpress.MSO
Imports System.Windows.Forms
Imports System.IO
Imports Newtonsoft.Json.Linq

Partial Public Class AddinRollingPlan
    Inherits AddinExpress.MSO.ADXAddinModule

    ''' <summary>
    ''' Returns 1 when more than 15 days remain, 2 when 1 to 15 remain, 3 when a key is needed or
    ''' the licence expired, and 0 when the ribbon is left unchanged. Selector 1 checks the stored
    ''' state, and selector 2 submits the user's key.
    ''' </summary>
    Private Function RibbonLicenseManager(ByVal strUsrLicenseKey As String, ByVal intVerifySelector As Integer) As Integer
        Try
            ' The file path is built on every call and handed to the checker, so the method keeps
            ' no licence state of its own between calls.
            Dim path As String = System.Windows.Forms.Application.UserAppDataPath
            Dim objLicenseInfo As New cTrial()
            ' The checker's result is read as a day count when above zero and as a status code
            ' otherwise; the value returned by this method is a separate 0 to 3 ribbon state.
            Dim intResult As Integer = 0
            ' The licence state file sits in the per-user application data folder, so each Windows
            ' user has a separate state.
            path = IO.Path.Combine(path + "\OCRPK.dat")

            If intVerifySelector = 1 Then
                ' Selector 1 passes an empty key, so only the stored state in the file decides the
                ' result.
                intResult = objLicenseInfo.LicenseManager(path, "", intVerifySelector)
                If IsNumeric(intResult) Then
                    ' A result of zero is not a day count here: it falls through to the final Else
                    ' below and is shown as expired.
                    If intResult > 0 Then
                        ' With more than 15 days left, the licence group is hidden and the button
                        ' is disabled. For example, 16 days returns 1 and 15 days returns 2.
                        If intResult > 15 Then
                            ' For example, 20 days gives the caption "Days Left:20".
                            Me.AdxRibbonButtonRegister.Caption = "Days Left:" + intResult.ToString
                            ' Tag records the state on the button: 2 for more than 15 days, 1 for
                            ' 15 or fewer, 0 when a key is needed, and -1 when expired.
                            Me.AdxRibbonButtonRegister.Tag = 2
                            Me.AdxRibbonButtonRegister.Enabled = False
                            Me.AdxRibbonGroupLicense.Visible = False
                            Me.AdxRibbonGroupRollingPlan.Visible = True
                            Me.AdxRibbonGroupConstraints.Visible = True
                            Return 1
                        ElseIf intResult >= 0 And intResult <= 15 Then
                            Me.AdxRibbonButtonRegister.Caption = "Days Left:" + intResult.ToString
                            Me.AdxRibbonButtonRegister.Tag = 1
                            Me.AdxRibbonButtonRegister.Enabled = True
                            Me.AdxRibbonGroupLicense.Visible = True
                            Me.AdxRibbonGroupRollingPlan.Visible = True
                            Me.AdxRibbonGroupConstraints.Visible = True
                            Return 2
                        Else
                            Return 0
                        End If
                    ElseIf intResult = -852 Then
                        Me.AdxRibbonButtonRegister.Caption = "Enter"
                        Me.AdxRibbonButtonRegister.Tag = 0
                        Me.AdxRibbonButtonRegister.Enabled = True
                        Me.AdxRibbonGroupLicense.Visible = True
                        Me.AdxRibbonGroupRollingPlan.Visible = False
                        Me.AdxRibbonGroupConstraints.Visible = False
                        Return 3
                    ElseIf intResult = -297 Then
                        Me.AdxRibbonButtonRegister.Caption = "Enter"
                        Me.AdxRibbonButtonRegister.Tag = 0
                        Me.AdxRibbonButtonRegister.Enabled = True
                        Me.AdxRibbonGroupLicense.Visible = True
                        Me.AdxRibbonGroupRollingPlan.Visible = False
                        Me.AdxRibbonGroupConstraints.Visible = False
                        Return 3
                    Else
                        Me.AdxRibbonButtonRegister.Caption = "Expired"
                        Me.AdxRibbonButtonRegister.Tag = -1
                        Me.AdxRibbonButtonRegister.Enabled = True
                        Me.AdxRibbonGroupLicense.Visible = True
                        Me.AdxRibbonGroupRollingPlan.Visible = False
                        Me.AdxRibbonGroupConstraints.Visible = False
                        Return 3
                    End If
                Else
                    Return 0
                End If
            ElseIf intVerifySelector = 2 Then
                ' Selector 2 sends the user's key, and a positive result is mapped with the same
                ' 15-day threshold as selector 1.
                intResult = objLicenseInfo.LicenseManager(path, strUsrLicenseKey, intVerifySelector)
                If IsNumeric(intResult) Then
                    If intResult > 0 Then
                        If intResult > 15 Then
                            Me.AdxRibbonButtonRegister.Caption = "Days Left:" + intResult.ToString
                            Me.AdxRibbonButtonRegister.Tag = 2
                            Me.AdxRibbonButtonRegister.Enabled = False
                            Me.AdxRibbonGroupLicense.Visible = False
                            Me.AdxRibbonGroupRollingPlan.Visible = True
                            Me.AdxRibbonGroupConstraints.Visible = True
                            Return 1
                        ElseIf intResult >= 0 And intResult <= 15 Then
                            Me.AdxRibbonButtonRegister.Caption = "Days Left:" + intResult.ToString
                            Me.AdxRibbonButtonRegister.Tag = 1
                            Me.AdxRibbonButtonRegister.Enabled = True
                            Me.AdxRibbonGroupLicense.Visible = True
                            Me.AdxRibbonGroupRollingPlan.Visible = True
                            Me.AdxRibbonGroupConstraints.Visible = True
                            Return 2
                        Else
                            ' Under selector 2 the expired state disables the button, while under
                            ' selector 1 it stays enabled.
                            Me.AdxRibbonButtonRegister.Caption = "Expired"
                            Me.AdxRibbonButtonRegister.Tag = -1
                            Me.AdxRibbonButtonRegister.Enabled = False
                            Me.AdxRibbonGroupLicense.Visible = True
                            Me.AdxRibbonGroupRollingPlan.Visible = False
                            Me.AdxRibbonGroupConstraints.Visible = False
                            Return 3
                        End If
                    Else
                        ' Under selector 2, zero and every negative result, including -852 and
                        ' -297, leave the ribbon exactly as it was and return 0, so a rejected key
                        ' does not change the display.
                        objLicenseInfo = Nothing
                        ' The reference is dropped, and then collection is forced and the code
                        ' waits for pending finalizers, so any finalizer of the checker runs
                        ' before control goes back to the caller.
                        GC.Collect()
                        GC.WaitForPendingFinalizers()
                        Return 0
                    End If
                Else
                    Return 0
                End If
            Else
                ' Any selector other than 1 or 2 touches neither the file nor the ribbon and
                ' returns 0.
                objLicenseInfo = Nothing
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Return 0
            End If
        Catch ex As Exception
            ' Any exception raised while checking or updating the ribbon is shown to the user and
            ' reported as 0, meaning ribbon unchanged. Ribbon properties already set before the
            ' failure keep their new values.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Rolling Plan Ribbon Manager")
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Return 0
        End Try

    End Function

End Class
