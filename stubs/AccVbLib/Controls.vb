' Part of the AccVbLib stand-in: the library's windows and controls.

''' <summary>A text window, e.g. for messages and status details.</summary>
Public Class frmPopupMsg
    Inherits Form

    Public rtb As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
    Friend MsgId As String = ""

    Public Sub New()
        Controls.Add(rtb)
        ShowInTaskbar = False
    End Sub
End Class

''' <summary>A password box; the eye button shows the text only while AllowShow is set.</summary>
Public Class ctlSecurePwdEdit
    Inherits UserControl

    Private WithEvents m_tb As New TextBox With {.Dock = DockStyle.Fill, .UseSystemPasswordChar = False}
    Private WithEvents m_cbShow As New CheckBox With {.Dock = DockStyle.Right, .Width = 20, .Appearance = Appearance.Button, .Visible = False}
    Private m_cPasswordChar As Char = "*"c
    Private ReadOnly m_tt As New ToolTip

    Public Sub New()
        Controls.Add(m_tb)
        Controls.Add(m_cbShow)
        Height = m_tb.Height
        m_tb.PasswordChar = m_cPasswordChar
    End Sub

    <System.ComponentModel.Browsable(True)>
    Public Overrides Property Text As String
        Get
            Return m_tb.Text
        End Get
        Set(value As String)
            m_tb.Text = value
        End Set
    End Property

    Public Property PasswordChar As Char
        Get
            Return m_cPasswordChar
        End Get
        Set(value As Char)
            m_cPasswordChar = value
            If Not m_cbShow.Checked Then m_tb.PasswordChar = value
        End Set
    End Property

    Public Property MaxLength As Integer
        Get
            Return m_tb.MaxLength
        End Get
        Set(value As Integer)
            m_tb.MaxLength = If(value = 0, 32767, value)
        End Set
    End Property

    Public Property AllowShow As Boolean
        Get
            Return m_cbShow.Visible
        End Get
        Set(value As Boolean)
            m_cbShow.Visible = value
            If Not value Then m_cbShow.Checked = False
        End Set
    End Property

    Public Property ToolTipText As String
        Get
            Return m_tt.GetToolTip(m_tb)
        End Get
        Set(value As String)
            m_tt.SetToolTip(m_tb, value)
        End Set
    End Property

    Private Sub m_tb_TextChanged(sender As Object, e As EventArgs) Handles m_tb.TextChanged
        OnTextChanged(e)
    End Sub

    Private Sub m_cbShow_CheckedChanged(sender As Object, e As EventArgs) Handles m_cbShow.CheckedChanged
        m_tb.PasswordChar = If(m_cbShow.Checked, Chr(0), m_cPasswordChar)
    End Sub
End Class

''' <summary>A RichTextBox that keeps only the newest text.</summary>
Public Class DraleVo
    Inherits RichTextBox

    Public Property ScrollPos As Point

    Public Sub AppendLineLimitScroll(s As String, sSep As String, iMaxLen As Integer)
        Dim sText As String = Text & s & sSep
        If sText.Length > iMaxLen Then sText = sText.Substring(sText.Length - iMaxLen)
        Text = sText
        SelectionStart = TextLength
        ScrollToCaret()
    End Sub
End Class

''' <summary>Progress(-1, 1) clears the bar.</summary>
Public Class ctlProgressBar
    Inherits ProgressBar

    Public Sub Progress(iValue As Integer, iMax As Integer)
        Maximum = Math.Max(1, iMax)
        Value = Math.Max(0, Math.Min(iValue, Maximum))
    End Sub
End Class
