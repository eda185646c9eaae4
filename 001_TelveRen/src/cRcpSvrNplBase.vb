Option Explicit On
Option Strict On

Imports AccVbLib

''' <summary>
''' Server side of one line-based RCP connection. It accepts the opening handshake, optionally
''' switches the socket to AES, and runs login and challenge authentication. It answers the built-in
''' commands itself and hands every other command to derived classes through the protected events,
''' but only once authentication is valid.
''' </summary>
Public Class cRcpSvrNplBase
    Inherits cRcpBase

    ''' <summary>
    ''' Connection states in the order a session normally passes through them. IDLE is the value
    ''' after construction and after dispose. NOAUTH follows "connect OK" or a failed auth.
    ''' AUTHPENDING follows a login that needs a password. AUTHVALID allows custom commands. LOGOUT
    ''' and CLOSED end the session.
    ''' </summary>
    Public Enum CONSTAT
        CONSTAT_IDLE = 0
        CONSTAT_NOAUTH
        CONSTAT_AUTHPENDING
        CONSTAT_AUTHVALID
        CONSTAT_LOGOUT
        CONSTAT_CLOSED
    End Enum

    Private m_sRcpKey As String = ""
    Private m_eConStat As CONSTAT = CONSTAT.CONSTAT_IDLE
    ''' <summary>
    ''' Becomes True once AccVb_IsThisForMe accepts the cached handshake text. From then on,
    ''' incoming data goes to the line splitter instead of the handshake cache, and the receive
    ''' timeout check is active.
    ''' </summary>
    Private m_bConnectOK As Boolean = False
    Private m_sRemoteLoginName As String = ""
    ''' <summary>
    ''' Challenge number sent with "please authenticate". The later "auth" value must equal the
    ''' password followed by this number as decimal text.
    ''' </summary>
    Private m_lRcpAuthId As Integer = 0
    ''' <summary>
    ''' Second value from DAT_GetCurrentSecond at the last received data. Zero means no activity yet
    ''' or the connection was closed, and it switches the timeout check off.
    ''' </summary>
    Private m_i64LastActivity As Long = 0
    ''' <summary>
    ''' Responses queued by RcpRespond with bDelayed; the 1-second timer moves them into its own
    ''' cache before sending.
    ''' </summary>
    Private m_sbDelayedResponse As New System.Text.StringBuilder
    ''' <summary>
    ''' Index of the slot this instance reserved in p_losStatus in the constructor; SetStatus writes
    ''' only to that slot.
    ''' </summary>
    Private m_iMyStatusIdx As Integer

    Private m_sRemoteProduct As String = ""
    Private m_sRemoteProtocol As String = ""
    Private m_sRemoteVersion As String = ""
    Private m_sRemoteLocalIp As String = ""
    Private m_sRemoteMachineName As String = ""
    ''' <summary>
    ''' When True, a handshake that did not activate encryption on the socket is refused with
    ''' "connect failed".
    ''' </summary>
    Private m_bForceEncryption As Boolean
    ''' <summary>
    ''' Splits the decrypted TCP stream into complete lines; each finished line arrives in
    ''' m_oDefragLines_evLineComplete.
    ''' </summary>
    Private WithEvents m_oDefragLines As New cDefragLines

    ''' <summary>
    ''' sRcpKey is kept for decoding encrypted "auth" values; the base class gets the endpoint and
    ''' name.
    ''' </summary>
    Public Sub New(ByRef sLocalRcpEndpoint As String, ByRef sRcpName As String, ByRef sRcpKey As String,
                   Optional bForceEncryption As Boolean = False)
        MyBase.New(sLocalRcpEndpoint, sRcpName, True)

        m_sRcpKey = sRcpKey
        m_bForceEncryption = bForceEncryption

        ' Reserves a status slot at the current end of the shared list, so two instances
        ' constructed one after the other get consecutive indices.
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")

        ' TCP events from the base class drive this class; dispose is hooked so timers and the
        ' line splitter are released with the object.
        AddHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        AddHandler evTcpError, AddressOf EventhandlerTcpError
        AddHandler evTcpClosed, AddressOf EventhandlerTcpClosed

        AddHandler evDispose, AddressOf EventhandlerDispose

        ' The 1-second tick flushes delayed responses; the TT_RTO tick runs the receive timeout
        ' check in Me_evTimer.
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TT_1_SEC, True)
        TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TT_RTO, True)
    End Sub

    Public Function RcpGetConStat() As CONSTAT
        Return m_eConStat
    End Function

    ''' <summary>
    ''' Builds the wire line "rsp=&lt;sRsp&gt;&lt;id part&gt;CRLF" and either sends it now or queues
    ''' it for the 1-second timer. It returns False when the object is disposed or TCP is not
    ''' connected; in that case the line is only logged and neither sent nor queued.
    ''' </summary>
    Public Function RcpRespond(sRsp As String, Optional ByVal sId As String = "", Optional bDelayed As Boolean = False) As Boolean
        ' An id without a leading tab becomes "<tab>id=<id>". A value that already starts with a
        ' tab is used unchanged, so callers can pass extra fields. With sId "" and extra
        ' "<tab>time=x", the text passes unchanged. With sId "7" it becomes
        ' "<tab>id=7<tab>time=x".
        If Len(sId) <> 0 AndAlso Left(sId, 1) <> vbTab Then
            sId = vbTab & "id=" & sId
        End If
        Dim sMsg As String = "rsp=" & sRsp & sId & vbCrLf
        If IsDisposed() Then
            LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpRespond: Could not send following " &
                          "response to '" & GetRemoteLoginName() & "@" & RemoteRcpEndpointDescription & " cause " &
                          InstanceName & " is disposed:" & AccVb_Escaping(sMsg) & vbCrLf &
                          AccVb_GetCurrentStacktrace(), eLogLevel:=2)
            Return False
        End If

        If Not IsTcpConnected() Then
            LogMgr.LogMsg(Me, Me.GetType.ToString & ".RcpRespond: Could not send following " &
                          "response to '" & GetRemoteLoginName() & "@" & RemoteRcpEndpointDescription &
                          " cause TCP/IP is not connected: " & AccVb_Escaping(sMsg) & vbCrLf &
                          AccVb_GetCurrentStacktrace(), eLogLevel:=2)
            Return False
        End If

        ' A delayed response reports True as soon as it is queued, not when it is actually sent.
        If bDelayed Then
            m_sbDelayedResponse.Append(sMsg)
            Return True
        Else
            Return TcpSend(sMsg)
        End If
    End Function

    Public ReadOnly Property RemoteProduct As String
        Get
            Return m_sRemoteProduct
        End Get
    End Property

    Public ReadOnly Property RemoteProtocol As String
        Get
            Return m_sRemoteProtocol
        End Get
    End Property

    Public ReadOnly Property RemoteVersion As String
        Get
            Return m_sRemoteVersion
        End Get
    End Property

    Public ReadOnly Property RemoteLocalIp As String
        Get
            Return m_sRemoteLocalIp
        End Get
    End Property

    Public ReadOnly Property RemoteMachineName As String
        Get
            Return m_sRemoteMachineName
        End Get
    End Property

    ''' <summary>
    ''' Events with ByRef flags default to True (ready, licence OK) before being raised. A missing
    ''' handler therefore accepts the connection.
    ''' </summary>
    Protected Event evCheckReadyness(ByRef bIsReady As Boolean)
    Protected Event evCheckLicence(ByRef bLicenceOk As Boolean)
    Protected Event evCheckVersion(ByRef sRemoteVersionInfo As String, ByRef losMyAdditionalVersionInfo As System.Collections.Generic.List(Of String))

    ''' <summary>
    ''' Handler sets the allowed idle time in seconds; the default 0 disables the receive timeout.
    ''' </summary>
    Protected Event evGetRcpTimeout(ByRef i64RcpTimeout As Long)
    ''' <summary>
    ''' An empty password returned here makes "login" succeed at once without a challenge. With
    ''' bPwdEncryption True, the plain-text comparison in "auth" is skipped.
    ''' </summary>
    Protected Event evGetRcpPassword(ByRef sPwd As String, ByVal bPwdEncryption As Boolean)

    ''' <summary>
    ''' Raised only in AUTHVALID state for commands not handled here. The handler must set
    ''' bProcessed True, otherwise the line is reported back as an unknown command.
    ''' </summary>
    Protected Event evRcpLineReceived(ByRef sLine As String, ByRef sCmd As String, ByRef sCmdId As String,
                                      ByRef bProcessed As Boolean)
    Protected Event evRcpLogout()

    Protected Event evRcpError(ByRef sModule As String, ByRef sMsg As String)
    <Obsolete("please use event evRcpDisconnectX instead")>
    Protected Event evRcpDisconnect()
    ''' <summary>
    ''' Raised by CloseConnection before the socket is dropped and the state becomes CLOSED.
    ''' </summary>
    Protected Event evRcpDisconnectX(ByVal eReason As DISCONNECTREASON, ByRef sReason As String)
    <Obsolete("Use cAccVbClass.evTimer instead!")>
    Protected Event evRcpTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)

    Protected Function GetRemoteLoginName() As String
        Return m_sRemoteLoginName
    End Function

    ''' <summary>
    ''' Shows a localized error that the connection request was refused for lack of a licence for
    ''' sOptionName. The message id includes the option, so each option gets its own message.
    ''' </summary>
    Protected Sub MsgNoLicence(ByRef sOptionName As String)
        AccVb_Msg(Me, MSGLEVEL.ML_ERROR, f_ml.GetText(128, "Lizenzprüfung") & " " & p_sRcpName,
                  f_ml.GetText(129, "Von %0 erfolgt ein Aufschaltungswunsch für %1 über %2, " &
                               "der abgelehnt wurde, weil dafür keine Lizenz freigeschaltet ist.", _
                               RemoteRcpEndpointDescription, p_sRemoteRcpEndpoint, p_sRcpName),
                  f_ml.GetText(130, "Bitte bestellen Sie eine Lizenz '%0' für Ihren PC", sOptionName),
                  sMsgId:="RcpErr_" & Me.GetType.ToString & "_NOLICENCEFOR_" & sOptionName)
    End Sub

    ''' <summary>
    ''' Handles the two subscribed timer ticks and afterwards always forwards the tick to the
    ''' obsolete evRcpTimer for derived classes.
    ''' </summary>
    Private Sub Me_evTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) _
        Handles MyBase.evTimer

        Select Case eTimerType
        Case frmTimerMgr.TIMER_TYPE.TT_1_SEC
            ' Static local of an instance method, so each connection keeps its own cache across
            ' ticks.
            Static sbCache As New System.Text.StringBuilder
            ' Sends what the previous tick collected before moving newly queued responses in. A
            ' response queued before tick N is moved at tick N and sent at tick N+1. While TCP is
            ' down the cache is kept and keeps growing.
            If sbCache.Length <> 0 AndAlso IsTcpConnected() Then
                TcpSend(sbCache.ToString)
                sbCache.Clear()
            End If
            If m_sbDelayedResponse.Length <> 0 Then
                sbCache.Append(m_sbDelayedResponse.ToString)
                m_sbDelayedResponse.Clear()
            End If
        Case frmTimerMgr.TIMER_TYPE.TT_RTO
            If m_bConnectOK Then ' nur bei bereits etabliertem Rcp checken
                Dim i64RcpTimeout As Long = 0
                ' Timeout is asked from the derived class on every check, so it can change while
                ' the connection is up.
                RaiseEvent evGetRcpTimeout(i64RcpTimeout)

                ' Example: last activity at second 1000 with a 30-second timeout keeps the
                ' connection up through second 1030 and closes it at 1031.
                If i64RcpTimeout > 0 AndAlso m_i64LastActivity <> 0 AndAlso
                    DAT_GetCurrentSecond() > m_i64LastActivity + i64RcpTimeout Then
                    'Der RCP-Client hat ein signifikantes Funkloch, daher wird die Verbindung abgebaut, 
                    'damit ein Neuaufbau den Client wieder "einfängt"
                    AccVb_Msg(Me, MSGLEVEL.ML_ERROR, p_sLocalRcpEndpoint,
                              f_ml.GetText(121,
                                           "Seit mehr als %0 Sekunden wurden von '%1' keine Daten mehr empfangen. " &
                                           "Die Verbindung wird deshalb getrennt.",
                                           CStr(i64RcpTimeout), RemoteRcpEndpointDescription),
                              f_ml.GetText(122, "Bitte prüfen Sie die Netzwerkverbindungen"),
                              sMsgId:="RcpErr_" & p_sRcpName & "_Timeout")
                    ' Closes with bDisconnect True, so the socket itself is dropped after the
                    ' disconnect events.
                    CloseConnection(DISCONNECTREASON.DCR_CMDTIMEOUT,
                                    "Timeout: No incoming data for " & CStr(i64RcpTimeout) & " seconds",
                                    True)
                End If
            End If
        End Select

        RaiseEvent evRcpTimer(eTimerType, dblTimerValue)
    End Sub

    ''' <summary>
    ''' Until the handshake has been accepted, incoming data is accumulated and checked. Afterwards
    ''' it is fed to the line splitter. Every call, including refused handshakes, refreshes the last
    ''' activity second used by the timeout check.
    ''' </summary>
    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
        If IsDisposed() Then Exit Sub

        m_i64LastActivity = DAT_GetCurrentSecond()
        If m_bConnectOK Then
            If m_oDefragLines Is Nothing Then Exit Sub
            m_oDefragLines.Analyse(sData)

        Else
            ' Per-instance cache that collects handshake fragments until AccVb_IsThisForMe accepts
            ' the accumulated text.
            Static sCache As String = ""
            sCache = sCache & sData
            Dim sAcryt As String = Nothing

            ' sAcryt receives optional key data from the handshake; it is only read when the
            ' handshake matched.
            m_bConnectOK = AccVb_IsThisForMe(sCache, p_sRemoteRcpEndpoint, p_sLocalRcpEndpoint, p_sRcpName, sAcryt)
            If m_bConnectOK Then
                ' entferntes ipa=host:port aus Accept ermitteln
                bThisIsForMe = True

                p_sRemoteHostName = HostTab.GetNameFromIpAddress(Tcp.RemoteIP)
                If Len(sAcryt) <> 0 Then
                    '...und auch die Krypto-Algo und den AES-Key, falls übertragen
                    Dim slValues As New cStringList(sAcryt, " ")
                    Dim sAesKey As String = slValues.GetValue("acryt", "")
                    cObjectMgr.DisposeObj(slValues)
                    If Len(sAesKey) <> 0 Then
                        Dim abKey() As Byte = Nothing
                        Try
                            ' Invalid Base64 rejects the handshake: both flags are reset and the
                            ' method returns before any "connect" reply is sent.
                            abKey = System.Convert.FromBase64String(sAesKey)
                        Catch ex As Exception
                            LogMgr.LogMsg(Me, "Invalid value of param 'acryt' when " & RemoteRcpEndpointDescriptionWithoutPort &
                                          " tries to connect to " & LocalRcpEndpointDescription & ": '" & sAesKey & "'",
                                          eLogLevel:=2)
                            bThisIsForMe = False
                            m_bConnectOK = False
                            Exit Sub
                        End Try

                        ' The decoded key is first passed to Encode of a cSEC built from
                        ' cnstRcpString. AES is switched on with abKey only when that call returns
                        ' True.
                        If Not abKey Is Nothing Then
                            Using oSec As New cSEC(cnstRcpString)
                                If oSec.Encode(abKey) Then
                                    Tcp.ActivateAes(abKey)
                                End If
                            End Using
                        End If
                    End If
                End If

                ' Checks run in a fixed order: encryption, readiness, licence. The first failing
                ' check sends "connect failed<tab>reason<tab>protocol" and disconnects.
                If m_bForceEncryption And Not Tcp.IsEncrypted Then
                    Dim sMsg As String = "connect failed" & vbTab & "This server only accepts encrypted connections" &
                                         vbTab & p_sRcpName & vbCrLf
                    TcpSend(sMsg)
                    TcpDisconnect()
                Else

                    Dim bReady As Boolean = True
                    RaiseEvent evCheckReadyness(bReady)

                    If Not bReady Then
                        Dim sMsg As String = "connect failed" & vbTab & "This server is not ready for incoming " &
                                             "connections, please try again later" & vbTab & p_sRcpName & vbCrLf
                        TcpSend(sMsg)
                        TcpDisconnect()
                    Else

                        Dim bLicenceOk As Boolean = True
                        RaiseEvent evCheckLicence(bLicenceOk)
                        If Not bLicenceOk Then
                            Dim sMsg As String = "connect failed" & vbTab & "No license found for requested " &
                                                 "service on this server" & vbTab & p_sRcpName & vbCrLf
                            TcpSend(sMsg)
                            TcpDisconnect()

                        Else
                            ' Only after "connect OK" has been sent does the session enter NOAUTH
                            ' and start accepting commands.
                            Dim sMsg As String = "connect OK" & vbCrLf

                            If TcpSend(sMsg) Then
                                SetStatus(CONSTAT.CONSTAT_NOAUTH)

                                Dim bHereWeGo_nowProcessAnyWaitingTalk As Boolean = False
                                ' Recursive call: m_bConnectOK is now True, so the whole cached
                                ' text goes through the line splitter, and lines received before
                                ' the acknowledgement are processed.
                                EventhandlerTcpIncomingData(sCache, bHereWeGo_nowProcessAnyWaitingTalk)

                                ' Cleared after replay so a later handshake on this instance
                                ' starts with an empty cache.
                                sCache = ""
                            Else
                                ' A failed acknowledgement is treated as a connection error, which
                                ' logs, raises evRcpError and closes the connection.
                                Call ErrorHandler(DISCONNECTREASON.DCR_SENDOKFAILED, "",
                                                  "Protocol acknowledgement could not be sent to " &
                                                  RemoteRcpEndpointDescription)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks the TCP error as handled even when the object is already disposed, so the raiser does
    ''' not handle it again.
    ''' </summary>
    Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)
        bProcessed = True
        If IsDisposed() Then Exit Sub

        Call ErrorHandler(DISCONNECTREASON.DCR_TCPERROR, sModule, sMsg)
    End Sub

    ''' <summary>
    ''' Closes without bDisconnect because the socket is already closed.
    ''' </summary>
    Private Sub EventhandlerTcpClosed()
        If IsDisposed() Then Exit Sub
        CloseConnection(DISCONNECTREASON.DCR_TCPCLOSED, "EventhandlerTcpClosed")
    End Sub

    ''' <summary>
    ''' Unsubscribes every timer type, so no tick reaches a disposed object. The status slot is
    ''' reset to empty text.
    ''' </summary>
    Private Sub EventhandlerDispose()
        TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TT_ALL)
        SetStatus(CONSTAT.CONSTAT_IDLE)

        m_i64LastActivity = 0

        cObjectMgr.DisposeObj(m_oDefragLines)
    End Sub

    ''' <summary>
    ''' Each complete line is a tab-separated key=value list with at least "cmd" and usually "id".
    ''' The built-in commands before Case Else work in any state. Any other command needs AUTHVALID.
    ''' </summary>
    Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
        Dim slValues As New cStringList(sLine, vbTab)

        Dim sCmd As String = slValues.GetValue("cmd", "")
        Dim sId As String = slValues.GetValue("id", "")

        ' Starts True so that only the Case Else path, through the derived class, can end in an
        ' "unknown command" reply.
        Dim bCmdProcessed As Boolean = True
        Try
            Select Case sCmd
            Case "alive"
                RcpRespond("alive OK", sId)
            Case "test alive"
                RcpRespond("test alive OK", sId)
            Case "echo on"
                Tcp.Echo = True
                RcpRespond("echo on OK", sId)
            Case "echo off"
                Tcp.Echo = False
                RcpRespond("echo off OK", sId)
            Case "get time"
                ' Extra fields are appended after the id; RcpRespond inserts the "id=" prefix only
                ' when sId itself was not empty.
                RcpRespond("get time OK", sId & vbTab & "time=" & DAT_GetCurrentTimeInCanonicFormat)

            ' Stores the peer's product data for the Remote* properties. Derived classes can then
            ' inspect the line and append their own strings, which are added tab-separated after
            ' the standard fields of the reply.
            Case "get version"
                m_sRemoteProduct = slValues.GetValue("product", "")
                m_sRemoteProtocol = slValues.GetValue("protocol", "")
                m_sRemoteVersion = AccVb_UniformVersion(slValues.GetValue("version", ""))
                m_sRemoteLocalIp = slValues.GetValue("localipa", "")
                m_sRemoteMachineName = slValues.GetValue("machinename", "")

                Dim losVersionInfos As New System.Collections.Generic.List(Of String)
                'Hier gibt es einige aktive "Dispose"-Aufrufe, die jedoch massiv zu Fehlfunktionen führen.
                RaiseEvent evCheckVersion(sLine, losVersionInfos)
                ' A handler of evCheckVersion may close the connection, so Tcp is checked again
                ' before the reply is built.
                If Tcp Is Nothing Then
                    LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sLocalRcpEndpoint &
                                  " was closed in event handler CheckVersion", eLogLevel:=2)
                Else
                    Dim sbAdditionalInfo As New System.Text.StringBuilder()
                    For Each sVersionInfo As String In losVersionInfos
                        sbAdditionalInfo.Append(sVersionInfo)
                        sbAdditionalInfo.Append(vbTab)
                    Next

                    ' The reply reports the current string encoding as "codepage: name", for
                    ' example "65001: Unicode (UTF-8)".
                    Dim oMyTcpStrEncoder As System.Text.Encoding = Tcp.StringEncoder
                    RcpRespond("get version OK", sId & vbTab & "product=" & AccVb_GetAppName() & vbTab &
                               "version=" & My.Application.Info.Version.ToString & vbTab &
                               "machinename=" & System.Environment.MachineName & vbTab &
                               "protocol=" & p_sRcpName & vbTab &
                               "localipa=" & Tcp.LocalIP & vbTab &
                               "elapsedoperatingtime=" & DAT_GetElapsedOperatingTime() & vbTab &
                               "stringencoding=" & oMyTcpStrEncoder.CodePage.ToString & ": " &
                               oMyTcpStrEncoder.EncodingName & vbTab & sbAdditionalInfo.ToString)
                End If

            Case "set stringencoding"
                Dim sStringEncoding As String = slValues.GetValue("encoding", "")
                If Len(sStringEncoding) <> 0 Then
                    Try
                        Dim tmpStringEncoding As String = sStringEncoding
                        ' "utf8" and "utf7" are mapped to the names GetEncoding knows. A numeric
                        ' value is taken as a code page number, for example "1252" goes to
                        ' GetEncoding(1252).
                        If LCase(tmpStringEncoding) = "utf8" Then tmpStringEncoding = "utf-8"
                        If LCase(tmpStringEncoding) = "utf7" Then tmpStringEncoding = "utf-7"

                        Dim oMyTcpStrEncoder As System.Text.Encoding
                        If IsNumeric(tmpStringEncoding) Then
                            oMyTcpStrEncoder = System.Text.Encoding.GetEncoding(CInt(tmpStringEncoding))
                        Else
                            oMyTcpStrEncoder = System.Text.Encoding.GetEncoding(tmpStringEncoding)
                        End If
                        ' The encoder is switched before the OK reply is sent.
                        Tcp.StringEncoder = oMyTcpStrEncoder

                        RcpRespond("set stringencoding OK", sId & vbTab & "encoding=" &
                                   oMyTcpStrEncoder.CodePage.ToString & ": " & oMyTcpStrEncoder.EncodingName)

                    Catch ex As Exception
                        ' Any exception from GetEncoding or the assignment is reported to the peer
                        ' as an unavailable encoding instead of going to the outer handler.
                        RcpRespond("set stringencoding failed", sId & vbTab &
                                   "cmt=Encoding '" & sStringEncoding & "' is not available here")
                    End Try
                Else
                    RcpRespond("set stringencoding failed", sId & vbTab &
                               "cmt=param 'encoding' was missing or empty")
                End If

            ' The login name is stored before the password check, so it appears in status texts
            ' and error details even if authentication later fails.
            Case "login"
                m_sRemoteLoginName = slValues.GetValue("name", "")
                Dim sPwd As String = ""
                Dim bPwdEncryption As Boolean = False
                RaiseEvent evGetRcpPassword(sPwd, bPwdEncryption)

                If Len(sPwd) <> 0 Then
                    Dim abRnd(3) As Byte
                    Using oRng As New System.Security.Cryptography.RNGCryptoServiceProvider()
                        oRng.GetBytes(abRnd)
                    End Using
                    ' Four random bytes become a UInt32 reduced to 0..100000000. Example:
                    ' 4294967295 Mod 100000001 = 94967253, so with password "abc" the expected
                    ' auth value is "abc94967253".
                    m_lRcpAuthId = CInt(BitConverter.ToUInt32(abRnd, 0) Mod 100000001UI)
                    SetStatus(CONSTAT.CONSTAT_AUTHPENDING)
                    RcpRespond("please authenticate", sId & vbTab & "aid=" & m_lRcpAuthId)

                Else
                    ' Without a password there is no challenge, and the session becomes AUTHVALID
                    ' directly.
                    SetStatus(CONSTAT.CONSTAT_AUTHVALID)
                    RcpRespond("login OK", sId)

                End If

            ' Accepted only right after a challenge. Any other state, including AUTHVALID, resets
            ' the session to NOAUTH.
            Case "auth"
                If m_eConStat = CONSTAT.CONSTAT_AUTHPENDING Then
                    Dim sAuthClear As String = ""
                    Dim bPwdIsValid As Boolean = False
                    Dim sPwd As String = ""
                    Dim bPwdEncryption As Boolean = False
                    RaiseEvent evGetRcpPassword(sPwd, bPwdEncryption)

                    ' Plain text is compared first unless the handler asked for encryption. If it
                    ' does not match, the value is tried again as hex-encoded data decoded with
                    ' the connection key.
                    If Not bPwdEncryption Then
                        sAuthClear = slValues.GetValue("auth", "")
                        If sAuthClear = sPwd & CStr(m_lRcpAuthId) Then
                            bPwdIsValid = True
                        End If
                    End If

                    If Not bPwdIsValid Then
                        Dim sAuth As String = slValues.GetValue("auth", "")
                        ' The hex text is turned into bytes, and Decode of a cSEC built from the
                        ' key given to the constructor must succeed. The bytes are then read as
                        ' code page 1252 and compared with password plus challenge.
                        Dim baAuth() As Byte = AccVb_Hex2aByte(sAuth, True)

                        Dim oSec As New cSEC(m_sRcpKey)
                        If oSec.Decode(baAuth, False) Then
                            sAuthClear = System.Text.Encoding.GetEncoding(1252).GetString(baAuth)
                            If sAuthClear = sPwd & CStr(m_lRcpAuthId) Then
                                bPwdIsValid = True
                            End If
                        End If
                        cObjectMgr.DisposeObj(oSec)
                    End If

                    If bPwdIsValid Then
                        SetStatus(CONSTAT.CONSTAT_AUTHVALID)
                        RcpRespond("login OK", sId)
                    Else
                        ' A failed auth drops back to NOAUTH, so the client must send "login"
                        ' again to get a new challenge before retrying.
                        SetStatus(CONSTAT.CONSTAT_NOAUTH)
                        AccVb_Msg(Me, MSGLEVEL.ML_ERROR,
                                  f_ml.GetText(123, "Authentifizierungsprüfung für %0", p_sRcpName),
                                  f_ml.GetText(124,
                                               "Login von '%0' wurde abgelehnt, weil sich die Gegenstelle mit " &
                                               "dem falschen Passwort angemeldet hat.", RemoteRcpEndpointDescription),
                                  f_ml.GetText(125,
                                               "Bitte prüfen Sie die Einstellungen für das RCP-Passwort bei " &
                                               "allen beteiligten %APPFAMILY%-Komnponenten"),
                                  sMsgId:="RcpErr_" & p_sRcpName & " invalid pwd from " _
                                          & RemoteRcpEndpointDescriptionWithoutPort)
                        RcpRespond("auth failed", sId & vbTab & "cmt=invalid authentication")
                    End If
                Else
                    'Das war ein Angriffsversuch mit einer direkt eingestellten Authentifizierung,
                    'oder eine andere App hat einfach nach dem Connect ohne Login die Authentifizierungsdaten gesendet
                    SetStatus(CONSTAT.CONSTAT_NOAUTH)
                    AccVb_Msg(Me, MSGLEVEL.ML_ERROR,
                              f_ml.GetText(123, "Authentifizierungsprüfung für %0", p_sRcpName),
                              f_ml.GetText(126,
                                           "Login von '%0' wurde abgelehnt, weil die Gegenstelle die " &
                                           "Authentifizierungsdaten ohne vorangehendes Login gesendet hat.",
                                           RemoteRcpEndpointDescription), "?",
                              sMsgId:="RcpErr_" & p_sRcpName & " auth without login " &
                                      RemoteRcpEndpointDescriptionWithoutPort)
                    RcpRespond("auth failed", sId & vbTab & "cmt=wrong status for authentication")
                End If

            ' Only an authenticated session can log out. The derived class is notified before the
            ' state and login name are cleared.
            Case "logout"
                If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
                    RaiseEvent evRcpLogout()
                    SetStatus(CONSTAT.CONSTAT_LOGOUT)
                    m_sRemoteLoginName = ""
                    RcpRespond("logout OK", sId)
                Else
                    RcpRespond("logout failed", sId & vbTab & "cmt=not authorised")
                End If

            ' A client-requested disconnect closes the socket as well, after the disconnect
            ' events.
            Case "disconnect"
                CloseConnection(DISCONNECTREASON.DCR_DISCONNECTRECEIVED, "cmd=disconnect received", True)

            ' Unknown commands from an unauthenticated client get "<cmd> failed" with "not
            ' authorised" and never reach the derived class.
            Case Else
                If m_eConStat = CONSTAT.CONSTAT_AUTHVALID Then
                    bCmdProcessed = False
                    RaiseEvent evRcpLineReceived(sLine, sCmd, sId, bCmdProcessed)
                Else
                    RcpRespond(sCmd & " failed", sId & vbTab & "cmt=not authorised")
                End If
            End Select

            ' Reached only when the derived class left bCmdProcessed False. The escaped line is
            ' both logged and echoed back in the "rpt" field.
            If Not bCmdProcessed Then
                LogMgr.LogMsg(Me, LocalRcpEndpointDescription & " has received an unknown command from " &
                              RemoteRcpEndpointDescription & " via " & p_sRcpName & ": " & AccVb_Escaping(sLine),
                              eLogLevel:=2)

                RcpRespond("unknown " & p_sRcpName & " command", sId & vbTab & "rpt=" & AccVb_Escaping(sLine) & vbTab &
                           "cmt=" & p_sLocalRcpEndpoint & " cannot handle command line '" &
                           AccVb_Escaping(sLine) & "'")
            End If
        Catch ex As Exception
            ' Exceptions from any command or event handler are reported with connection details
            ' instead of escaping into the TCP event chain.
            AccVb_Msg(Me, MSGLEVEL.ML_ERRLOG, Me.GetType.ToString & ".cRcpSvrNplBase." &
                                              "m_oDefragLines_evLineComplete",
                      ex.ToString, "?", Nothing, "Remote endpoint: " & RemoteRcpEndpointDescription &
                                                    vbLf & "Login name: " & m_sRemoteLoginName &
                                                    vbLf & "Connection index: " & CStr(TcpIndex) &
                                                    vbLf & "Connection status: " & m_eConStat.ToString &
                                                    vbLf & "Received RCP line: " & AccVb_Escaping(sLine),
                      "RcpErr_ExceptionLineComplete", , , True)
        End Try

        ' Runs after the Try block, so the parsed list is released even after an exception.
        cObjectMgr.DisposeObj(slValues)
    End Sub

    ''' <summary>
    ''' Stores the new state and writes its display text into this instance's status slot. Example:
    ''' AUTHVALID with login name "op1" gives "Authentication for 'op1' is valid".
    ''' </summary>
    Private Sub SetStatus(ByVal eConStat As CONSTAT)
        m_eConStat = eConStat
        Dim sUserInfo As String = ""
        If Len(m_sRemoteLoginName) <> 0 Then
            sUserInfo = "for '" & m_sRemoteLoginName & "' "
        End If

        Select Case m_eConStat
        Case CONSTAT.CONSTAT_IDLE
            p_losStatus(m_iMyStatusIdx) = ""
        Case CONSTAT.CONSTAT_LOGOUT
            p_losStatus(m_iMyStatusIdx) = "Logout"
        Case CONSTAT.CONSTAT_NOAUTH
            p_losStatus(m_iMyStatusIdx) = "Waiting for Login..."
        Case CONSTAT.CONSTAT_AUTHPENDING
            p_losStatus(m_iMyStatusIdx) = "Authentication pending..."
        Case CONSTAT.CONSTAT_AUTHVALID
            p_losStatus(m_iMyStatusIdx) = "Authentication " & sUserInfo & "is valid"
        Case CONSTAT.CONSTAT_CLOSED
            p_losStatus(m_iMyStatusIdx) = "Connection closed"
        Case Else
            p_losStatus(m_iMyStatusIdx) = "Error: Invalid Status " & m_eConStat.ToString
        End Select
    End Sub

    ''' <summary>
    ''' Logs the error with the remote endpoint appended, raises evRcpError and closes with
    ''' disconnect. It does nothing after a logout or while the base class is already disconnecting.
    ''' </summary>
    Private Sub ErrorHandler(ByVal eReason As DISCONNECTREASON, ByVal sModule As String, ByVal sMsg As String)
        If m_eConStat = CONSTAT.CONSTAT_LOGOUT Or p_bDisconnecting Then Exit Sub

        Dim sModulePrefix As String = sModule
        If Len(sModulePrefix) <> 0 Then
            sModulePrefix = sModulePrefix & ": "
        End If
        ' sMsg is ByVal, so the appended peer description reaches the log and evRcpError but not
        ' the caller.
        sMsg = sMsg & ", " & f_ml.GetText(127, "Gegenstelle") & ": " & RemoteRcpEndpointDescription

        LogMgr.LogMsg(Me, Me.GetType.ToString & " with protocol " & p_sLocalRcpEndpoint &
                      " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sModulePrefix & sMsg, eLogLevel:=3)

        RaiseEvent evRcpError(sModule, sMsg)
        CloseConnection(eReason, "ErrorHandler", True)
    End Sub

    ''' <summary>
    ''' Single path for ending a session. It raises both disconnect events, optionally drops the
    ''' socket, and resets state to CLOSED with the remote endpoint and activity cleared.
    ''' </summary>
    Private Sub CloseConnection(ByVal eReason As DISCONNECTREASON, ByRef sReason As String, _
                                Optional ByVal bDisconnect As Boolean = False)
        ' The log entry is written on every call, even when the connection is already closed or a
        ' close is in progress.
        LogMgr.LogMsg(Me, "TCP[" & CStr(TcpIndex) & "] " & Me.GetType.ToString & ".CloseConnection: Reason=" _
                      & sReason, eLogLevel:=13)
        ' Repeated closes, for example a TCP close after a timeout close, return here.
        If m_eConStat = CONSTAT.CONSTAT_CLOSED Then Exit Sub

        ' Per-instance flag that blocks re-entry while disconnect event handlers run.
        Static bIsInSub As Boolean = False
        If bIsInSub Then
            'SyncLock-Lock funktioniert nicht, weil RaiseEvent im gleichen Thread verschachtelt ausgeführt wird
            Exit Sub
        End If
        bIsInSub = True

        ' Events fire before the socket is dropped and before the state changes, so handlers still
        ' see the old state and remote endpoint.
        RaiseEvent evRcpDisconnectX(eReason, sReason)
        RaiseEvent evRcpDisconnect()

        If bDisconnect Then
            TcpDisconnect()
        End If

        ' The flag is reset only at the end; an exception before this line would leave later
        ' closes blocked.
        SetStatus(CONSTAT.CONSTAT_CLOSED)
        p_sRemoteRcpEndpoint = ""
        m_i64LastActivity = 0

        bIsInSub = False
    End Sub
End Class
