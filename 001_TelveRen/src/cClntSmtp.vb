Imports System.Net
Imports System.Net.Mail

''' <summary>
''' Sending is queued and driven by a one-second timer: SendEmail only validates and enqueues, the
''' timer starts at most one asynchronous send when idle, and the SendCompleted handler puts the
''' mode back to idle so the next tick can take the next task.
''' </summary>
Public Class cClntSmtp
    Inherits AccVbLib.AccVbForm

#Region "Member variables"
    ''' <summary>
    ''' Client of the task currently in flight. It is declared WithEvents so that assigning it in
    ''' the timer handler hooks its SendCompleted to m_oSmtp_evSendCompleted, and setting it to
    ''' Nothing in StopEmail unhooks that handler again.
    ''' </summary>
    Private WithEvents m_oSmtp As SmtpClient
    ''' <summary>
    ''' Idle is the only state in which the timer dequeues a task. It is set to the task's mode when
    ''' a send starts and back to Idle on completion, on a send error or in StopEmail.
    ''' </summary>
    Private m_smtpmode As eSMTPMODE = eSMTPMODE.SMTPMODE_Idle
    ''' <summary>
    ''' Each task carries its own SmtpClient built from the form fields at enqueue time, so editing
    ''' server, port or credentials later does not affect emails already queued.
    ''' </summary>
    Private m_qEmailTasks As New Queue(Of cEmailTask)()
    ''' <summary>
    ''' High-water mark of the queue length since the last reset, used as the progress total.
    ''' Example: three emails queued gives 3; after one is dequeued the count is 2 and progress
    ''' shows 1 of 3.
    ''' </summary>
    Private m_iMaxQueueLen As Integer = 0
    Private m_sStatus As String = ""
    ''' <summary>
    ''' Filled with the text of the last server certificate seen by
    ''' RemoteCertificateValidationCallback.
    ''' </summary>
    Private m_sRemoteCertificateInfo As String = Nothing
#End Region

#Region "Custom events"
  Public Event evEmailSent()
  Public Event evAllEmailsSent()
  Public Event evEmailCanceled(ByVal sErrMessage As String)
  Public Event evError(ByVal sErrMessage As String)
#End Region

#Region "Constructor and destructor"
    Public Sub New()
        Call InitializeComponent()
        ' The evTimer handler below is what actually starts sends, so without this subscription
        ' queued emails would never leave the queue.
        AccVbLib.AccVbLib.TimerMgr.Subscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.TimerEveryneSecond)
    End Sub

#End Region

#Region "Public methods"
    ''' <summary>
    ''' Builds a MailMessage and hands it to the other overload. An empty sender or receiver falls
    ''' back to the form's text boxes. Constructor or address-parsing exceptions are reported
    ''' through EmailError and give False without queuing anything.
    ''' </summary>
    Public Function SendEmail(ByRef sEmailSubject As String,
                              ByRef sEmailContent As String,
                              Optional ByVal sEmailFrom As String = "",
                              Optional ByVal sEmailTo As String = "",
                              Optional ByVal sEmailCc As String = "",
                              Optional ByVal sEmailBcc As String = "",
                              Optional ByVal bCheckServerViaTestmail As Boolean = False) As Boolean
        Dim oMailMessage As MailMessage

        If (Len(sEmailFrom) = 0) Then sEmailFrom = tbEmailFrom.Text
        If (Len(sEmailTo) = 0) Then sEmailTo = tbEmailTo.Text

        ' Yellow marks which of the two buttons has a pending operation; the other is reset to the
        ' normal button colour.
        If bCheckServerViaTestmail Then
            cbCheckServer.BackColor = Color.Yellow
            cbSendEmail.BackColor = SystemColors.ButtonFace
        Else
            cbCheckServer.BackColor = SystemColors.ButtonFace
            cbSendEmail.BackColor = Color.Yellow
        End If

        Try
            oMailMessage = New MailMessage(sEmailFrom, sEmailTo, sEmailSubject, sEmailContent)
            ' Cc and Bcc are added only when non-empty. A string here may hold several
            ' comma-separated addresses.
            If Len(sEmailCc) <> 0 Then oMailMessage.CC.Add(sEmailCc)
            If Len(sEmailBcc) <> 0 Then oMailMessage.Bcc.Add(sEmailBcc)
        Catch ex As Exception
            EmailError(ex.Message, bCheckServerViaTestmail)
            Return False
        End Try
        Return SendEmail(oMailMessage, bCheckServerViaTestmail)
    End Function

    ''' <summary>
    ''' Returns True once the email is queued, not once it is sent. The real outcome arrives later
    ''' through evEmailSent, evError and the button colours. Checks run in order (enabled, receiver,
    ''' sender), and the first one that fails reports and returns False.
    ''' </summary>
    Public Function SendEmail(ByRef MailMessage As MailMessage, Optional ByVal bCheckServerViaTestmail As Boolean = False) As Boolean
        Dim eMode As eSMTPMODE
        Dim oEmailTask As cEmailTask
        Dim oSmtp As SmtpClient

        DisplayNewStatus("Send email with subject '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " is pending...")

        If Not chbEnable.Checked Then
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because it is not enabled", bCheckServerViaTestmail)
            Return False
        End If

        'Check busy: the email waits in the queue until the one being sent is done
        If m_smtpmode <> cClntSmtp.eSMTPMODE.SMTPMODE_Idle Then
            ' Only a status message: a busy connection does not prevent queuing below, the task
            ' simply waits for the timer.
            DisplayNewStatus("Email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " is queued because SMTP connection is busy")
        End If

        ' The mode travels with the task so the completion handler can tell a server check from a
        ' real email. A check fills in a subject and body only if they are blank.
        eMode = eSMTPMODE.SMTPMODE_SendEmail
        If bCheckServerViaTestmail Then
            eMode = eSMTPMODE.SMTPMODE_CheckServer
            If Len(MailMessage.Subject) = 0 Then MailMessage.Subject = "Check SMTP server from " & Application.ProductName
            If Len(MailMessage.Body) = 0 Then MailMessage.Body = "SMTP Test Mail"
        End If

        'Check receiver
        If MailMessage.To.Count = 0 Then
            ' Catches messages passed directly to this overload with no receiver.
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because address of email receiver was not specified", bCheckServerViaTestmail)
            Return False
        End If

        'Check Sender
        If (MailMessage.From.Address.Length = 0) Then
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because address of email sender was not specified", bCheckServerViaTestmail)
            Return False
        End If

        Try
            'Check queue
            oSmtp = New SmtpClient(tbSmtpServer.Text, CInt(NudSmtpPort.Value))
            ' Explicit credentials from the form replace the default ones. The port is taken from
            ' the same control as in the constructor.
            oSmtp.UseDefaultCredentials = False
            oSmtp.Credentials = New NetworkCredential(tbSmtpUsr.Text, tbSmtpPwd.Text)
            oSmtp.EnableSsl = chbSmtpTLS.Checked
            oSmtp.Port = CInt(NudSmtpPort.Value)
            oEmailTask = New cEmailTask(MailMessage, oSmtp, eMode)
            m_qEmailTasks.Enqueue(oEmailTask)
            ' Raising the high-water mark here keeps the progress total growing when emails are
            ' added while a batch is still running.
            m_iMaxQueueLen = Math.Max(m_iMaxQueueLen, m_qEmailTasks.Count)
            labOpenTasks.Text = f_ml.GetText(172, "Bitte warten Sie, bis %0 Mails gesendet wurden", m_qEmailTasks.Count)
            ' Right after enqueuing the first of a new batch the values are 0 of 1.
            progress.Progress(m_iMaxQueueLen - m_qEmailTasks.Count, m_iMaxQueueLen)
        Catch ex As Exception
            EmailError("Couldn't send email '" & MailMessage.Subject & "' to " & MailMessage.To.ToString & " because " & AccVbLib.AccVbLib.AccVb_ToString(ex, False), bCheckServerViaTestmail)
            Return False
        End Try
        Return True
    End Function

    Public ReadOnly Property IsBusy() As Boolean
        Get
            ' Both conditions are needed because a task leaves the queue before its send finishes;
            ' during that time the queue may be empty while the mode is not Idle.
            If (m_qEmailTasks.Count = 0) AndAlso (m_smtpmode = cClntSmtp.eSMTPMODE.SMTPMODE_Idle) Then
                Return (False)
            Else
                Return (True)
            End If
        End Get
    End Property

  Public ReadOnly Property Status() As String
    Get
      Status = m_sStatus
    End Get
  End Property

  ''' <summary>
  ''' Every error is logged and shown. evError is raised only for real emails, so a failed server
  ''' check just turns its button red without notifying subscribers.
  ''' </summary>
  Public Sub EmailError(ByRef sErr As String, Optional ByVal bCheckServerViaTestmail As Boolean = False)
        DisplayNewStatus(sErr)
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ClntSmtp.EmailError: " & sErr, 2)

        If bCheckServerViaTestmail Then
            cbCheckServer.BackColor = Color.Red
        Else
            cbSendEmail.BackColor = Color.Red
            RaiseEvent evError(sErr)
        End If
    End Sub

    ''' <summary>
    ''' The queue and progress display are always cleared. The rest runs only when a client has been
    ''' assigned since the last stop.
    ''' </summary>
    Public Sub StopEmail()
        m_qEmailTasks.Clear()
        m_iMaxQueueLen = 0
        labOpenTasks.Text = ""
        progress.Progress(-1, 1)
        If m_oSmtp Is Nothing Then Exit Sub
        Call DisplayNewStatus("Sending of email was stopped")
        Call AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "ClntSmtp.StopEmail: Sending of email was stopped", 2)

        ' evEmailCanceled is raised only when the stopped send was a real email, mirroring
        ' EmailError.
        If (m_smtpmode = eSMTPMODE.SMTPMODE_CheckServer) Then
            cbCheckServer.BackColor = Color.White
        Else
            cbSendEmail.BackColor = Color.White
            RaiseEvent evEmailCanceled("Sending of email was stopped")
        End If
        ' Because m_oSmtp is cleared right after cancelling, the WithEvents handler is detached
        ' from this client, so its SendCompleted for the cancelled send is not handled here.
        m_oSmtp.SendAsyncCancel()
        m_oSmtp = Nothing
        m_smtpmode = eSMTPMODE.SMTPMODE_Idle
    End Sub
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Holds one queued email together with its prepared client and mode. All three are set only in
    ''' the constructor and exposed read-only.
    ''' </summary>
    Private Class cEmailTask
        Private m_oMailMessage As MailMessage
        Private m_oSmtpClient As SmtpClient
        Private m_SmtpMode As eSMTPMODE
        Public Sub New(ByVal oMailMessage As MailMessage, ByVal oSmtpClient As SmtpClient, ByRef SmtpMode As eSMTPMODE)
            m_oMailMessage = oMailMessage
            m_oSmtpClient = oSmtpClient
            m_SmtpMode = SmtpMode
        End Sub
        Public ReadOnly Property oMailMessage() As MailMessage
            Get
                oMailMessage = m_oMailMessage
            End Get
        End Property
        Public ReadOnly Property oSmtpClient() As SmtpClient
            Get
                oSmtpClient = m_oSmtpClient
            End Get
        End Property
        Public ReadOnly Property SmtpMode() As eSMTPMODE
            Get
                SmtpMode = m_SmtpMode
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Idle is kept in m_smtpmode as well as the two task modes; the task modes are also passed to
    ''' SendAsync as the user state.
    ''' </summary>
    Private Enum eSMTPMODE As Integer
        SMTPMODE_CheckServer = 0
        SMTPMODE_SendEmail = 1
        SMTPMODE_Idle = 2
    End Enum

    'TimerEvent
    Private Sub cClntSmtp_evTimer(ByRef eTimerType As AccVbLib.frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) Handles MyBase.evTimer
        ' Runs once per second and starts at most one send per tick, and only when nothing is in
        ' flight. So after each completion the next email waits for the following tick.
        Dim oEmailTask As cEmailTask
        'Check queue
        If m_smtpmode <> cClntSmtp.eSMTPMODE.SMTPMODE_Idle Then Exit Sub
        'Nothing to do
        If m_qEmailTasks.Count = 0 Then Exit Sub
        'Pick next email from queue
        oEmailTask = m_qEmailTasks.Dequeue()
        If oEmailTask.SmtpMode = eSMTPMODE.SMTPMODE_CheckServer Then
            cbCheckServer.BackColor = Color.Yellow
            cbSendEmail.BackColor = SystemColors.ButtonFace
        End If
        If oEmailTask.SmtpMode = eSMTPMODE.SMTPMODE_SendEmail Then
            cbCheckServer.BackColor = SystemColors.ButtonFace
            cbSendEmail.BackColor = Color.Yellow
        End If
        ' Assigning the WithEvents field here is what connects this client's SendCompleted to the
        ' completion handler.
        m_oSmtp = oEmailTask.oSmtpClient
        m_smtpmode = oEmailTask.SmtpMode
        Call DisplayNewStatus("Send email with subject '" & oEmailTask.oMailMessage.Subject & "' to " & oEmailTask.oMailMessage.To.ToString & " in progress...")

        If oEmailTask.oSmtpClient.EnableSsl Then
            ' ServicePointManager settings are process-wide, so the selected protocol also applies
            ' to other connections the application opens; it is changed only for SSL tasks.
            System.Net.ServicePointManager.SecurityProtocol = SecurityProtocolTypeSelector.GetSelectedSecurityProtcolType()
        End If

        ' The validation callback is also process-wide. When the box is checked, every certificate
        ' is accepted. When unchecked, it is reset to Nothing so default validation applies again.
        If chbAcceptAllServerCertificates.Checked Then
            System.Net.ServicePointManager.ServerCertificateValidationCallback =
                AddressOf RemoteCertificateValidationCallback
        Else
            System.Net.ServicePointManager.ServerCertificateValidationCallback = Nothing
        End If


        Try
            'Send email
            m_oSmtp.SendAsync(oEmailTask.oMailMessage, oEmailTask.SmtpMode)
            labOpenTasks.Text = f_ml.GetText(172, "Bitte warten Sie, bis %0 Mails gesendet wurden", m_qEmailTasks.Count)
            progress.Progress(m_iMaxQueueLen - m_qEmailTasks.Count, m_iMaxQueueLen)
        Catch ex As Exception
            ' A synchronous failure never reaches SendCompleted, so the mode is reset here to let
            ' the next tick take the next task.
            EmailError(AccVbLib.AccVbLib.AccVb_ToString(ex, False), m_smtpmode = cClntSmtp.eSMTPMODE.SMTPMODE_CheckServer)
            m_smtpmode = eSMTPMODE.SMTPMODE_Idle
        End Try
    End Sub

    ''' <summary>
    ''' Returns True whatever sslPolicyErrors holds, after recording the certificate text.
    ''' </summary>
    Private Function RemoteCertificateValidationCallback(ByVal sender As Object,
                                                     ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
                                                     ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                                     ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        m_sRemoteCertificateInfo = certificate.ToString()
        Return True
    End Function

    ''' <summary>
    ''' Reads the mode from the user state for the success path, while the error path uses
    ''' m_smtpmode; both hold the mode set when this send started.
    ''' </summary>
    Private Sub m_oSmtp_evSendCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs) Handles m_oSmtp.SendCompleted
        Dim eMode As eSMTPMODE
        Dim sError As String
        eMode = CType(e.UserState, eSMTPMODE)

        ' On error, the mode returns to Idle but neither progress nor evAllEmailsSent is updated,
        ' and remaining tasks are still sent on later ticks.
        If Not e.Error Is Nothing Then
            sError = AccVbLib.AccVbLib.AccVb_ToString(e.Error, False)
            EmailError("Couldn't send email because " & sError, m_smtpmode = cClntSmtp.eSMTPMODE.SMTPMODE_CheckServer)
            m_smtpmode = eSMTPMODE.SMTPMODE_Idle
        Else
            Select Case eMode
                Case eSMTPMODE.SMTPMODE_CheckServer
                    cbCheckServer.BackColor = Color.Lime
                    DisplayNewStatus("Test E-Mail sent OK!")
                Case Else
                    cbSendEmail.BackColor = Color.Lime
                    DisplayNewStatus("E-Mail sent OK!")
                    RaiseEvent evEmailSent()
            End Select
            m_smtpmode = eSMTPMODE.SMTPMODE_Idle
            'Check queue
            If m_qEmailTasks.Count Then
                labOpenTasks.Text = f_ml.GetText(172, "Bitte warten Sie, bis %0 Mails gesendet wurden", m_qEmailTasks.Count)
                progress.Progress(m_iMaxQueueLen - m_qEmailTasks.Count, m_iMaxQueueLen)
            ElseIf m_iMaxQueueLen Then
                labOpenTasks.Text = ""
                m_iMaxQueueLen = 0
                progress.Progress(-1, 1)
                RaiseEvent evAllEmailsSent()
            End If
        End If

    End Sub
