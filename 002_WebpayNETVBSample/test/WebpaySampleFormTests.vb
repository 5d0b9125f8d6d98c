Imports System.IO
Imports System.Text.RegularExpressions
Imports webpay.stub

''' <summary>
''' The form as the program creates it, against the gateway stand-in on loopback. Each test
''' starts its own stand-in on a free port.
''' </summary>
Public Class WebpaySampleFormTests
    Implements IDisposable

    Private Shared ReadOnly certificates As String = findCertificates()
    ''' <summary>
    ''' Port 0 asks for a free port; submit later reads the port actually used back from
    ''' gateway.Port.
    ''' </summary>
    Private ReadOnly gateway As New GatewayStandIn(0, Path.Combine(certificates, "server.p12"), GatewayStandIn.DEFAULT_PASSWORD)
    Private ReadOnly form As New WebpaySampleForm()
    ''' <summary>
    ''' Holds the port, certificate path and client ID as the form first showed them, so Dispose can
    ''' put them back after a test overwrites them.
    ''' </summary>
    Private ReadOnly shownBefore As New Dictionary(Of String, String)

    Public Sub New()
        ' Show runs first because it raises the form's Load, which fills the boxes from the
        ' settings before their values are copied below.
        form.Show()
        For Each name As String In New String() {"txtPort", "txtCertPath", "txtClientID"}
            shownBefore(name) = box(name).Text
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The boxes write through to the shared My.Settings, so they get their values back.
        For Each shown As KeyValuePair(Of String, String) In shownBefore
            box(shown.Key).Text = shown.Value
        Next
        ' The form is disposed before the gateway stops, so no submit can still be using the
        ' gateway when it stops.
        form.Dispose()
        gateway.Stop()
    End Sub

    Private Shared Function findCertificates() As String
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        ' Walks up from the output directory one parent at a time until a folder holds
        ' stubs/certs; past the root, Parent is Nothing and FullName throws.
        While Not Directory.Exists(Path.Combine(dir.FullName, "stubs", "certs"))
            dir = dir.Parent
        End While
        Return Path.Combine(dir.FullName, "stubs", "certs")
    End Function

    Private Function box(ByVal name As String) As Control
        ' Find searches nested containers too, and the first match is taken; a name with no
        ' control makes the (0) index throw.
        Return form.Controls.Find(name, True)(0)
    End Function

    ''' <summary>
    ''' Each call writes this test's gateway port and client certificate into the form, because the
    ''' boxes start from saved settings (port 3006 and a relative path). It then selects the
    ''' transaction type, clicks submit and returns the results text as it stands after the click.
    ''' </summary>
    Private Function submit(ByVal transactionType As String) As String
        box("txtPort").Text = gateway.Port.ToString()
        box("txtCertPath").Text = Path.Combine(certificates, "client.p12")
        CType(box("txnType"), ComboBox).SelectedItem = transactionType
        CType(box("submitPaymentButton"), Button).PerformClick()
        Return box("txtResults").Text
    End Function

    <Fact>
    Public Sub LoadedFormShowsTheSettingsDefaultsAndConfiguresLog4net()
        Assert.Equal("localhost", box("txtServers").Text)
        Assert.Equal("3006", box("txtPort").Text)
        Assert.Equal("TEST0001", box("txtClientID").Text)
        Assert.Equal("stubs/certs/client.p12", box("txtCertPath").Text)
        Assert.Equal("webpay-stub", box("txtPassword").Text)
        Assert.Equal("4111111111111111", box("txtCard").Text)
        Assert.True(log4net.LogManager.GetRepository().Configured)
    End Sub

    <Fact>
    Public Sub PurchaseAndStatusOfItsReferenceShowTheirBlocks()
        Dim results As String = submit("PURCHASE")
        ' Takes the digits after "Txn Reference", allowing any run of spaces before the colon;
        ' with no match the value is an empty string.
        Dim reference As String = Regex.Match(results, "Txn Reference\s+: (\d+)").Groups(1).Value
        Assert.Contains("Response Text      : DECLINED PURCHASE 1.00", results)

        box("txtTxnRef").Text = reference
        results = submit("STATUS")
        ' The results box keeps the purchase block when the status block is added, so each line
        ' shows up twice.
        Assert.Equal(2, Regex.Matches(results, "Response Text      : DECLINED PURCHASE 1.00").Count)
        Assert.Equal(2, Regex.Matches(results, "Txn Reference      : " & reference).Count)
    End Sub

    <Fact>
    Public Sub EmptyClientIdShowsTheExceptionAndGivesBackTheButtonsAndCursor()
        box("txtClientID").Text = ""
        Assert.Contains("System.Exception: Invalid clientID", submit("PURCHASE"))
        Assert.True(box("submitPaymentButton").Enabled)
        Assert.True(box("clearButton").Enabled)
        Assert.Equal(Cursors.Default, form.Cursor)
    End Sub

    <Fact>
    Public Sub GatewayThatDoesNotAnswerShowsBothConnectExceptionsThenTheBlock()
        ' With the gateway stopped before the submit, no connection can succeed.
        gateway.Stop()
        Dim results As String = submit("PURCHASE")
        Assert.Equal(2, Regex.Matches(results, "webpay.client.ConnectException").Count)
        Assert.EndsWith("======================================================" & vbCrLf & "======================================================" & vbCrLf, results)
    End Sub

    <Fact>
    Public Sub FailureAfterTheReferenceShowsTheStatusCheckLines()
        ' The answers to the completion and to the library's own three status checks are dropped.
        gateway.DropAnswers = 4
        Dim results As String = submit("PURCHASE")
        Assert.Contains("Attempt status transaction:" & vbCrLf & "Status Check Successful!", results)
        Assert.Contains("Response Text      : DECLINED PURCHASE 1.00", results)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheResults()
        submit("PURCHASE")
        CType(box("clearButton"), Button).PerformClick()
        ' After Clear the results box must be empty, even though submit had just filled it.
        Assert.Equal("", box("txtResults").Text)
    End Sub

End Class
