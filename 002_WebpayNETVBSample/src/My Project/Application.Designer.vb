Namespace My

    ' The Visual Basic application framework starts WebpaySampleForm and saves My.Settings on exit.
    Partial Friend Class MyApplication

        Public Sub New()
            Me.SaveMySettingsOnExit = True
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Webpay.NET_VBSample.WebpaySampleForm
        End Sub

    End Class

End Namespace
