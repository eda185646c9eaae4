Imports AccVbLib

''' <summary>
''' RCP client connection built on cRcpBase. It takes the link through the states TCP connect,
''' protocol connect, version exchange, login, authentication and logged in. While logged in it
''' sends "alive" keep-alives and closes the connection when a reply deadline passes. All state
''' changes go through SetStatus so the shared status text stays in step with m_eConStat.
''' </summary>
Public Class cRcpClntNplBase
  Inherits cRcpBase
  '-----------------------------------------------------------------------------------------------
  Private m_sRcpKey As String = ""
  Private m_sRcpPwd As String = ""
  ''' <summary>
  ''' Current step of the handshake. Incoming responses are accepted only in the state that expects
  ''' them; otherwise they are logged through UnrequestedResponse.
  ''' </summary>
  Private m_eConStat As cRcpClntNplBase.CONSTAT = cRcpClntNplBase.CONSTAT.CONSTAT_IDLE
  Private m_sMyLoginName As String = ""
  Private m_sMinRemoteVersion As String = ""
  Private m_losAdditionalVersionInfo As List(Of String)
  ''' <summary>
  ''' Last protocol line sent, without the CRLF. Used only in timeout messages, so it names the
  ''' command that got no reply.
  ''' </summary>
  Private m_sLastSentCmd As String = ""
  ''' <summary>
  ''' Deadline as an absolute second from DAT_GetCurrentSecond; 0 means no reply is awaited. For
  ''' example, current second 1000 plus a 30 s timeout gives 1030, and the TT_READ_TCP tick closes
  ''' the connection once the clock reads 1031.
  ''' </summary>
  Private m_i64SecTimeout As Long = 0
  ''' <summary>
  ''' Slot in the shared p_losStatus list owned by this instance; SetStatus writes only this slot.
  ''' </summary>
  Private m_iMyStatusIdx As Integer
  Private m_sRemoteProduct As String = ""
  Private m_sRemoteProtocol As String = ""
  Private m_sRemoteVersion As String = ""
  Private m_sRemoteLocalIp As String = ""
  Private m_sRemoteMachineName As String = ""
  Private m_bEncrypt As Boolean = False
  ''' <summary>
  ''' Receives raw TCP chunks through Analyse and raises evLineComplete once per complete line,
  ''' which m_oDefragLines_evLineComplete parses.
  ''' </summary>
  Dim WithEvents m_oDefragLines As New AccVbLib.cDefragLines
  '-----------------------------------------------------------------------------------------------
  Public Sub New(ByRef sLocalRcpEndpoint As String, ByRef sRcpName As String, ByRef sMyLoginName As String, _
                 ByRef sRcpKey As String, ByRef sMinRemoteVersion As String)
    MyBase.New(sLocalRcpEndpoint, sRcpName, True)
    m_sMyLoginName = sMyLoginName
    m_sRcpKey = sRcpKey
    m_sMinRemoteVersion = sMinRemoteVersion
    ' The slot index is the list count before the Add, so the empty string added next is this
    ' instance's own entry.
    m_iMyStatusIdx = p_losStatus.Count
    p_losStatus.Add("")
    AddHandler evTcpConnected, AddressOf EventhandlerTcpConnected
    AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
    AddHandler evTcpError, AddressOf EventhandlerTcpError
    AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed
    AddHandler evDispose, AddressOf EventhandlerDispose
    ' Both subscriptions feed Me_evTimer: TT_1SEC drives keep-alives and TT_READ_TCP checks the
    ' deadline.
    TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TT_1SEC, True)
    TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TT_READ_TCP, True)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Public Function RcpConnect(ByRef sIpAddress As String, ByRef sRemoteHostName As String, _
    ByRef sTcpPort As String, ByRef sRcpPwd As String, ByRef losMyAdditionalVersionInfo As List(Of String), _
    Optional ByVal i64TimeoutSeconds As Long = 30, _
    Optional ByVal bEncrypt As Boolean = False) As Boolean
    ' A disposed instance has no timers or line splitter left, so connecting is refused.
    If IsDisposed() Then
      Return False
    End If
    m_sRcpPwd = sRcpPwd
    p_sRemoteHostName = sRemoteHostName
    m_bEncrypt = bEncrypt
    LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpConnect from " & p_sRcpName & "@" & p_sLocalHostName & _
        If(m_bEncrypt, " encrypted", "") & " to " & p_sRcpName & "@" & _
        sRemoteHostName & "(" & sIpAddress & ":" & sTcpPort & ")", 13)
    ' Only starts the TCP connect. The protocol handshake begins in EventhandlerTcpConnected once
    ' the TCP layer reports the connection.
    If Not TcpConnect(sIpAddress, sTcpPort, Nothing, True) Then
      Return False
    End If
    SetStatus(cRcpClntNplBase.CONSTAT.CONSTAT_CONNECT_TCP)
    ' One deadline covers the TCP connect; EventhandlerTcpConnected replaces it when the connect
    ' line is sent.
    m_i64SecTimeout = DateAndTimeLib.DAT_GetCurrentSecond + i64TimeoutSeconds
    ' Kept until "connect OK" arrives, then appended to the "get version" command.
    m_losAdditionalVersionInfo = losMyAdditionalVersionInfo
    Return True
  End Function
  '-----------------------------------------------------------------------------------------------
  Public Function RcpGetConStat() As cRcpClntNplBase.CONSTAT
    Return m_eConStat
  End Function
  '-----------------------------------------------------------------------------------------------
  Public Function RcpSendCmd(ByRef sCmd As String, Optional ByVal sId As String = "", _
    Optional ByVal i64TimeoutSeconds As Long = 30) As Boolean
    ' An id that already starts with a tab is taken as a ready field; otherwise "42" becomes a tab
    ' followed by "id=42". The wire line for "alive" with id 42 is then "cmd=alive", tab, "id=42",
    ' CRLF.
    If Len(sId) Then
      If Left(sId, 1) <> vbTab Then
        sId = vbTab & "id=" & sId
      End If
    End If
    Dim sData As String
    If Not IsTcpConnected Then
      LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send " & _
          "following command to '" & RemoteRcpEndpointDescription & " cause TCP[" & CStr(TcpIndex) & _
          "] is not connected: " & sCmd & sId, 2)
      Return False
    End If
    sData = "cmd=" & sCmd & sId & vbCrLf
    If Not TcpSend(sData) Then
      LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send " & _
          "following command to '" & RemoteRcpEndpointDescription & " cause TcpSend failed: " & sCmd & sId, 2)
      Return False
    End If
    m_sLastSentCmd = "cmd=" & sCmd & sId
    ' A positive timeout starts a new deadline and zero clears it. A negative value leaves any
    ' running deadline unchanged.
    If i64TimeoutSeconds > 0 Then
      m_i64SecTimeout = DateAndTimeLib.DAT_GetCurrentSecond + i64TimeoutSeconds
    ElseIf i64TimeoutSeconds = 0 Then
      m_i64SecTimeout = 0
    End If
    Return True
  End Function
  '-----------------------------------------------------------------------------------------------
  Public Function RcpSendEvent(ByVal sTyp As String, Optional ByVal lIdx As Integer = 0, _
    Optional sTxt As String = "") As Boolean
    ' Example: typ "alarm", idx 3, txt "x" gives the fields cmd=evt, idx=3, typ=alarm and txt=x,
    ' separated by tabs and ended by CRLF. Events set no deadline and do not change
    ' m_sLastSentCmd.
    Dim sIndication As String = _
        "cmd=" & "evt" & vbTab & "idx=" & lIdx & vbTab & "typ=" & sTyp & vbTab & "txt=" & sTxt & vbCrLf
    If Not IsTcpConnected Then
      LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send " & _
          "following indication to '" & RemoteRcpEndpointDescription & " cause TCP/IP is not connected: " & sIndication, 2)
      Return False
    End If
    ' Events are sent only after "login OK" has been received.
    If m_eConStat <> cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID Then
      LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send " & _
          "following indication to '" & RemoteRcpEndpointDescription & " cause RCP is not authenticated: " & _
          sIndication, 2)
      Return False
    End If
    If Not TcpSend(sIndication) Then
      LogMgr.LogMsg(Me, Me.GetType().ToString & ".RcpSendCmd: Could not send " & _
          "following indication to '" & RemoteRcpEndpointDescription & " cause TcpSend failed: " & sIndication, 2)
      Return False
    End If
    Return True
  End Function
  '-----------------------------------------------------------------------------------------------
  Public Sub RcpResetTimeout()
    ' Clearing the deadline also lets the next timer tick send a keep-alive while logged in.
    m_i64SecTimeout = 0
  End Sub
  '-----------------------------------------------------------------------------------------------
  Public Sub RcpLogout(Optional ByVal sCaller As String = "")
    ' Logged in: a polite logout is sent with a 5 s deadline. The connection is then closed by
    ' "logout OK" or, without a popup, by the timeout. In any other state the connection is closed
    ' at once.
    If m_eConStat = cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID Then
      RcpSendCmd("logout", "", 5)
      m_eConStat = cRcpClntNplBase.CONSTAT.CONSTAT_LOGOUT
    Else
      If Len(sCaller) Then
        sCaller = " by " & sCaller
      End If
      CloseConnection(cRcpBase.DISCONNECTREASON.DCR_LOGOUTFORCED, "RcpLogout was called" & sCaller & _
        " in connection status " & m_eConStat.ToString, True)
    End If
  End Sub
  '-----------------------------------------------------------------------------------------------
  Public ReadOnly Property RemoteProduct() As String
    Get
      Return m_sRemoteProduct
    End Get
  End Property
  '-----------------------------------------------------------------------------------------------
  Public ReadOnly Property RemoteProtocol() As String
    Get
      Return m_sRemoteProtocol
    End Get
  End Property
  '-----------------------------------------------------------------------------------------------
  Public ReadOnly Property RemoteVersion() As String
    Get
      Return m_sRemoteVersion
    End Get
  End Property
  '-----------------------------------------------------------------------------------------------
  Public ReadOnly Property RemoteLocalIp() As String
    Get
      Return m_sRemoteLocalIp
    End Get
  End Property
  '-----------------------------------------------------------------------------------------------
  Public ReadOnly Property RemoteMachineName() As String
    Get
      Return m_sRemoteMachineName
    End Get
  End Property
  '-----------------------------------------------------------------------------------------------
  Public Enum CONSTAT As Integer
    CONSTAT_IDLE = 0
    CONSTAT_CONNECT_TCP = 1
    CONSTAT_CONNECT_RCP = 2
    CONSTAT_CHECKVER = 3
    CONSTAT_LOGIN = 4
    CONSTAT_AUTH = 5
    CONSTAT_AUTHVALID = 6
    CONSTAT_LOGOUT = 7
    CONSTAT_CLOSED = 8
  End Enum
  '-----------------------------------------------------------------------------------------------
  Protected Event evGetRcpTimeout(ByRef i64RcpTimeout As Long)
  Protected Event evGetRcpPassword(ByRef sPwd As String, ByVal bPwdEncryption As Boolean)
  Protected Event evRcpRemoteVersion(ByRef sVersion As String, ByRef sLine As String)
  Protected Event evRcpLoginOk()
  Protected Event evRcpLineReceived(ByRef sLine As String, ByRef sRsp As String, ByRef sCmdId As String, ByRef bProcessed As Boolean)
  Protected Event evRcpAliveOk()
  Protected Event evRcpLogoutOK()
  Protected Event evRcpError(ByRef sModule As String, ByRef sMsg As String)
  <Obsolete("please use event evRcpDisconnectX instead")>
  Protected Event evRcpDisconnect()
  Protected Event evRcpDisconnectX(eReason As DISCONNECTREASON, ByRef sReason As String)
  <Obsolete("Use cAccVbClass.evTimer instead!")>
  Protected Event evRcpTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)
  '-----------------------------------------------------------------------------------------------
  Protected Sub UnrequestedResponse(ByRef sLine As String, Optional ByVal sStatus As String = "")
    ' Optional state text is added to the log line only when given.
    If Len(sStatus) Then
      sStatus = " in status " & sStatus
    End If
    LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & AccVb_Escaping(sLine) & _
                    "', but " & LocalRcpEndpointDescription & " was not expecting this" & sStatus & _
                    ".", 2)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub Me_evTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) _
    Handles MyBase.evTimer
    ' Static local, so one flag per instance. It marks that a keep-alive is due but a reply was
    ' still awaited on the 1 s tick.
    Static bTcpRead As Boolean = False
    Select Case eTimerType
      Case frmTimerMgr.TIMER_TYPE.TT_1SEC
        ' Keep-alive only while logged in. With no reply pending, "alive" is sent with a 30 s
        ' deadline; otherwise the send is left to the TT_READ_TCP tick.
        If m_eConStat = cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID Then
          If m_i64SecTimeout = 0 Then
            RcpSendCmd("alive", "", 30)
          Else
            bTcpRead = True
          End If
        End If
      Case frmTimerMgr.TIMER_TYPE.TT_READ_TCP
        If bTcpRead Then
          ' The deferred keep-alive goes out on the first read tick after the pending reply
          ' cleared the deadline.
          If m_i64SecTimeout = 0 Then
            RcpSendCmd("alive", "", 30)
            bTcpRead = False
          End If
        End If
        ' The deadline is checked in every state, so it also covers the handshake steps and
        ' logout.
        If m_i64SecTimeout <> 0 Then
          If DateAndTimeLib.DAT_GetCurrentSecond > m_i64SecTimeout Then
            Select Case m_eConStat
              Case cRcpClntNplBase.CONSTAT.CONSTAT_LOGOUT
                '---no popup if a logout times out. We will force it and close tis connection
              Case Else
                AccVb_Msg(Me, MSGLEVEL.MSG_CRITICAL, p_sLocalRcpEndpoint, _
                    f_ml.GetText(142, "Timeout bei Verbindung zu '%0' im Zustand %1 nach Absenden von '%2'", _
                      RemoteRcpEndpointDescription, m_eConStat.ToString, m_sLastSentCmd), _
                      f_ml.GetText(122, "Bitte prüfen Sie die Netzwerkverbindungen"), _
                      Nothing, "", "RcpErr_" & p_sRcpName & "_Timeout")
            End Select
            ' Any deadline overrun closes the connection and also drops the TCP link.
            CloseConnection(cRcpBase.DISCONNECTREASON.DCR_CMDTIMEOUT, _
                "Timeout in state " & m_eConStat.ToString & " after sending '" & m_sLastSentCmd & "'", True)
          End If 'Timeout>currentsec
        End If 'timeout<>0
    End Select 'timertype
    ' Raised for every timer tick, whatever the state.
    RaiseEvent evRcpTimer(eTimerType, dblTimerValue)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub EventhandlerTcpConnected()
    If IsDisposed() = True Then
      Exit Sub
    End If
    Dim sLine As String
    ' An empty array means the connect line carries no key.
    Dim baKey(-1) As Byte ' no Key
    m_sLastSentCmd = "connect " & p_sLocalRcpEndpoint & " to " & p_sRcpName
    If m_bEncrypt Then
      ' Upper bound 32 gives a 33-byte array, filled with random bytes and sent as Base64 in the
      ' connect line.
      ReDim baKey(32)
      Using rngC As New System.Security.Cryptography.RNGCryptoServiceProvider
        rngC.GetBytes(baKey)
      End Using
      m_sLastSentCmd &= " acryt=" & Convert.ToBase64String(baKey)
    End If
    ' The "connect OK" or "connect failed" reply must arrive within 30 s.
    m_i64SecTimeout = DateAndTimeLib.DAT_GetCurrentSecond + 30
    sLine = m_sLastSentCmd & vbCrLf
    ' AES is switched on only after the connect line is sent, so that line goes out unencrypted.
    ' The switch happens only if cSEC.Encode on the key returns True.
    If TcpSend(sLine) Then
      If m_bEncrypt Then
        Using oSec As New cSEC(cnstRcpString)
          If oSec.Encode(baKey) Then
            Tcp.ActivateAes(baKey)
          End If
        End Using
      End If
      SetStatus(cRcpClntNplBase.CONSTAT.CONSTAT_CONNECT_RCP)
    Else
      ' The error path ends in CloseConnection with TCP disconnect, unless a logout is running or
      ' the base is already disconnecting.
      ErrorHandler(DISCONNECTREASON.DCR_TCPERROR, "", f_ml.GetText(141, "Absenden der Protokoll-Anmeldung ist fehlgeschlagen."))
    End If
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
    If IsDisposed() = True Then
      Exit Sub
    End If
    m_oDefragLines.Analyse(sData)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)
    ' Marked as processed before the disposed check, so the TCP layer treats the error as handled
    ' either way.
    bProcessed = True
    If IsDisposed() = True Then
      Exit Sub
    End If
    ErrorHandler(DISCONNECTREASON.DCR_TCPERROR, sModule, sMsg)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub EventhandlerTcpClosed()
    If IsDisposed() = True Then
      Exit Sub
    End If
    ' No disconnect flag, because the TCP link has already been closed by the other side.
    CloseConnection(DISCONNECTREASON.DCR_TCPERROR, "EventhandlerTcpClosed")
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub EventhandlerDispose()
    ' Stops both timer kinds before the line splitter is disposed, so no tick or deadline check
    ' runs on a torn-down instance.
    TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TT_ALL)
    SetStatus(cRcpClntNplBase.CONSTAT.CONSTAT_IDLE)
    m_i64SecTimeout = 0
    DisposeObj(m_oDefragLines)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
    Dim sRsp As String
    Dim sId As String
    Dim bProcessed As Boolean
    ' In CONNECT_RCP the reply is a bare line, not rsp= fields. Any other line in this state falls
    ' through to the field parsing below.
    If m_eConStat = cRcpClntNplBase.CONSTAT.CONSTAT_CONNECT_RCP Then
      If sLine = "connect OK" Then
        Dim TcpEnc As Text.Encoding = Tcp.StringEncoder
        Dim sbAdditionalVersionInfo As New Text.StringBuilder
        If m_losAdditionalVersionInfo IsNot Nothing Then
          For Each sElement As String In m_losAdditionalVersionInfo
            sbAdditionalVersionInfo.Append(sElement)
            sbAdditionalVersionInfo.Append(vbTab)
          Next
        End If
        ' Each additional info element is followed by a tab, so the string ends in a tab when the
        ' list is not empty, and it is empty when the list is Nothing.
        RcpSendCmd("get version" & vbTab _
            & "product=" & AccVbLib.AccVb_AppFamily & "_" & AccVbLib.AccVb_AppComponent & vbTab _
            & "version=" & My.Application.Info.Version.ToString & vbTab _
            & "machinename=" & Environment.MachineName & vbTab _
            & "protocol=" & p_sRcpName & vbTab _
            & "localipa=" & Tcp.LocalIP & vbTab _
            & "elapsedoperatingtime=" & DateAndTimeLib.DAT_GetElapsedOperatingTime & vbTab _
            & "stringencoding=" & TcpEnc.CodePage.ToString & ": " & TcpEnc.EncodingName & vbTab _
            & sbAdditionalVersionInfo.ToString, "", 30)
        SetStatus(cRcpClntNplBase.CONSTAT.CONSTAT_CHECKVER)
        Exit Sub
      ElseIf sLine.StartsWith("connect failed" & vbTab) Then
        Dim sReason As String
        ' Example: "connect failed", tab, "bad key", tab, "x" yields the reason "bad key - x".
        sReason = Replace(sLine.Substring(("connect failed" & vbTab).Length), vbTab, " - ")
        ErrorHandler(DISCONNECTREASON.DCR_CONNECTFAILED, "", "Connect failed: " & sReason)
        Exit Sub
      End If
    End If
    ' Every line that reaches this point raises the alive event, whatever its content or state.
    RaiseEvent evRcpAliveOk()
    ' The line is split on tabs into key=value fields; "rsp" selects the branch and "id" is passed
    ' on to subscribers.
    Dim oLine As New cStringList(sLine, vbTab)
    With oLine
      sRsp = .GetValue("rsp", "")
      sId = .GetValue("id", "")
      ' Built-in responses count as processed. Only the logged-in Case Else hands the decision to
      ' evRcpLineReceived subscribers.
      bProcessed = True
      Try
        Select Case sRsp
          Case "alive OK"
            ' Clears the deadline, which lets Me_evTimer schedule the next keep-alive.
            m_i64SecTimeout = 0
          Case "get version OK"
            If m_eConStat = CONSTAT.CONSTAT_CHECKVER Then
              m_sRemoteProduct = .GetValue("product", "")
              m_sRemoteProtocol = .GetValue("protocol", "")
              ' The version is normalized by AccVb_UniformVersion before it is compared with the
              ' minimum given to the constructor.
              m_sRemoteVersion = AccVb_UniformVersion(.GetValue("version", ""))
              m_sRemoteLocalIp = .GetValue("localipa", "")
              m_sRemoteMachineName = .GetValue("machinename", "")
              ' An outdated remote version only raises a critical message; the login still goes
              ' ahead.
              If Not AccVb_CheckVersion(m_sRemoteVersion, m_sMinRemoteVersion, MSGLEVEL.MSG_CRITICAL) Then
                AccVb_Msg(Me, MSGLEVEL.MSG_CRITICAL, f_ml.GetText(146, "Versionskontrolle Protokoll") & " " & p_sRcpName, _
                    f_ml.GetText(144, "Der Arbeitsplatz '%0' läuft noch mit der veralteten Softwareversion " & _
                    "%1." & "\r" & _
                    "Die Funktionssicherheit ist dadurch eventuell beeinträchtigt.", _
                    p_sRemoteHostName, m_sRemoteVersion), _
                    f_ml.GetText(145, "Bitte bringen Sie alle Arbeitsplätze auf den neuesten Softwarestand"), _
                    Nothing, "", "RcpErr_" & Me.GetType().ToString & "_outdatetremoteswversion")
              End If
              RaiseEvent evRcpRemoteVersion(m_sRemoteVersion, sLine)
              RcpSendCmd("login" & vbTab & "name=" & m_sMyLoginName, "", 30)
              SetStatus(CONSTAT.CONSTAT_LOGIN)
            Else
              UnrequestedResponse(sLine)
            End If
          Case "please authenticate"
            If m_eConStat = CONSTAT.CONSTAT_LOGIN Then
              Dim sAuth As String
              Dim oSec As cSEC
              ' The server's "aid" value is appended to the password, encoded with the RCP key
              ' from the constructor and sent as hex.
              sAuth = m_sRcpPwd & .GetValue("aid", "")
              oSec = New cSEC(m_sRcpKey)
              oSec.Encode(sAuth)
              DisposeObj(oSec)
              sAuth = AccVb_String2Hex(sAuth)
              RcpSendCmd("auth" & vbTab & "auth=" & sAuth, "", 30)
              SetStatus(CONSTAT.CONSTAT_AUTH)
            Else
              UnrequestedResponse(sLine)
            End If
          Case "auth failed"
            ErrorHandler(DISCONNECTREASON.DCR_AUTHFAILED, "", _
                f_ml.GetText(143, "Authentifizierung bei Gegenstelle %0 ist fehlgeschlagen. " & _
                "Bitte RCP-Passwort prüfen!", RemoteRcpEndpointDescription))
          Case "login OK"
            'Login--------------------------------------------------------------
            If m_eConStat = CONSTAT.CONSTAT_AUTH OrElse m_eConStat = CONSTAT.CONSTAT_LOGIN Then
              SetStatus(CONSTAT.CONSTAT_AUTHVALID)
              ' Clears the login deadline so keep-alives can start on the next 1 s tick.
              RcpResetTimeout()
              RaiseEvent evRcpLoginOk()
            Else
              UnrequestedResponse(sLine)
            End If
          Case "logout OK"
            'Logout-------------------------------------------------------------
            If m_eConStat = cRcpClntNplBase.CONSTAT.CONSTAT_LOGOUT Then
              RaiseEvent evRcpLogoutOK()
              ' Closes with TCP disconnect; ErrorHandler ignores errors raised in LOGOUT state.
              CloseConnection(cRcpBase.DISCONNECTREASON.DCR_LOGOUTOK, "logout OK", True)
            Else
              UnrequestedResponse(sLine)
            End If
          Case Else
            ' After login, unknown responses go to the derived class. If no handler sets
            ' bProcessed, the line is logged below as unknown.
            If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
              bProcessed = False
              RaiseEvent evRcpLineReceived(sLine, sRsp, sId, bProcessed)
            Else
              LogMgr.LogMsg(Me, RemoteRcpEndpointDescription & " has sent '" & AccVb_Escaping(sLine) & _
                          "', but " & LocalRcpEndpointDescription & " was not logged in.", _
                          2)
            End If
        End Select
        ' Lines refused before login keep bProcessed True, so they are logged only once, by the
        ' branch above.
        If Not bProcessed Then
          LogMgr.LogMsg(Me, LocalRcpEndpointDescription & " has received an unknown response from " & _
            RemoteRcpEndpointDescription & " via " & p_sRcpName & ": " & AccVb_Escaping(sLine), _
            2)
        End If
      Catch ex As Exception
        ' Exceptions from the parsing or from event subscribers end here; the connection stays
        ' open.
        AccVb_Msg(Me, MSGLEVEL.MSG_FATAL, Me.GetType().ToString & ".cRcpClntNplBase.m_oDefragLines_evLineComplete", _
          ex.ToString, "?", Nothing, _
          "Remote endpoint: " & RemoteRcpEndpointDescription & vbLf & _
          "Login name: " & m_sMyLoginName & vbLf & _
          "Connection index: " & CStr(TcpIndex) & vbLf & _
          "Connection status: " & m_eConStat.ToString & vbLf & _
          "Received RCP line: " & AccVb_Escaping(sLine), "RcpErr_ExceptionLineComplete", , True, True)
      End Try
    End With
    ' Runs after the Try, also when an exception was caught.
    DisposeObj(oLine)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub SetStatus(ByVal eConStat As cRcpClntNplBase.CONSTAT)
    ' Unknown values still get stored and show an error text instead of being rejected.
    m_eConStat = eConStat
    Select Case m_eConStat
      Case cRcpClntNplBase.CONSTAT.CONSTAT_IDLE
        p_losStatus(m_iMyStatusIdx) = ""
      Case cRcpClntNplBase.CONSTAT.CONSTAT_CONNECT_TCP
        p_losStatus(m_iMyStatusIdx) = "Connecting on TCP level..."
      Case cRcpClntNplBase.CONSTAT.CONSTAT_CONNECT_RCP
        p_losStatus(m_iMyStatusIdx) = "Connecting on RCP level..."
      Case cRcpClntNplBase.CONSTAT.CONSTAT_CHECKVER
        p_losStatus(m_iMyStatusIdx) = "Waiting for version info..."
      Case cRcpClntNplBase.CONSTAT.CONSTAT_LOGIN
        p_losStatus(m_iMyStatusIdx) = "Login requested..."
      Case cRcpClntNplBase.CONSTAT.CONSTAT_AUTH
        p_losStatus(m_iMyStatusIdx) = "Authentication sent..."
      Case cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID
        p_losStatus(m_iMyStatusIdx) = "Authentication is valid"
      Case cRcpClntNplBase.CONSTAT.CONSTAT_LOGOUT
        p_losStatus(m_iMyStatusIdx) = "Logout sent..."
      Case cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED
        p_losStatus(m_iMyStatusIdx) = "Connection was closed"
      Case Else
        p_losStatus(m_iMyStatusIdx) = "Error: Invalid Status " & m_eConStat.ToString
    End Select
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub ErrorHandler(ByVal eReason As cRcpBase.DISCONNECTREASON, ByVal sModule As String, ByVal sMsg As String)
    ' Errors during logout or an ongoing base disconnect are dropped so they don't raise
    ' evRcpError on an intended close.
    If m_eConStat = CONSTAT.CONSTAT_LOGOUT Or p_bDisconnecting Then
      Exit Sub
    End If
    Dim sModulePrefix As String = sModule
    If Len(sModulePrefix) Then
      sModulePrefix = sModulePrefix & ": "
    End If
    ' The remote endpoint is appended before the message is logged and passed to evRcpError.
    sMsg = sMsg & ", " & f_ml.GetText(127, "Gegenstelle") & ": " & RemoteRcpEndpointDescription
    LogMgr.LogMsg(Me, Me.GetType().ToString & " with protocol " & p_sLocalRcpEndpoint & _
        " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sModulePrefix & sMsg, 3)
    ' Subscribers see the error before the disconnect events raised by CloseConnection.
    RaiseEvent evRcpError(sModule, sMsg)
    CloseConnection(eReason, "ErrorHandler", True)
  End Sub
  '-----------------------------------------------------------------------------------------------
  Private Sub CloseConnection(ByVal eReason As cRcpBase.DISCONNECTREASON, ByRef sReason As String,
    Optional ByVal bDisconnect As Boolean = False)
    ' Logged before the guards, so repeated close requests also show up in the log.
    LogMgr.LogMsg(Me, "TCP[" & CStr(TcpIndex) & "] " & Me.GetType().ToString & _
                       ".CloseConnection: Reason=" & sReason, 13)
    If m_eConStat = CONSTAT.CONSTAT_CLOSED Then
      Exit Sub
    End If
    ' Per-instance re-entry guard: a handler of the disconnect events that triggers another close
    ' returns here.
    Static bDisconnecting As Boolean = False
    If bDisconnecting Then
      Exit Sub
    End If
    bDisconnecting = True
    ' Both events are raised before the TCP link is dropped and before the state becomes CLOSED.
    RaiseEvent evRcpDisconnectX(eReason, sReason)
    RaiseEvent evRcpDisconnect()
    If bDisconnect Then
      TcpDisconnect()
    End If
    SetStatus(CONSTAT.CONSTAT_CLOSED)
    p_sRemoteRcpEndpoint = ""
    ' Clearing the deadline stops further timeout checks; a new RcpConnect sets the state and
    ' deadline again.
    m_i64SecTimeout = 0
    bDisconnecting = False
  End Sub
  '-----------------------------------------------------------------------------------------------
End Class 'cRcpClntNplBase
