<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlTcpSock
    Inherits AccVbLib.AccVbUserControl

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents labStatus As System.Windows.Forms.Label
    Friend WithEvents pbStatus As System.Windows.Forms.PictureBox
    Friend WithEvents labLocalAddress As System.Windows.Forms.Label
    Friend WithEvents labDir As System.Windows.Forms.Label
    Friend WithEvents labRemoteAddress As System.Windows.Forms.Label
    Friend WithEvents timBlockingTime As System.Windows.Forms.Timer
    Friend WithEvents ctlDnsRemote As TelveRen.ctlDnsHostName
    Friend WithEvents ctlDnsLocal As TelveRen.ctlDnsHostName
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.labStatus = New System.Windows.Forms.Label
        Me.pbStatus = New System.Windows.Forms.PictureBox
        Me.labLocalAddress = New System.Windows.Forms.Label
        Me.labDir = New System.Windows.Forms.Label
        Me.labRemoteAddress = New System.Windows.Forms.Label
        Me.timBlockingTime = New System.Windows.Forms.Timer(Me.components)
        Me.ctlDnsRemote = New TelveRen.ctlDnsHostName
        Me.ctlDnsLocal = New TelveRen.ctlDnsHostName
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'labStatus
        '
        Me.labStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(429, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(632, 16)
        Me.labStatus.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.labStatus, "Status of TCP socket")
        '
        'pbStatus
        '
        Me.pbStatus.BackColor = System.Drawing.SystemColors.Window
        Me.pbStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pbStatus.Location = New System.Drawing.Point(413, 0)
        Me.pbStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.Size = New System.Drawing.Size(16, 16)
        Me.pbStatus.TabIndex = 1
        Me.pbStatus.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbStatus, "Status of TCP socket")
        '
        'labLocalAddress
        '
        Me.labLocalAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labLocalAddress.Location = New System.Drawing.Point(0, 0)
        Me.labLocalAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labLocalAddress.Name = "labLocalAddress"
        Me.labLocalAddress.Size = New System.Drawing.Size(120, 16)
        Me.labLocalAddress.TabIndex = 0
        Me.labLocalAddress.TextAlign = System.Drawing.ContentAlignment.TopRight
        Me.ToolTip1.SetToolTip(Me.labLocalAddress, "Local IP address:port")
        '
        'labDir
        '
        Me.labDir.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labDir.Location = New System.Drawing.Point(120, 0)
        Me.labDir.Margin = New System.Windows.Forms.Padding(0)
        Me.labDir.Name = "labDir"
        Me.labDir.Size = New System.Drawing.Size(26, 16)
        Me.labDir.TabIndex = 0
        Me.labDir.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.ToolTip1.SetToolTip(Me.labDir, "Direction of connection")
        '
        'labRemoteAddress
        '
        Me.labRemoteAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labRemoteAddress.Location = New System.Drawing.Point(146, 0)
        Me.labRemoteAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labRemoteAddress.Name = "labRemoteAddress"
        Me.labRemoteAddress.Size = New System.Drawing.Size(120, 16)
        Me.labRemoteAddress.TabIndex = 0
        Me.ToolTip1.SetToolTip(Me.labRemoteAddress, "Remote IP address:port")
        '
        'timBlockingTime
        '
        Me.timBlockingTime.Enabled = True
        Me.timBlockingTime.Interval = 1000
        '
        'ctlDnsRemote
        '
        Me.ctlDnsRemote.Location = New System.Drawing.Point(266, 0)
        Me.ctlDnsRemote.Name = "ctlDnsRemote"
        Me.ctlDnsRemote.Size = New System.Drawing.Size(147, 16)
        Me.ctlDnsRemote.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me.ctlDnsRemote, "DNS name of selected IP address")
        '
        'ctlDnsLocal
        '
        Me.ctlDnsLocal.Location = New System.Drawing.Point(266, 0)
        Me.ctlDnsLocal.Name = "ctlDnsLocal"
        Me.ctlDnsLocal.Size = New System.Drawing.Size(147, 16)
        Me.ctlDnsLocal.TabIndex = 3
        Me.ToolTip1.SetToolTip(Me.ctlDnsLocal, "DNS name of selected IP address")
        '
        'ctlTcpSock
        '
        Me.Controls.Add(Me.ctlDnsLocal)
        Me.Controls.Add(Me.ctlDnsRemote)
        Me.Controls.Add(Me.pbStatus)
        Me.Controls.Add(Me.labDir)
        Me.Controls.Add(Me.labRemoteAddress)
        Me.Controls.Add(Me.labLocalAddress)
        Me.Controls.Add(Me.labStatus)
        Me.Name = "ctlTcpSock"
        Me.Size = New System.Drawing.Size(550, 16)
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
