' A Windows Forms sample that builds a credit-card request from the form's fields, sends it
' through the Webpay client library and prints the returned fields into the results box. The
' submit handler disables the controls and creates the client from the client ID, certificate path
' and password. It then sets the servers, port and request values and runs execute inside a small
' retry loop. If execute fails with anything other than a connection error, the same object is
' switched to a STATUS request and polled. The logger is assigned only in the Load handler, so any
' handler that logs depends on Load having run first.
Imports webpay.client
Imports log4net.Config
Imports log4net
Imports System.Threading

Public Class WebpaySampleForm

    ''' <summary>
    ''' Remains Nothing until WebpaySampleForm_Load runs, so it must not be used from the
    ''' constructor or from setComboBoxSelections.
    ''' </summary>
    Private logger As ILog

    ''' <summary>
    ''' Kept as a string because it is concatenated into the composite format in appendToResult,
    ''' which produces "{0,-18} : {1,-18}".
    ''' </summary>
    Private Const OUTPUT_COLUMN_WIDTH = "18"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        setComboBoxSelections()

    End Sub


    Private Sub clearButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles clearButton.Click
        txtResults.Clear()
    End Sub


    Private Sub selectCertificateButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles selectCertificateButton.Click
        myOpenFileDialog.ShowDialog()
        txtCertPath.Text = myOpenFileDialog.FileName
        ' ShowDialog's result is not checked, so the path box takes whatever FileName holds once
        ' the dialog closes, and that value is what gets logged.
        logger.Info("Selected Certificate: " & txtCertPath.Text)
    End Sub

    ''' <summary>
    ''' Pairs with stopPaymentActions. execute blocks the UI thread, so the disabled buttons and
    ''' wait cursor are the only sign that work is running.
    ''' </summary>
    Private Sub startPaymentActions()
        submitPaymentButton.Enabled = False
        clearButton.Enabled = False
        Cursor = Cursors.WaitCursor
    End Sub

    Private Sub stopPaymentActions()
        submitPaymentButton.Enabled = True
        clearButton.Enabled = True
        Cursor = Cursors.Default
        ' Moves the caret to the end of the text before scrolling, so the latest output is what
        ' stays in view.
        txtResults.SelectionStart = txtResults.Text.Length
        txtResults.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Reads fixed response keys from the client object. Empty values are dropped by
    ''' appendToResult, so only the fields that were actually returned are printed between the two
    ''' separator lines.
    ''' </summary>
    Private Sub reportResult( ByVal webpayObject As Global.webpay.client.Webpay )
        ' Output results to screen
        txtResults.AppendText( vbCrLf + "======================================================")
        appendToResult( "Result", webpayObject.getValue("RESULT"))
        appendToResult( "Response Code", webpayObject.getValue("RESPONSECODE"))
        appendToResult( "Error Message", webpayObject.getValue("ERROR"))
        appendToResult( "Response Text", webpayObject.getValue("RESPONSETEXT"))
        appendToResult( "Authorisation Code", webpayObject.getValue("AUTHCODE"))
        appendToResult( "Pre Auth Number", webpayObject.getValue("PREAUTHNUMBER"))
        appendToResult( "Settlement Date", webpayObject.getValue("SETTLEMENTDATE"))
        appendToResult( "Currency", webpayObject.getValue("CURRENCY"))
        appendToResult( "Original Txn Ref", webpayObject.getValue("ORIGINALTXNREF"))
        appendToResult( "Auth Num", webpayObject.getValue("AUTHORISATIONNUMBER"))
        appendToResult( "CCV Response", webpayObject.getValue("CCVRESPONSE"))
        appendToResult( "Txn Reference", webpayObject.getValue("TXNREFERENCE"))
        txtResults.AppendText( vbCrLf + "======================================================" + vbCrLf)
    End Sub

    Private Sub appendToResult( ByVal fieldTitle As String , ByVal fieldValue As String )
        If Not String.IsNullOrEmpty( fieldValue ) Then
        ' The negative alignment left-justifies and pads each part to 18 characters. For example,
        ' the 6-character title "Result" gets 12 trailing spaces before " : ", which keeps the
        ' colons lined up across rows.
        txtResults.AppendText(String.Format(vbCrLf + "{0,-" & OUTPUT_COLUMN_WIDTH & "} : {1,-" & OUTPUT_COLUMN_WIDTH & "}", fieldTitle, fieldValue))
        End If
    End Sub


    Private Sub submitPaymentButton_Click(ByVal sender As Object, ByVal e As EventArgs) Handles submitPaymentButton.Click
        logger.Info("Submit Button Pressed")
        ' Disable the submit button, and change cursor to let user know 
        startPaymentActions()

        ' This code excerpt shows how to use the Webpay .NET library to process transactions using VB.NET.
        ' The code is ment for example/learning purpose and is not fully optimised for production use. 

        ' Create a new Webpay object
        Dim webpayObject As Global.webpay.client.Webpay

        Try
            logger.Info("Initialise Webpay Client")
            ' If construction fails, no request is built or sent. The handler restores the
            ' controls and returns before reportResult.
            webpayObject = New Global.webpay.client.Webpay(txtClientID.Text, txtCertPath.Text, txtPassword.Text)
        Catch ex As Exception
            logger.Error("Exception Initialising Webpay object " & ex.Message)
            txtResults.AppendText(vbCrLf + ex.ToString  + vbCrLf + "======================================================" + vbCrLf)
            stopPaymentActions()
            Return
        End Try

        ' Following is an example of hwo to specify an alternative set of servers to your webpayObject.

        webpayObject.setServers(txtServers.Text)

        ' Optionally define a different port to connect on.
        webpayObject.setPort(txtPort.Text)

        ' Setting values for Webpay object
        webpayObject.setValue("INTERFACE", "CREDITCARD")
        webpayObject.setValue("TRANSACTIONTYPE", txnType.SelectedItem)
        webpayObject.setValue("CARDDATA", txtCard.Text)

        ' The expiry is the month item followed by the year item, joined with no separator.
        webpayObject.setValue("CARDEXPIRYDATE", mm.SelectedItem & yy.SelectedItem)
        webpayObject.setValue("CVC2", txtCVV.Text)
        webpayObject.setValue("COMMENT", txtComment.Text)
        webpayObject.setValue("CLIENTREF", txtClientRef.Text)
        webpayObject.setValue("AUTHENTICATIONTOKEN", txtAuthToken.Text)
        webpayObject.setValue("TOTALAMOUNT", txtAmount.Text)
        webpayObject.setValue("DEBUG", "ON")

        ' Only these three transaction types add reference fields. Every other type is sent with
        ' just the common values set above.
        If txnType.SelectedItem = "COMPLETION" Then
            If txtTxnRef.TextLength > 0 Then
                ' Use the result original txn ref variable
                webpayObject.setValue("ORIGINALTXNREF", txtTxnRef.Text)
            End If
            If txtAuthCode.TextLength > 0 Then
                ' Use the auth code variable
                webpayObject.setValue("AUTHCODE", txtAuthCode.Text)
            End If

        Else If txnType.SelectedItem = "STATUS" Then
            ' Retrirve Transaction status using TXNREFERENCE
            webpayObject.setValue("TXNREFERENCE", txtTxnRef.Text)

        Else If txnType.SelectedItem = "REFUND"
            webpayObject.setValue("ORIGINALTXNREF", txtTxnRef.Text)
        End If


        ' Simple retry: retry once on a connection failure, otherwise set loop to exit.
        Dim retryCount As Integer = 0
        ' Declared outside the retry loop so that status polling is capped at two attempts for the
        ' whole submit.
        Dim completionRetry As Integer = 0

        ' retryCount counts attempts, so execute runs at most twice. Success and non-connection
        ' errors both force it to 2 and end the loop. After one ConnectException the count is 1,
        ' so the loop tries again; after a second one it reaches 2 and stops.
        While retryCount < 2

            Try
                logger.Info("Attempting to execute payment")
                retryCount = retryCount + 1

                ' Execute the transaction
                ' Note: execute() is a blocking call.
                webpayObject.execute()

                logger.Info("Payment completed")
                ' Everything ok, so exit the loop...
                retryCount = 2

            Catch ex As ConnectException
                logger.Error( "Connection Exception " & ex.Message)
                txtResults.AppendText(vbCrLf + ex.ToString + vbCrLf)
            Catch ex As Exception
                ' Unclear at this stage - serious error. We don't want to retry at thsi stage...
                If TypeOf (ex) Is TimeoutException Then
                    logger.Error("Execute call has timed out.")
                End If
                logger.Error( "Exception Executing Transaction: " & ex.Message)
                ' Exit the while loop..
                retryCount = 2

                txtResults.AppendText(vbCrLf + ex.ToString  + vbCrLf + "===================================" + vbCrLf)
                ' Prints whatever TXNREFERENCE the object holds after the failed execute, which
                ' may be empty.
                txtResults.AppendText("Transaction Reference Number [" + webpayObject.getValue("TXNREFERENCE") + "]" + vbCrLf)

                ' Polling is possible only when a transaction reference exists. It reuses the same
                ' object with just TRANSACTIONTYPE changed, so the card, amount and reference
                ' values set earlier go along with the status request.
                If Not webpayObject.getValue("TXNREFERENCE") = Nothing Then
                    ' Retry Status transaction to double check
                    txtResults.AppendText("Transaction Reference Number [" + webpayObject.getValue("TXNREFERENCE") + "]" + vbCrLf)
                    logger.Info("Transaction Reference Number [" & webpayObject.getValue("TXNREFERENCE") & "]")
                    webpayObject.setValue("TRANSACTIONTYPE", "STATUS")
                    ' Keep track of the number of status retries - only retry twice in this case.
                    While completionRetry < 2
                        completionRetry = completionRetry + 1

                        Try
                            txtResults.AppendText("Attempt status transaction:" + vbCrLf)
                            logger.Info("Attempt Status Transaction")
                            webpayObject.execute()
                            Dim responseCode As String = webpayObject.getValue("RESPONSECODE")
                            logger.Info("Status Transaction Returned: Response Code [" & responseCode & "]")
                            ' Per the log text, "IP" means the transaction is still being
                            ' processed. The thread sleeps 1.5 seconds, on the UI thread, and
                            ' polls again until the two attempts are used up. Any other code ends
                            ' polling by setting the counter to 2.
                            If responseCode = "IP" Then
                                logger.Info("Transaction is still being processed. ")
                                txtResults.AppendText("Transaction is still being processed" + vbCrLf)
                                ' Wait time depends on the client business process. But you should wait at least 1 second before retrying.
                                Thread.Sleep(1500)
                            Else
                                logger.Info("Status Check Successful")
                                completionRetry = 2
                                txtResults.AppendText("Status Check Successful!" + vbCrLf)
                            End If

                        Catch ex2 As Exception
                            logger.Info("Status Check Failed. " & ex2.Message )
                            txtResults.AppendText("Status Check Failed! " + vbCrLf + ex2.ToString + vbCrLf)
                        End Try
                    End While
                End If
            End Try
        End While

        ' Runs after success and after failures alike. It shows whatever response fields the
        ' object now holds, which may come from the status request.
        reportResult(webpayObject)
        logger.Info("Transaction Finished")
        logger.Info("==============================")
        stopPaymentActions()

    End Sub


    Private Sub setComboBoxSelections()

        mm.SelectedIndex = 0
        ' Assumes the year list has at least six items. Otherwise setting this index throws an
        ' exception during construction.
        yy.SelectedIndex = 5
        txnType.SelectedIndex = 0

    End Sub

    Private Sub WebpaySampleForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load

        ' The logger is fetched before XmlConfigurator.Configure loads the log4net settings from
        ' the application configuration. The Info calls that follow run after configuration.
        logger = LogManager.GetLogger("WebpaySampleApp")
        XmlConfigurator.Configure()

        logger.Info("Webpay VB Sample Application Started")
        logger.Info("Runtime info: version  =[" + Runtime.InteropServices.RuntimeEnvironment.GetSystemVersion + "]")
        logger.Info("Runtime info: directory=[" + Runtime.InteropServices.RuntimeEnvironment.GetRuntimeDirectory + "]")


    End Sub

   
    ''' <summary>
    ''' This handler and the other empty handlers below have no effect.
    ''' </summary>
    Private Sub Label16_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label16.Click

    End Sub

    Private Sub Label17_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label17.Click

    End Sub

    Private Sub Label7_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label7.Click

    End Sub

    Private Sub txtCertPath_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtCertPath.TextChanged

    End Sub

    Private Sub Label10_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Label10.Click

    End Sub

    Private Sub txtPassword_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtPassword.TextChanged

    End Sub

    Private Sub yy_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles yy.SelectedIndexChanged

    End Sub
End Class
