<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctlTcpRcp
    Inherits AccVbLib.AccVbUserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.

    Public ToolTip1 As System.Windows.Forms.ToolTip
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.ctlTcpSock1 = New TelveRen.ctlTcpSock()
        Me.labIndex = New System.Windows.Forms.Label()
        Me.labStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ctlTcpSock1
        '
        Me.ctlTcpSock1.Location = New System.Drawing.Point(30, 0)
        Me.ctlTcpSock1.Margin = New System.Windows.Forms.Padding(0)
        Me.ctlTcpSock1.Name = "ctlTcpSock1"
        Me.ctlTcpSock1.Size = New System.Drawing.Size(600, 18)
        Me.ctlTcpSock1.TabIndex = 0
        '
        'labIndex
        '
        Me.labIndex.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labIndex.Location = New System.Drawing.Point(0, 0)
        Me.labIndex.Margin = New System.Windows.Forms.Padding(0)
        Me.labIndex.Name = "labIndex"
        Me.labIndex.Size = New System.Drawing.Size(30, 16)
        Me.labIndex.TabIndex = 2
        Me.labIndex.Text = "1."
        Me.labIndex.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ToolTip1.SetToolTip(Me.labIndex, "Index of RCP socket in TCP-Manager")
        '
        'labStatus
        '
        Me.labStatus.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.labStatus.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.labStatus.Location = New System.Drawing.Point(630, 0)
        Me.labStatus.Margin = New System.Windows.Forms.Padding(0)
        Me.labStatus.Name = "labStatus"
        Me.labStatus.Size = New System.Drawing.Size(4000, 16)
        Me.labStatus.TabIndex = 4
        Me.labStatus.Text = "Status"
        Me.ToolTip1.SetToolTip(Me.labStatus, "Status of high level protocols")
        '
        'ctlTcpRcp
        '
        Me.Controls.Add(Me.labStatus)
        Me.Controls.Add(Me.labIndex)
        Me.Controls.Add(Me.ctlTcpSock1)
        Me.Name = "ctlTcpRcp"
        Me.Size = New System.Drawing.Size(3367, 18)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ctlTcpSock1 As ctlTcpSock
    Friend WithEvents labIndex As System.Windows.Forms.Label
    Friend WithEvents labStatus As System.Windows.Forms.Label

End Class
