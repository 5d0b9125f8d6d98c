Namespace My

    ' The program's settings. Each is user-scoped: the form's bindings write to them, and they
    ' are saved on exit when My.Application.SaveMySettingsOnExit is set.
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)
        Private Shared addedHandler As Boolean

        Private Shared Sub AutoSaveSettings(ByVal sender As Object, ByVal e As EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                ' Mono saves a value still at its default as empty, so each is set to itself first.
                For Each value As Global.System.Configuration.SettingsPropertyValue In defaultInstance.PropertyValues
                    value.PropertyValue = value.PropertyValue
                Next
                defaultInstance.Save()
            End If
        End Sub

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                SyncLock defaultInstance
                    If Not addedHandler Then
                        AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                        addedHandler = True
                    End If
                End SyncLock
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("localhost")>
        Public Property theServer() As String
            Get
                Return CType(Me("theServer"), String)
            End Get
            Set(ByVal value As String)
                Me("theServer") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("3006")>
        Public Property thePort() As String
            Get
                Return CType(Me("thePort"), String)
            End Get
            Set(ByVal value As String)
                Me("thePort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("TEST0001")>
        Public Property theDefaultClientId() As String
            Get
                Return CType(Me("theDefaultClientId"), String)
            End Get
            Set(ByVal value As String)
                Me("theDefaultClientId") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("stubs/certs/client.p12")>
        Public Property certificatePath() As String
            Get
                Return CType(Me("certificatePath"), String)
            End Get
            Set(ByVal value As String)
                Me("certificatePath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("webpay-stub")>
        Public Property certificatePassword() As String
            Get
                Return CType(Me("certificatePassword"), String)
            End Get
            Set(ByVal value As String)
                Me("certificatePassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("4111111111111111")>
        Public Property sampleCardNumber() As String
            Get
                Return CType(Me("sampleCardNumber"), String)
            End Get
            Set(ByVal value As String)
                Me("sampleCardNumber") = value
            End Set
        End Property
    End Class

End Namespace
