Imports TelveRen
Imports AccVbLib

''' <summary>
''' The application object of a BQA client program: sets the utility library up for the program's
''' component, starts the TCP slot pool and holds the log window.
''' </summary>
Public Class cAppBqaClient
    Private m_frmLogView As frmLogView

    Public Sub New(sAppComponent As String, bInitTcpMgr As Boolean, bSilentMode As Boolean)
        AccVbLib.AccVbLib.AccVb_AppComponent = sAppComponent
        AccVbLib.AccVbLib.AccVb_SilentMode = bSilentMode
        LogMgr.LogMsg(Me, AccVb_GetAppName() & " starts with " & String.Join(" ", Environment.GetCommandLineArgs().Skip(1)), 1)
        If bInitTcpMgr Then TcpMgr.Init(Nothing, 20)
    End Sub

    ''' <summary>A window showing the log, kept up to date.</summary>
    Public ReadOnly Property LogView As Form
        Get
            If m_frmLogView Is Nothing OrElse m_frmLogView.IsDisposed Then m_frmLogView = New frmLogView
            Return m_frmLogView
        End Get
    End Property

    Private Class frmLogView
        Inherits Form

        Private ReadOnly m_tb As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True,
                                                   .ScrollBars = ScrollBars.Both, .WordWrap = False}

        Public Sub New()
            Text = AccVb_GetAppName() & " - Log"
            ClientSize = New Size(900, 400)
            Controls.Add(m_tb)
            m_tb.Lines = LogMgr.GetEntries
            AddHandler LogMgr.evNewEntry, AddressOf NewEntry
        End Sub

        Private Sub NewEntry(sEntry As String)
            If InvokeRequired Then
                If IsHandleCreated Then BeginInvoke(New Action(Of String)(AddressOf NewEntry), sEntry)
                Return
            End If
            m_tb.AppendText(sEntry & vbCrLf)
        End Sub

        ''' <summary>Closing only hides the window, so the log keeps filling it.</summary>
        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            If e.CloseReason = CloseReason.UserClosing Then
                e.Cancel = True
                Hide()
            End If
            MyBase.OnFormClosing(e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            RemoveHandler LogMgr.evNewEntry, AddressOf NewEntry
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Class
