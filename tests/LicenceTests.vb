''' <summary>
''' Exercises the register button: each test sets how the session answers the opening question and
''' what the key dialog receives, clears the recorded messages and presses the button. A submitted
''' key leaves the caption "Expired" with both plan groups hidden. A blank key turns the box red
''' while the dialog stays open.
''' </summary>
Public Class LicenceTests

    <Fact>
    Public Sub SubmittedKeyCannotPassHereAndLeavesTheRibbonExpired()
        Using s As New Session()
            s.Answering("No").Filling(Sub(dialog)
                                          Session.Find(Of TextBox)(dialog, "TextBoxLicenseKey").Text = "ABCDE-FGHIJ-KLMNO-PQRST-UVWXY-Z1234"
                                          Session.Find(Of Button)(dialog, "OK_Button").PerformClick()
                                      End Sub)
            ' The messages from starting the session are cleared, so the first recorded message is
            ' the one raised by this press.
            s.Messages.Clear()
            s.Press("AdxRibbonButtonRegister")
            Assert.Equal("Would you like to obtain a License Key?", s.Messages.First())
            ' At least one more message follows the opening question once the key is submitted.
            Assert.True(s.Messages.Count > 1)
            Assert.Equal("Expired", s.Button("AdxRibbonButtonRegister").Caption)
            Assert.False(s.Group("AdxRibbonGroupRollingPlan").Visible)
            Assert.False(s.Group("AdxRibbonGroupConstraints").Visible)
        End Using
    End Sub

    <Fact>
    Public Sub BlankKeyTurnsTheBoxRedAndKeepsTheDialogOpen()
        Using s As New Session()
            Dim stayedOpen As Boolean, color As Drawing.Color
            s.Answering("No").Filling(Sub(dialog)
                                          Dim box As TextBox = Session.Find(Of TextBox)(dialog, "TextBoxLicenseKey")
                                          box.Text = "   "
                                          Session.Find(Of Button)(dialog, "OK_Button").PerformClick()
                                          ' Colour and visibility are read between the OK and
                                          ' Cancel clicks, while the refused blank key is still in
                                          ' the box.
                                          color = box.BackColor
                                          stayedOpen = dialog.Visible
                                          Session.Find(Of Button)(dialog, "Cancel_Button").PerformClick()
                                      End Sub)
            s.Messages.Clear()
            s.Press("AdxRibbonButtonRegister")
            Assert.Equal(Drawing.Color.Red, color)
            Assert.True(stayedOpen)
            ' Only the opening question is recorded, so the blank key raised no message of its
            ' own.
            Assert.Single(s.Messages)
        End Using
    End Sub

End Class
