''' <summary>
''' Starts a session without the licence step and checks that the startup licence check leaves the
''' ribbon expired and records at least one message.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub AddinLoadsThroughTheHostAndItsLicenceCheckLeavesTheRibbonExpired()
        Using s As New Session()
            Assert.Equal("Expired", s.Button("AdxRibbonButtonRegister").Caption)
            Assert.False(s.Group("AdxRibbonGroupRollingPlan").Visible)
            Assert.False(s.Group("AdxRibbonGroupConstraints").Visible)
            Assert.True(s.Group("AdxRibbonGroupLicense").Visible)
            Assert.NotEmpty(s.Messages)
        End Using
    End Sub

End Class