#End Region

#Region "Configuration Form"
  ''' <summary>
  ''' Sets every caption from the text table, with the German text given as the fallback for each
  ''' row number.
  ''' </summary>
  Private Sub Me_evLanguage() Handles MyBase.evLanguage
    Me.Text = " " + AccVbLib.AccVbLib.AccVb_AppFamily + " " + AccVbLib.AccVbLib.AccVb_AppComponent + " - " + f_ml.GetRow(161, "Konfiguration SMTP-Client")
    labSmtpServerAddress.Text = f_ml.GetRow(164, "Adresse des SMTP-Servers:")
    labPort.Text = f_ml.GetRow(166, "Port:")
        labSmtpUsr.Text = f_ml.GetRow(167, "SMTP Benutzername:")
        labSmtpPwd.Text = f_ml.GetRow(168, "SMTP Passwort:")
    labMailReceiver.Text = f_ml.GetRow(162, "E-Mail-Adresse des Empfängers:")
    labMailSender.Text = f_ml.GetRow(163, "E-Mail-Adresse des Absenders:")
    chbSmtpTLS.Text = f_ml.GetRow(165, "SSL/TLS")
        chbAcceptAllServerCertificates.Text = f_ml.GetRow(173, "Akzeptiere alle Server-Zertifikate")
        chbEnable.Text = f_ml.GetRow(171, "Senden freigeben")
        cbCheckServer.Text = f_ml.GetRow(169, "Verbindung zum Server prüfen")
        cbSendEmail.Text = f_ml.GetRow(170, "E-Mail senden")
  End Sub

  Private cnstNoTlsPort As Integer = 25
  Private cnstTlsPort As Integer = 465
  Private cnstStartTlsPort As Integer = 587
  ''' <summary>
  ''' Sends the test text in check-server mode to the sender and receiver from the text boxes.
  ''' </summary>
  Private Sub cbCheckServer_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles cbCheckServer.Click
        cbCheckServer.BackColor = Color.Yellow
        SendEmail("SMTP Test Mail", "SMTP Test Mail", , , , , True)
  End Sub

  Private Sub cbSendEmail_Click(eventSender As System.Object, eventArgs As System.EventArgs) Handles cbSendEmail.Click
        ' Same test text in normal mode, so on success evEmailSent is raised and, as the last of a
        ' batch, evAllEmailsSent.
        SendEmail("SMTP Test Mail", "SMTP Test Mail")
  End Sub

  ''' <summary>
  ''' Runs on mouse release, after the Checked state has changed: checked sets port 587, unchecked
  ''' sets port 25.
  ''' </summary>
  Private Sub chbSmtpTLS_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles chbSmtpTLS.MouseUp
        If chbSmtpTLS.Checked Then
            NudSmtpPort.Value = cnstStartTlsPort
        Else
            NudSmtpPort.Value = cnstNoTlsPort
        End If
  End Sub

  Private cnstMaxLenRtb As Integer = 10000
  ''' <summary>
  ''' Besides showing the line, the message is kept for the Status property. The line is prefixed
  ''' with the time and unpadded milliseconds, e.g. 5 ms shows as ".5", and the text box is kept
  ''' within cnstMaxLenRtb characters.
  ''' </summary>
  Private Sub DisplayNewStatus(ByRef sMsg As String)
        m_sStatus = sMsg
        rtb.AppendLineLimitScroll((Now.ToLongTimeString & "." & Now.Millisecond & " " & sMsg), vbCrLf, cnstMaxLenRtb)
    End Sub
#End Region
End Class
