Public Class WebpaySampleFormTests

    Private Shared Function box(ByVal form As Form, ByVal name As String) As Control
        Return form.Controls.Find(name, True)(0)
    End Function

    <Fact>
    Public Sub LoadedFormShowsTheSettingsDefaultsAndConfiguresLog4net()
        Using form As New WebpaySampleForm()
            form.Show()
            Assert.Equal("localhost", box(form, "txtServers").Text)
            Assert.Equal("3006", box(form, "txtPort").Text)
            Assert.Equal("TEST0001", box(form, "txtClientID").Text)
            Assert.Equal("stubs/certs/client.p12", box(form, "txtCertPath").Text)
            Assert.Equal("webpay-stub", box(form, "txtPassword").Text)
            Assert.Equal("4111111111111111", box(form, "txtCard").Text)
            Assert.True(log4net.LogManager.GetRepository().Configured)
        End Using
    End Sub

End Class
