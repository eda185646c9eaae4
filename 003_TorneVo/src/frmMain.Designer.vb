Partial Class frmMain
  Inherits LorvoRia.cMainBqaClnt

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
    Me.PictureBox1 = New System.Windows.Forms.PictureBox()
    Me.labStatus = New System.Windows.Forms.Label()
    Me.chbShowVideo = New System.Windows.Forms.CheckBox()
    Me.tbBqUsr = New System.Windows.Forms.TextBox()
    Me.Label4 = New System.Windows.Forms.Label()
    Me.tbBqPwd = New System.Windows.Forms.TextBox()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.tbBqIpa = New System.Windows.Forms.TextBox()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.ComboAuthType = New System.Windows.Forms.ComboBox()
    Me.cbConnect = New System.Windows.Forms.Button()
    Me.cmbBqCams = New System.Windows.Forms.ComboBox()
    Me.lblCamNames = New System.Windows.Forms.Label()
    Me.timAutoConnect = New System.Windows.Forms.Timer(Me.components)
    Me.panAudioSend = New System.Windows.Forms.Panel()
    Me.cbAudioSpeakingOff = New System.Windows.Forms.Button()
    Me.cbAudioSpeakingOn = New System.Windows.Forms.Button()
    Me.Label7 = New System.Windows.Forms.Label()
    Me.panAudioReceive = New System.Windows.Forms.Panel()
    Me.cbAudioListeningOff = New System.Windows.Forms.Button()
    Me.cbAudioListeningOn = New System.Windows.Forms.Button()
    Me.Label8 = New System.Windows.Forms.Label()
    Me.chkActiveInactive = New System.Windows.Forms.CheckBox()
    Me.lblAlarmActive = New System.Windows.Forms.Label()
    Me.btnOUT1 = New System.Windows.Forms.Button()
    Me.btnOUT2 = New System.Windows.Forms.Button()
    Me.btnOUT3 = New System.Windows.Forms.Button()
    Me.btnOUT4 = New System.Windows.Forms.Button()
    Me.btnIN4 = New System.Windows.Forms.Button()
    Me.btnIN3 = New System.Windows.Forms.Button()
    Me.btnIN2 = New System.Windows.Forms.Button()
    Me.btnIN1 = New System.Windows.Forms.Button()
    Me.grpIO = New System.Windows.Forms.GroupBox()
    Me.lblIOCount = New System.Windows.Forms.Label()
    Me.txtIOCount = New System.Windows.Forms.TextBox()
    Me.btnOUT5 = New System.Windows.Forms.Button()
    Me.btnOUT6 = New System.Windows.Forms.Button()
    Me.btnOUT7 = New System.Windows.Forms.Button()
    Me.btnOUT8 = New System.Windows.Forms.Button()
    Me.btnIN8 = New System.Windows.Forms.Button()
    Me.btnIN5 = New System.Windows.Forms.Button()
    Me.btnIN7 = New System.Windows.Forms.Button()
    Me.btnIN6 = New System.Windows.Forms.Button()
    Me.cboPresets = New System.Windows.Forms.ComboBox()
    Me.lblPresets = New System.Windows.Forms.Label()
    Me.btnSetPreset = New System.Windows.Forms.Button()
    Me.lbStatus = New System.Windows.Forms.ListBox()
    Me.tbIOAdressList = New System.Windows.Forms.TextBox()
    Me.Label14 = New System.Windows.Forms.Label()
    Me.Panel1 = New System.Windows.Forms.Panel()
    Me.tcBQA = New System.Windows.Forms.TabControl()
    Me.tcpPlayback = New System.Windows.Forms.TabPage()
    Me.btnHistPic = New System.Windows.Forms.Button()
    Me.chbHistorical = New System.Windows.Forms.CheckBox()
    Me.btnHistPlayBwd = New System.Windows.Forms.Button()
    Me.btnHistStop = New System.Windows.Forms.Button()
    Me.btnHistPlayFwd = New System.Windows.Forms.Button()
    Me.btnHistStepFwd = New System.Windows.Forms.Button()
    Me.btnHistStepBack = New System.Windows.Forms.Button()
    Me.dtpHistorical = New System.Windows.Forms.DateTimePicker()
    Me.panelPlayback = New System.Windows.Forms.Panel()
    Me.tcpIO = New System.Windows.Forms.TabPage()
    Me.tcpStatus = New System.Windows.Forms.TabPage()
    Me.tcpPTZ = New System.Windows.Forms.TabPage()
    Me.grpPTZ = New System.Windows.Forms.GroupBox()
    Me.btnHome = New System.Windows.Forms.Button()
    Me.btnZoomPlus = New System.Windows.Forms.Button()
    Me.btnZoomMinus = New System.Windows.Forms.Button()
    Me.btnUp = New System.Windows.Forms.Button()
    Me.btnRight = New System.Windows.Forms.Button()
    Me.btnLeft = New System.Windows.Forms.Button()
    Me.btnDown = New System.Windows.Forms.Button()
    Me.grpMoveContinuesly = New System.Windows.Forms.GroupBox()
    Me.txtZOOMSpeed = New System.Windows.Forms.TextBox()
    Me.txtZOOMValue = New System.Windows.Forms.TextBox()
    Me.txtTILTSpeed = New System.Windows.Forms.TextBox()
    Me.txtTILTValue = New System.Windows.Forms.TextBox()
    Me.txtPANSpeed = New System.Windows.Forms.TextBox()
    Me.txtPANValue = New System.Windows.Forms.TextBox()
    Me.btnStopMove = New System.Windows.Forms.Button()
    Me.btnStartMove = New System.Windows.Forms.Button()
    Me.lblZOOMSpeed = New System.Windows.Forms.Label()
    Me.lblZOOM = New System.Windows.Forms.Label()
    Me.lblTILTSpeed = New System.Windows.Forms.Label()
    Me.lblTILT = New System.Windows.Forms.Label()
    Me.lblPANSpeed = New System.Windows.Forms.Label()
    Me.lblPAN = New System.Windows.Forms.Label()
    Me.grpAbsolutePosition = New System.Windows.Forms.GroupBox()
    Me.txtNewCompression = New System.Windows.Forms.TextBox()
    Me.Label13 = New System.Windows.Forms.Label()
    Me.btnSetCompression = New System.Windows.Forms.Button()
    Me.lblCompression = New System.Windows.Forms.Label()
    Me.txtCompression = New System.Windows.Forms.TextBox()
    Me.txtYResolution = New System.Windows.Forms.TextBox()
    Me.txtXResolution = New System.Windows.Forms.TextBox()
    Me.Label12 = New System.Windows.Forms.Label()
    Me.Label11 = New System.Windows.Forms.Label()
    Me.Label10 = New System.Windows.Forms.Label()
    Me.txtTILTEbuesPosition = New System.Windows.Forms.TextBox()
    Me.txtPANEbuesPosition = New System.Windows.Forms.TextBox()
    Me.txtZOOMAbsolutePosition = New System.Windows.Forms.TextBox()
    Me.txtTILTAbsolutePosition = New System.Windows.Forms.TextBox()
    Me.txtPANAbsolutePosition = New System.Windows.Forms.TextBox()
    Me.Label9 = New System.Windows.Forms.Label()
    Me.Label6 = New System.Windows.Forms.Label()
    Me.Label5 = New System.Windows.Forms.Label()
    Me.btnSetAbsolutePosition = New System.Windows.Forms.Button()
    Me.btnGetPos = New System.Windows.Forms.Button()
    Me.btnTCP = New System.Windows.Forms.Button()
    Me.btnLOG = New System.Windows.Forms.Button()
    Me.PlaybackBackgroundWorker = New System.ComponentModel.BackgroundWorker()
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.panAudioSend.SuspendLayout()
    Me.panAudioReceive.SuspendLayout()
    Me.grpIO.SuspendLayout()
    Me.tcBQA.SuspendLayout()
    Me.tcpPlayback.SuspendLayout()
    Me.tcpIO.SuspendLayout()
    Me.tcpStatus.SuspendLayout()
    Me.tcpPTZ.SuspendLayout()
    Me.grpPTZ.SuspendLayout()
    Me.grpMoveContinuesly.SuspendLayout()
    Me.grpAbsolutePosition.SuspendLayout()
    Me.SuspendLayout()
    '
    'PictureBox1
    '
    Me.PictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.PictureBox1.Location = New System.Drawing.Point(19, 126)
    Me.PictureBox1.Name = "PictureBox1"
    Me.PictureBox1.Size = New System.Drawing.Size(640, 480)
    Me.PictureBox1.TabIndex = 2
    Me.PictureBox1.TabStop = False
    '
    'labStatus
    '
    Me.labStatus.AutoSize = True
    Me.labStatus.Location = New System.Drawing.Point(22, 94)
    Me.labStatus.Name = "labStatus"
    Me.labStatus.Size = New System.Drawing.Size(37, 13)
    Me.labStatus.TabIndex = 6
    Me.labStatus.Text = "Status"
    '
    'chbShowVideo
    '
    Me.chbShowVideo.AutoSize = True
    Me.chbShowVideo.Location = New System.Drawing.Point(760, 40)
    Me.chbShowVideo.Name = "chbShowVideo"
    Me.chbShowVideo.Size = New System.Drawing.Size(123, 17)
    Me.chbShowVideo.TabIndex = 7
    Me.chbShowVideo.Text = "Update Video Image"
    Me.chbShowVideo.UseVisualStyleBackColor = True
    '
    'tbBqUsr
    '
    Me.tbBqUsr.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbBqUsr.Location = New System.Drawing.Point(463, 9)
    Me.tbBqUsr.Name = "tbBqUsr"
    Me.tbBqUsr.Size = New System.Drawing.Size(140, 20)
    Me.tbBqUsr.TabIndex = 44
    Me.tbBqUsr.Text = "operator"
    '
    'Label4
    '
    Me.Label4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(424, 12)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(32, 13)
    Me.Label4.TabIndex = 50
    Me.Label4.Text = "User:"
    '
    'tbBqPwd
    '
    Me.tbBqPwd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbBqPwd.Location = New System.Drawing.Point(976, 10)
    Me.tbBqPwd.Name = "tbBqPwd"
    Me.tbBqPwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
    Me.tbBqPwd.Size = New System.Drawing.Size(140, 20)
    Me.tbBqPwd.TabIndex = 45
    Me.tbBqPwd.Text = "<password>"
    '
    'Label3
    '
    Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(914, 13)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(56, 13)
    Me.Label3.TabIndex = 49
    Me.Label3.Text = "Password:"
    '
    'tbBqIpa
    '
    Me.tbBqIpa.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbBqIpa.Location = New System.Drawing.Point(264, 10)
    Me.tbBqIpa.Name = "tbBqIpa"
    Me.tbBqIpa.Size = New System.Drawing.Size(139, 20)
    Me.tbBqIpa.TabIndex = 43
    Me.tbBqIpa.Text = "10.1.0.233"
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(237, 13)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(20, 13)
    Me.Label2.TabIndex = 48
    Me.Label2.Text = "IP:"
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(16, 12)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(78, 13)
    Me.Label1.TabIndex = 47
    Me.Label1.Text = "Authentication:"
    '
    'ComboAuthType
    '
    Me.ComboAuthType.FormattingEnabled = True
    Me.ComboAuthType.Items.AddRange(New Object() {"Basic", "Windows Credentials", "Local Windows Credentials"})
    Me.ComboAuthType.Location = New System.Drawing.Point(95, 9)
    Me.ComboAuthType.Name = "ComboAuthType"
    Me.ComboAuthType.Size = New System.Drawing.Size(141, 21)
    Me.ComboAuthType.TabIndex = 46
    '
    'cbConnect
    '
    Me.cbConnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cbConnect.Location = New System.Drawing.Point(1122, 10)
    Me.cbConnect.Name = "cbConnect"
    Me.cbConnect.Size = New System.Drawing.Size(77, 22)
    Me.cbConnect.TabIndex = 51
    Me.cbConnect.Text = "Connect"
    Me.cbConnect.UseVisualStyleBackColor = True
    '
    'cmbBqCams
    '
    Me.cmbBqCams.DisplayMember = "Name"
    Me.cmbBqCams.FormattingEnabled = True
    Me.cmbBqCams.ImeMode = System.Windows.Forms.ImeMode.NoControl
    Me.cmbBqCams.Location = New System.Drawing.Point(309, 35)
    Me.cmbBqCams.Name = "cmbBqCams"
    Me.cmbBqCams.Size = New System.Drawing.Size(422, 21)
    Me.cmbBqCams.TabIndex = 53
    '
    'lblCamNames
    '
    Me.lblCamNames.AutoSize = True
    Me.lblCamNames.Location = New System.Drawing.Point(242, 39)
    Me.lblCamNames.Name = "lblCamNames"
    Me.lblCamNames.Size = New System.Drawing.Size(62, 13)
    Me.lblCamNames.TabIndex = 52
    Me.lblCamNames.Text = "Camnames:"
    '
    'timAutoConnect
    '
    '
    'panAudioSend
    '
    Me.panAudioSend.Controls.Add(Me.cbAudioSpeakingOff)
    Me.panAudioSend.Controls.Add(Me.cbAudioSpeakingOn)
    Me.panAudioSend.Controls.Add(Me.Label7)
    Me.panAudioSend.Enabled = False
    Me.panAudioSend.Location = New System.Drawing.Point(19, 58)
    Me.panAudioSend.Name = "panAudioSend"
    Me.panAudioSend.Size = New System.Drawing.Size(217, 25)
    Me.panAudioSend.TabIndex = 54
    '
    'cbAudioSpeakingOff
    '
    Me.cbAudioSpeakingOff.Location = New System.Drawing.Point(136, 2)
    Me.cbAudioSpeakingOff.Name = "cbAudioSpeakingOff"
    Me.cbAudioSpeakingOff.Size = New System.Drawing.Size(55, 22)
    Me.cbAudioSpeakingOff.TabIndex = 35
    Me.cbAudioSpeakingOff.Text = "Stop"
    Me.cbAudioSpeakingOff.UseVisualStyleBackColor = True
    '
    'cbAudioSpeakingOn
    '
    Me.cbAudioSpeakingOn.Location = New System.Drawing.Point(76, 2)
    Me.cbAudioSpeakingOn.Name = "cbAudioSpeakingOn"
    Me.cbAudioSpeakingOn.Size = New System.Drawing.Size(55, 22)
    Me.cbAudioSpeakingOn.TabIndex = 34
    Me.cbAudioSpeakingOn.Text = "Start"
    Me.cbAudioSpeakingOn.UseVisualStyleBackColor = True
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    Me.Label7.Location = New System.Drawing.Point(3, 6)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(69, 13)
    Me.Label7.TabIndex = 33
    Me.Label7.Text = "Audio speak:"
    '
    'panAudioReceive
    '
    Me.panAudioReceive.Controls.Add(Me.cbAudioListeningOff)
    Me.panAudioReceive.Controls.Add(Me.cbAudioListeningOn)
    Me.panAudioReceive.Controls.Add(Me.Label8)
    Me.panAudioReceive.Enabled = False
    Me.panAudioReceive.Location = New System.Drawing.Point(19, 36)
    Me.panAudioReceive.Name = "panAudioReceive"
    Me.panAudioReceive.Size = New System.Drawing.Size(217, 21)
    Me.panAudioReceive.TabIndex = 55
    '
    'cbAudioListeningOff
    '
    Me.cbAudioListeningOff.Location = New System.Drawing.Point(136, 0)
    Me.cbAudioListeningOff.Name = "cbAudioListeningOff"
    Me.cbAudioListeningOff.Size = New System.Drawing.Size(55, 22)
    Me.cbAudioListeningOff.TabIndex = 35
    Me.cbAudioListeningOff.Text = "Stop"
    Me.cbAudioListeningOff.UseVisualStyleBackColor = True
    '
    'cbAudioListeningOn
    '
    Me.cbAudioListeningOn.Location = New System.Drawing.Point(76, 0)
    Me.cbAudioListeningOn.Name = "cbAudioListeningOn"
    Me.cbAudioListeningOn.Size = New System.Drawing.Size(55, 22)
    Me.cbAudioListeningOn.TabIndex = 34
    Me.cbAudioListeningOn.Text = "Start"
    Me.cbAudioListeningOn.UseVisualStyleBackColor = True
    '
    'Label8
    '
    Me.Label8.AutoSize = True
    Me.Label8.Location = New System.Drawing.Point(3, 4)
    Me.Label8.Name = "Label8"
    Me.Label8.Size = New System.Drawing.Size(64, 13)
    Me.Label8.TabIndex = 33
    Me.Label8.Text = "Audio listen:"
    '
    'chkActiveInactive
    '
    Me.chkActiveInactive.AutoSize = True
    Me.chkActiveInactive.Location = New System.Drawing.Point(309, 92)
    Me.chkActiveInactive.Name = "chkActiveInactive"
    Me.chkActiveInactive.Size = New System.Drawing.Size(69, 17)
    Me.chkActiveInactive.TabIndex = 56
    Me.chkActiveInactive.Text = "Unscharf"
    Me.chkActiveInactive.UseVisualStyleBackColor = True
    '
    'lblAlarmActive
    '
    Me.lblAlarmActive.AutoSize = True
    Me.lblAlarmActive.Location = New System.Drawing.Point(211, 92)
    Me.lblAlarmActive.Name = "lblAlarmActive"
    Me.lblAlarmActive.Size = New System.Drawing.Size(92, 13)
    Me.lblAlarmActive.TabIndex = 57
    Me.lblAlarmActive.Text = "Scharf-/Unscharf:"
    '
    'btnOUT1
    '
    Me.btnOUT1.Location = New System.Drawing.Point(19, 19)
    Me.btnOUT1.Name = "btnOUT1"
    Me.btnOUT1.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT1.TabIndex = 58
    Me.btnOUT1.Tag = ""
    Me.btnOUT1.Text = "OUT1"
    Me.btnOUT1.UseVisualStyleBackColor = True
    '
    'btnOUT2
    '
    Me.btnOUT2.Location = New System.Drawing.Point(75, 19)
    Me.btnOUT2.Name = "btnOUT2"
    Me.btnOUT2.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT2.TabIndex = 59
    Me.btnOUT2.Text = "OUT2"
    Me.btnOUT2.UseVisualStyleBackColor = True
    '
    'btnOUT3
    '
    Me.btnOUT3.Location = New System.Drawing.Point(131, 19)
    Me.btnOUT3.Name = "btnOUT3"
    Me.btnOUT3.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT3.TabIndex = 60
    Me.btnOUT3.Text = "OUT3"
    Me.btnOUT3.UseVisualStyleBackColor = True
    '
    'btnOUT4
    '
    Me.btnOUT4.Location = New System.Drawing.Point(187, 19)
    Me.btnOUT4.Name = "btnOUT4"
    Me.btnOUT4.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT4.TabIndex = 61
    Me.btnOUT4.Text = "OUT4"
    Me.btnOUT4.UseVisualStyleBackColor = True
    '
    'btnIN4
    '
    Me.btnIN4.Location = New System.Drawing.Point(187, 48)
    Me.btnIN4.Name = "btnIN4"
    Me.btnIN4.Size = New System.Drawing.Size(50, 23)
    Me.btnIN4.TabIndex = 65
    Me.btnIN4.Text = "IN4"
    Me.btnIN4.UseVisualStyleBackColor = True
    '
    'btnIN3
    '
    Me.btnIN3.Location = New System.Drawing.Point(131, 48)
    Me.btnIN3.Name = "btnIN3"
    Me.btnIN3.Size = New System.Drawing.Size(50, 23)
    Me.btnIN3.TabIndex = 64
    Me.btnIN3.Text = "IN3"
    Me.btnIN3.UseVisualStyleBackColor = True
    '
    'btnIN2
    '
    Me.btnIN2.Location = New System.Drawing.Point(75, 48)
    Me.btnIN2.Name = "btnIN2"
    Me.btnIN2.Size = New System.Drawing.Size(50, 23)
    Me.btnIN2.TabIndex = 63
    Me.btnIN2.Text = "IN2"
    Me.btnIN2.UseVisualStyleBackColor = True
    '
    'btnIN1
    '
    Me.btnIN1.Location = New System.Drawing.Point(19, 48)
    Me.btnIN1.Name = "btnIN1"
    Me.btnIN1.Size = New System.Drawing.Size(50, 23)
    Me.btnIN1.TabIndex = 62
    Me.btnIN1.Text = "IN1"
    Me.btnIN1.UseVisualStyleBackColor = True
    '
    'grpIO
    '
    Me.grpIO.Controls.Add(Me.lblIOCount)
    Me.grpIO.Controls.Add(Me.txtIOCount)
    Me.grpIO.Controls.Add(Me.btnOUT5)
    Me.grpIO.Controls.Add(Me.btnOUT6)
    Me.grpIO.Controls.Add(Me.btnOUT7)
    Me.grpIO.Controls.Add(Me.btnOUT8)
    Me.grpIO.Controls.Add(Me.btnIN8)
    Me.grpIO.Controls.Add(Me.btnIN5)
    Me.grpIO.Controls.Add(Me.btnIN7)
    Me.grpIO.Controls.Add(Me.btnIN6)
    Me.grpIO.Controls.Add(Me.btnOUT1)
    Me.grpIO.Controls.Add(Me.btnOUT2)
    Me.grpIO.Controls.Add(Me.btnOUT3)
    Me.grpIO.Controls.Add(Me.btnOUT4)
    Me.grpIO.Controls.Add(Me.btnIN4)
    Me.grpIO.Controls.Add(Me.btnIN1)
    Me.grpIO.Controls.Add(Me.btnIN3)
    Me.grpIO.Controls.Add(Me.btnIN2)
    Me.grpIO.Location = New System.Drawing.Point(6, 6)
    Me.grpIO.Name = "grpIO"
    Me.grpIO.Size = New System.Drawing.Size(488, 447)
    Me.grpIO.TabIndex = 75
    Me.grpIO.TabStop = False
    Me.grpIO.Text = "IN / OUT"
    '
    'lblIOCount
    '
    Me.lblIOCount.AutoSize = True
    Me.lblIOCount.Location = New System.Drawing.Point(16, 90)
    Me.lblIOCount.Name = "lblIOCount"
    Me.lblIOCount.Size = New System.Drawing.Size(61, 13)
    Me.lblIOCount.TabIndex = 75
    Me.lblIOCount.Text = "Anzahl I/O:"
    '
    'txtIOCount
    '
    Me.txtIOCount.Location = New System.Drawing.Point(85, 87)
    Me.txtIOCount.Name = "txtIOCount"
    Me.txtIOCount.ReadOnly = True
    Me.txtIOCount.Size = New System.Drawing.Size(40, 20)
    Me.txtIOCount.TabIndex = 74
    '
    'btnOUT5
    '
    Me.btnOUT5.Location = New System.Drawing.Point(243, 19)
    Me.btnOUT5.Name = "btnOUT5"
    Me.btnOUT5.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT5.TabIndex = 66
    Me.btnOUT5.Text = "OUT5"
    Me.btnOUT5.UseVisualStyleBackColor = True
    '
    'btnOUT6
    '
    Me.btnOUT6.Location = New System.Drawing.Point(299, 19)
    Me.btnOUT6.Name = "btnOUT6"
    Me.btnOUT6.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT6.TabIndex = 67
    Me.btnOUT6.Text = "OUT6"
    Me.btnOUT6.UseVisualStyleBackColor = True
    '
    'btnOUT7
    '
    Me.btnOUT7.Location = New System.Drawing.Point(355, 19)
    Me.btnOUT7.Name = "btnOUT7"
    Me.btnOUT7.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT7.TabIndex = 68
    Me.btnOUT7.Text = "OUT7"
    Me.btnOUT7.UseVisualStyleBackColor = True
    '
    'btnOUT8
    '
    Me.btnOUT8.Location = New System.Drawing.Point(411, 19)
    Me.btnOUT8.Name = "btnOUT8"
    Me.btnOUT8.Size = New System.Drawing.Size(50, 23)
    Me.btnOUT8.TabIndex = 69
    Me.btnOUT8.Text = "OUT8"
    Me.btnOUT8.UseVisualStyleBackColor = True
    '
    'btnIN8
    '
    Me.btnIN8.Location = New System.Drawing.Point(411, 48)
    Me.btnIN8.Name = "btnIN8"
    Me.btnIN8.Size = New System.Drawing.Size(50, 23)
    Me.btnIN8.TabIndex = 73
    Me.btnIN8.Text = "IN8"
    Me.btnIN8.UseVisualStyleBackColor = True
    '
    'btnIN5
    '
    Me.btnIN5.Location = New System.Drawing.Point(243, 48)
    Me.btnIN5.Name = "btnIN5"
    Me.btnIN5.Size = New System.Drawing.Size(50, 23)
    Me.btnIN5.TabIndex = 70
    Me.btnIN5.Text = "IN5"
    Me.btnIN5.UseVisualStyleBackColor = True
    '
    'btnIN7
    '
    Me.btnIN7.Location = New System.Drawing.Point(355, 48)
    Me.btnIN7.Name = "btnIN7"
    Me.btnIN7.Size = New System.Drawing.Size(50, 23)
    Me.btnIN7.TabIndex = 72
    Me.btnIN7.Text = "IN7"
    Me.btnIN7.UseVisualStyleBackColor = True
    '
    'btnIN6
    '
    Me.btnIN6.Location = New System.Drawing.Point(299, 48)
    Me.btnIN6.Name = "btnIN6"
    Me.btnIN6.Size = New System.Drawing.Size(50, 23)
    Me.btnIN6.TabIndex = 71
    Me.btnIN6.Text = "IN6"
    Me.btnIN6.UseVisualStyleBackColor = True
    '
    'cboPresets
    '
    Me.cboPresets.DisplayMember = "Name"
    Me.cboPresets.Enabled = False
    Me.cboPresets.FormattingEnabled = True
    Me.cboPresets.Location = New System.Drawing.Point(309, 65)
    Me.cboPresets.Name = "cboPresets"
    Me.cboPresets.Size = New System.Drawing.Size(422, 21)
    Me.cboPresets.TabIndex = 77
    '
    'lblPresets
    '
    Me.lblPresets.AutoSize = True
    Me.lblPresets.Location = New System.Drawing.Point(242, 69)
    Me.lblPresets.Name = "lblPresets"
    Me.lblPresets.Size = New System.Drawing.Size(40, 13)
    Me.lblPresets.TabIndex = 76
    Me.lblPresets.Text = "Preset:"
    '
    'btnSetPreset
    '
    Me.btnSetPreset.Location = New System.Drawing.Point(760, 65)
    Me.btnSetPreset.Name = "btnSetPreset"
    Me.btnSetPreset.Size = New System.Drawing.Size(24, 23)
    Me.btnSetPreset.TabIndex = 78
    Me.btnSetPreset.Text = ">"
    Me.btnSetPreset.UseVisualStyleBackColor = True
    '
    'lbStatus
    '
    Me.lbStatus.FormattingEnabled = True
    Me.lbStatus.HorizontalScrollbar = True
    Me.lbStatus.Location = New System.Drawing.Point(6, 3)
    Me.lbStatus.Name = "lbStatus"
    Me.lbStatus.Size = New System.Drawing.Size(530, 433)
    Me.lbStatus.TabIndex = 97
    '
    'tbIOAdressList
    '
    Me.tbIOAdressList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.tbIOAdressList.Location = New System.Drawing.Point(467, 95)
    Me.tbIOAdressList.Name = "tbIOAdressList"
    Me.tbIOAdressList.Size = New System.Drawing.Size(264, 20)
    Me.tbIOAdressList.TabIndex = 98
    '
    'Label14
    '
    Me.Label14.AutoSize = True
    Me.Label14.Location = New System.Drawing.Point(384, 92)
    Me.Label14.Name = "Label14"
    Me.Label14.Size = New System.Drawing.Size(77, 13)
    Me.Label14.TabIndex = 99
    Me.Label14.Text = "IO_Adressliste:"
    '
    'Panel1
    '
    Me.Panel1.Location = New System.Drawing.Point(945, 58)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Size = New System.Drawing.Size(0, 0)
    Me.Panel1.TabIndex = 100
    '
    'tcBQA
    '
    Me.tcBQA.Controls.Add(Me.tcpPlayback)
    Me.tcBQA.Controls.Add(Me.tcpIO)
    Me.tcBQA.Controls.Add(Me.tcpStatus)
    Me.tcBQA.Controls.Add(Me.tcpPTZ)
    Me.tcBQA.Location = New System.Drawing.Point(665, 126)
    Me.tcBQA.Name = "tcBQA"
    Me.tcBQA.SelectedIndex = 0
    Me.tcBQA.Size = New System.Drawing.Size(524, 485)
    Me.tcBQA.TabIndex = 101
    '
    'tcpPlayback
    '
    Me.tcpPlayback.Controls.Add(Me.btnHistPic)
    Me.tcpPlayback.Controls.Add(Me.chbHistorical)
    Me.tcpPlayback.Controls.Add(Me.btnHistPlayBwd)
    Me.tcpPlayback.Controls.Add(Me.btnHistStop)
    Me.tcpPlayback.Controls.Add(Me.btnHistPlayFwd)
    Me.tcpPlayback.Controls.Add(Me.btnHistStepFwd)
    Me.tcpPlayback.Controls.Add(Me.btnHistStepBack)
    Me.tcpPlayback.Controls.Add(Me.dtpHistorical)
    Me.tcpPlayback.Controls.Add(Me.panelPlayback)
    Me.tcpPlayback.Location = New System.Drawing.Point(4, 22)
    Me.tcpPlayback.Name = "tcpPlayback"
    Me.tcpPlayback.Padding = New System.Windows.Forms.Padding(3)
    Me.tcpPlayback.Size = New System.Drawing.Size(516, 459)
    Me.tcpPlayback.TabIndex = 3
    Me.tcpPlayback.Text = "Playback"
    Me.tcpPlayback.UseVisualStyleBackColor = True
    '
    'btnHistPic
    '
    Me.btnHistPic.Location = New System.Drawing.Point(315, 26)
    Me.btnHistPic.Margin = New System.Windows.Forms.Padding(2)
    Me.btnHistPic.Name = "btnHistPic"
    Me.btnHistPic.Size = New System.Drawing.Size(80, 26)
    Me.btnHistPic.TabIndex = 58
    Me.btnHistPic.Text = "Get HistPic"
    Me.btnHistPic.UseVisualStyleBackColor = True
    '
    'chbHistorical
    '
    Me.chbHistorical.AutoSize = True
    Me.chbHistorical.Enabled = False
    Me.chbHistorical.Location = New System.Drawing.Point(32, 29)
    Me.chbHistorical.Name = "chbHistorical"
    Me.chbHistorical.Size = New System.Drawing.Size(69, 17)
    Me.chbHistorical.TabIndex = 57
    Me.chbHistorical.Text = "Historical"
    Me.chbHistorical.UseVisualStyleBackColor = True
    '
    'btnHistPlayBwd
    '
    Me.btnHistPlayBwd.Image = CType(resources.GetObject("btnHistPlayBwd.Image"), System.Drawing.Image)
    Me.btnHistPlayBwd.Location = New System.Drawing.Point(131, 52)
    Me.btnHistPlayBwd.Margin = New System.Windows.Forms.Padding(2)
    Me.btnHistPlayBwd.Name = "btnHistPlayBwd"
    Me.btnHistPlayBwd.Size = New System.Drawing.Size(26, 24)
    Me.btnHistPlayBwd.TabIndex = 56
    Me.btnHistPlayBwd.UseVisualStyleBackColor = True
    '
    'btnHistStop
    '
    Me.btnHistStop.Image = CType(resources.GetObject("btnHistStop.Image"), System.Drawing.Image)
    Me.btnHistStop.Location = New System.Drawing.Point(184, 52)
    Me.btnHistStop.Margin = New System.Windows.Forms.Padding(2)
    Me.btnHistStop.Name = "btnHistStop"
    Me.btnHistStop.RightToLeft = System.Windows.Forms.RightToLeft.Yes
    Me.btnHistStop.Size = New System.Drawing.Size(26, 24)
    Me.btnHistStop.TabIndex = 55
    Me.btnHistStop.UseVisualStyleBackColor = True
    '
    'btnHistPlayFwd
    '
    Me.btnHistPlayFwd.Image = CType(resources.GetObject("btnHistPlayFwd.Image"), System.Drawing.Image)
    Me.btnHistPlayFwd.Location = New System.Drawing.Point(236, 52)
    Me.btnHistPlayFwd.Margin = New System.Windows.Forms.Padding(2)
    Me.btnHistPlayFwd.Name = "btnHistPlayFwd"
    Me.btnHistPlayFwd.Size = New System.Drawing.Size(26, 24)
    Me.btnHistPlayFwd.TabIndex = 54
    Me.btnHistPlayFwd.UseVisualStyleBackColor = True
    '
    'btnHistStepFwd
    '
    Me.btnHistStepFwd.Image = CType(resources.GetObject("btnHistStepFwd.Image"), System.Drawing.Image)
    Me.btnHistStepFwd.Location = New System.Drawing.Point(210, 52)
    Me.btnHistStepFwd.Margin = New System.Windows.Forms.Padding(2)
    Me.btnHistStepFwd.Name = "btnHistStepFwd"
    Me.btnHistStepFwd.Size = New System.Drawing.Size(26, 24)
    Me.btnHistStepFwd.TabIndex = 52
    Me.btnHistStepFwd.UseVisualStyleBackColor = True
    '
    'btnHistStepBack
    '
    Me.btnHistStepBack.Image = CType(resources.GetObject("btnHistStepBack.Image"), System.Drawing.Image)
    Me.btnHistStepBack.Location = New System.Drawing.Point(157, 52)
    Me.btnHistStepBack.Margin = New System.Windows.Forms.Padding(2)
    Me.btnHistStepBack.Name = "btnHistStepBack"
    Me.btnHistStepBack.Size = New System.Drawing.Size(26, 24)
    Me.btnHistStepBack.TabIndex = 53
    Me.btnHistStepBack.UseVisualStyleBackColor = True
    '
    'dtpHistorical
    '
    Me.dtpHistorical.CustomFormat = "yyyy/MM/dd HH:mm:ss"
    Me.dtpHistorical.Format = System.Windows.Forms.DateTimePickerFormat.Custom
    Me.dtpHistorical.Location = New System.Drawing.Point(107, 27)
    Me.dtpHistorical.Name = "dtpHistorical"
    Me.dtpHistorical.Size = New System.Drawing.Size(200, 20)
    Me.dtpHistorical.TabIndex = 0
    '
    'panelPlayback
    '
    Me.panelPlayback.Location = New System.Drawing.Point(0, 214)
    Me.panelPlayback.Name = "panelPlayback"
    Me.panelPlayback.Size = New System.Drawing.Size(421, 239)
    Me.panelPlayback.TabIndex = 0
    '
    'tcpIO
    '
    Me.tcpIO.Controls.Add(Me.grpIO)
    Me.tcpIO.Location = New System.Drawing.Point(4, 22)
    Me.tcpIO.Name = "tcpIO"
    Me.tcpIO.Padding = New System.Windows.Forms.Padding(3)
    Me.tcpIO.Size = New System.Drawing.Size(516, 459)
    Me.tcpIO.TabIndex = 0
    Me.tcpIO.Text = "I/O"
    Me.tcpIO.UseVisualStyleBackColor = True
    '
    'tcpStatus
    '
    Me.tcpStatus.Controls.Add(Me.lbStatus)
    Me.tcpStatus.Location = New System.Drawing.Point(4, 22)
    Me.tcpStatus.Name = "tcpStatus"
    Me.tcpStatus.Padding = New System.Windows.Forms.Padding(3)
    Me.tcpStatus.Size = New System.Drawing.Size(516, 459)
    Me.tcpStatus.TabIndex = 1
    Me.tcpStatus.Text = "Status"
    Me.tcpStatus.UseVisualStyleBackColor = True
    '
    'tcpPTZ
    '
    Me.tcpPTZ.Controls.Add(Me.grpPTZ)
    Me.tcpPTZ.Controls.Add(Me.grpMoveContinuesly)
    Me.tcpPTZ.Controls.Add(Me.grpAbsolutePosition)
    Me.tcpPTZ.Location = New System.Drawing.Point(4, 22)
    Me.tcpPTZ.Name = "tcpPTZ"
    Me.tcpPTZ.Padding = New System.Windows.Forms.Padding(3)
    Me.tcpPTZ.Size = New System.Drawing.Size(516, 459)
    Me.tcpPTZ.TabIndex = 2
    Me.tcpPTZ.Text = "PTZ"
    Me.tcpPTZ.UseVisualStyleBackColor = True
    '
    'grpPTZ
    '
    Me.grpPTZ.Controls.Add(Me.btnHome)
    Me.grpPTZ.Controls.Add(Me.btnZoomPlus)
    Me.grpPTZ.Controls.Add(Me.btnZoomMinus)
    Me.grpPTZ.Controls.Add(Me.btnUp)
    Me.grpPTZ.Controls.Add(Me.btnRight)
    Me.grpPTZ.Controls.Add(Me.btnLeft)
    Me.grpPTZ.Controls.Add(Me.btnDown)
    Me.grpPTZ.Enabled = False
    Me.grpPTZ.Location = New System.Drawing.Point(10, 11)
    Me.grpPTZ.Name = "grpPTZ"
    Me.grpPTZ.Size = New System.Drawing.Size(204, 130)
    Me.grpPTZ.TabIndex = 95
    Me.grpPTZ.TabStop = False
    Me.grpPTZ.Text = "PTZ"
    '
    'btnHome
    '
    Me.btnHome.Location = New System.Drawing.Point(75, 42)
    Me.btnHome.Name = "btnHome"
    Me.btnHome.Size = New System.Drawing.Size(48, 23)
    Me.btnHome.TabIndex = 72
    Me.btnHome.Text = "HOME"
    Me.btnHome.UseVisualStyleBackColor = True
    '
    'btnZoomPlus
    '
    Me.btnZoomPlus.Location = New System.Drawing.Point(100, 101)
    Me.btnZoomPlus.Name = "btnZoomPlus"
    Me.btnZoomPlus.Size = New System.Drawing.Size(63, 23)
    Me.btnZoomPlus.TabIndex = 70
    Me.btnZoomPlus.Text = "Zoom +"
    Me.btnZoomPlus.UseVisualStyleBackColor = True
    '
    'btnZoomMinus
    '
    Me.btnZoomMinus.Location = New System.Drawing.Point(31, 101)
    Me.btnZoomMinus.Name = "btnZoomMinus"
    Me.btnZoomMinus.Size = New System.Drawing.Size(63, 23)
    Me.btnZoomMinus.TabIndex = 71
    Me.btnZoomMinus.Text = "Zoom -"
    Me.btnZoomMinus.UseVisualStyleBackColor = True
    '
    'btnUp
    '
    Me.btnUp.Location = New System.Drawing.Point(73, 13)
    Me.btnUp.Name = "btnUp"
    Me.btnUp.Size = New System.Drawing.Size(50, 23)
    Me.btnUp.TabIndex = 66
    Me.btnUp.Text = "UP"
    Me.btnUp.UseVisualStyleBackColor = True
    '
    'btnRight
    '
    Me.btnRight.Location = New System.Drawing.Point(129, 42)
    Me.btnRight.Name = "btnRight"
    Me.btnRight.Size = New System.Drawing.Size(50, 23)
    Me.btnRight.TabIndex = 67
    Me.btnRight.Text = "RIGHT"
    Me.btnRight.UseVisualStyleBackColor = True
    '
    'btnLeft
    '
    Me.btnLeft.Location = New System.Drawing.Point(17, 42)
    Me.btnLeft.Name = "btnLeft"
    Me.btnLeft.Size = New System.Drawing.Size(50, 23)
    Me.btnLeft.TabIndex = 69
    Me.btnLeft.Text = "LEFT"
    Me.btnLeft.UseVisualStyleBackColor = True
    '
    'btnDown
    '
    Me.btnDown.Location = New System.Drawing.Point(73, 72)
    Me.btnDown.Name = "btnDown"
    Me.btnDown.Size = New System.Drawing.Size(50, 23)
    Me.btnDown.TabIndex = 68
    Me.btnDown.Text = "DOWN"
    Me.btnDown.UseVisualStyleBackColor = True
    '
    'grpMoveContinuesly
    '
    Me.grpMoveContinuesly.Controls.Add(Me.txtZOOMSpeed)
    Me.grpMoveContinuesly.Controls.Add(Me.txtZOOMValue)
    Me.grpMoveContinuesly.Controls.Add(Me.txtTILTSpeed)
    Me.grpMoveContinuesly.Controls.Add(Me.txtTILTValue)
    Me.grpMoveContinuesly.Controls.Add(Me.txtPANSpeed)
    Me.grpMoveContinuesly.Controls.Add(Me.txtPANValue)
    Me.grpMoveContinuesly.Controls.Add(Me.btnStopMove)
    Me.grpMoveContinuesly.Controls.Add(Me.btnStartMove)
    Me.grpMoveContinuesly.Controls.Add(Me.lblZOOMSpeed)
    Me.grpMoveContinuesly.Controls.Add(Me.lblZOOM)
    Me.grpMoveContinuesly.Controls.Add(Me.lblTILTSpeed)
    Me.grpMoveContinuesly.Controls.Add(Me.lblTILT)
    Me.grpMoveContinuesly.Controls.Add(Me.lblPANSpeed)
    Me.grpMoveContinuesly.Controls.Add(Me.lblPAN)
    Me.grpMoveContinuesly.Location = New System.Drawing.Point(220, 11)
    Me.grpMoveContinuesly.Name = "grpMoveContinuesly"
    Me.grpMoveContinuesly.Size = New System.Drawing.Size(316, 130)
    Me.grpMoveContinuesly.TabIndex = 96
    Me.grpMoveContinuesly.TabStop = False
    Me.grpMoveContinuesly.Text = "PTZ Kontinuierlich"
    '
    'txtZOOMSpeed
    '
    Me.txtZOOMSpeed.Location = New System.Drawing.Point(191, 70)
    Me.txtZOOMSpeed.Name = "txtZOOMSpeed"
    Me.txtZOOMSpeed.ReadOnly = True
    Me.txtZOOMSpeed.Size = New System.Drawing.Size(34, 20)
    Me.txtZOOMSpeed.TabIndex = 112
    Me.txtZOOMSpeed.Text = "0.0"
    '
    'txtZOOMValue
    '
    Me.txtZOOMValue.Location = New System.Drawing.Point(56, 70)
    Me.txtZOOMValue.Name = "txtZOOMValue"
    Me.txtZOOMValue.ReadOnly = True
    Me.txtZOOMValue.Size = New System.Drawing.Size(34, 20)
    Me.txtZOOMValue.TabIndex = 111
    Me.txtZOOMValue.Text = "0.0"
    '
    'txtTILTSpeed
    '
    Me.txtTILTSpeed.Location = New System.Drawing.Point(191, 42)
    Me.txtTILTSpeed.Name = "txtTILTSpeed"
    Me.txtTILTSpeed.ReadOnly = True
    Me.txtTILTSpeed.Size = New System.Drawing.Size(34, 20)
    Me.txtTILTSpeed.TabIndex = 110
    Me.txtTILTSpeed.Text = "0.0"
    '
    'txtTILTValue
    '
    Me.txtTILTValue.Location = New System.Drawing.Point(56, 44)
    Me.txtTILTValue.Name = "txtTILTValue"
    Me.txtTILTValue.ReadOnly = True
    Me.txtTILTValue.Size = New System.Drawing.Size(34, 20)
    Me.txtTILTValue.TabIndex = 109
    Me.txtTILTValue.Text = "0.0"
    '
    'txtPANSpeed
    '
    Me.txtPANSpeed.Location = New System.Drawing.Point(191, 13)
    Me.txtPANSpeed.Name = "txtPANSpeed"
    Me.txtPANSpeed.ReadOnly = True
    Me.txtPANSpeed.Size = New System.Drawing.Size(34, 20)
    Me.txtPANSpeed.TabIndex = 108
    Me.txtPANSpeed.Text = "0.0"
    '
    'txtPANValue
    '
    Me.txtPANValue.Location = New System.Drawing.Point(56, 17)
    Me.txtPANValue.Name = "txtPANValue"
    Me.txtPANValue.ReadOnly = True
    Me.txtPANValue.Size = New System.Drawing.Size(33, 20)
    Me.txtPANValue.TabIndex = 107
    Me.txtPANValue.Text = "0.0"
    '
    'btnStopMove
    '
    Me.btnStopMove.Location = New System.Drawing.Point(145, 101)
    Me.btnStopMove.Name = "btnStopMove"
    Me.btnStopMove.Size = New System.Drawing.Size(75, 23)
    Me.btnStopMove.TabIndex = 106
    Me.btnStopMove.Text = "Stop Move"
    Me.btnStopMove.UseVisualStyleBackColor = True
    '
    'btnStartMove
    '
    Me.btnStartMove.Location = New System.Drawing.Point(50, 101)
    Me.btnStartMove.Name = "btnStartMove"
    Me.btnStartMove.Size = New System.Drawing.Size(75, 23)
    Me.btnStartMove.TabIndex = 105
    Me.btnStartMove.Text = "Start Move"
    Me.btnStartMove.UseVisualStyleBackColor = True
    '
    'lblZOOMSpeed
    '
    Me.lblZOOMSpeed.AutoSize = True
    Me.lblZOOMSpeed.Location = New System.Drawing.Point(109, 73)
    Me.lblZOOMSpeed.Name = "lblZOOMSpeed"
    Me.lblZOOMSpeed.Size = New System.Drawing.Size(76, 13)
    Me.lblZOOMSpeed.TabIndex = 98
    Me.lblZOOMSpeed.Text = "ZOOM Speed:"
    '
    'lblZOOM
    '
    Me.lblZOOM.AutoSize = True
    Me.lblZOOM.Location = New System.Drawing.Point(7, 73)
    Me.lblZOOM.Name = "lblZOOM"
    Me.lblZOOM.Size = New System.Drawing.Size(42, 13)
    Me.lblZOOM.TabIndex = 97
    Me.lblZOOM.Text = "ZOOM:"
    '
    'lblTILTSpeed
    '
    Me.lblTILTSpeed.AutoSize = True
    Me.lblTILTSpeed.Location = New System.Drawing.Point(109, 47)
    Me.lblTILTSpeed.Name = "lblTILTSpeed"
    Me.lblTILTSpeed.Size = New System.Drawing.Size(67, 13)
    Me.lblTILTSpeed.TabIndex = 96
    Me.lblTILTSpeed.Text = "TILT Speed:"
    '
    'lblTILT
    '
    Me.lblTILT.AutoSize = True
    Me.lblTILT.Location = New System.Drawing.Point(6, 47)
    Me.lblTILT.Name = "lblTILT"
    Me.lblTILT.Size = New System.Drawing.Size(33, 13)
    Me.lblTILT.TabIndex = 95
    Me.lblTILT.Text = "TILT:"
    '
    'lblPANSpeed
    '
    Me.lblPANSpeed.AutoSize = True
    Me.lblPANSpeed.Location = New System.Drawing.Point(109, 16)
    Me.lblPANSpeed.Name = "lblPANSpeed"
    Me.lblPANSpeed.Size = New System.Drawing.Size(66, 13)
    Me.lblPANSpeed.TabIndex = 94
    Me.lblPANSpeed.Text = "PAN Speed:"
    '
    'lblPAN
    '
    Me.lblPAN.AutoSize = True
    Me.lblPAN.Location = New System.Drawing.Point(7, 20)
    Me.lblPAN.Name = "lblPAN"
    Me.lblPAN.Size = New System.Drawing.Size(32, 13)
    Me.lblPAN.TabIndex = 93
    Me.lblPAN.Text = "PAN:"
    '
    'grpAbsolutePosition
    '
    Me.grpAbsolutePosition.Controls.Add(Me.txtNewCompression)
    Me.grpAbsolutePosition.Controls.Add(Me.Label13)
    Me.grpAbsolutePosition.Controls.Add(Me.btnSetCompression)
    Me.grpAbsolutePosition.Controls.Add(Me.lblCompression)
    Me.grpAbsolutePosition.Controls.Add(Me.txtCompression)
    Me.grpAbsolutePosition.Controls.Add(Me.txtYResolution)
    Me.grpAbsolutePosition.Controls.Add(Me.txtXResolution)
    Me.grpAbsolutePosition.Controls.Add(Me.Label12)
    Me.grpAbsolutePosition.Controls.Add(Me.Label11)
    Me.grpAbsolutePosition.Controls.Add(Me.Label10)
    Me.grpAbsolutePosition.Controls.Add(Me.txtTILTEbuesPosition)
    Me.grpAbsolutePosition.Controls.Add(Me.txtPANEbuesPosition)
    Me.grpAbsolutePosition.Controls.Add(Me.txtZOOMAbsolutePosition)
    Me.grpAbsolutePosition.Controls.Add(Me.txtTILTAbsolutePosition)
    Me.grpAbsolutePosition.Controls.Add(Me.txtPANAbsolutePosition)
    Me.grpAbsolutePosition.Controls.Add(Me.Label9)
    Me.grpAbsolutePosition.Controls.Add(Me.Label6)
    Me.grpAbsolutePosition.Controls.Add(Me.Label5)
    Me.grpAbsolutePosition.Controls.Add(Me.btnSetAbsolutePosition)
    Me.grpAbsolutePosition.Controls.Add(Me.btnGetPos)
    Me.grpAbsolutePosition.Location = New System.Drawing.Point(10, 147)
    Me.grpAbsolutePosition.Name = "grpAbsolutePosition"
    Me.grpAbsolutePosition.Size = New System.Drawing.Size(528, 213)
    Me.grpAbsolutePosition.TabIndex = 97
    Me.grpAbsolutePosition.TabStop = False
    Me.grpAbsolutePosition.Text = "Absolute Positionierung"
    '
    'txtNewCompression
    '
    Me.txtNewCompression.Location = New System.Drawing.Point(323, 43)
    Me.txtNewCompression.Name = "txtNewCompression"
    Me.txtNewCompression.Size = New System.Drawing.Size(51, 20)
    Me.txtNewCompression.TabIndex = 19
    '
    'Label13
    '
    Me.Label13.AutoSize = True
    Me.Label13.Location = New System.Drawing.Point(211, 46)
    Me.Label13.Name = "Label13"
    Me.Label13.Size = New System.Drawing.Size(102, 13)
    Me.Label13.TabIndex = 18
    Me.Label13.Text = "Neu Komprimierung:"
    '
    'btnSetCompression
    '
    Me.btnSetCompression.Location = New System.Drawing.Point(214, 69)
    Me.btnSetCompression.Name = "btnSetCompression"
    Me.btnSetCompression.Size = New System.Drawing.Size(75, 23)
    Me.btnSetCompression.TabIndex = 17
    Me.btnSetCompression.Text = "Set Comp.:"
    Me.btnSetCompression.UseVisualStyleBackColor = True
    '
    'lblCompression
    '
    Me.lblCompression.AutoSize = True
    Me.lblCompression.Location = New System.Drawing.Point(211, 20)
    Me.lblCompression.Name = "lblCompression"
    Me.lblCompression.Size = New System.Drawing.Size(101, 13)
    Me.lblCompression.TabIndex = 16
    Me.lblCompression.Text = "Akt. Komprimierung:"
    '
    'txtCompression
    '
    Me.txtCompression.Location = New System.Drawing.Point(323, 20)
    Me.txtCompression.Name = "txtCompression"
    Me.txtCompression.Size = New System.Drawing.Size(51, 20)
    Me.txtCompression.TabIndex = 15
    '
    'txtYResolution
    '
    Me.txtYResolution.Location = New System.Drawing.Point(157, 146)
    Me.txtYResolution.Name = "txtYResolution"
    Me.txtYResolution.ReadOnly = True
    Me.txtYResolution.Size = New System.Drawing.Size(51, 20)
    Me.txtYResolution.TabIndex = 14
    '
    'txtXResolution
    '
    Me.txtXResolution.Location = New System.Drawing.Point(100, 146)
    Me.txtXResolution.Name = "txtXResolution"
    Me.txtXResolution.ReadOnly = True
    Me.txtXResolution.Size = New System.Drawing.Size(51, 20)
    Me.txtXResolution.TabIndex = 13
    '
    'Label12
    '
    Me.Label12.AutoSize = True
    Me.Label12.Location = New System.Drawing.Point(18, 151)
    Me.Label12.Name = "Label12"
    Me.Label12.Size = New System.Drawing.Size(54, 13)
    Me.Label12.TabIndex = 12
    Me.Label12.Text = "Bildgröße:"
    '
    'Label11
    '
    Me.Label11.AutoSize = True
    Me.Label11.Location = New System.Drawing.Point(18, 101)
    Me.Label11.Name = "Label11"
    Me.Label11.Size = New System.Drawing.Size(55, 13)
    Me.Label11.TabIndex = 11
    Me.Label11.Text = "Y (EBÜS):"
    '
    'Label10
    '
    Me.Label10.AutoSize = True
    Me.Label10.Location = New System.Drawing.Point(18, 49)
    Me.Label10.Name = "Label10"
    Me.Label10.Size = New System.Drawing.Size(55, 13)
    Me.Label10.TabIndex = 10
    Me.Label10.Text = "X (EBÜS):"
    '
    'txtTILTEbuesPosition
    '
    Me.txtTILTEbuesPosition.Location = New System.Drawing.Point(100, 98)
    Me.txtTILTEbuesPosition.Name = "txtTILTEbuesPosition"
    Me.txtTILTEbuesPosition.ReadOnly = True
    Me.txtTILTEbuesPosition.Size = New System.Drawing.Size(108, 20)
    Me.txtTILTEbuesPosition.TabIndex = 9
    '
    'txtPANEbuesPosition
    '
    Me.txtPANEbuesPosition.Location = New System.Drawing.Point(100, 46)
    Me.txtPANEbuesPosition.Name = "txtPANEbuesPosition"
    Me.txtPANEbuesPosition.ReadOnly = True
    Me.txtPANEbuesPosition.Size = New System.Drawing.Size(108, 20)
    Me.txtPANEbuesPosition.TabIndex = 8
    '
    'txtZOOMAbsolutePosition
    '
    Me.txtZOOMAbsolutePosition.Location = New System.Drawing.Point(100, 123)
    Me.txtZOOMAbsolutePosition.Name = "txtZOOMAbsolutePosition"
    Me.txtZOOMAbsolutePosition.Size = New System.Drawing.Size(108, 20)
    Me.txtZOOMAbsolutePosition.TabIndex = 7
    '
    'txtTILTAbsolutePosition
    '
    Me.txtTILTAbsolutePosition.Location = New System.Drawing.Point(100, 72)
    Me.txtTILTAbsolutePosition.Name = "txtTILTAbsolutePosition"
    Me.txtTILTAbsolutePosition.Size = New System.Drawing.Size(108, 20)
    Me.txtTILTAbsolutePosition.TabIndex = 6
    '
    'txtPANAbsolutePosition
    '
    Me.txtPANAbsolutePosition.Location = New System.Drawing.Point(100, 20)
    Me.txtPANAbsolutePosition.Name = "txtPANAbsolutePosition"
    Me.txtPANAbsolutePosition.Size = New System.Drawing.Size(108, 20)
    Me.txtPANAbsolutePosition.TabIndex = 5
    '
    'Label9
    '
    Me.Label9.AutoSize = True
    Me.Label9.Location = New System.Drawing.Point(18, 123)
    Me.Label9.Name = "Label9"
    Me.Label9.Size = New System.Drawing.Size(42, 13)
    Me.Label9.TabIndex = 4
    Me.Label9.Text = "ZOOM:"
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    Me.Label6.Location = New System.Drawing.Point(16, 75)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(33, 13)
    Me.Label6.TabIndex = 3
    Me.Label6.Text = "TILT:"
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    Me.Label5.Location = New System.Drawing.Point(16, 23)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(32, 13)
    Me.Label5.TabIndex = 2
    Me.Label5.Text = "PAN:"
    '
    'btnSetAbsolutePosition
    '
    Me.btnSetAbsolutePosition.Location = New System.Drawing.Point(106, 177)
    Me.btnSetAbsolutePosition.Name = "btnSetAbsolutePosition"
    Me.btnSetAbsolutePosition.Size = New System.Drawing.Size(75, 23)
    Me.btnSetAbsolutePosition.TabIndex = 1
    Me.btnSetAbsolutePosition.Text = "Set Pos."
    Me.btnSetAbsolutePosition.UseVisualStyleBackColor = True
    '
    'btnGetPos
    '
    Me.btnGetPos.Location = New System.Drawing.Point(20, 177)
    Me.btnGetPos.Name = "btnGetPos"
    Me.btnGetPos.Size = New System.Drawing.Size(75, 23)
    Me.btnGetPos.TabIndex = 0
    Me.btnGetPos.Text = "Get Pos."
    Me.btnGetPos.UseVisualStyleBackColor = True
    '
    'btnTCP
    '
    Me.btnTCP.Location = New System.Drawing.Point(903, 93)
    Me.btnTCP.Name = "btnTCP"
    Me.btnTCP.Size = New System.Drawing.Size(75, 23)
    Me.btnTCP.TabIndex = 103
    Me.btnTCP.Text = "TCP"
    Me.btnTCP.UseVisualStyleBackColor = True
    '
    'btnLOG
    '
    Me.btnLOG.Location = New System.Drawing.Point(902, 119)
    Me.btnLOG.Name = "btnLOG"
    Me.btnLOG.Size = New System.Drawing.Size(75, 23)
    Me.btnLOG.TabIndex = 104
    Me.btnLOG.Text = "LOG"
    Me.btnLOG.UseVisualStyleBackColor = True
    '
    'frmMain
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Window
    Me.ClientSize = New System.Drawing.Size(1209, 696)
    Me.Controls.Add(Me.btnLOG)
    Me.Controls.Add(Me.btnTCP)
    Me.Controls.Add(Me.tcBQA)
    Me.Controls.Add(Me.Panel1)
    Me.Controls.Add(Me.Label14)
    Me.Controls.Add(Me.tbIOAdressList)
    Me.Controls.Add(Me.btnSetPreset)
    Me.Controls.Add(Me.cboPresets)
    Me.Controls.Add(Me.lblPresets)
    Me.Controls.Add(Me.lblAlarmActive)
    Me.Controls.Add(Me.chkActiveInactive)
    Me.Controls.Add(Me.panAudioReceive)
    Me.Controls.Add(Me.panAudioSend)
    Me.Controls.Add(Me.cmbBqCams)
    Me.Controls.Add(Me.lblCamNames)
    Me.Controls.Add(Me.cbConnect)
    Me.Controls.Add(Me.tbBqUsr)
    Me.Controls.Add(Me.Label4)
    Me.Controls.Add(Me.tbBqPwd)
    Me.Controls.Add(Me.Label3)
    Me.Controls.Add(Me.tbBqIpa)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.ComboAuthType)
    Me.Controls.Add(Me.chbShowVideo)
    Me.Controls.Add(Me.labStatus)
    Me.Controls.Add(Me.PictureBox1)
    Me.Cursor = System.Windows.Forms.Cursors.Default
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Location = New System.Drawing.Point(25, 34)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "frmMain"
    Me.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.ShowInTaskbar = False
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "TorneVo"
    CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
    Me.panAudioSend.ResumeLayout(False)
    Me.panAudioSend.PerformLayout()
    Me.panAudioReceive.ResumeLayout(False)
    Me.panAudioReceive.PerformLayout()
    Me.grpIO.ResumeLayout(False)
    Me.grpIO.PerformLayout()
    Me.tcBQA.ResumeLayout(False)
    Me.tcpPlayback.ResumeLayout(False)
    Me.tcpPlayback.PerformLayout()
    Me.tcpIO.ResumeLayout(False)
    Me.tcpStatus.ResumeLayout(False)
    Me.tcpPTZ.ResumeLayout(False)
    Me.grpPTZ.ResumeLayout(False)
    Me.grpMoveContinuesly.ResumeLayout(False)
    Me.grpMoveContinuesly.PerformLayout()
    Me.grpAbsolutePosition.ResumeLayout(False)
    Me.grpAbsolutePosition.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
