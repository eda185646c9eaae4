' Wraps a TCP socket control (ctlTcpSock1) in a user control that links each connection to a
' protocol module (IRcp) and shows connection status on a label. Connect, Listen and Accept start
' a connection and subscribe to a 100 ms timer. The socket's events come back through handlers
' wired in Init, and are re-raised as this control's own events. On an accepted connection with no
' protocol module, the first received data creates a cRcpDispatcher. Incoming text is buffered
' until a handler names a module through RegisterRcpForThisSocket. ResetConnectionParams returns
' all per-connection state to its defaults whenever the connection ends.
Imports System.IO.Ports
Imports System.Net
Imports System.Net.Sockets

Imports AccVbLib

Partial Public Class ctlTcpRcp
    Inherits AccVbUserControl

    ''' <summary>This delegate handles the evDnsResultLocalEvent event.</summary>
    Public Delegate Sub evDnsResultLocalEventHandler(sender As ctlDnsHostName,
                                                     eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT,
                                                     ByRef sIpa As String,
                                                     ByRef sDnsName As String)
    ''' <summary>This delegate handles the evDnsResultRemote event.</summary>
    Public Delegate Sub evDnsResultRemoteEventHandler(sender As ctlDnsHostName,
                                                      eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT,
                                                       ByRef sIpa As String,
                                                       ByRef sDnsName As String)
    ''' <summary>
    ''' A subscriber sets bHandled to True to suppress the default "Connected to" log entry written
    ''' by ConnectedHandler.
    ''' </summary>
    Public Delegate Sub evTcpConnectedEventHandler(Sender As ctlTcpRcp, ByRef bHandled As Boolean)
    Public Delegate Sub evTcpAcceptedEventHandler(Sender As ctlTcpRcp)
    Public Delegate Sub evTcpClosedEventHandler(Sender As ctlTcpRcp)
    Public Delegate Sub evTcpSentEventHandler(Sender As ctlTcpRcp)
    ''' <summary>
    ''' iCnt is passed straight through from the socket's send-complete event.
    ''' </summary>
    Public Delegate Sub evTcpSentXEventHandler(Sender As ctlTcpRcp, ByVal iCnt As Integer)
    ''' <summary>
    ''' Carries the socket's AES decoder counters plus this control's index, so one handler can
    ''' serve several controls.
    ''' </summary>
    Public Delegate Sub evAesDecoderStatusEventHandler(sender As ctlTcpRcp,
                                                       ByVal iTcpIdx As Integer,
                                                       ByVal iAesPacketsDecoded As Integer,
                                                       ByVal iAesBytesDecoded As Integer,
                                                       ByVal iAesBytesWaiting As Integer,
                                                       ByVal iAesNextPacketLength As Integer)
    ''' <summary>This delegate handles the evTcpReceiveEvent event.</summary>
    Public Delegate Sub evTcpReceiveEventHandler(Sender As ctlTcpRcp, ByRef bytes() As Byte, ByRef oRcp As IRcp)
    ''' <summary>This delegate handles the evTcpReceiveStringEvent event.</summary>
    Public Delegate Sub evTcpReceiveStringEventHandler(Sender As ctlTcpRcp, ByRef sData As String, ByRef oRcp As IRcp)
    ''' <summary>This delegate handles the evTcpError event.</summary>
    Public Delegate Sub evTcpErrorEventHandler(Sender As ctlTcpRcp, sModule As String, sMsg As String, ByRef bProcessed As Boolean)

    ''' <summary>
    ''' The status text goes back through the ByRef string. DisplayConStatus uses it only when it is
    ''' non-empty.
    ''' </summary>
    Public Delegate Sub evGetRcpStatusEventHandler(Sender As ctlTcpRcp, ByRef sStatus As String)
    ''' <summary>
    ''' Same ByRef pattern: a subscriber writes the local protocol name, which Connect logs and
    ''' DisplayConStatus shows on the label.
    ''' </summary>
    Public Delegate Sub evGetRcpLocalProtocolEventHandler(Sender As ctlTcpRcp, ByRef s As String)
    Public Delegate Sub evGetRcpRemoteProtocolEventHandler(Sender As ctlTcpRcp, ByRef s As String)

    ''' <summary>
    ''' Raised from ConnectedHandler after m_sCloseInfo has been cleared.
    ''' </summary>
    Public Event evTcpConnected As evTcpConnectedEventHandler
    ''' <summary>
    ''' Raised only after the socket's Accept succeeded and m_bAccepting was set.
    ''' </summary>
    Public Event evTcpAccepted As evTcpAcceptedEventHandler
    ''' <summary>
    ''' Raised before ResetConnectionParams runs, so subscribers can still read Rcp, CloseInfo and
    ''' the received-data buffer.
    ''' </summary>
    Public Event evTcpClosed As evTcpClosedEventHandler
    Public Event evTcpSent As evTcpSentEventHandler
    ''' <summary>
    ''' Raised directly after evTcpSent for the same completion, adding the byte count.
    ''' </summary>
    Public Event evTcpSentX As evTcpSentXEventHandler
    Public Event evAesDecoderStatus As evAesDecoderStatusEventHandler
    ''' <summary>
    ''' Raised for every received chunk. A subscriber may set oRcp, which ReceiveHandler then passes
    ''' to RegisterRcpForThisSocket.
    ''' </summary>
    Public Event evTcpReceive As evTcpReceiveEventHandler
    Public Event evTcpReceiveString As evTcpReceiveStringEventHandler
    ''' <summary>
    ''' A subscriber that sets bProcessed to True stops ErrorHandler from showing its own error
    ''' message.
    ''' </summary>
    Public Event evTcpError As evTcpErrorEventHandler
    ''' <summary>
    ''' Result of the host name lookup for the local address of the connection.
    ''' </summary>
    Public Event evDnsResultLocal As evDnsResultLocalEventHandler
    ''' <summary>
    ''' Result of the host name lookup for the remote address of the connection.
    ''' </summary>
    Public Event evDnsResultRemote As evDnsResultRemoteEventHandler
    ''' <summary>
    ''' if this module and the user of this module rely on another high level protocol module,
    ''' then the status info can be picked up on a single place by handling this event.
    ''' </summary>
    Public Event evGetRcpStatus As evGetRcpStatusEventHandler
    ''' <summary>
    ''' if this module and the user of this module rely on another high level protocol module,
    ''' then the local protocol name can be picked up on a single place by handling this event.
    ''' </summary>
    Public Event evGetRcpLocalProtocol As evGetRcpLocalProtocolEventHandler
    ''' <summary>
    ''' if this module and the user of this module rely on another high level protocol module,
    ''' then the remote protocol name can be picked up on a single place by handling this event.
    ''' </summary>
    Public Event evGetRcpRemoteProtocol As evGetRcpRemoteProtocolEventHandler

#Region "Interface to TcpSock"

    ''' <summary>
    ''' Passes the key bytes to the socket. ResetConnectionParams calls the socket's ActivateAes
    ''' with Nothing at the end of every connection.
    ''' </summary>
    Public Function ActivateAes(abyAcryt As Byte()) As Boolean
        Return Me.ctlTcpSock1.ActivateAes(abyAcryt)
    End Function
    Public ReadOnly Property IsEncrypted As Boolean
        Get
            Return Me.ctlTcpSock1.IsEncrypted
        End Get
    End Property

#End Region

#Region "High level interface to received data"

    ''' <summary>
    ''' Index given once in Init. It prefixes every log line as "TCP[n]" and is shown on labIndex.
    ''' </summary>
    Private m_lIdx As Integer = 0
    ''' <summary>
    ''' Protocol module that owns this connection's data. While it is Nothing, received text is
    ''' collected in m_sbReceivedData and the listen timeout is active.
    ''' </summary>
    Private m_oRcp As IRcp = Nothing
    Private m_bEcho As Boolean = False
    ''' <summary>
    ''' Defaults to True and is set back to True by ResetConnectionParams, along with m_bEcho set
    ''' back to False.
    ''' </summary>
    Private m_bLogging As Boolean = True
    ''' <summary>
    ''' Used both ways: Send(String) encodes with it and ReceiveHandler decodes with it. Connect and
    ''' Accept replace it when they are given an encoder.
    ''' </summary>
    Private m_enc As System.Text.Encoding = AccVbLib.AccVbLib.AccVb_Encoding
    Private m_sbReceivedData As New System.Text.StringBuilder
    ''' <summary>
    ''' Timeout in seconds as handed to Listen. It is not used here as a deadline, only forwarded
    ''' with evConnectionRequest.
    ''' </summary>
    Private m_i64ListenTimeoutSec As Int64 = 0
    ''' <summary>
    ''' Absolute deadline in seconds from DAT_GetCurrentSecond, set by Accept; 0 means no deadline.
    ''' For example, 1000 plus a timeout of 30 gives 1030, and the timer disconnects once the
    ''' current second exceeds 1030.
    ''' </summary>
    Private m_i64ListenTimeout As Int64 = 0
    ''' <summary>
    ''' Last non-empty status text. DisplayConStatus keeps showing it until a newer non-empty status
    ''' replaces it.
    ''' </summary>
    Private m_sStatus As String = ""
    ''' <summary>
    ''' Nothing while a connection is open, since ConnectedHandler clears it. Set by ClosedHandler
    ''' or Disconnect.
    ''' </summary>
    Private m_sCloseInfo As String = Nothing
    ''' <summary>
    ''' Responsible for finding the appropriate RCP.
    ''' </summary>
    Private m_oRcpDispatcher As cRcpDispatcher
    ''' <summary>
    ''' Set by a successful Accept and consumed by the first ReceiveHandler call, which decides
    ''' whether a dispatcher is needed.
    ''' </summary>
    Private m_bAccepting As Boolean = False

    ''' <summary>
    ''' Sends the bytes unchanged, without logging and without using the string encoder.
    ''' </summary>
    Public Function Send(ByRef aby As Byte()) As Boolean
        Return Me.ctlTcpSock1.Send(aby)
    End Function
    Public Function Send(sData As String) As Boolean
        ' Len also returns 0 for Nothing, so both a null and an empty string are rejected with a
        ' logged error and False.
        If (Len(sData) = 0) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Send was called with empty string", cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
            Return False
        End If

        If (m_bLogging) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] --> " & AccVbLib.AccVbLib.AccVb_Escaping(sData), cLogMgr.LOG_ENTRY_TYPE.ET_OutboundInPacketData)
        End If

        ' For example, with a single-byte encoding "AB" becomes two bytes, which then go through
        ' the byte overload.
        Dim by() As Byte = m_enc.GetBytes(sData)
        Return Me.Send(by)
    End Function
    ''' <summary>
    ''' With bDontDisposeRcp set, the current protocol module is detached without being disposed, so
    ''' the caller can keep using it.
    ''' </summary>
    Public Sub Disconnect(Optional bDontDisposeRcp As Boolean = False)
        ' Set while the user of this TcpRcp closes the connection,
        ' protects against reentrant calls, eg. when the ClosedHandler is raised.
        Static s_bDisconnecting As Boolean = False

        ' s_bDisconnecting is a VB Static local, so it lives per instance of this control. A
        ' nested call while disconnecting returns at once.
        If (s_bDisconnecting) Then
            Return
        End If
        s_bDisconnecting = True

        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Disconnect", cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
        ' Released first, so a closed event that the socket raises while disconnecting cannot dispose it
        If (bDontDisposeRcp) Then m_oRcp = Nothing
        Me.ctlTcpSock1.Disconnect()

        ' Clears the dispatcher, AES key, buffer, Echo, Logging and the timeout. This happens
        ' after the socket disconnect, so any close handling raised meanwhile still sees the old
        ' values.
        ResetConnectionParams(bDontDisposeRcp)
        ' Set after the reset, so this text replaces any close info ClosedHandler stored during
        ' the socket disconnect.
        m_sCloseInfo = "disconnected by calling Disconnect"
        s_bDisconnecting = False
    End Sub
    Public Property Echo() As Boolean
        Get
            Return m_bEcho
        End Get
        Set(ByVal value As Boolean)
            ' When True, ReceiveHandler sends every received chunk straight back to the peer. The
            ' value is reset to False at the end of each connection.
            m_bEcho = value
        End Set
    End Property
    Public Property Logging() As Boolean
        Get
            Return m_bLogging
        End Get
        Set(ByVal value As Boolean)
            m_bLogging = value
        End Set
    End Property
    Public Property StringEncoder() As System.Text.Encoding
        Get
            Return m_enc
        End Get
        Set(ByVal value As System.Text.Encoding)
            ' Assigning Nothing is ignored, so m_enc is never null.
            If (value IsNot Nothing) Then
                m_enc = value
            End If
        End Set
    End Property
    Public ReadOnly Property Rcp() As IRcp
        Get
            Return m_oRcp
        End Get
    End Property
    Public ReadOnly Property RcpDispatcher() As cRcpDispatcher
        Get
            Return m_oRcpDispatcher
        End Get
    End Property

    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' Reports False when the socket control is absent instead of failing.
            If (Not Me.ctlTcpSock1 Is Nothing) Then
                Return Me.ctlTcpSock1.IsConnected
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsTcpSvr As Boolean
        Get
            If (Me.ctlTcpSock1 Is Nothing) Then
                Return False
            End If

            Return Me.ctlTcpSock1.IsTcpSvr
        End Get
    End Property

    Public ReadOnly Property Status() As String
        Get
            ' Combines the socket label text with this control's label, separated by " - ".
            Return Me.ctlTcpSock1.labStatus.Text & " - " & labStatus.Text
        End Get
    End Property
    Public ReadOnly Property RemoteIP() As String
        Get
            ' Any exception, for example when there is no remote endpoint, is logged and gives "".
            Try
                Return Me.ctlTcpSock1.RemoteCep.Address.ToString
            Catch ex As Exception
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & index & "]: Could not evaluate RemoteIP:" & ex.Message, AccVbLib.cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property RemotePort() As Integer
        Get
            Try
                ' Any exception reading the endpoint is logged and gives 0.
                Return Me.ctlTcpSock1.RemoteCep.Port
            Catch ex As Exception
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & index & "]: Could not evaluate RemotePort:" & ex.Message, AccVbLib.cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
                Return 0
            End Try
        End Get
    End Property
    Public ReadOnly Property RemoteHost As String
        Get
            Return Me.ctlTcpSock1.RemoteHostName
        End Get
    End Property
    Public ReadOnly Property RemoteHostNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return Me.ctlTcpSock1.RemoteHostNameStatus
        End Get
    End Property
    Public ReadOnly Property LocalIP() As String
        Get
            Try
                ' Logs and returns "" when the local endpoint cannot be read.
                Return Me.ctlTcpSock1.LocalCep.Address.ToString
            Catch ex As Exception
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "LocalIP:" & ex.Message, AccVbLib.cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
                Return ""
            End Try
        End Get
    End Property
    Public ReadOnly Property LocalPort() As Integer
        Get
            Try
                ' Logs and returns 0 when the local endpoint cannot be read.
                Return Me.ctlTcpSock1.LocalCep.Port
            Catch ex As Exception
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TelveRen.TcpRcp.LocalPort: " & ex.Message, AccVbLib.cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
                Return 0
            End Try
        End Get
    End Property
    Public ReadOnly Property LocalHost As String
        Get
            Return Me.ctlTcpSock1.LocalHostName
        End Get
    End Property
    Public ReadOnly Property LocalHostNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return Me.ctlTcpSock1.LocalHostNameStatus
        End Get
    End Property

    ''' <summary>
    ''' Text describing why the last connection ended. It is Nothing while connected.
    ''' </summary>
    Public ReadOnly Property CloseInfo As String
        Get
            Return m_sCloseInfo
        End Get
    End Property
    ''' <summary>
    ''' Holds only text received while no protocol module was attached. ResetConnectionParams clears
    ''' it.
    ''' </summary>
    Public Function ReceivedStringsUntilNow() As String
        Return m_sbReceivedData.ToString
    End Function
    ''' <summary>
    ''' The high level protocol modules call this method in order to get permission for processing
    ''' the received data instead of Dispatcher.
    ''' </summary>
    Public Function RegisterRcpForThisSocket(oRcp As IRcp, Optional bForceRegistering As Boolean = False) As Boolean
        ' The result is True only when the module was actually attached here.
        Dim bRet As Boolean = False
        Dim sRemoteProtocol As String = ""

        ' ReceiveHandler calls this with whatever evTcpReceive returned, so a Nothing module
        ' simply means no handler claimed the data.
        If (oRcp Is Nothing) Then
            Return bRet
        End If

        ' A module is accepted while a dispatcher is still running, which means no module owns the
        ' connection yet, or when the caller forces it. A forced call replaces any module already
        ' attached.
        If (Me.m_oRcpDispatcher IsNot Nothing OrElse bForceRegistering) Then
            m_oRcp = oRcp
            bRet = True

            ' Dispatcher should be disposed cause APP handle the open connection
            If (Me.m_oRcpDispatcher IsNot Nothing) Then
                ' The dispatcher is told which module took over, then dropped. This stops
                ' DisplayConStatus from showing "Dispatcher" and the unknown-data text.
                Me.m_oRcpDispatcher.Dispose(m_oRcp)
                Me.m_oRcpDispatcher = Nothing
            End If
            ' Asks subscribers for the remote protocol name, used only in the log line below.
            RaiseEvent evGetRcpRemoteProtocol(Me, sRemoteProtocol)
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & m_oRcp.Protocol & "' will handle data from " & sRemoteProtocol & "(" & Me.RemoteIP & ").", cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
        Else
            ' Reached when there is no dispatcher and no forcing. Re-registering the module
            ' already attached returns False without logging.
            If (m_oRcp Is Nothing) Then
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & oRcp.Protocol & "' would like to handle data from this connection, but connection was terminated already.", cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
            Else
                If (m_oRcp IsNot oRcp) Then
                    AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Dispatcher: Protocol module '" & oRcp.Protocol & "' would like to handle data from this connection, but protocol module '" & m_oRcp.Protocol & "' is already attached to this connection.", cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
                End If
            End If
        End If

        Return bRet
    End Function

