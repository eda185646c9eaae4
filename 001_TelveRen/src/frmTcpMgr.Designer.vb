<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTcpMgr
    Inherits AccVbLib.AccVbForm

    Private components As System.ComponentModel.IContainer

    'Vorsicht: Folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTcpMgr))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.labNr = New System.Windows.Forms.Label()
        Me.LabLocalIP = New System.Windows.Forms.Label()
        Me.labRemoteIP = New System.Windows.Forms.Label()
        Me.labRemoteHostName = New System.Windows.Forms.Label()
        Me.labRCPstatus = New System.Windows.Forms.Label()
        Me.labTCPstatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'labNr
        '
        Me.labNr.BackColor = System.Drawing.SystemColors.Control
        Me.labNr.Cursor = System.Windows.Forms.Cursors.Default
        Me.labNr.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labNr.Location = New System.Drawing.Point(-2, 5)
        Me.labNr.Margin = New System.Windows.Forms.Padding(0)
        Me.labNr.Name = "labNr"
        Me.labNr.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labNr.Size = New System.Drawing.Size(25, 13)
        Me.labNr.TabIndex = 4
        Me.labNr.Text = "Nr."
        Me.labNr.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'LabLocalIP
        '
        Me.LabLocalIP.BackColor = System.Drawing.SystemColors.Control
        Me.LabLocalIP.Cursor = System.Windows.Forms.Cursors.Default
        Me.LabLocalIP.ForeColor = System.Drawing.SystemColors.ControlText
        Me.LabLocalIP.Location = New System.Drawing.Point(30, 5)
        Me.LabLocalIP.Name = "LabLocalIP"
        Me.LabLocalIP.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.LabLocalIP.Size = New System.Drawing.Size(137, 13)
        Me.LabLocalIP.TabIndex = 1
        Me.LabLocalIP.Text = "Local IP"
        '
        'labRemoteIP
        '
        Me.labRemoteIP.BackColor = System.Drawing.SystemColors.Control
        Me.labRemoteIP.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRemoteIP.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRemoteIP.Location = New System.Drawing.Point(177, 5)
        Me.labRemoteIP.Name = "labRemoteIP"
        Me.labRemoteIP.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRemoteIP.Size = New System.Drawing.Size(114, 13)
        Me.labRemoteIP.TabIndex = 2
        Me.labRemoteIP.Text = "Remote IP"
        '
        'labRemoteHostName
        '
        Me.labRemoteHostName.BackColor = System.Drawing.SystemColors.Control
        Me.labRemoteHostName.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRemoteHostName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRemoteHostName.Location = New System.Drawing.Point(297, 5)
        Me.labRemoteHostName.Name = "labRemoteHostName"
        Me.labRemoteHostName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRemoteHostName.Size = New System.Drawing.Size(139, 13)
        Me.labRemoteHostName.TabIndex = 6
        Me.labRemoteHostName.Text = "Remote Hostname (DNS)"
        '
        'labRCPstatus
        '
        Me.labRCPstatus.BackColor = System.Drawing.SystemColors.Control
        Me.labRCPstatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.labRCPstatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labRCPstatus.Location = New System.Drawing.Point(634, 5)
        Me.labRCPstatus.Name = "labRCPstatus"
        Me.labRCPstatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labRCPstatus.Size = New System.Drawing.Size(600, 13)
        Me.labRCPstatus.TabIndex = 7
        Me.labRCPstatus.Text = "Protocol modules [home <--> guest]: RCP Status"
        '
        'labTCPstatus
        '
        Me.labTCPstatus.BackColor = System.Drawing.SystemColors.Control
        Me.labTCPstatus.Cursor = System.Windows.Forms.Cursors.Default
        Me.labTCPstatus.ForeColor = System.Drawing.SystemColors.ControlText
        Me.labTCPstatus.Location = New System.Drawing.Point(444, 5)
        Me.labTCPstatus.Name = "labTCPstatus"
        Me.labTCPstatus.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.labTCPstatus.Size = New System.Drawing.Size(184, 13)
        Me.labTCPstatus.TabIndex = 8
        Me.labTCPstatus.Text = "TCP Status"
        '
        'frmTcpMgr
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(1000, 244)
        Me.Controls.Add(Me.labTCPstatus)
        Me.Controls.Add(Me.labRCPstatus)
        Me.Controls.Add(Me.labRemoteHostName)
        Me.Controls.Add(Me.labNr)
        Me.Controls.Add(Me.LabLocalIP)
        Me.Controls.Add(Me.labRemoteIP)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.Name = "frmTcpMgr"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Text = " TCP/IP Connection List"
        Me.ResumeLayout(False)

    End Sub
    Public ToolTip1 As ToolTip
    Public WithEvents labNr As Label
    Public WithEvents LabLocalIP As Label
    Public WithEvents labRemoteIP As Label
    Public WithEvents labRemoteHostName As Label
    Public WithEvents labRCPstatus As Label
    Public WithEvents labTCPstatus As Label
End Class
