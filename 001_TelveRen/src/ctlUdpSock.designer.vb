<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlUdpSock
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.labLocalAddress = New System.Windows.Forms.Label()
        Me.labDir = New System.Windows.Forms.Label()
        Me.labRemoteAddress = New System.Windows.Forms.Label()
        Me.pbStatus = New System.Windows.Forms.PictureBox()
        Me.labStatus = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ctlDnsRemote = New TelveRen.ctlDnsHostName()
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'labLocalAddress
        '
        Me.labLocalAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labLocalAddress.Location = New System.Drawing.Point(0, 0)
        Me.labLocalAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labLocalAddress.Name = "labLocalAddress"
        Me.labLocalAddress.Size = New System.Drawing.Size(120, 16)
        Me.labLocalAddress.TabIndex = 1
        Me.labLocalAddress.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'labDir
        '
        Me.labDir.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labDir.Location = New System.Drawing.Point(120, 0)
        Me.labDir.Margin = New System.Windows.Forms.Padding(0)
        Me.labDir.Name = "labDir"
        Me.labDir.Size = New System.Drawing.Size(26, 16)
        Me.labDir.TabIndex = 2
        Me.labDir.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'labRemoteAddress
        '
        Me.labRemoteAddress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labRemoteAddress.Location = New System.Drawing.Point(146, 0)
        Me.labRemoteAddress.Margin = New System.Windows.Forms.Padding(0)
        Me.labRemoteAddress.Name = "labRemoteAddress"
        Me.labRemoteAddress.Size = New System.Drawing.Size(120, 16)
        Me.labRemoteAddress.TabIndex = 3
        '
        'pbStatus
        '
        Me.pbStatus.BackColor = System.Drawing.SystemColors.Window
        Me.pbStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pbStatus.Location = New System.Drawing.Point(417, 0)
        Me.pbStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.pbStatus.Name = "pbStatus"
        Me.pbStatus.Size = New System.Drawing.Size(16, 16)
        Me.pbStatus.TabIndex = 4
        Me.pbStatus.TabStop = False
        '
        'labStatus
        '
        Me.labStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(433, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(632, 16)
        Me.labStatus.TabIndex = 5
        '
        'Timer1
        '
        '
        'ctlDnsRemote
        '
        Me.ctlDnsRemote.Location = New System.Drawing.Point(268, 0)
        Me.ctlDnsRemote.Name = "ctlDnsRemote"
        Me.ctlDnsRemote.Size = New System.Drawing.Size(147, 16)
        Me.ctlDnsRemote.TabIndex = 7
        '
        'ctlUdpSock
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ctlDnsRemote)
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.pbStatus)
        Me.Controls.Add(Me.labRemoteAddress)
        Me.Controls.Add(Me.labDir)
        Me.Controls.Add(Me.labLocalAddress)
        Me.Name = "ctlUdpSock"
        Me.Size = New System.Drawing.Size(635, 16)
        CType(Me.pbStatus, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents labLocalAddress As Label
    Friend WithEvents labDir As Label
    Friend WithEvents labRemoteAddress As Label
    Friend WithEvents pbStatus As PictureBox
    Friend WithEvents labStatus As Label
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ctlDnsRemote As ctlDnsHostName
End Class
