<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class cClntSmtp
    Private components As System.ComponentModel.IContainer
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(cClntSmtp))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.cbCheckServer = New System.Windows.Forms.Button()
		Me.rtb = New AccVbLib.DraleVo()
		Me.tbSmtpServer = New System.Windows.Forms.TextBox()
		Me.tbEmailFrom = New System.Windows.Forms.TextBox()
		Me.tbEmailTo = New System.Windows.Forms.TextBox()
		Me.tbSmtpUsr = New System.Windows.Forms.TextBox()
		Me.tbSmtpPwd = New AccVbLib.ctlSecurePwdEdit()
		Me.NudSmtpPort = New System.Windows.Forms.NumericUpDown()
		Me.chbSmtpTLS = New System.Windows.Forms.CheckBox()
		Me.labMailSender = New System.Windows.Forms.Label()
		Me.labMailReceiver = New System.Windows.Forms.Label()
		Me.labSmtpServerAddress = New System.Windows.Forms.Label()
		Me.labPort = New System.Windows.Forms.Label()
		Me.labSmtpUsr = New System.Windows.Forms.Label()
		Me.labSmtpPwd = New System.Windows.Forms.Label()
		Me.chbEnable = New System.Windows.Forms.CheckBox()
		Me.cbSendEmail = New System.Windows.Forms.Button()
		Me.progress = New AccVbLib.ctlProgressBar()
		Me.labOpenTasks = New System.Windows.Forms.Label()
		Me.SecurityProtocolTypeSelector = New TelveRen.ctlSecurityProtocolTypeSelector()
		Me.chbAcceptAllServerCertificates = New System.Windows.Forms.CheckBox()
		CType(Me.NudSmtpPort, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.SuspendLayout()
		'
		'cbCheckServer
		'
		Me.cbCheckServer.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cbCheckServer.BackColor = System.Drawing.SystemColors.Control
		Me.cbCheckServer.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbCheckServer.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbCheckServer.Image = CType(resources.GetObject("cbCheckServer.Image"), System.Drawing.Image)
		Me.cbCheckServer.Location = New System.Drawing.Point(497, 0)
		Me.cbCheckServer.Name = "cbCheckServer"
		Me.cbCheckServer.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbCheckServer.Size = New System.Drawing.Size(111, 57)
		Me.cbCheckServer.TabIndex = 10
		Me.cbCheckServer.TabStop = False
		Me.cbCheckServer.Text = "Verbindung zum Server prüfen"
		Me.cbCheckServer.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
		Me.cbCheckServer.UseVisualStyleBackColor = False
		'
		'rtb
		'
		Me.rtb.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
			Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
		Me.rtb.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.rtb.Location = New System.Drawing.Point(0, 123)
		Me.rtb.Name = "rtb"
		Me.rtb.ScrollPos = New System.Drawing.Point(0, 0)
		Me.rtb.Size = New System.Drawing.Size(608, 91)
		Me.rtb.TabIndex = 9
		Me.rtb.TabStop = False
		Me.rtb.Text = ""
		Me.rtb.WordWrap = False
		'
		'tbSmtpServer
		'
		Me.tbSmtpServer.AcceptsReturn = True
		Me.tbSmtpServer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tbSmtpServer.BackColor = System.Drawing.SystemColors.Window
		Me.tbSmtpServer.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbSmtpServer.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbSmtpServer.Location = New System.Drawing.Point(169, 1)
		Me.tbSmtpServer.MaxLength = 0
		Me.tbSmtpServer.Name = "tbSmtpServer"
		Me.tbSmtpServer.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbSmtpServer.Size = New System.Drawing.Size(178, 20)
		Me.tbSmtpServer.TabIndex = 2
		'
		'tbEmailFrom
		'
		Me.tbEmailFrom.AcceptsReturn = True
		Me.tbEmailFrom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tbEmailFrom.BackColor = System.Drawing.SystemColors.Window
		Me.tbEmailFrom.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbEmailFrom.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbEmailFrom.Location = New System.Drawing.Point(169, 83)
		Me.tbEmailFrom.MaxLength = 0
		Me.tbEmailFrom.Name = "tbEmailFrom"
		Me.tbEmailFrom.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbEmailFrom.Size = New System.Drawing.Size(178, 20)
		Me.tbEmailFrom.TabIndex = 1
		'
		'tbEmailTo
		'
		Me.tbEmailTo.AcceptsReturn = True
		Me.tbEmailTo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tbEmailTo.BackColor = System.Drawing.SystemColors.Window
		Me.tbEmailTo.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbEmailTo.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbEmailTo.Location = New System.Drawing.Point(169, 64)
		Me.tbEmailTo.MaxLength = 0
		Me.tbEmailTo.Name = "tbEmailTo"
		Me.tbEmailTo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbEmailTo.Size = New System.Drawing.Size(178, 20)
		Me.tbEmailTo.TabIndex = 0
		'
		'tbSmtpUsr
		'
		Me.tbSmtpUsr.AcceptsReturn = True
		Me.tbSmtpUsr.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tbSmtpUsr.BackColor = System.Drawing.SystemColors.Window
		Me.tbSmtpUsr.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.tbSmtpUsr.ForeColor = System.Drawing.SystemColors.WindowText
		Me.tbSmtpUsr.Location = New System.Drawing.Point(169, 20)
		Me.tbSmtpUsr.MaxLength = 0
		Me.tbSmtpUsr.Name = "tbSmtpUsr"
		Me.tbSmtpUsr.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.tbSmtpUsr.Size = New System.Drawing.Size(178, 20)
		Me.tbSmtpUsr.TabIndex = 7
		'
		'tbSmtpPwd
		'
		Me.tbSmtpPwd.AllowShow = True
		Me.tbSmtpPwd.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.tbSmtpPwd.Location = New System.Drawing.Point(169, 39)
		Me.tbSmtpPwd.MaxLength = 0
		Me.tbSmtpPwd.Name = "tbSmtpPwd"
		Me.tbSmtpPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.tbSmtpPwd.Size = New System.Drawing.Size(178, 20)
		Me.tbSmtpPwd.TabIndex = 8
		Me.tbSmtpPwd.ToolTipText = ""
		'
		'NudSmtpPort
		'
		Me.NudSmtpPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.NudSmtpPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.NudSmtpPort.Location = New System.Drawing.Point(396, 1)
		Me.NudSmtpPort.Maximum = New Decimal(New Integer() {56000, 0, 0, 0})
		Me.NudSmtpPort.Name = "NudSmtpPort"
		Me.NudSmtpPort.Size = New System.Drawing.Size(56, 20)
		Me.NudSmtpPort.TabIndex = 5
		Me.NudSmtpPort.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
		Me.NudSmtpPort.Value = New Decimal(New Integer() {587, 0, 0, 0})
		'
		'chbSmtpTLS
		'
		Me.chbSmtpTLS.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.chbSmtpTLS.Checked = True
		Me.chbSmtpTLS.CheckState = System.Windows.Forms.CheckState.Checked
		Me.chbSmtpTLS.Location = New System.Drawing.Point(353, 22)
		Me.chbSmtpTLS.Name = "chbSmtpTLS"
		Me.chbSmtpTLS.Size = New System.Drawing.Size(141, 17)
		Me.chbSmtpTLS.TabIndex = 4
		Me.chbSmtpTLS.Text = "SSL/TLS"
		Me.chbSmtpTLS.UseVisualStyleBackColor = True
		'
		'labMailSender
		'
		Me.labMailSender.BackColor = System.Drawing.SystemColors.Control
		Me.labMailSender.Cursor = System.Windows.Forms.Cursors.Default
		Me.labMailSender.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labMailSender.Location = New System.Drawing.Point(-10, 86)
		Me.labMailSender.Name = "labMailSender"
		Me.labMailSender.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labMailSender.Size = New System.Drawing.Size(180, 18)
		Me.labMailSender.TabIndex = 5
		Me.labMailSender.Text = "E-Mail-Adresse des Absenders:"
		Me.labMailSender.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'labMailReceiver
		'
		Me.labMailReceiver.BackColor = System.Drawing.SystemColors.Control
		Me.labMailReceiver.Cursor = System.Windows.Forms.Cursors.Default
		Me.labMailReceiver.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labMailReceiver.Location = New System.Drawing.Point(-7, 67)
		Me.labMailReceiver.Name = "labMailReceiver"
		Me.labMailReceiver.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labMailReceiver.Size = New System.Drawing.Size(177, 18)
		Me.labMailReceiver.TabIndex = 4
		Me.labMailReceiver.Text = "E-Mail-Adresse des Empfängers:"
		Me.labMailReceiver.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'labSmtpServerAddress
		'
		Me.labSmtpServerAddress.BackColor = System.Drawing.SystemColors.Control
		Me.labSmtpServerAddress.Cursor = System.Windows.Forms.Cursors.Default
		Me.labSmtpServerAddress.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labSmtpServerAddress.Location = New System.Drawing.Point(-7, 4)
		Me.labSmtpServerAddress.Name = "labSmtpServerAddress"
		Me.labSmtpServerAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labSmtpServerAddress.Size = New System.Drawing.Size(177, 18)
		Me.labSmtpServerAddress.TabIndex = 6
		Me.labSmtpServerAddress.Text = "Adresse des SMTP-Servers:"
		Me.labSmtpServerAddress.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'labPort
		'
		Me.labPort.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.labPort.BackColor = System.Drawing.SystemColors.Control
		Me.labPort.Cursor = System.Windows.Forms.Cursors.Default
		Me.labPort.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labPort.Location = New System.Drawing.Point(354, 3)
		Me.labPort.Name = "labPort"
		Me.labPort.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labPort.Size = New System.Drawing.Size(44, 16)
		Me.labPort.TabIndex = 7
		Me.labPort.Text = "Port:"
		Me.labPort.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'labSmtpUsr
		'
		Me.labSmtpUsr.BackColor = System.Drawing.SystemColors.Control
		Me.labSmtpUsr.Cursor = System.Windows.Forms.Cursors.Default
		Me.labSmtpUsr.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labSmtpUsr.Location = New System.Drawing.Point(-7, 23)
		Me.labSmtpUsr.Name = "labSmtpUsr"
		Me.labSmtpUsr.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labSmtpUsr.Size = New System.Drawing.Size(177, 18)
		Me.labSmtpUsr.TabIndex = 16
		Me.labSmtpUsr.Text = "SMTP Benutzername:"
		Me.labSmtpUsr.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'labSmtpPwd
		'
		Me.labSmtpPwd.BackColor = System.Drawing.SystemColors.Control
		Me.labSmtpPwd.Cursor = System.Windows.Forms.Cursors.Default
		Me.labSmtpPwd.ForeColor = System.Drawing.SystemColors.ControlText
		Me.labSmtpPwd.Location = New System.Drawing.Point(-7, 43)
		Me.labSmtpPwd.Name = "labSmtpPwd"
		Me.labSmtpPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.labSmtpPwd.Size = New System.Drawing.Size(177, 18)
		Me.labSmtpPwd.TabIndex = 8
		Me.labSmtpPwd.Text = "SMTP Passwort:"
		Me.labSmtpPwd.TextAlign = System.Drawing.ContentAlignment.TopRight
		'
		'chbEnable
		'
		Me.chbEnable.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.chbEnable.Location = New System.Drawing.Point(353, 85)
		Me.chbEnable.Name = "chbEnable"
		Me.chbEnable.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
		Me.chbEnable.Size = New System.Drawing.Size(141, 18)
		Me.chbEnable.TabIndex = 3
		Me.chbEnable.Text = "Senden freigeben"
		Me.chbEnable.UseVisualStyleBackColor = True
		'
		'cbSendEmail
		'
		Me.cbSendEmail.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.cbSendEmail.BackColor = System.Drawing.SystemColors.Control
		Me.cbSendEmail.Cursor = System.Windows.Forms.Cursors.Default
		Me.cbSendEmail.ForeColor = System.Drawing.SystemColors.ControlText
		Me.cbSendEmail.Image = CType(resources.GetObject("cbSendEmail.Image"), System.Drawing.Image)
		Me.cbSendEmail.Location = New System.Drawing.Point(497, 56)
		Me.cbSendEmail.Name = "cbSendEmail"
		Me.cbSendEmail.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cbSendEmail.Size = New System.Drawing.Size(111, 48)
		Me.cbSendEmail.TabIndex = 20
		Me.cbSendEmail.TabStop = False
		Me.cbSendEmail.Tag = ""
		Me.cbSendEmail.Text = "E-Mail senden"
		Me.cbSendEmail.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
		Me.cbSendEmail.UseVisualStyleBackColor = False
		'
		'progress
		'
		Me.progress.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
			Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.progress.BackColor = System.Drawing.Color.Yellow
		Me.progress.ForeColor = System.Drawing.Color.Lime
		Me.progress.Location = New System.Drawing.Point(416, 104)
		Me.progress.Name = "progress"
		Me.progress.Size = New System.Drawing.Size(189, 19)
		Me.progress.TabIndex = 21
		Me.progress.TabStop = False
		'
		'labOpenTasks
		'
		Me.labOpenTasks.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.labOpenTasks.Location = New System.Drawing.Point(-140, 104)
		Me.labOpenTasks.Name = "labOpenTasks"
		Me.labOpenTasks.Size = New System.Drawing.Size(553, 20)
		Me.labOpenTasks.TabIndex = 22
		Me.labOpenTasks.Text = "Bitte warten Sie, bis x Mails gesendet wurden"
		Me.labOpenTasks.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.labOpenTasks.Visible = False
		'
		'SecurityProtocolTypeSelector
		'
		Me.SecurityProtocolTypeSelector.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.SecurityProtocolTypeSelector.FormattingEnabled = True
		Me.SecurityProtocolTypeSelector.Items.AddRange(New Object() {"SystemDefault", "Ssl3", "Tls", "Tls11", "Tls12", "Tls13"})
		Me.SecurityProtocolTypeSelector.Location = New System.Drawing.Point(353, 35)
		Me.SecurityProtocolTypeSelector.Name = "SecurityProtocolTypeSelector"
		Me.SecurityProtocolTypeSelector.Size = New System.Drawing.Size(141, 21)
		Me.SecurityProtocolTypeSelector.TabIndex = 6
		Me.SecurityProtocolTypeSelector.Text = "SystemDefault"
		'
		'chbAcceptAllServerCertificates
		'
		Me.chbAcceptAllServerCertificates.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.chbAcceptAllServerCertificates.Location = New System.Drawing.Point(353, 55)
		Me.chbAcceptAllServerCertificates.Name = "chbAcceptAllServerCertificates"
		Me.chbAcceptAllServerCertificates.Size = New System.Drawing.Size(141, 31)
		Me.chbAcceptAllServerCertificates.TabIndex = 23
		Me.chbAcceptAllServerCertificates.Text = "Akzeptiere alle Server-Zertifikate"
		Me.chbAcceptAllServerCertificates.UseVisualStyleBackColor = True
		'
		'cClntSmtp
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ClientSize = New System.Drawing.Size(608, 214)
		Me.Controls.Add(Me.NudSmtpPort)
		Me.Controls.Add(Me.SecurityProtocolTypeSelector)
		Me.Controls.Add(Me.tbSmtpPwd)
		Me.Controls.Add(Me.tbSmtpUsr)
		Me.Controls.Add(Me.chbEnable)
		Me.Controls.Add(Me.chbSmtpTLS)
		Me.Controls.Add(Me.tbSmtpServer)
		Me.Controls.Add(Me.tbEmailFrom)
		Me.Controls.Add(Me.tbEmailTo)
		Me.Controls.Add(Me.cbCheckServer)
		Me.Controls.Add(Me.cbSendEmail)
		Me.Controls.Add(Me.rtb)
		Me.Controls.Add(Me.progress)
		Me.Controls.Add(Me.labOpenTasks)
		Me.Controls.Add(Me.labSmtpPwd)
		Me.Controls.Add(Me.labSmtpUsr)
		Me.Controls.Add(Me.labPort)
		Me.Controls.Add(Me.labSmtpServerAddress)
		Me.Controls.Add(Me.labMailSender)
		Me.Controls.Add(Me.labMailReceiver)
		Me.Controls.Add(Me.chbAcceptAllServerCertificates)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
		Me.Location = New System.Drawing.Point(4, 23)
		Me.Margin = New System.Windows.Forms.Padding(4)
		Me.Name = "cClntSmtp"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Text = " Konfiguration SMTP-Client "
		CType(Me.NudSmtpPort, System.ComponentModel.ISupportInitialize).EndInit()
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Public ToolTip1 As System.Windows.Forms.ToolTip
#End Region
    Public WithEvents cbCheckServer As System.Windows.Forms.Button
    Public WithEvents rtb As AccVbLib.DraleVo
    Public WithEvents tbSmtpServer As System.Windows.Forms.TextBox
    Public WithEvents tbEmailFrom As System.Windows.Forms.TextBox
    Public WithEvents tbEmailTo As System.Windows.Forms.TextBox
    Public WithEvents tbSmtpPwd As AccVbLib.ctlSecurePwdEdit
    Public WithEvents labSmtpPwd As System.Windows.Forms.Label
    Public WithEvents labPort As System.Windows.Forms.Label
    Public WithEvents labSmtpServerAddress As System.Windows.Forms.Label
    Public WithEvents labMailSender As System.Windows.Forms.Label
    Public WithEvents labMailReceiver As System.Windows.Forms.Label
    Public WithEvents tbSmtpUsr As System.Windows.Forms.TextBox
    Public WithEvents labSmtpUsr As System.Windows.Forms.Label
    Public WithEvents NudSmtpPort As System.Windows.Forms.NumericUpDown
    Public WithEvents chbSmtpTLS As System.Windows.Forms.CheckBox
    Public WithEvents cbSendEmail As System.Windows.Forms.Button
    Public WithEvents chbEnable As System.Windows.Forms.CheckBox
    Friend WithEvents progress As AccVbLib.ctlProgressBar
    Friend WithEvents labOpenTasks As Label
    Public WithEvents SecurityProtocolTypeSelector As ctlSecurityProtocolTypeSelector
    Public WithEvents chbAcceptAllServerCertificates As CheckBox
End Class
