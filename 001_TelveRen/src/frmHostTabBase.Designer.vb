<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmHostTabBase
  Inherits AccVbLib.AccVbForm

  Private components As System.ComponentModel.IContainer

#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmHostTabBase))
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.tbTcpPort = New System.Windows.Forms.TextBox
    Me.chbEncryption = New System.Windows.Forms.CheckBox
    Me.lbServices = New System.Windows.Forms.CheckedListBox
    Me.tbIpAddress = New System.Windows.Forms.TextBox
    Me.cbOK = New System.Windows.Forms.Button
    Me.cbRename = New System.Windows.Forms.Button
    Me.tbNewHostName = New System.Windows.Forms.TextBox
    Me.cbDelete = New System.Windows.Forms.Button
    Me.cbUp = New System.Windows.Forms.Button
    Me.cbDown = New System.Windows.Forms.Button
    Me.lbHostNames = New System.Windows.Forms.ListBox
    Me.labTcpPort = New System.Windows.Forms.Label
    Me.labRcpPwd = New System.Windows.Forms.Label
    Me.labHostName = New System.Windows.Forms.Label
    Me.labInstalledServices = New System.Windows.Forms.Label
    Me.labIpAddress = New System.Windows.Forms.Label
    Me.Label1 = New System.Windows.Forms.Label
    Me.cbNew = New System.Windows.Forms.Button
    Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel
    Me.tbRcpPwd = New AccVbLib.ctlSecurePwdEdit
    Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
    Me.TableLayoutPanel2.SuspendLayout()
    Me.SuspendLayout()
    '
    'tbTcpPort
    '
    Me.tbTcpPort.AcceptsReturn = True
    Me.tbTcpPort.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbTcpPort.BackColor = System.Drawing.SystemColors.Window
    Me.tbTcpPort.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.tbTcpPort.ForeColor = System.Drawing.SystemColors.WindowText
    Me.tbTcpPort.Location = New System.Drawing.Point(266, 110)
    Me.tbTcpPort.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
    Me.tbTcpPort.MaxLength = 5
    Me.tbTcpPort.Name = "tbTcpPort"
    Me.tbTcpPort.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.tbTcpPort.Size = New System.Drawing.Size(173, 20)
    Me.tbTcpPort.TabIndex = 4
    Me.tbTcpPort.Tag = ";#24#"
    '
    'chbEncryption
    '
    Me.chbEncryption.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.chbEncryption.BackColor = System.Drawing.SystemColors.Control
    Me.chbEncryption.Cursor = System.Windows.Forms.Cursors.Default
    Me.chbEncryption.ForeColor = System.Drawing.SystemColors.ControlText
    Me.chbEncryption.Location = New System.Drawing.Point(266, 414)
    Me.chbEncryption.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
    Me.chbEncryption.Name = "chbEncryption"
    Me.chbEncryption.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.chbEncryption.Size = New System.Drawing.Size(173, 20)
    Me.chbEncryption.TabIndex = 17
    Me.chbEncryption.TabStop = False
    Me.chbEncryption.Tag = "#12#;#27#"
    Me.chbEncryption.Text = "Host-Tabelle verschlüsseln"
    Me.chbEncryption.UseVisualStyleBackColor = False
    '
    'lbServices
    '
    Me.lbServices.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lbServices.BackColor = System.Drawing.SystemColors.Window
    Me.lbServices.CheckOnClick = True
    Me.lbServices.Cursor = System.Windows.Forms.Cursors.Default
    Me.lbServices.ForeColor = System.Drawing.SystemColors.WindowText
    Me.lbServices.IntegralHeight = False
    Me.lbServices.Location = New System.Drawing.Point(266, 192)
    Me.lbServices.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
    Me.lbServices.Name = "lbServices"
    Me.lbServices.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lbServices.Size = New System.Drawing.Size(173, 194)
    Me.lbServices.TabIndex = 6
    Me.lbServices.Tag = ";#26#"
    '
    'tbIpAddress
    '
    Me.tbIpAddress.AcceptsReturn = True
    Me.tbIpAddress.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbIpAddress.BackColor = System.Drawing.SystemColors.Window
    Me.tbIpAddress.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.tbIpAddress.ForeColor = System.Drawing.SystemColors.WindowText
    Me.tbIpAddress.Location = New System.Drawing.Point(266, 69)
    Me.tbIpAddress.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
    Me.tbIpAddress.MaxLength = 0
    Me.tbIpAddress.Name = "tbIpAddress"
    Me.tbIpAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.tbIpAddress.Size = New System.Drawing.Size(173, 20)
    Me.tbIpAddress.TabIndex = 3
    Me.tbIpAddress.Tag = ";#23#"
    '
    'cbOK
    '
    Me.cbOK.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cbOK.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.cbOK.BackColor = System.Drawing.SystemColors.Control
    Me.cbOK.Cursor = System.Windows.Forms.Cursors.Default
    Me.cbOK.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cbOK.Image = CType(resources.GetObject("cbOK.Image"), System.Drawing.Image)
    Me.cbOK.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.cbOK.Location = New System.Drawing.Point(265, 434)
    Me.cbOK.Margin = New System.Windows.Forms.Padding(0)
    Me.cbOK.Name = "cbOK"
    Me.cbOK.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cbOK.Size = New System.Drawing.Size(175, 24)
    Me.cbOK.TabIndex = 10
    Me.cbOK.TabStop = False
    Me.cbOK.Tag = "#15#;#28#"
    Me.cbOK.Text = "OK"
    Me.cbOK.UseVisualStyleBackColor = False
    '
    'cbRename
    '
    Me.cbRename.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cbRename.AutoSize = True
    Me.cbRename.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.cbRename.BackColor = System.Drawing.SystemColors.Control
    Me.TableLayoutPanel2.SetColumnSpan(Me.cbRename, 3)
    Me.cbRename.Cursor = System.Windows.Forms.Cursors.Default
    Me.cbRename.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cbRename.Image = CType(resources.GetObject("cbRename.Image"), System.Drawing.Image)
    Me.cbRename.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.cbRename.Location = New System.Drawing.Point(130, 434)
    Me.cbRename.Margin = New System.Windows.Forms.Padding(0)
    Me.cbRename.Name = "cbRename"
    Me.cbRename.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cbRename.Size = New System.Drawing.Size(129, 24)
    Me.cbRename.TabIndex = 13
    Me.cbRename.TabStop = False
    Me.cbRename.Tag = "#14#;#22#"
    Me.cbRename.Text = "Umbenennen"
    Me.cbRename.UseVisualStyleBackColor = False
    '
    'tbNewHostName
    '
    Me.tbNewHostName.AcceptsReturn = True
    Me.tbNewHostName.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbNewHostName.BackColor = System.Drawing.SystemColors.Window
    Me.TableLayoutPanel2.SetColumnSpan(Me.tbNewHostName, 4)
    Me.tbNewHostName.Cursor = System.Windows.Forms.Cursors.IBeam
    Me.tbNewHostName.ForeColor = System.Drawing.SystemColors.WindowText
    Me.tbNewHostName.Location = New System.Drawing.Point(1, 414)
    Me.tbNewHostName.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
    Me.tbNewHostName.MaxLength = 0
    Me.tbNewHostName.Name = "tbNewHostName"
    Me.tbNewHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.tbNewHostName.Size = New System.Drawing.Size(257, 20)
    Me.tbNewHostName.TabIndex = 2
    Me.tbNewHostName.Tag = ";#20#"
    '
    'cbDelete
    '
    Me.cbDelete.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cbDelete.AutoSize = True
    Me.cbDelete.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.cbDelete.BackColor = System.Drawing.SystemColors.Control
    Me.TableLayoutPanel2.SetColumnSpan(Me.cbDelete, 2)
    Me.cbDelete.Cursor = System.Windows.Forms.Cursors.Default
    Me.cbDelete.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cbDelete.Image = CType(resources.GetObject("cbDelete.Image"), System.Drawing.Image)
    Me.cbDelete.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.cbDelete.Location = New System.Drawing.Point(0, 386)
    Me.cbDelete.Margin = New System.Windows.Forms.Padding(0)
    Me.cbDelete.Name = "cbDelete"
    Me.cbDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cbDelete.Size = New System.Drawing.Size(173, 24)
    Me.cbDelete.TabIndex = 11
    Me.cbDelete.TabStop = False
    Me.cbDelete.Tag = "#11#;#17#"
    Me.cbDelete.Text = "Löschen"
    Me.cbDelete.UseVisualStyleBackColor = False
    '
    'cbUp
    '
    Me.cbUp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cbUp.BackColor = System.Drawing.SystemColors.Control
    Me.cbUp.Cursor = System.Windows.Forms.Cursors.Default
    Me.cbUp.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cbUp.Image = CType(resources.GetObject("cbUp.Image"), System.Drawing.Image)
    Me.cbUp.Location = New System.Drawing.Point(173, 386)
    Me.cbUp.Margin = New System.Windows.Forms.Padding(0)
    Me.cbUp.Name = "cbUp"
    Me.cbUp.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cbUp.Size = New System.Drawing.Size(43, 24)
    Me.cbUp.TabIndex = 14
    Me.cbUp.TabStop = False
    Me.cbUp.Tag = ";#18#"
    Me.cbUp.TextAlign = System.Drawing.ContentAlignment.BottomCenter
    Me.cbUp.UseVisualStyleBackColor = False
    '
    'cbDown
    '
    Me.cbDown.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cbDown.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.cbDown.BackColor = System.Drawing.SystemColors.Control
    Me.cbDown.Cursor = System.Windows.Forms.Cursors.Default
    Me.cbDown.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cbDown.Image = CType(resources.GetObject("cbDown.Image"), System.Drawing.Image)
    Me.cbDown.Location = New System.Drawing.Point(216, 386)
    Me.cbDown.Margin = New System.Windows.Forms.Padding(0)
    Me.cbDown.Name = "cbDown"
    Me.cbDown.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cbDown.Size = New System.Drawing.Size(43, 24)
    Me.cbDown.TabIndex = 15
    Me.cbDown.TabStop = False
    Me.cbDown.Tag = ";#19#"
    Me.cbDown.TextAlign = System.Drawing.ContentAlignment.BottomCenter
    Me.cbDown.UseVisualStyleBackColor = False
    '
    'lbHostNames
    '
    Me.lbHostNames.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.lbHostNames.BackColor = System.Drawing.SystemColors.Window
    Me.TableLayoutPanel2.SetColumnSpan(Me.lbHostNames, 4)
    Me.lbHostNames.Cursor = System.Windows.Forms.Cursors.Default
    Me.lbHostNames.ForeColor = System.Drawing.SystemColors.WindowText
    Me.lbHostNames.IntegralHeight = False
    Me.lbHostNames.Location = New System.Drawing.Point(1, 69)
    Me.lbHostNames.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
    Me.lbHostNames.Name = "lbHostNames"
    Me.lbHostNames.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.TableLayoutPanel2.SetRowSpan(Me.lbHostNames, 7)
    Me.lbHostNames.Size = New System.Drawing.Size(257, 317)
    Me.lbHostNames.TabIndex = 1
    Me.lbHostNames.Tag = ";#16#"
    '
    'labTcpPort
    '
    Me.labTcpPort.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.labTcpPort.BackColor = System.Drawing.SystemColors.Control
    Me.labTcpPort.Cursor = System.Windows.Forms.Cursors.Default
    Me.labTcpPort.ForeColor = System.Drawing.SystemColors.ControlText
    Me.labTcpPort.Location = New System.Drawing.Point(265, 89)
    Me.labTcpPort.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
    Me.labTcpPort.Name = "labTcpPort"
    Me.labTcpPort.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
    Me.labTcpPort.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.labTcpPort.Size = New System.Drawing.Size(172, 21)
    Me.labTcpPort.TabIndex = 18
    Me.labTcpPort.Tag = "#8#;#24#"
    Me.labTcpPort.Text = "TCP-Port:"
    Me.labTcpPort.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'labRcpPwd
    '
    Me.labRcpPwd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.labRcpPwd.BackColor = System.Drawing.SystemColors.Control
    Me.labRcpPwd.Cursor = System.Windows.Forms.Cursors.Default
    Me.labRcpPwd.ForeColor = System.Drawing.SystemColors.ControlText
    Me.labRcpPwd.Location = New System.Drawing.Point(265, 130)
    Me.labRcpPwd.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
    Me.labRcpPwd.Name = "labRcpPwd"
    Me.labRcpPwd.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
    Me.labRcpPwd.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.labRcpPwd.Size = New System.Drawing.Size(172, 21)
    Me.labRcpPwd.TabIndex = 16
    Me.labRcpPwd.Tag = "#9#;#25#"
    Me.labRcpPwd.Text = "RCP-Passwort:"
    Me.labRcpPwd.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'labHostName
    '
    Me.labHostName.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.labHostName.BackColor = System.Drawing.SystemColors.Control
    Me.TableLayoutPanel2.SetColumnSpan(Me.labHostName, 4)
    Me.labHostName.Cursor = System.Windows.Forms.Cursors.Default
    Me.labHostName.ForeColor = System.Drawing.SystemColors.ControlText
    Me.labHostName.Location = New System.Drawing.Point(0, 48)
    Me.labHostName.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
    Me.labHostName.Name = "labHostName"
    Me.labHostName.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
    Me.labHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.labHostName.Size = New System.Drawing.Size(256, 21)
    Me.labHostName.TabIndex = 9
    Me.labHostName.Tag = "#6#;#16#"
    Me.labHostName.Text = "Host-Name:"
    Me.labHostName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'labInstalledServices
    '
    Me.labInstalledServices.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.labInstalledServices.BackColor = System.Drawing.SystemColors.Control
    Me.labInstalledServices.Cursor = System.Windows.Forms.Cursors.Default
    Me.labInstalledServices.ForeColor = System.Drawing.SystemColors.ControlText
    Me.labInstalledServices.Location = New System.Drawing.Point(265, 171)
    Me.labInstalledServices.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
    Me.labInstalledServices.Name = "labInstalledServices"
    Me.labInstalledServices.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
    Me.labInstalledServices.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.labInstalledServices.Size = New System.Drawing.Size(172, 21)
    Me.labInstalledServices.TabIndex = 8
    Me.labInstalledServices.Tag = "#10#;#26#"
    Me.labInstalledServices.Text = "Installierte Dienste:"
    Me.labInstalledServices.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'labIpAddress
    '
    Me.labIpAddress.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.labIpAddress.BackColor = System.Drawing.SystemColors.Control
    Me.labIpAddress.Cursor = System.Windows.Forms.Cursors.Default
    Me.labIpAddress.ForeColor = System.Drawing.SystemColors.ControlText
    Me.labIpAddress.Location = New System.Drawing.Point(265, 48)
    Me.labIpAddress.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
    Me.labIpAddress.Name = "labIpAddress"
    Me.labIpAddress.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
    Me.labIpAddress.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.labIpAddress.Size = New System.Drawing.Size(172, 21)
    Me.labIpAddress.TabIndex = 7
    Me.labIpAddress.Tag = "#7#;#23#"
    Me.labIpAddress.Text = "IP-Adresse:"
    Me.labIpAddress.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'Label1
    '
    Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.Label1.BackColor = System.Drawing.SystemColors.Control
    Me.TableLayoutPanel2.SetColumnSpan(Me.Label1, 6)
    Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
    Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
    Me.Label1.Location = New System.Drawing.Point(0, 0)
    Me.Label1.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
    Me.Label1.Name = "Label1"
    Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.Label1.Size = New System.Drawing.Size(437, 40)
    Me.Label1.TabIndex = 0
    Me.Label1.Tag = "#5#"
    Me.Label1.Text = resources.GetString("Label1.Text")
    '
    'cbNew
    '
    Me.cbNew.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cbNew.AutoSize = True
    Me.cbNew.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.cbNew.BackColor = System.Drawing.SystemColors.Control
    Me.cbNew.Cursor = System.Windows.Forms.Cursors.Default
    Me.cbNew.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cbNew.Image = CType(resources.GetObject("cbNew.Image"), System.Drawing.Image)
    Me.cbNew.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.cbNew.Location = New System.Drawing.Point(0, 434)
    Me.cbNew.Margin = New System.Windows.Forms.Padding(0)
    Me.cbNew.Name = "cbNew"
    Me.cbNew.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cbNew.Size = New System.Drawing.Size(130, 24)
    Me.cbNew.TabIndex = 12
    Me.cbNew.TabStop = False
    Me.cbNew.Tag = "#13#;#21#"
    Me.cbNew.Text = "Neu"
    Me.cbNew.UseVisualStyleBackColor = False
    '
    'TableLayoutPanel2
    '
    Me.TableLayoutPanel2.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.TableLayoutPanel2.ColumnCount = 6
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 6.0!))
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 40.0!))
    Me.TableLayoutPanel2.Controls.Add(Me.cbRename, 1, 13)
    Me.TableLayoutPanel2.Controls.Add(Me.cbUp, 2, 10)
    Me.TableLayoutPanel2.Controls.Add(Me.cbNew, 0, 13)
    Me.TableLayoutPanel2.Controls.Add(Me.cbDown, 3, 10)
    Me.TableLayoutPanel2.Controls.Add(Me.tbNewHostName, 0, 12)
    Me.TableLayoutPanel2.Controls.Add(Me.cbDelete, 0, 10)
    Me.TableLayoutPanel2.Controls.Add(Me.lbHostNames, 0, 3)
    Me.TableLayoutPanel2.Controls.Add(Me.labInstalledServices, 5, 8)
    Me.TableLayoutPanel2.Controls.Add(Me.cbOK, 5, 13)
    Me.TableLayoutPanel2.Controls.Add(Me.tbRcpPwd, 5, 7)
    Me.TableLayoutPanel2.Controls.Add(Me.Label1, 0, 0)
    Me.TableLayoutPanel2.Controls.Add(Me.labHostName, 0, 2)
    Me.TableLayoutPanel2.Controls.Add(Me.labRcpPwd, 5, 6)
    Me.TableLayoutPanel2.Controls.Add(Me.tbTcpPort, 5, 5)
    Me.TableLayoutPanel2.Controls.Add(Me.labIpAddress, 5, 2)
    Me.TableLayoutPanel2.Controls.Add(Me.tbIpAddress, 5, 3)
    Me.TableLayoutPanel2.Controls.Add(Me.labTcpPort, 5, 4)
    Me.TableLayoutPanel2.Controls.Add(Me.lbServices, 5, 9)
    Me.TableLayoutPanel2.Controls.Add(Me.chbEncryption, 5, 12)
    Me.TableLayoutPanel2.Location = New System.Drawing.Point(2, 2)
    Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
    Me.TableLayoutPanel2.RowCount = 14
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 8.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 4.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle)
    Me.TableLayoutPanel2.Size = New System.Drawing.Size(440, 458)
    Me.TableLayoutPanel2.TabIndex = 20
    '
    'tbRcpPwd
    '
    Me.tbRcpPwd.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbRcpPwd.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
    Me.tbRcpPwd.Location = New System.Drawing.Point(266, 151)
    Me.tbRcpPwd.Margin = New System.Windows.Forms.Padding(1, 0, 1, 0)
    Me.tbRcpPwd.MaxLength = 0
    Me.tbRcpPwd.Name = "tbRcpPwd"
    Me.tbRcpPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.tbRcpPwd.Size = New System.Drawing.Size(173, 20)
    Me.tbRcpPwd.TabIndex = 5
    Me.tbRcpPwd.Tag = ";#25#"
    '
    'Timer1
    '
    Me.Timer1.Interval = 20
    '
    'frmHostTabBase
    '
    Me.AcceptButton = Me.cbOK
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.ClientSize = New System.Drawing.Size(444, 462)
    Me.Controls.Add(Me.TableLayoutPanel2)
    Me.Cursor = System.Windows.Forms.Cursors.Default
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Location = New System.Drawing.Point(4, 23)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(460, 500)
    Me.Name = "frmHostTab"
    Me.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = " Host-Tabelle"
    Me.TableLayoutPanel2.ResumeLayout(False)
    Me.TableLayoutPanel2.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Public ToolTip1 As System.Windows.Forms.ToolTip
  Public WithEvents tbRcpPwd As AccVbLib.ctlSecurePwdEdit
  Public WithEvents tbTcpPort As System.Windows.Forms.TextBox
  Public WithEvents chbEncryption As System.Windows.Forms.CheckBox
  Public WithEvents tbNewHostName As System.Windows.Forms.TextBox
  Public WithEvents cbDelete As System.Windows.Forms.Button
  Public WithEvents cbUp As System.Windows.Forms.Button
  Public WithEvents cbDown As System.Windows.Forms.Button
  Public WithEvents lbHostNames As System.Windows.Forms.ListBox
  Public WithEvents lbServices As System.Windows.Forms.CheckedListBox
  Public WithEvents tbIpAddress As System.Windows.Forms.TextBox
  Public WithEvents labTcpPort As System.Windows.Forms.Label
  Public WithEvents labRcpPwd As System.Windows.Forms.Label
  Public WithEvents labHostName As System.Windows.Forms.Label
  Public WithEvents labInstalledServices As System.Windows.Forms.Label
  Public WithEvents labIpAddress As System.Windows.Forms.Label
  Public WithEvents cbOK As System.Windows.Forms.Button
  Public WithEvents cbRename As System.Windows.Forms.Button
  Public WithEvents cbNew As System.Windows.Forms.Button
  Public WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents Timer1 As System.Windows.Forms.Timer
#End Region
End Class
