Partial Class WebpaySampleForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents txtAuthToken As System.Windows.Forms.TextBox

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtClientID As System.Windows.Forms.TextBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents mm As System.Windows.Forms.ComboBox
    Friend WithEvents yy As System.Windows.Forms.ComboBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents myOpenFileDialog As OpenFileDialog
    Friend WithEvents Label8 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents selectCertificateButton As Button
    Friend WithEvents Label10 As Label
    Friend WithEvents clearButton As Button
    Friend WithEvents submitPaymentButton As Button
    Friend WithEvents txnType As ComboBox
    Friend WithEvents txtCard As TextBox
    Friend WithEvents txtResults As TextBox
    Friend WithEvents txtAmount As TextBox
    Friend WithEvents txtCVV As TextBox
    Friend WithEvents txtCertPath As TextBox
    Friend WithEvents txtPassword As TextBox
    Friend WithEvents Label11 As Label
    Friend WithEvents txtTxnRef As TextBox
    Friend WithEvents Label12 As Label
    Friend WithEvents txtClientRef As TextBox
    Friend WithEvents Label13 As Label
    Friend WithEvents txtComment As TextBox
    Friend WithEvents txtPort As TextBox
    Friend WithEvents txtServers As TextBox
    Friend WithEvents Label14 As Label
    Friend WithEvents Label15 As Label
    Friend WithEvents Label16 As Label
    Friend WithEvents txtAuthCode As TextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.GroupBox1 = New System.Windows.Forms.GroupBox()
		Me.txtPort = New System.Windows.Forms.TextBox()
		Me.txtServers = New System.Windows.Forms.TextBox()
		Me.Label3 = New System.Windows.Forms.Label()
		Me.Label2 = New System.Windows.Forms.Label()
		Me.GroupBox2 = New System.Windows.Forms.GroupBox()
		Me.txtAuthToken = New System.Windows.Forms.TextBox()
		Me.txtPassword = New System.Windows.Forms.TextBox()
		Me.Label10 = New System.Windows.Forms.Label()
		Me.selectCertificateButton = New System.Windows.Forms.Button()
		Me.txtCertPath = New System.Windows.Forms.TextBox()
		Me.Label7 = New System.Windows.Forms.Label()
		Me.txtClientID = New System.Windows.Forms.TextBox()
		Me.Label17 = New System.Windows.Forms.Label()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.GroupBox3 = New System.Windows.Forms.GroupBox()
		Me.submitPaymentButton = New System.Windows.Forms.Button()
		Me.txtAuthCode = New System.Windows.Forms.TextBox()
		Me.Label14 = New System.Windows.Forms.Label()
		Me.txtComment = New System.Windows.Forms.TextBox()
		Me.Label13 = New System.Windows.Forms.Label()
		Me.txtClientRef = New System.Windows.Forms.TextBox()
		Me.Label12 = New System.Windows.Forms.Label()
		Me.txtTxnRef = New System.Windows.Forms.TextBox()
		Me.Label11 = New System.Windows.Forms.Label()
		Me.Label9 = New System.Windows.Forms.Label()
		Me.txtCVV = New System.Windows.Forms.TextBox()
		Me.txtAmount = New System.Windows.Forms.TextBox()
		Me.Label8 = New System.Windows.Forms.Label()
		Me.yy = New System.Windows.Forms.ComboBox()
		Me.mm = New System.Windows.Forms.ComboBox()
		Me.Label6 = New System.Windows.Forms.Label()
		Me.Label5 = New System.Windows.Forms.Label()
		Me.txtCard = New System.Windows.Forms.TextBox()
		Me.txnType = New System.Windows.Forms.ComboBox()
		Me.Label4 = New System.Windows.Forms.Label()
		Me.GroupBox4 = New System.Windows.Forms.GroupBox()
		Me.txtResults = New System.Windows.Forms.TextBox()
		Me.clearButton = New System.Windows.Forms.Button()
		Me.myOpenFileDialog = New System.Windows.Forms.OpenFileDialog()
		Me.Label15 = New System.Windows.Forms.Label()
		Me.Label16 = New System.Windows.Forms.Label()
		Me.GroupBox1.SuspendLayout()
		Me.GroupBox2.SuspendLayout()
		Me.GroupBox3.SuspendLayout()
		Me.GroupBox4.SuspendLayout()
		Me.SuspendLayout()
		'
		'GroupBox1
		'
		Me.GroupBox1.Controls.Add(Me.txtPort)
		Me.GroupBox1.Controls.Add(Me.txtServers)
		Me.GroupBox1.Controls.Add(Me.Label3)
		Me.GroupBox1.Controls.Add(Me.Label2)
		Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
		Me.GroupBox1.Name = "GroupBox1"
		Me.GroupBox1.Size = New System.Drawing.Size(200, 100)
		Me.GroupBox1.TabIndex = 0
		Me.GroupBox1.TabStop = False
		Me.GroupBox1.Text = "Connection Settings"
		'
		'txtPort
		'
		Me.txtPort.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "thePort", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
		Me.txtPort.Location = New System.Drawing.Point(8, 72)
		Me.txtPort.Name = "txtPort"
		Me.txtPort.Size = New System.Drawing.Size(48, 20)
		Me.txtPort.TabIndex = 2
		Me.txtPort.Text = My.MySettings.Default.thePort
		'
		'txtServers
		'
		Me.txtServers.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "theServer", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
		Me.txtServers.Location = New System.Drawing.Point(8, 32)
		Me.txtServers.Name = "txtServers"
		Me.txtServers.Size = New System.Drawing.Size(184, 20)
		Me.txtServers.TabIndex = 1
		Me.txtServers.Text = My.MySettings.Default.theServer
		'
		'Label3
		'
		Me.Label3.AutoSize = True
		Me.Label3.Location = New System.Drawing.Point(8, 56)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(26, 13)
		Me.Label3.TabIndex = 0
		Me.Label3.Text = "Port"
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Location = New System.Drawing.Point(8, 16)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(43, 13)
		Me.Label2.TabIndex = 0
		Me.Label2.Text = "Servers"
		'
		'GroupBox2
		'
		Me.GroupBox2.Controls.Add(Me.txtAuthToken)
		Me.GroupBox2.Controls.Add(Me.txtPassword)
		Me.GroupBox2.Controls.Add(Me.Label10)
		Me.GroupBox2.Controls.Add(Me.selectCertificateButton)
		Me.GroupBox2.Controls.Add(Me.txtCertPath)
		Me.GroupBox2.Controls.Add(Me.Label7)
		Me.GroupBox2.Controls.Add(Me.txtClientID)
		Me.GroupBox2.Controls.Add(Me.Label17)
		Me.GroupBox2.Controls.Add(Me.Label1)
		Me.GroupBox2.Location = New System.Drawing.Point(8, 120)
		Me.GroupBox2.Name = "GroupBox2"
		Me.GroupBox2.Size = New System.Drawing.Size(200, 187)
		Me.GroupBox2.TabIndex = 1
		Me.GroupBox2.TabStop = False
		Me.GroupBox2.Text = "Identification Settings"
		'
		'txtAuthToken
		'
		Me.txtAuthToken.Location = New System.Drawing.Point(10, 76)
		Me.txtAuthToken.Name = "txtAuthToken"
		Me.txtAuthToken.Size = New System.Drawing.Size(183, 20)
		Me.txtAuthToken.TabIndex = 2
		'
		'txtPassword
		'
		Me.txtPassword.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "certificatePassword", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
		Me.txtPassword.Location = New System.Drawing.Point(8, 160)
		Me.txtPassword.Name = "txtPassword"
		Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.txtPassword.Size = New System.Drawing.Size(100, 20)
		Me.txtPassword.TabIndex = 4
		Me.txtPassword.Text = My.MySettings.Default.certificatePassword
		'
		'Label10
		'
		Me.Label10.AutoSize = True
		Me.Label10.Location = New System.Drawing.Point(8, 144)
		Me.Label10.Name = "Label10"
		Me.Label10.Size = New System.Drawing.Size(53, 13)
		Me.Label10.TabIndex = 0
		Me.Label10.Text = "Password"
		'
		'selectCertificateButton
		'
		Me.selectCertificateButton.Location = New System.Drawing.Point(69, 102)
		Me.selectCertificateButton.Name = "selectCertificateButton"
		Me.selectCertificateButton.Size = New System.Drawing.Size(75, 20)
		Me.selectCertificateButton.TabIndex = 3
		Me.selectCertificateButton.Text = "Select"
		'
		'txtCertPath
		'
		Me.txtCertPath.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "certificatePath", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
		Me.txtCertPath.Location = New System.Drawing.Point(12, 123)
		Me.txtCertPath.Name = "txtCertPath"
		Me.txtCertPath.Size = New System.Drawing.Size(181, 20)
		Me.txtCertPath.TabIndex = 3
		Me.txtCertPath.Text = My.MySettings.Default.certificatePath
		'
		'Label7
		'
		Me.Label7.AutoSize = True
		Me.Label7.Location = New System.Drawing.Point(8, 105)
		Me.Label7.Name = "Label7"
		Me.Label7.Size = New System.Drawing.Size(54, 13)
		Me.Label7.TabIndex = 0
		Me.Label7.Text = "Certificate"
		'
		'txtClientID
		'
		Me.txtClientID.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "theDefaultClientId", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
		Me.txtClientID.Location = New System.Drawing.Point(8, 32)
		Me.txtClientID.MaxLength = 8
		Me.txtClientID.Name = "txtClientID"
		Me.txtClientID.Size = New System.Drawing.Size(100, 20)
		Me.txtClientID.TabIndex = 1
		Me.txtClientID.Text = My.MySettings.Default.theDefaultClientId
		'
		'Label17
		'
		Me.Label17.AutoSize = True
		Me.Label17.Location = New System.Drawing.Point(10, 59)
		Me.Label17.Name = "Label17"
		Me.Label17.Size = New System.Drawing.Size(63, 13)
		Me.Label17.TabIndex = 0
		Me.Label17.Text = "Auth Token"
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Location = New System.Drawing.Point(8, 16)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(47, 13)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "Client ID"
		'
		'GroupBox3
		'
		Me.GroupBox3.Controls.Add(Me.submitPaymentButton)
		Me.GroupBox3.Controls.Add(Me.txtAuthCode)
		Me.GroupBox3.Controls.Add(Me.Label14)
		Me.GroupBox3.Controls.Add(Me.txtComment)
		Me.GroupBox3.Controls.Add(Me.Label13)
		Me.GroupBox3.Controls.Add(Me.txtClientRef)
		Me.GroupBox3.Controls.Add(Me.Label12)
		Me.GroupBox3.Controls.Add(Me.txtTxnRef)
		Me.GroupBox3.Controls.Add(Me.Label11)
		Me.GroupBox3.Controls.Add(Me.Label9)
		Me.GroupBox3.Controls.Add(Me.txtCVV)
		Me.GroupBox3.Controls.Add(Me.txtAmount)
		Me.GroupBox3.Controls.Add(Me.Label8)
		Me.GroupBox3.Controls.Add(Me.yy)
		Me.GroupBox3.Controls.Add(Me.mm)
		Me.GroupBox3.Controls.Add(Me.Label6)
		Me.GroupBox3.Controls.Add(Me.Label5)
		Me.GroupBox3.Controls.Add(Me.txtCard)
		Me.GroupBox3.Controls.Add(Me.txnType)
		Me.GroupBox3.Controls.Add(Me.Label4)
		Me.GroupBox3.Location = New System.Drawing.Point(220, 8)
		Me.GroupBox3.Name = "GroupBox3"
		Me.GroupBox3.Size = New System.Drawing.Size(288, 299)
		Me.GroupBox3.TabIndex = 2
		Me.GroupBox3.TabStop = False
		Me.GroupBox3.Text = "Transaction Parameters"
		'
		'submitPaymentButton
		'
		Me.submitPaymentButton.Location = New System.Drawing.Point(6, 227)
		Me.submitPaymentButton.Name = "submitPaymentButton"
		Me.submitPaymentButton.Size = New System.Drawing.Size(274, 23)
		Me.submitPaymentButton.TabIndex = 11
		Me.submitPaymentButton.Text = "Submit Payment"
		'
		'txtAuthCode
		'
		Me.txtAuthCode.Location = New System.Drawing.Point(184, 152)
		Me.txtAuthCode.Name = "txtAuthCode"
		Me.txtAuthCode.Size = New System.Drawing.Size(88, 20)
		Me.txtAuthCode.TabIndex = 9
		'
		'Label14
		'
		Me.Label14.AutoSize = True
		Me.Label14.Location = New System.Drawing.Point(184, 136)
		Me.Label14.Name = "Label14"
		Me.Label14.Size = New System.Drawing.Size(57, 13)
		Me.Label14.TabIndex = 0
		Me.Label14.Text = "Auth Code"
		'
		'txtComment
		'
		Me.txtComment.Location = New System.Drawing.Point(8, 152)
		Me.txtComment.Name = "txtComment"
		Me.txtComment.Size = New System.Drawing.Size(168, 20)
		Me.txtComment.TabIndex = 8
		'
		'Label13
		'
		Me.Label13.AutoSize = True
		Me.Label13.Location = New System.Drawing.Point(8, 136)
		Me.Label13.Name = "Label13"
		Me.Label13.Size = New System.Drawing.Size(51, 13)
		Me.Label13.TabIndex = 0
		Me.Label13.Text = "Comment"
		'
		'txtClientRef
		'
		Me.txtClientRef.Location = New System.Drawing.Point(136, 112)
		Me.txtClientRef.Name = "txtClientRef"
		Me.txtClientRef.Size = New System.Drawing.Size(88, 20)
		Me.txtClientRef.TabIndex = 7
		'
		'Label12
		'
		Me.Label12.AutoSize = True
		Me.Label12.Location = New System.Drawing.Point(136, 96)
		Me.Label12.Name = "Label12"
		Me.Label12.Size = New System.Drawing.Size(86, 13)
		Me.Label12.TabIndex = 0
		Me.Label12.Text = "Client Reference"
		'
		'txtTxnRef
		'
		Me.txtTxnRef.Location = New System.Drawing.Point(8, 192)
		Me.txtTxnRef.Name = "txtTxnRef"
		Me.txtTxnRef.Size = New System.Drawing.Size(264, 20)
		Me.txtTxnRef.TabIndex = 10
		'
		'Label11
		'
		Me.Label11.AutoSize = True
		Me.Label11.Location = New System.Drawing.Point(8, 176)
		Me.Label11.Name = "Label11"
		Me.Label11.Size = New System.Drawing.Size(212, 13)
		Me.Label11.TabIndex = 0
		Me.Label11.Text = "Original Txn Reference or Pre Auth Number"
		'
		'Label9
		'
		Me.Label9.AutoSize = True
		Me.Label9.Location = New System.Drawing.Point(136, 56)
		Me.Label9.Name = "Label9"
		Me.Label9.Size = New System.Drawing.Size(28, 13)
		Me.Label9.TabIndex = 0
		Me.Label9.Text = "CVV"
		'
		'txtCVV
		'
		Me.txtCVV.Location = New System.Drawing.Point(136, 72)
		Me.txtCVV.Name = "txtCVV"
		Me.txtCVV.Size = New System.Drawing.Size(36, 20)
		Me.txtCVV.TabIndex = 3
		'
		'txtAmount
		'
		Me.txtAmount.Location = New System.Drawing.Point(8, 112)
		Me.txtAmount.Name = "txtAmount"
		Me.txtAmount.Size = New System.Drawing.Size(120, 20)
		Me.txtAmount.TabIndex = 6
		Me.txtAmount.Text = "1.00"
		'
		'Label8
		'
		Me.Label8.AutoSize = True
		Me.Label8.Location = New System.Drawing.Point(8, 96)
		Me.Label8.Name = "Label8"
		Me.Label8.Size = New System.Drawing.Size(43, 13)
		Me.Label8.TabIndex = 0
		Me.Label8.Text = "Amount"
		'
		'yy
		'
		Me.yy.Items.AddRange(New Object() {"18", "19", "20", "21", "22", "23", "24", "25", "26", "27", ""})
		Me.yy.Location = New System.Drawing.Point(224, 72)
		Me.yy.Name = "yy"
		Me.yy.Size = New System.Drawing.Size(56, 21)
		Me.yy.TabIndex = 5
		Me.yy.Text = "23"
		'
		'mm
		'
		Me.mm.Items.AddRange(New Object() {"01", "02", "03", "04", "05", "06", "07", "08", "09", "10", "11", "12", ""})
		Me.mm.Location = New System.Drawing.Point(184, 72)
		Me.mm.Name = "mm"
		Me.mm.Size = New System.Drawing.Size(40, 21)
		Me.mm.TabIndex = 4
		'
		'Label6
		'
		Me.Label6.AutoSize = True
		Me.Label6.Location = New System.Drawing.Point(184, 56)
		Me.Label6.Name = "Label6"
		Me.Label6.Size = New System.Drawing.Size(60, 13)
		Me.Label6.TabIndex = 0
		Me.Label6.Text = "Card Expiry"
		'
		'Label5
		'
		Me.Label5.AutoSize = True
		Me.Label5.Location = New System.Drawing.Point(8, 56)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(69, 13)
		Me.Label5.TabIndex = 0
		Me.Label5.Text = "Card Number"
		'
		'txtCard
		'
		Me.txtCard.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "sampleCardNumber", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
		Me.txtCard.Location = New System.Drawing.Point(8, 72)
		Me.txtCard.Name = "txtCard"
		Me.txtCard.Size = New System.Drawing.Size(120, 20)
		Me.txtCard.TabIndex = 2
		Me.txtCard.Text = My.MySettings.Default.sampleCardNumber
		'
		'txnType
		'
		Me.txnType.Items.AddRange(New Object() {"PURCHASE", "REFUND", "PREAUTH", "COMPLETION", "VOID", "STATUS"})
		Me.txnType.Location = New System.Drawing.Point(8, 32)
		Me.txnType.Name = "txnType"
		Me.txnType.Size = New System.Drawing.Size(121, 21)
		Me.txnType.TabIndex = 1
		'
		'Label4
		'
		Me.Label4.AutoSize = True
		Me.Label4.Location = New System.Drawing.Point(8, 16)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(90, 13)
		Me.Label4.TabIndex = 0
		Me.Label4.Text = "Transaction Type"
		'
		'GroupBox4
		'
		Me.GroupBox4.Controls.Add(Me.txtResults)
		Me.GroupBox4.Controls.Add(Me.clearButton)
		Me.GroupBox4.Location = New System.Drawing.Point(520, 8)
		Me.GroupBox4.Name = "GroupBox4"
		Me.GroupBox4.Size = New System.Drawing.Size(670, 296)
		Me.GroupBox4.TabIndex = 3
		Me.GroupBox4.TabStop = False
		Me.GroupBox4.Text = "Results"
		'
		'txtResults
		'
		Me.txtResults.BackColor = System.Drawing.SystemColors.AppWorkspace
		Me.txtResults.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtResults.Location = New System.Drawing.Point(8, 16)
		Me.txtResults.Multiline = True
		Me.txtResults.Name = "txtResults"
		Me.txtResults.ReadOnly = True
		Me.txtResults.ScrollBars = System.Windows.Forms.ScrollBars.Both
		Me.txtResults.Size = New System.Drawing.Size(656, 245)
		Me.txtResults.TabIndex = 0
		Me.txtResults.WordWrap = False
		'
		'clearButton
		'
		Me.clearButton.Location = New System.Drawing.Point(8, 267)
		Me.clearButton.Name = "clearButton"
		Me.clearButton.Size = New System.Drawing.Size(656, 23)
		Me.clearButton.TabIndex = 1
		Me.clearButton.Text = "Clear Results"
		'
		'Label15
		'
		Me.Label15.AutoSize = True
		Me.Label15.Location = New System.Drawing.Point(1102, 307)
		Me.Label15.Name = "Label15"
		Me.Label15.Size = New System.Drawing.Size(45, 13)
		Me.Label15.TabIndex = 0
		Me.Label15.Text = "Version:"
		'
		'Label16
		'
		Me.Label16.AutoSize = True
		Me.Label16.Location = New System.Drawing.Point(1153, 307)
		Me.Label16.Name = "Label16"
		Me.Label16.Size = New System.Drawing.Size(31, 13)
		Me.Label16.TabIndex = 0
		Me.Label16.Text = "3.0.0"
		'
		'WebpaySampleForm
		'
		Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
		Me.ClientSize = New System.Drawing.Size(1202, 329)
		Me.Controls.Add(Me.Label16)
		Me.Controls.Add(Me.Label15)
		Me.Controls.Add(Me.GroupBox4)
		Me.Controls.Add(Me.GroupBox3)
		Me.Controls.Add(Me.GroupBox2)
		Me.Controls.Add(Me.GroupBox1)
		Me.Name = "WebpaySampleForm"
		Me.Text = "Webpay .NET API Sample Application"
		Me.GroupBox1.ResumeLayout(False)
		Me.GroupBox1.PerformLayout()
		Me.GroupBox2.ResumeLayout(False)
		Me.GroupBox2.PerformLayout()
		Me.GroupBox3.ResumeLayout(False)
		Me.GroupBox3.PerformLayout()
		Me.GroupBox4.ResumeLayout(False)
		Me.GroupBox4.PerformLayout()
		Me.ResumeLayout(False)
		Me.PerformLayout()

    End Sub

End Class