#End Region

#Region "Init, connect and listen"
    Public ReadOnly Property index() As Integer
        Get
            Return m_lIdx
        End Get
    End Property

    ''' <summary>
    ''' Must run once before use, because the socket's event handlers are only wired here.
    ''' </summary>
    Friend Sub Init(ByVal iIndex As Integer)
        ' Per-instance Static local. A second call reports an application error and changes
        ' nothing.
        Static s_bInitialized As Boolean = False

        If (s_bInitialized) Then
            AccVbLib.AccVbLib.AccVb_AppError("TCP", "Multiple call of Sub 'Init' is not allowed!")
            Return
        End If
        s_bInitialized = True

        m_lIdx = iIndex

        Me.labIndex.Text = iIndex & ":"
        Me.labStatus.Text = ""

        AddHandler Me.ctlTcpSock1.evTcpRequest, AddressOf RequestHandler
        AddHandler Me.ctlTcpSock1.evTcpConnected, AddressOf ConnectedHandler
        AddHandler Me.ctlTcpSock1.evTcpClosed, AddressOf ClosedHandler
        AddHandler Me.ctlTcpSock1.evTcpSendComplete, AddressOf SentHandler
        AddHandler Me.ctlTcpSock1.evTcpDataArrival, AddressOf ReceiveHandler
        AddHandler Me.ctlTcpSock1.evAesDecoderStatus, AddressOf Me.AesDecoderStatusHandler
        AddHandler Me.ctlTcpSock1.evTcpWarning, AddressOf WarningHandler
        AddHandler Me.ctlTcpSock1.evTcpError, AddressOf ErrorHandler
    End Sub
    ''' <summary>
    ''' Disposes the protocol module before unhooking the socket events, so the module is released
    ''' even when no close event comes.
    ''' </summary>
    Private Sub Me_evDispose(ByVal bDisposing As Boolean) Handles Me.evDispose
        AccVbLib.cObjectMgr.DisposeObj(m_oRcp)

        RemoveHandler Me.ctlTcpSock1.evTcpRequest, AddressOf RequestHandler
        RemoveHandler Me.ctlTcpSock1.evTcpConnected, AddressOf ConnectedHandler
        RemoveHandler Me.ctlTcpSock1.evTcpClosed, AddressOf ClosedHandler
        RemoveHandler Me.ctlTcpSock1.evTcpSendComplete, AddressOf SentHandler
        RemoveHandler Me.ctlTcpSock1.evTcpDataArrival, AddressOf ReceiveHandler
        RemoveHandler Me.ctlTcpSock1.evAesDecoderStatus, AddressOf Me.AesDecoderStatusHandler
        RemoveHandler Me.ctlTcpSock1.evTcpWarning, AddressOf WarningHandler
        RemoveHandler Me.ctlTcpSock1.evTcpError, AddressOf ErrorHandler
    End Sub

#End Region

    ''' <summary>
    ''' Forwards the socket's busy flag. The timer also uses it to decide whether to unsubscribe.
    ''' </summary>
    Friend Function IsBusy() As Boolean
        Return Me.ctlTcpSock1.IsBusy()
    End Function

    ''' <summary>
    ''' Outgoing connection. The module is bound with Init(Me) before connecting, so it can already
    ''' be reached through Rcp when the socket's connected event arrives.
    ''' </summary>
    Friend Function Connect(oRcp As IRcp, sIpAddress As String, sTcpPort As String, Optional StringEncoder As System.Text.Encoding = Nothing, Optional bNoDelay As Boolean = True) As Boolean
        Dim sLocalProtocol As String = ""

        m_sStatus = "Connecting..."
        m_oRcp = oRcp
        If (m_oRcp IsNot Nothing) Then
            m_oRcp.Init(Me)
        End If

        If (StringEncoder IsNot Nothing) Then
            Me.m_enc = StringEncoder
        End If

        ' Only the subscriber-supplied local protocol name goes into the log line. An empty string
        ' is allowed.
        RaiseEvent evGetRcpLocalProtocol(Me, sLocalProtocol)
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Connect " & sLocalProtocol & " -> " & sIpAddress & ":" & sTcpPort, cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
        ' The 100 ms subscription drives Me_evTimer, which refreshes the status label and enforces
        ' the listen timeout.
        AccVbLib.AccVbLib.TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TMT_100ms, True)
        ' The result is only the socket's Connect result. Completion is reported later through
        ' ConnectedHandler.
        Return Me.ctlTcpSock1.Connect(sIpAddress, sTcpPort, bNoDelay)
    End Function
    ''' <summary>
    ''' The host see a TCP connection on a listening socket.
    ''' </summary>
    ''' <param name="sbc">The new established connection is represented by a socket buffer/connection structure.</param>
    Public Event evConnectionRequest(sender As ctlTcpRcp, sbc As TelveRen.ctlTcpSock.cSockBufCep, i64ListenTimeoutSec As Int64)
    ''' <summary>
    ''' A subscriber sets bOk to False to refuse the caller. RequestHandler then disposes the
    ''' connection instead of raising evConnectionRequest.
    ''' </summary>
    Public Event evCheckIpAddress(sender As ctlTcpRcp, cep As IPEndPoint, ByRef bOk As Boolean)
    ''' <summary>
    ''' Subscribers fill the list with candidate protocol modules, which make up the dispatcher for
    ''' an accepted connection.
    ''' </summary>
    Public Event evAddRcpModules(sender As ctlTcpRcp, ByVal lstRcp As List(Of IRcp))
    ''' <summary>
    ''' Puts this control's socket into listening mode. The timeout is not applied here but handed
    ''' to evConnectionRequest, so the control that accepts can use it.
    ''' </summary>
    Friend Function Listen(sTcpPort As String,
                           Optional sHostNameOrAddress As String = "",
                           Optional bNoDelay As Boolean = True,
                           Optional ByVal i64ListenTimeoutSec As Int64 = 0) As Boolean
        m_sStatus = "Listening..."
        AccVbLib.AccVbLib.TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TMT_100ms, True)

        m_i64ListenTimeoutSec = i64ListenTimeoutSec

        If (Me.ctlTcpSock1.Listen(sTcpPort, sHostNameOrAddress, bNoDelay)) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Listen on port " & sTcpPort &
                             ", IP address from TCP/IP socket: " & Me.ctlTcpSock1.LocalCep.Address.ToString &
                             If(Me.ctlTcpSock1.LocalCepError Is Nothing, "", " " & Me.ctlTcpSock1.LocalCepError) &
                             ", windows host name: " & My.Computer.Name, cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
            Return True
        End If

        ' Failure goes through the same path as socket errors, so a subscriber of evTcpError can
        ' suppress the message.
        ErrorHandler(Me, "Listen failed on Port " & sTcpPort)
        Return False
    End Function
    ''' <summary>
    ''' Takes over a connection request that arrived on the listening control numbered
    ''' lIndexOfListenCon. Timeout, encoder and the later dispatcher decision all belong to this
    ''' instance.
    ''' </summary>
    Friend Function Accept(ByVal lIndexOfListenCon As Integer, sbc As TelveRen.ctlTcpSock.cSockBufCep, Optional StringEncoder As System.Text.Encoding = Nothing, Optional ByVal i64ListenTimeoutSec As Int64 = 0) As Boolean
        AccVbLib.AccVbLib.TimerMgr.Subscribe(Me, frmTimerMgr.TIMER_TYPE.TMT_100ms, True)

        ' A timeout of 0 leaves m_i64ListenTimeout untouched. After a reset it is 0, meaning no
        ' deadline.
        If (i64ListenTimeoutSec <> 0) Then
            m_i64ListenTimeout = AccVbLib.DateAndTimeLib.DAT_GetCurrentSecond() + i64ListenTimeoutSec
        End If

        If (StringEncoder IsNot Nothing) Then
            Me.m_enc = StringEncoder
        End If

        If (Me.ctlTcpSock1.Accept(sbc)) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Accept connection from " & Me.RemoteIP & ":" & RemotePort & " -> " & Dns.GetHostName & "(" & LocalIP & ":" & LocalPort & ") from listening socket TCP[" & lIndexOfListenCon & "]", cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)

            ' Set after the socket accepted, so only data on a successfully accepted connection
            ' triggers dispatcher setup.
            m_bAccepting = True
            RaiseEvent evTcpAccepted(Me)
            Return True
        End If

        ErrorHandler(Me, "Accept failed")
        Return False
    End Function

    ''' <summary>
    ''' Runs on the listening control for each incoming request. Accepting is left to the handler of
    ''' evConnectionRequest.
    ''' </summary>
    Private Sub RequestHandler(sender As Object, sbc As ctlTcpSock.cSockBufCep)
        ' Statuses above AS_Working make it return before the Try block, so
        ' PrepareForNextConnectionRequest in the Finally does not run for this request.
        If (AccVbLib.AccVbLib.AccVb_AppStatus > AccVbLib.AccVbLib.APPSTATUS.AS_Working) Then
            Return
        End If

        Try
            Dim bOk As Boolean
            Try
                ' Reading the remote endpoint comes before bOk is set, so the Catch below can tell
                ' a failed address lookup from a later failure.
                Dim cep As IPEndPoint = CType(sbc.Socket.RemoteEndPoint, System.Net.IPEndPoint)

                bOk = True

                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].RequestHandler - Check connection request from " & cep.ToString, cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
                RaiseEvent evCheckIpAddress(Me, cep, bOk)

                If (bOk) Then
                    RaiseEvent evConnectionRequest(Me, sbc, m_i64ListenTimeoutSec)
                Else
                    AccVbLib.cObjectMgr.DisposeObj(sbc)
                End If
            Catch ex As Exception
                ' If the caller's address cannot be read, a warning is shown, no event is
                ' raised and the connection is disposed.
                If Not bOk Then AccVbLib.cObjectMgr.DisposeObj(sbc)
                AccVbLib.AccVbLib.AccVb_Msg(Me, AccVbLib.AccVbLib.MSGLEVEL.ML_Warning, "Annahme von TCP Verbindungen", "IP-Adresse des Anrufers konnte nicht ermittelt werden." & vbLf, "", Nothing, ex.ToString, "TcpErrAcceptFailed_NoIpaAvailable", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.MAS_OK_Cancel__Ok, True, True)
            End Try
        Finally
            ' The socket is prepared for the next connection request in any case
            Me.ctlTcpSock1.PrepareForNextConnectionRequest()
        End Try
    End Sub
    ''' <summary>
    ''' The socket calls this when an outgoing connection is established.
    ''' </summary>
    Private Sub ConnectedHandler(sender As Object)
        Dim bHandled As Boolean = False

        m_sCloseInfo = Nothing
        RaiseEvent evTcpConnected(Me, bHandled)
        If (Not bHandled) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Connected to " & Me.ctlTcpSock1.RemoteCep.ToString &
                             If(Me.ctlTcpSock1.RemoteCepError Is Nothing, "", " " & Me.ctlTcpSock1.RemoteCepError),
                             cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
        End If
    End Sub
    ''' <summary>
    ''' The socket's send-complete event is split into two events. A subscriber picks the one with
    ''' or without the byte count.
    ''' </summary>
    Private Sub SentHandler(sender As Object, ByVal iCnt As Integer)
        RaiseEvent evTcpSent(Me)
        RaiseEvent evTcpSentX(Me, iCnt)
    End Sub
    Private Sub AesDecoderStatusHandler(sender As ctlTcpSock,
                                        ByVal iAesPacketsDecoded As Integer,
                                        ByVal iAesBytesDecoded As Integer,
                                        ByVal iAesBytesWaiting As Integer,
                                        ByVal iAesNextPacketLength As Integer)

        ' The message is built only when AES status logging is enabled. The event below is raised
        ' either way.
        If (AccVbLib.AccVbLib.LogMgr.IsLogEntryTypeEnabled(cLogMgr.LOG_ENTRY_TYPE.ET_AesDecodingStatus)) Then
            Dim sb As New System.Text.StringBuilder

            ' For example, 32 decoded bytes from 2 packets with 5 waiting and a next length of 16
            ' give "32 bytes decrypted from 2 AES packets, 5 unencrypted bytes are waiting for
            ' next IP packets, because 16 is the length of next AES packet".
            If (iAesBytesDecoded <> 0) Then
                sb.Append(iAesBytesDecoded & " bytes decrypted from " & iAesPacketsDecoded & " AES packets")
            End If
            If (iAesBytesWaiting <> 0 OrElse iAesNextPacketLength <> 0) Then
                If (sb.Length <> 0) Then
                    sb.Append(", ")
                End If
                sb.Append(iAesBytesWaiting & " unencrypted bytes are waiting for next IP packets, because " & iAesNextPacketLength & " is the length of next AES packet")
            End If

            ' All four counters being zero is logged as a programming error rather than as AES
            ' status.
            If (sb.Length = 0) Then
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].AesDecoderStatusHandler: Event without any relevant data", cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
            Else
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].AES " & sb.ToString, cLogMgr.LOG_ENTRY_TYPE.ET_AesDecodingStatus)
            End If
        End If

        RaiseEvent evAesDecoderStatus(Me, Me.m_lIdx, iAesPacketsDecoded, iAesBytesDecoded, iAesBytesWaiting, iAesNextPacketLength)
    End Sub
    ''' <summary>
    ''' Order per chunk: dispatcher setup, echo, evTcpReceive, buffering, logging,
    ''' evTcpReceiveString, then module registration.
    ''' </summary>
    Private Sub ReceiveHandler(ByVal sender As Object, ByVal aby() As Byte)
        ' During shutdown or other states above AS_Working, received data is dropped without
        ' events.
        If (AccVbLib.AccVbLib.AccVb_AppStatus > AccVbLib.AccVbLib.APPSTATUS.AS_Working) Then
            Return
        End If

        If (m_bAccepting) Then
            m_bAccepting = False

            ' A dispatcher is created only for accepted connections that arrive without a module.
            ' Outgoing connections from Connect never get one.
            If (m_oRcp Is Nothing) Then
                Dim lstRcp As List(Of IRcp) = New List(Of IRcp)
                RaiseEvent evAddRcpModules(Me, lstRcp)
                m_oRcpDispatcher = New cRcpDispatcher(Me, lstRcp)
            End If
        End If

        ' The echo goes out before any subscriber sees the data.
        If (m_bEcho) Then
            Me.ctlTcpSock1.Send(aby)
        End If

        Dim oRcp As IRcp = Nothing
        RaiseEvent evTcpReceive(Me, aby, oRcp)

        ' Every chunk is decoded on its own with m_enc, and the text is used for the buffer, the
        ' log and evTcpReceiveString.
        Dim s As String = m_enc.GetString(aby)
        ' Text is kept only while no module owns the connection. The dispatcher status display
        ' reads it from there.
        If (m_oRcp Is Nothing) Then
            m_sbReceivedData.Append(s)
        End If

        If (m_bLogging) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] <-- " & AccVbLib.AccVbLib.AccVb_Escaping(s), cLogMgr.LOG_ENTRY_TYPE.ET_OutboundInPacketData)
        End If

        ' The same oRcp variable is passed, so a module chosen in evTcpReceive can still be
        ' replaced here before registration.
        RaiseEvent evTcpReceiveString(Me, s, oRcp)

        ' Registration works only while the dispatcher exists or no module was attached. Otherwise
        ' the call just logs or does nothing.
        RegisterRcpForThisSocket(oRcp)
    End Sub
    ''' <summary>
    ''' The socket calls this for any close. Its info is kept in CloseInfo for later queries.
    ''' </summary>
    Private Sub ClosedHandler(ByVal sender As Object, ByRef sCloseInfo As String)
        m_sCloseInfo = sCloseInfo

        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "] was closed " & sCloseInfo, cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
        RaiseEvent evTcpClosed(Me)

        ' False lets the reset dispose the module on server-side sockets, unless Disconnect
        ' already set m_oRcp to Nothing.
        ResetConnectionParams(False)
    End Sub
    ''' <summary>
    ''' Warnings are only logged. No event or message box follows.
    ''' </summary>
    Private Sub WarningHandler(ByVal sender As Object, ByVal sMsg As String)
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Warning " & sMsg, cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
    End Sub
    ''' <summary>
    ''' Serves both socket errors and this control's own Listen and Accept failures.
    ''' </summary>
    Private Sub ErrorHandler(ByVal sender As Object, ByVal sMsg As String)
        Dim bProcessed As Boolean = False
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].Error " & sMsg, cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)

        RaiseEvent evTcpError(Me, "TCP[" & m_lIdx & "]", sMsg, bProcessed)
        If (Not bProcessed) Then
            AccVbLib.AccVbLib.AccVb_Msg(Me, AccVbLib.AccVbLib.MSGLEVEL.ML_Error, "TCP[" & m_lIdx & "]", sMsg, "?", Nothing, "", "TcpErrHandler", AccVbLib.AccVbLib.MSG_ACCEPTSTAT.MAS_OK_Cancel__Ok, True, True)
        End If
    End Sub
    ''' <summary>
    ''' Only valid host names are logged, but every status is forwarded. The ByRef arguments carry
    ''' changes made by subscribers back to the socket's raise.
    ''' </summary>
    Private Sub ctlTcpSock1_evDnsResultLocal(sender As ctlDnsHostName, eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles ctlTcpSock1.evDnsResultLocal
        If (eDnsStatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].LocalHostName(" & sIpa & ") = '" & sDnsName & "'", cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
        End If

        RaiseEvent evDnsResultLocal(sender, eDnsStatus, sIpa, sDnsName)
    End Sub
    ''' <summary>
    ''' Remote counterpart of the local handler: every status is forwarded, only a valid name is
    ''' logged.
    ''' </summary>
    Private Sub ctlTcpSock1_evDnsResultRemote(sender As ctlDnsHostName, eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles ctlTcpSock1.evDnsResultRemote
        If (eDnsStatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "].RemoteHostName(" & sIpa & ") = '" & sDnsName & "'", cLogMgr.LOG_ENTRY_TYPE.ET_OutboundSmallControl)
        End If

        RaiseEvent evDnsResultRemote(sender, eDnsStatus, sIpa, sDnsName)
    End Sub

    ''' <summary>
    ''' Maximum length of the escaped unknown-data text shown on the label while the dispatcher
    ''' runs.
    ''' </summary>
    Private Const cnstMaxLenReceivedDataInStatus As Integer = 100

#Region "Display events and status on label"
    Private Sub labStatus_Click(sender As Object, e As System.EventArgs) Handles labStatus.Click
        ' Shows the full label text, which can be longer than the visible label, in a separate
        ' text display.
        AccVbLib.AccVbLib.AccVb_TextDisplay(labStatus.Text, "RCP status for TCP[" & m_lIdx & "]", 10, -36, 500, 100, True, 0D)
    End Sub
    ''' <summary>
    ''' Runs every 100 ms after Connect, Listen or Accept subscribed.
    ''' </summary>
    Private Sub Me_evTimer(ByRef eTimerType As AccVbLib.frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) Handles Me.evTimer
        ' A socket in error state is closed through the socket itself, not through Disconnect, so
        ' the close info "disconnected by calling Disconnect" is not set here.
        If (Me.ctlTcpSock1.Status = ctlTcpSock.TCP_SOCKET_STATUS.TSS_ERROR) Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "]: Disconnect cause socket is in error status '" & Me.ctlTcpSock1.labStatus.Text & "'", cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
            Me.ctlTcpSock1.Disconnect()
        End If

        DisplayConStatus()

        ' The listen timeout applies only while no module owns the connection. Registering a
        ' module stops it.
        If (Me.m_oRcp Is Nothing) Then
            If (m_i64ListenTimeout <> 0) Then
                If (AccVbLib.DateAndTimeLib.DAT_GetCurrentSecond() > m_i64ListenTimeout) Then
                    AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "TCP[" & m_lIdx & "]: Disconnect cause ListenTimeout", cLogMgr.LOG_ENTRY_TYPE.ET_ProgrammingError)
                    Disconnect()
                End If
            End If
        End If

        If (Not Me.ctlTcpSock1.IsBusy) Then
            AccVbLib.AccVbLib.TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TMT_10ms)
        End If
    End Sub

    ''' <summary>
    ''' The Static locals keep the last non-empty protocol names and transfer arrow per instance, so
    ''' the label keeps them when a later tick gets empty strings.
    ''' </summary>
    Private Sub DisplayConStatus()
        Static s_sLocalProtocol As String = ""
        Static s_sRemoteProtocol As String = ""
        Static s_sTransmissionInfo As String = ""

        Dim sOutput As String
        Dim bSendIsBusy As Boolean
        Dim sSendIsBusy As String
        Dim sTransmissionInfo As String
        Dim sStatusInfoInConFrame As String
        Dim sLocalProtocol As String
        Dim sRemoteProtocol As String

        sLocalProtocol = ""
        sStatusInfoInConFrame = ""
        sRemoteProtocol = ""

        RaiseEvent evGetRcpStatus(Me, sStatusInfoInConFrame)
        RaiseEvent evGetRcpLocalProtocol(Me, sLocalProtocol)
        RaiseEvent evGetRcpRemoteProtocol(Me, sRemoteProtocol)

        ' While the dispatcher runs, the local name becomes "Dispatcher" and the status is the
        ' start of the unknown received text. For example, 150 escaped characters are cut to the
        ' first 100.
        If (Me.m_oRcpDispatcher IsNot Nothing) Then
            sLocalProtocol = "Dispatcher"

            sStatusInfoInConFrame = AccVbLib.AccVbLib.AccVb_Escaping(m_sbReceivedData.ToString)
            If (sStatusInfoInConFrame.Length > cnstMaxLenReceivedDataInStatus) Then
                sStatusInfoInConFrame = sStatusInfoInConFrame.Substring(0, cnstMaxLenReceivedDataInStatus)
            End If
            sStatusInfoInConFrame = "Unknown data received: " & sStatusInfoInConFrame
        End If

        If (Me.m_oRcp Is Nothing) Then
            If (m_i64ListenTimeout <> 0) Then
                ' For example, a deadline of 1030 at second 1023 shows "ListenTimeout in 7 s". At
                ' exactly 0 only "ListenTimeout" is appended, and negative values add nothing.
                Dim iRemaining As Int64 = Me.m_i64ListenTimeout - AccVbLib.DateAndTimeLib.DAT_GetCurrentSecond()
                If (iRemaining > 0) Then
                    If (Len(sStatusInfoInConFrame) <> 0) Then
                        sStatusInfoInConFrame &= " "
                    End If
                    sStatusInfoInConFrame &= "ListenTimeout in " & iRemaining & " s"
                ElseIf (iRemaining = 0) Then
                    sStatusInfoInConFrame &= "ListenTimeout"
                End If
            End If
        End If

        sTransmissionInfo = ""
        bSendIsBusy = Me.ctlTcpSock1.IsBusy
        ' The arrow shows only while a send is busy: " -->" for a client and " <--" for a server.
        ' A "§" is inserted when AES is active, as in " <-§- ".
        If (bSendIsBusy) Then
            sSendIsBusy = If(IsEncrypted, "§", "")
            sTransmissionInfo = " -" & sSendIsBusy & "-> "
            If (ctlTcpSock1.IsTcpSvr) Then
                sTransmissionInfo = " <-" & sSendIsBusy & "- "
            End If
        End If

        ' Len returns an Integer, and VB converts any non-zero value to True, so these tests mean
        ' "not empty".
        If (Len(sStatusInfoInConFrame)) Then
            m_sStatus = sStatusInfoInConFrame
        End If
        If (Len(sLocalProtocol)) Then
            s_sLocalProtocol = sLocalProtocol
        End If
        If (Len(sRemoteProtocol)) Then
            s_sRemoteProtocol = sRemoteProtocol
        End If
        If (Len(sTransmissionInfo)) Then
            s_sTransmissionInfo = sTransmissionInfo
        End If

        sOutput = ""
        ' Without a local protocol name, the label shows only the status. With one but no remote
        ' name, "?" is stored as the remote name.
        If (Len(s_sLocalProtocol)) Then
            If (Len(s_sRemoteProtocol) = 0) Then
                s_sRemoteProtocol = "?"
            End If
            sOutput = s_sLocalProtocol & s_sTransmissionInfo & s_sRemoteProtocol & ":    "
        End If

        Me.labStatus.Text = sOutput & m_sStatus
    End Sub
    ''' <summary>
    ''' Clears per-connection state after a close or Disconnect. bDontDisposeRcp keeps the module
    ''' alive for the caller.
    ''' </summary>
    Private Sub ResetConnectionParams(bDontDisposeRcp As Boolean)
        ' The dispatcher is disposed with Nothing, meaning no module took over the connection.
        If (Not m_oRcpDispatcher Is Nothing) Then
            m_oRcpDispatcher.Dispose(Nothing)
            m_oRcpDispatcher = Nothing
        End If

        m_bAccepting = False
        ' The module is disposed only for server-side sockets. In every case the reference is
        ' dropped below.
        If (Me.ctlTcpSock1.IsTcpSvr) Then
            If (Not Me.m_oRcp Is Nothing) Then
                If (Not bDontDisposeRcp) Then
                    Me.m_oRcp.Dispose()
                End If
            End If
        End If

        ' Clears the AES key so the next connection on this control starts unencrypted.
        Me.ctlTcpSock1.ActivateAes(Nothing)
        m_sbReceivedData.Clear()
        m_oRcp = Nothing
        m_bEcho = False
        m_bLogging = True
        ' 0 turns the deadline off until the next Accept with a non-zero timeout.
        m_i64ListenTimeout = 0

    End Sub
#End Region

End Class
