Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports AccVbLib.cObjectMgr
Imports AccVbLib.DateAndTimeLib
Imports System.Net.Sockets
Imports System.Net
Imports System.Text

''' <summary>
''' Wraps one TCP connection or one listening socket in a user control that also shows the state,
''' the direction, the addresses and the host names. Socket callbacks run on threads of the
''' asynchronous socket model and never touch the UI or raise public events themselves. They post
''' the work with BeginInvoke to the private handlers, which run on the control's thread and first
''' check that their connection still exists and is not being torn down.
''' </summary>
Public Class ctlTcpSock

    Public Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

#Region "Public definitions"
    ''' <summary>
    ''' Every state change goes through StatusHandler, which stores the value and updates the status
    ''' box, the labels and the events. SentHandler and ReceiveHandler treat the states from
    ''' ACCEPTED to SENT as an open connection.
    ''' </summary>
    Public Enum TCP_SOCKET_STATUS
        TSS_IDLE = 0
        TSS_LISTENING
        TSS_ACCEPTED
        TSS_CONNECTING
        TSS_CONNECTED
        TSS_RECEIVED
        TSS_SENDING
        TSS_SENT
        TSS_DISCONNECTING
        TSS_DISCONNECTED_BY_MYSELF
        TSS_DISCONNECTED_BY_REMOTE_HOST
        TSS_ERROR
    End Enum

    ''' <summary>
    ''' Records which path noticed the end of a connection. StatusHandler drops the first four
    ''' characters and turns underscores into spaces, so TDD_0_bytes_received is shown as "0 bytes
    ''' received" in the close text.
    ''' </summary>
    Public Enum TCP_DISCONNECT_DETECTION
        TDD_nothing
        TDD_disconnect_handler
        TDD_0_bytes_received
        TDD_error_10053
        TDD_error_10054
    End Enum
#End Region

#Region "Private definitions"
    ''' <summary>
    ''' Tells BeginReceiveHandler who asked for the next receive; the value only appears in its
    ''' error messages.
    ''' </summary>
    Private Enum BeginReceiveCaller As Integer
        BRC_ReceiveCallback
        BRC_StatusHandler_ACCEPTED
        BRC_StatusHandler_CONNECTED
    End Enum
#End Region

#Region "Class cSockBufCep"
    ''' <summary>
    ''' Bundles a socket with its receive buffer and endpoint, so that one object can be passed as
    ''' the state of every asynchronous call. The callbacks compare that object's socket against the
    ''' current connection.
    ''' </summary>
    Public Class cSockBufCep
        Inherits cAccVbClass
        Public Socket As Socket
        ''' <summary>
        ''' In VB the number is the upper index, so the buffer holds 65537 bytes and
        ''' BeginReceiveHandler asks for up to that many per receive. Only one receive is
        ''' outstanding at a time, which lets every receive reuse this buffer.
        ''' </summary>
        Public Buffer(65536) As Byte
        ''' <summary>
        ''' For a listener and for the sockets it accepts, this is the listening endpoint; for a
        ''' client it is the target endpoint. LocalCep and RemoteCep fall back to it, depending on
        ''' bTcpSvr.
        ''' </summary>
        Public Cep As IPEndPoint = New IPEndPoint(0, 0)
        ''' <summary>
        ''' True for the listener and copied to every socket it accepts, so accepted connections
        ''' also report the server role.
        ''' </summary>
        Public bTcpSvr As Boolean = False
        ''' <summary>
        ''' Set by Disconnect and during disposal. While it is set, the posted handlers drop queued
        ''' data, and the 0-byte and disconnect callbacks report a close by this side rather than by
        ''' the peer.
        ''' </summary>
        Public bDisconnecting As Boolean = False

        ''' <summary>
        ''' Closes the socket while bDisconnecting is raised, so callbacks that fire during the
        ''' close see the teardown. Shutdown is only tried on a connected socket because it throws
        ''' on one that is not; any exception goes to the application error log instead of escaping
        ''' the dispose.
        ''' </summary>
        Private Sub Me_evDispose() Handles MyBase.evDispose
            Try
                If Socket IsNot Nothing Then
                    bDisconnecting = True

                    If Socket.Connected Then
                        Socket.Shutdown(SocketShutdown.Both)
                    End If

                    Socket.Close()
                    Socket.Dispose()
                    Socket = Nothing

                    bDisconnecting = False
                End If

                Buffer = Nothing
                Cep = Nothing
            Catch ex As Exception
                AccVb_AppError("SockBufCep.Dispose", ex.ToString)
            End Try
        End Sub
    End Class
#End Region

#Region "Private declarations"
    ''' <summary>
    ''' Applied as the system receive and send buffer sizes of every socket created or accepted
    ''' here.
    ''' </summary>
    Private Const RECEIVE_BUFSIZE = 65536
    Private Const SEND_BUFSIZE = 65536
    ''' <summary>
    ''' Number of pending connections the operating system may queue before a BeginAccept picks one
    ''' up.
    ''' </summary>
    Private Const LISTEN_BACKLOG = 10
    ''' <summary>
    ''' Longest time Disconnect waits for sends still in flight before it starts the disconnect.
    ''' </summary>
    Private Const DISCONNECT_SENDWAIT_MS = 5000
    ''' <summary>
    ''' The single connection or listener this control owns; it is replaced only after ResetSocket
    ''' has disposed the previous one. Callbacks compare its Socket with their own to ignore results
    ''' that belong to an older socket.
    ''' </summary>
    Private m_sbc As cSockBufCep = Nothing
    Private m_eStatus As TCP_SOCKET_STATUS = TCP_SOCKET_STATUS.TSS_IDLE

    ''' <summary>
    ''' ResetSocket zeroes these counters and the timestamps below, so they describe the current
    ''' connection; the status report in labStatus_Click reads them.
    ''' </summary>
    Private m_i64SndBytes As Long = 0 ' gesendete Anzahl Bytes
    Private m_i64RcvBytes As Long = 0 ' empfangene Anzahl Bytes
    Private m_i64SndPackets As Long = 0 ' gesendete Anzahl Sendepakete
    Private m_i64RcvPackets As Long = 0 ' empfangene Anzahl Empfangspakete

    ''' <summary>
    ''' Ticks of Now; zero means "not yet". The report therefore skips zero values, and each
    ''' first-byte value is set only once per connection.
    ''' </summary>
    Private m_i64FirstByteSent As Long = 0 ' Time of send of first byte
    Private m_i64LastByteSent As Long = 0 ' Time of last byte completely sent
    Private m_i64FirstByteReceived As Long = 0 ' Time of arrival of first byte
    Private m_i64LastByteReceived As Long = 0 ' Time of arrival of last byte completely received

    ''' <summary>
    ''' The LocalCep and RemoteCep getters clear these on each read and then fill in the reason when
    ''' no endpoint could be read.
    ''' </summary>
    Private m_sLocalCepError As String = Nothing
    Private m_sRemoteCepError As String = Nothing

    ''' <summary>
    ''' Set by the path that detected the close, just before it asks for a disconnected state;
    ''' StatusHandler reads it to build the close text.
    ''' </summary>
    Private m_eDisconnectReason As TCP_DISCONNECT_DETECTION = TCP_DISCONNECT_DETECTION.TDD_nothing

    ''' <summary>
    ''' Nagle setting remembered from the last Listen or Connect, so that AcceptCallback applies it
    ''' to accepted sockets as well.
    ''' </summary>
    Private m_bNoDelay As Boolean = True
    ''' <summary>
    ''' True for two seconds after a disconnect (see StartBlockingTime). IsBusy stays true
    ''' meanwhile, so a new Listen or Connect is refused.
    ''' </summary>
    Private m_bBlockingTime As Boolean = False
    ''' <summary>
    ''' When set, Send encrypts each block and frames it with a length prefix, and ReceiveHandler
    ''' reassembles and decrypts those frames; Nothing means plain bytes both ways.
    ''' </summary>
    Private m_aes As cAesManager = Nothing
    ''' <summary>
    ''' Interlocked is used because SendCallback decrements this on another thread; Disconnect spins
    ''' on it before it disconnects.
    ''' </summary>
    Private m_iSendsPending As Integer = 0 ' BeginSend calls whose SendCallback has not run yet
#End Region

#Region "Public events"
    ''' <summary>
    ''' Local and remote DNS results are forwarded unchanged from the two host-name controls.
    ''' </summary>
    Public Event evDnsResultLocal(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)
    Public Event evDnsResultRemote(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)
    ''' <summary>
    ''' Raised on the control's thread for each accepted socket while the listener is active. The
    ''' handler gets a new cSockBufCep, which Accept on a control can take over.
    ''' </summary>
    Public Event evTcpRequest(ByVal sender As ctlTcpSock, ByVal sbc As cSockBufCep)
    Public Event evTcpConnected(ByVal sender As ctlTcpSock)
    ''' <summary>
    ''' sCloseInfo is the text built from the disconnect reason, such as "from remote host detected
    ''' by 0 bytes received".
    ''' </summary>
    Public Event evTcpClosed(ByVal sender As ctlTcpSock, ByRef sCloseInfo As String)
    ''' <summary>
    ''' lCnt is the byte count that EndSend reported for one BeginSend, including the 4-byte length
    ''' prefix when AES is active.
    ''' </summary>
    Public Event evTcpSendComplete(ByVal sender As ctlTcpSock, ByVal lCnt As Integer)
    ''' <summary>
    ''' Raised after each AES receive pass. It reports the packets and bytes decoded in that pass,
    ''' the bytes still buffered, and the body length of the frame waiting for more bytes (0 if
    ''' none).
    ''' </summary>
    Public Event evAesDecoderStatus(ByVal sender As ctlTcpSock, ByVal iAesPacketsDecoded As Integer, ByVal iAesBytesDecoded As Integer, ByVal iAesBytesWaiting As Integer, ByVal iAesNextPacketLength As Integer)
    ''' <summary>
    ''' Carries decrypted data when AES is active and raw received bytes otherwise; it is never
    ''' raised with an empty array.
    ''' </summary>
    Public Event evTcpDataArrival(ByVal sender As ctlTcpSock, ByVal bytes() As Byte)
    Public Event evTcpError(ByVal sender As ctlTcpSock, ByVal sMsg As String)
    Public Event evTcpWarning(ByVal sender As ctlTcpSock, ByVal sMsg As String)
    Public Event evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String)
#End Region

#Region "Private event handling delegates"
    ''' <summary>
    ''' Signatures matching the private handlers, so that callbacks can post them to the control's
    ''' thread with BeginInvoke and an argument array.
    ''' </summary>
    Private Delegate Sub delegateAccept(ByVal sbc As cSockBufCep)
    Private Delegate Sub delegateBeginReceive(ByVal e As BeginReceiveCaller)
    Private Delegate Sub delegateError(ByVal sDescription As String, ByVal ex As Exception)
    Private Delegate Sub delegateNewStatus(ByVal eStatus As TCP_SOCKET_STATUS)
    Private Delegate Sub delegateReceiveData(ByVal bytes() As Byte)
    Private Delegate Sub delegateSent(ByVal lCnt As Integer)
#End Region

#Region "Public methods"
    ''' <summary>
    ''' Creates a listening socket and arms the first BeginAccept. It returns False, with an error
    ''' event normally already raised, when the control has no window handle for BeginInvoke, the
    ''' endpoint is invalid, a socket or the post-disconnect blocking time is active, or binding or
    ''' accepting fails.
    ''' </summary>
    Public Function Listen(
       ByVal sTcpPort As String,
       Optional ByVal sHostNameOrAddress As String = "",
       Optional ByVal bNoDelay As Boolean = True
    ) As Boolean
        If Not IsHandleCreated Then
            RaiseEvent evTcpError(Me, "Listen: Cannot listen while handle for usercontrol 'TcpSocket' isn't created")
            Return False
        End If

        If Len(sHostNameOrAddress) = 0 Then sHostNameOrAddress = cnstIpV4AddressAny ' no host: every address of this PC
        ' GetCEP raises its own evTcpError on failure, so nothing more is reported here.
        Dim ep As IPEndPoint = GetCEP(sHostNameOrAddress, sTcpPort, "Listen")
        If ep Is Nothing Then Return False

        If Me.IsBusy Then
            RaiseEvent evTcpError(Me, "Listen: Cannot listen while socket is busy")
            Return False
        End If

        m_bNoDelay = bNoDelay

        ' Disposes any previous socket and zeroes the statistics before the new socket takes its
        ' place.
        ResetSocket()
        m_sbc = New cSockBufCep
        m_sbc.Socket = New Socket(ep.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        m_sbc.Socket.NoDelay = m_bNoDelay
        m_sbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
        m_sbc.Socket.SendBufferSize = SEND_BUFSIZE

        m_sbc.Cep = ep
        Try
            ' When Bind raises socket error 10048, ErrorHandler names the port from m_sbc.Cep,
            ' which is why Cep is assigned before binding.
            m_sbc.Socket.Bind(ep)
        Catch ex As Exception
            ErrorHandler("Listen: Bind failed", ex)
            Return False
        End Try
        m_sbc.Socket.Listen(LISTEN_BACKLOG)
        ' Set after listening starts, so LocalCep falls back to the bound endpoint for the
        ' listener.
        m_sbc.bTcpSvr = True

        ctlDnsRemote.SetIpAddress(RemoteCep.Address)
        ctlDnsLocal.SetIpAddress(LocalCep.Address)
        ctlDnsRemote.Visible = False
        ctlDnsLocal.Visible = True

        ' The state moves to LISTENING only if BeginAccept succeeds; otherwise ErrorHandler has
        ' already set the error state.
        If PrepareForNextConnectionRequest() Then
            StatusHandler(TCP_SOCKET_STATUS.TSS_LISTENING)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs on a pool thread once a client connects. It wraps the accepted socket in a new
    ''' cSockBufCep with the listener's settings and posts it to RequestHandler. It does not start
    ''' another accept, so a further client is only taken after PrepareForNextConnectionRequest is
    ''' called again.
    ''' </summary>
    Private Sub AcceptCallback(ByVal ar As IAsyncResult)

        If Me.IsDisposed Then Return

        Dim sbc As cSockBufCep = Nothing

        Try
            ' Process the connection here
            ' Get the socket that handles the client request
            Dim sbcFromSvr As cSockBufCep = CType(ar.AsyncState, cSockBufCep)

            ' 2017-10-07: Dispose may take place in btnStopServer_Click while we are here (or called delayed via BeginInvoke)
            If sbcFromSvr Is Nothing Then
                Return
            End If
            If sbcFromSvr.Socket Is Nothing Then
                Return
            End If

            sbc = New cSockBufCep
            ' EndAccept fails when the listener was closed meanwhile; the catches below then
            ' dispose the half-built wrapper.
            sbc.Socket = sbcFromSvr.Socket.EndAccept(ar)

            ' Set Nagle algorithm
            sbc.Socket.NoDelay = m_bNoDelay

            sbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
            sbc.Socket.SendBufferSize = SEND_BUFSIZE

            ' The accepted socket keeps the listener's endpoint and server flag, so LocalCep and
            ' IsTcpSvr report the server side.
            sbc.Cep = sbcFromSvr.Cep
            sbc.bTcpSvr = sbcFromSvr.bTcpSvr

            ' Signal the calling thread to continue.
            If Me.IsHandleCreated Then
                ' From here on, RequestHandler owns the wrapper: it either disposes it or hands it
                ' to evTcpRequest.
                Me.BeginInvoke(New delegateAccept(AddressOf RequestHandler), New Object() {sbc})
            End If

        Catch obdex As ObjectDisposedException
            ' Disposal and null-reference races with a stopped listener end silently. Only other
            ' exceptions are reported, and only while a connection object still exists.
            DisposeObj(sbc)

        Catch nrex As NullReferenceException
            DisposeObj(sbc)

        Catch ex As Exception
            DisposeObj(sbc)

            If m_sbc IsNot Nothing AndAlso Me.IsHandleCreated Then
                Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), New Object() {"AcceptCallback", ex})
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Makes this control the owner of a socket accepted by a listener, such as the object
    ''' delivered by evTcpRequest. Any earlier connection of this control is reset first; then the
    ''' ACCEPTED state starts the receive loop.
    ''' </summary>
    Public Function Accept(ByVal sbc As cSockBufCep) As Boolean
        If Not Me.IsHandleCreated Then
            ' Without a handle, the passed socket is disposed so that it is not left open without
            ' an owner.
            DisposeObj(sbc)
            RaiseEvent evTcpError(Me, "Accept: Cannot accept while handle for usercontrol 'TcpSocket' isn't created")
            Return False
        End If

        If sbc Is Nothing Then
            RaiseEvent evTcpError(Me, "Accept: assigned socket was nothing")
            Return False
        End If
        If sbc.Cep Is Nothing Then
            RaiseEvent evTcpError(Me, "Accept: assigned socket has no cep")
            Return False
        End If

        ' The reset must come before the assignment; in the other order it would dispose the
        ' socket just taken over.
        ResetSocket()
        m_sbc = sbc

        StatusHandler(TCP_SOCKET_STATUS.TSS_ACCEPTED)

        ' For an accepted socket, the remote address comes from the connected socket itself.
        ctlDnsRemote.SetIpAddress(RemoteCep.Address)
        ctlDnsLocal.SetIpAddress(LocalCep.Address)
        ctlDnsRemote.Visible = True
        ctlDnsLocal.Visible = False

        Return True
    End Function

    ''' <summary>
    ''' Arms one asynchronous accept on the current listener; each evTcpRequest needs another call
    ''' to keep accepting.
    ''' </summary>
    Public Function PrepareForNextConnectionRequest() As Boolean
        If m_sbc Is Nothing OrElse m_sbc.Socket Is Nothing Then
            Dim ex As Exception = New Exception("Socket was nothing in status " & m_eStatus.ToString)
            ErrorHandler("PrepareForNextConnectionRequest", ex)
            Return False
        End If

        Try
            ' m_sbc is passed as state, so AcceptCallback can check whether that listener was
            ' disposed before it ran.
            m_sbc.Socket.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), m_sbc)
            Return True
        Catch ex As Exception
            ErrorHandler("PrepareForNextConnectionRequest: BeginAccept failed", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts an asynchronous connect and returns True as soon as it is under way. Success arrives
    ''' later as TSS_CONNECTED with evTcpConnected; failure arrives through ErrorHandler from
    ''' ConnectCallback.
    ''' </summary>
    Public Function Connect(
       ByVal sHostNameOrAddress As String,
       ByVal sTcpPort As String,
       Optional ByVal bNoDelay As Boolean = True
    ) As Boolean

        If Not IsHandleCreated Then
            RaiseEvent evTcpError(Me, "Connect: Cannot connect while handle for usercontrol 'TcpSocket' isn't created")
            Return False
        End If

        ' A host name is resolved synchronously inside GetCEP, so this call can block while DNS
        ' answers.
        Dim ep As IPEndPoint = GetCEP(sHostNameOrAddress, sTcpPort, "Connect")
        If ep Is Nothing Then
           RaiseEvent evTcpError(Me, "Connect: Cannot create CEP from parameters " & sHostNameOrAddress & ":" & sTcpPort)
           Return False
        End If

        If Me.IsBusy Then
            RaiseEvent evTcpError(Me, "Connect: Cannot connect while socket is busy")
            Return False
        End If

        m_bNoDelay = bNoDelay

        ResetSocket()
        m_sbc = New cSockBufCep
        m_sbc.Socket = New Socket(ep.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
        m_sbc.Socket.NoDelay = m_bNoDelay
        m_sbc.Socket.ReceiveBufferSize = RECEIVE_BUFSIZE
        m_sbc.Socket.SendBufferSize = SEND_BUFSIZE
        m_sbc.Cep = ep

        Try
            ' ConnectCallback posts its result through BeginInvoke. When Connect runs on the
            ' control's thread, that post runs only after CONNECTING has been set below.
            m_sbc.Socket.BeginConnect(ep, New AsyncCallback(AddressOf ConnectCallback), m_sbc)
        Catch ex As Exception
            ErrorHandler("Connect: BeginConnect failed", ex)
            Return False
        End Try

        StatusHandler(TCP_SOCKET_STATUS.TSS_CONNECTING)

        ' ep is used directly; before the socket is connected, RemoteCep would only fall back to
        ' this same endpoint.
        ctlDnsRemote.SetIpAddress(ep.Address)
        ctlDnsLocal.SetIpAddress(LocalCep.Address)
        ctlDnsRemote.Visible = True
        ctlDnsLocal.Visible = False

        Return True
    End Function

    ''' <summary>
    ''' Queues bytes for asynchronous sending; True means the send was started. Completion comes
    ''' through SendCallback, SentHandler and evTcpSendComplete, and with AES active the data is
    ''' encrypted and framed first.
    ''' </summary>
    Public Function Send(ByVal aby() As Byte) As Boolean
        If aby.Length = 0 Then
            RaiseEvent evTcpError(Me, "Send: No bytes to send")
            Return False
        End If

        If m_sbc Is Nothing Then
            RaiseEvent evTcpError(Me, "Send: Socket is nothing")
            Return False
        End If

        If Not m_sbc.Socket.Connected Then
            RaiseEvent evTcpError(Me, "Send: Socket is not connected")
            Return False
        End If

        ' Frame example: a 32-byte ciphertext becomes 36 bytes, the Int32 value 32 from
        ' BitConverter in the machine's byte order followed by the ciphertext. ReceiveHandler
        ' reads the prefix back with BitConverter.ToInt32, so both ends must share that byte
        ' order.
        If m_aes IsNot Nothing Then
            Dim abyEncrypted() As Byte = m_aes.Encrypt(aby)
            If abyEncrypted IsNot Nothing AndAlso abyEncrypted.Length > 0 Then
                ' prefix each encrypted packet with its length
                Dim iLen As Integer = abyEncrypted.Length
                ' aby is passed ByVal, so this reallocation leaves the caller's array untouched.
                ReDim aby(4 + iLen - 1)
                BitConverter.GetBytes(iLen).CopyTo(aby, 0)
                abyEncrypted.CopyTo(aby, 4)
            Else
                RaiseEvent evTcpError(Me, "Send: Encrypt failed: " & m_aes.LastError)
                Return False
            End If
        End If

        Try
            ' The send times are taken when the send is queued, not when it completes.
            If m_i64FirstByteSent = 0 Then
                m_i64FirstByteSent = Now.Ticks
            End If
            m_i64LastByteSent = Now.Ticks
            m_sbc.Socket.BeginSend(aby, 0, aby.Length, SocketFlags.None, New AsyncCallback(AddressOf SendCallback), m_sbc)
            ' Counted only after BeginSend returned without an exception, matching the single
            ' decrement in SendCallback.
            Threading.Interlocked.Increment(m_iSendsPending)
        Catch ex As Exception
            ErrorHandler("Send: BeginSend failed", ex)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Completes the connect on a pool thread and posts CONNECTED only when the socket is still the
    ''' one this control owns. A socket replaced by Disconnect or by a new Connect ends without a
    ''' status change.
    ''' </summary>
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        If Me.IsDisposed Then Return

        Try
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            If sbc IsNot Nothing Then
                If sbc.Socket IsNot Nothing Then

                    If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF And sbc.IsDisposed Then
                        ' 2017-10-15: if user has just disonnected this socket while connecting,
                        ' we need to protect the disposed object sbc here.
                        Return
                    End If

                    ' Acknowledge connection
                    sbc.Socket.EndConnect(ar)

                    ' Notify user only if the connecting socket is still the one which has been created by Connect()
                    ' This may not be the case if the user issued a disconnect in the meantime
                    If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket Then
                        If Me.IsHandleCreated Then
                            BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), New Object() {TCP_SOCKET_STATUS.TSS_CONNECTED})
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
            ' Usercontrol App handle may no longer exist while BeginInvoke is executed
            If Me.IsHandleCreated Then
                ' EndConnect failures, such as a refused connection, end here and reach
                ' ErrorHandler on the control's thread. ErrorHandler sets TSS_ERROR, or a remote
                ' disconnect for socket errors 10053 and 10054.
                BeginInvoke(New delegateError(AddressOf ErrorHandler), New Object() {"ConnectCallback", ex})
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Completes the BeginDisconnect from Disconnect. The status is posted only for the current
    ''' socket, and bDisconnecting decides whether the close counts as this side's or the peer's.
    ''' </summary>
    Private Sub DisconnectCallback(ByVal ar As IAsyncResult)
        If Me.IsDisposed Then Return

        Try
            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)
            If sbc IsNot Nothing AndAlso sbc.Socket IsNot Nothing Then
                sbc.Socket.EndDisconnect(ar)
            End If

            If m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket AndAlso Me.IsHandleCreated Then
                m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_disconnect_handler

                If m_sbc Is Nothing OrElse m_sbc.bDisconnecting Then
                    BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), New Object() {TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF})
                Else
                    BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), New Object() {TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST})
                End If
            End If
        Catch ex As Exception
            If m_sbc IsNot Nothing AndAlso Me.IsHandleCreated Then
                BeginInvoke(New delegateError(AddressOf ErrorHandler), New Object() {"DisconnectCallback", ex})
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Begins closing the current connection or listener. It returns True only when an asynchronous
    ''' disconnect was started; with no socket, or with an unconnected one such as a listener or a
    ''' pending connect, the state changes at once and the result is False.
    ''' </summary>
    Public Function Disconnect() As Boolean

        ' A VB Static in an instance method is kept per instance. A call made while one is still
        ' running, for instance from a handler of an event raised on the way, returns False at
        ' once.
        Static mbReEntrant As Boolean = False
        If mbReEntrant Then Return False
        mbReEntrant = True

        Dim bDisconnectStarted As Boolean = False

        If m_sbc Is Nothing OrElse m_sbc.Socket Is Nothing Then
            ' With nothing to close, the control goes straight back to IDLE.
            StatusHandler(TCP_SOCKET_STATUS.TSS_IDLE)
            ResetSocket()
        Else
            ' Raised before any status change, so callbacks and posted handlers already under way
            ' drop their data and classify the close as this side's.
            m_sbc.bDisconnecting = True
            StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTING)

            Try
                If m_sbc.Socket.Connected Then
                    ' What was sent before goes to the system first (under Mono a disconnect can overtake queued sends)
                    Threading.SpinWait.SpinUntil(Function() m_iSendsPending <= 0, DISCONNECT_SENDWAIT_MS)
                    ' Starts after waiting up to 5000 ms for pending sends; if they do not finish
                    ' in time, the disconnect starts anyway. The False argument means the socket
                    ' is not reused.
                    m_sbc.Socket.BeginDisconnect(False, New AsyncCallback(AddressOf DisconnectCallback), m_sbc)
                    bDisconnectStarted = True
                Else
                    ' StatusHandler resets the socket for this state, so an unconnected socket is
                    ' released right here.
                    StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF)
                End If
            Catch ex As Exception
                ErrorHandler("Disconnect: BeginDisconnect failed", ex)
                ResetSocket()
            End Try
        End If

        mbReEntrant = False
        Return bDisconnectStarted
    End Function

#End Region

#Region "Public properties"
    Public ReadOnly Property Status() As TCP_SOCKET_STATUS
        Get
            Return m_eStatus
        End Get
    End Property

    ''' <summary>
    ''' Mirrors the socket's own Connected flag, which reflects its last operation.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            If m_sbc Is Nothing Then Return False
            Return m_sbc.Socket.Connected
        End Get
    End Property

    ''' <summary>
    ''' True while a socket object exists or during the two-second blocking time after a disconnect;
    ''' Listen and Connect refuse to start while it is true.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            If m_sbc Is Nothing AndAlso m_bBlockingTime = False Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property IsTcpSvr() As Boolean
        Get
            If m_sbc Is Nothing Then Return False
            Return m_sbc.bTcpSvr
        End Get
    End Property

    Public ReadOnly Property LocalCep() As IPEndPoint
        Get
            m_sLocalCepError = Nothing
            If m_sbc IsNot Nothing Then
                If m_sbc.Socket IsNot Nothing Then
                    Try
                        If m_sbc.Socket.LocalEndPoint Is Nothing Then
                            m_sLocalCepError = "socket connected but no local cep available"
                        Else
                            Return CType(m_sbc.Socket.LocalEndPoint, IPEndPoint)
                        End If
                    Catch ex As Exception
                        m_sLocalCepError = "exception when reading m_sbc.Socket.LocalEndPoint: " & ex.ToString
                    End Try
                End If

                If m_sbc.Cep IsNot Nothing Then
                    Try
                        If m_sbc.bTcpSvr Then
                            Return m_sbc.Cep
                        End If
                    Catch ex As Exception
                        m_sLocalCepError = "exception when reading m_sbc.Cep: " & ex.ToString
                    End Try
                End If
            End If

            Return New IPEndPoint(0, 0)  ' default to 0.0.0.0:0
        End Get
    End Property

    Public ReadOnly Property LocalCepError() As String
        Get
            Return m_sLocalCepError
        End Get
    End Property

    Public ReadOnly Property RemoteCep() As IPEndPoint
        Get
            m_sRemoteCepError = Nothing
            If m_sbc IsNot Nothing Then
                If m_sbc.Socket IsNot Nothing AndAlso m_sbc.Socket.Connected Then
                    Try
                        If m_sbc.Socket.RemoteEndPoint Is Nothing Then
                            m_sRemoteCepError = "socket connected but no remote cep available"
                        Else
                            Return CType(m_sbc.Socket.RemoteEndPoint, IPEndPoint)
                        End If
                    Catch ex As Exception
                        m_sRemoteCepError = "exception when reading m_sbc.Socket.RemoteEndPoint: " & ex.ToString
                    End Try
                End If

                If m_sbc.Cep IsNot Nothing Then
                    Try
                        If Not m_sbc.bTcpSvr Then
                            Return m_sbc.Cep
                        End If
                    Catch ex As Exception
                        m_sRemoteCepError = "exception when reading m_sbc.Cep: " & ex.ToString
                    End Try
                End If
            End If
            Return New IPEndPoint(0, 0)  ' default to 0.0.0.0:0
        End Get
    End Property

    Public ReadOnly Property RemoteCepError() As String
        Get
            Return m_sRemoteCepError
        End Get
    End Property

    ''' <summary>
    ''' Host names come from the DNS controls, which Listen, Accept and Connect feed with addresses.
    ''' </summary>
    Public ReadOnly Property LocalHostName() As String
        Get
            Return ctlDnsLocal.GetHostName()
        End Get
    End Property

    Public ReadOnly Property LocalHostNameStatus() As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return ctlDnsLocal.GetHostNameStatus()
        End Get
    End Property

    Public ReadOnly Property RemoteHostName() As String
        Get
            Return ctlDnsRemote.GetHostName()
        End Get
    End Property

    Public ReadOnly Property RemoteHostNameStatus() As ctlDnsHostName.GETHOSTNAMESTAT
        Get
            Return ctlDnsRemote.GetHostNameStatus()
        End Get
    End Property
#End Region

#Region "AES crypto"
    ''' <summary>
    ''' Replaces the AES manager. The old one is always disposed, and only a non-empty key creates a
    ''' new one, so calling without a key turns encryption off; the result tells whether encryption
    ''' is now on.
    ''' </summary>
    Public Function ActivateAes(Optional ByVal aby As Byte() = Nothing) As Boolean
        DisposeObj(m_aes)
        If aby IsNot Nothing AndAlso aby.Length Then m_aes = New cAesManager(aby)

        Dim sEncrypted As String = If(IsEncrypted, "§", "-")

        ' labDir holds three characters with the encryption mark in the middle, so "<--" becomes
        ' "<§-". The "#" test leaves the disconnecting display "-#-" as it is.
        If labDir.Text.Length > 1 AndAlso labDir.Text.Substring(1, 1) <> "#" Then
            Mid(labDir.Text, 2) = sEncrypted
        End If

        Return IsEncrypted
    End Function

    Public ReadOnly Property IsEncrypted() As Boolean
        Get
            Return m_aes IsNot Nothing
        End Get
    End Property
#End Region

#Region "Private methods"
    ''' <summary>
    ''' Runs on a pool thread for each completed receive. It copies the bytes out of the shared
    ''' buffer and posts ReceiveHandler and then the next BeginReceive. That order delivers data in
    ''' arrival order, and no second receive can overwrite the buffer before the copy.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

        If Me.IsDisposed Then Return

        ' After a remote close or an error, the result is dropped without calling EndReceive.
        If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST Then
            Return
        End If

        If m_eStatus = TCP_SOCKET_STATUS.TSS_ERROR Then
            Return
        End If

        Try

            Dim iRcvCnt As Integer = 0

            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)

            If sbc IsNot Nothing Then
                If sbc.Socket IsNot Nothing Then
                    If Not sbc.IsDisposed Then
                        ' 2017-10-15: Don't store TimeOfFirstByteReceived, if Disconnect() is in progress 
                        ' and data are not worth to be displayed in "TCP Socket status" window.

                        If m_i64FirstByteReceived = 0 Then
                            m_i64FirstByteReceived = Now.Ticks
                        End If

                        ' EndReceive returns 0 when the peer has shut down its sending side. A
                        ' missing or disposed socket also leaves the count at 0 and takes the same
                        ' path below.
                        iRcvCnt = sbc.Socket.EndReceive(ar)

                        m_i64LastByteReceived = Now.Ticks
                    End If ' IsDisposed
                End If ' Socket IsNot Nothing
            End If ' sbc IsNot Nothing

            If iRcvCnt = 0 Then

                ' 0 bytes received: If connection is open, peer performed an orderly shutdown.
                ' When he also executed his Close(), Code 10054 (or 10053 in case of network error)
                ' is detected in ChkSend() or ChkReceive() (reading this property).
                ' We try to detect peer's orderly shutdown by checking receive count = 0 for
                ' the case that peer did no close() after Shutdown() or when detecing the
                ' error-based disconnect takes too long:

                If Me.IsHandleCreated Then
                    m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_0_bytes_received

                    ' As in DisconnectCallback, a close that this side started with Disconnect is
                    ' reported as BY_MYSELF.
                    If m_sbc Is Nothing OrElse m_sbc.bDisconnecting Then
                        BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), New Object() {TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF})
                    Else
                        BeginInvoke(New delegateNewStatus(AddressOf StatusHandler), New Object() {TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST})
                    End If
                End If

            ElseIf m_sbc IsNot Nothing AndAlso m_sbc.Socket Is sbc.Socket Then
                ' Copy number of bytes to smaller context. Otherwise, faulty bytes would
                ' be passed to user each time if fewer than SOCK_BUFSIZE bytes would be
                ' received.
                ' i.e. sb was twice received with 1 and 2 bytes and contained "ZZo" after
                ' second receipt, anybody would pass 3 bytes to user in second event.

                Dim sb(iRcvCnt - 1) As Byte
                ' sb is declared with upper bound iRcvCnt - 1, so 3 received bytes give sb(2),
                ' which holds exactly those 3 bytes.
                Array.Copy(sbc.Buffer, sb, iRcvCnt)

                If Me.IsHandleCreated Then
                    Me.BeginInvoke(New delegateReceiveData(AddressOf ReceiveHandler), New Object() {sb})
                    ' No further receive is posted once a disconnect is under way, which ends the
                    ' receive loop.
                    If (m_sbc IsNot Nothing) AndAlso (Not m_sbc.bDisconnecting) Then
                        Me.BeginInvoke(New delegateBeginReceive(AddressOf BeginReceiveHandler), New Object() {BeginReceiveCaller.BRC_ReceiveCallback})
                    End If
                End If

            End If

        Catch ex As Exception

            ' Receive errors during this side's disconnect are expected and dropped; all others
            ' reach ErrorHandler.
            If m_sbc IsNot Nothing AndAlso Not m_sbc.bDisconnecting AndAlso m_eStatus <> TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF Then ' 2017-10-23 m_sbc IS accessible
                If Me.IsHandleCreated Then
                    Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), New Object() {"ReceiveCallback", ex})
                End If
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the control's thread for each accepted socket. If the listener has been reset or is
    ''' disconnecting meanwhile, the new socket is disposed; otherwise it goes to the evTcpRequest
    ''' subscribers.
    ''' </summary>
    Private Sub RequestHandler(ByVal sbc As cSockBufCep)
        If Me.IsDisposed Then Return

        If m_sbc Is Nothing Then
            ' socket has just been disposed while BeginInvoke() was processed
            ' in AcceptCallback
            DisposeObj(sbc)
            Return
        End If

        If m_sbc.bDisconnecting Then
            ' socket object is disposed while BeginInvoke() was processed
            ' in AcceptCallback
            DisposeObj(sbc)
            Return
        End If

        RaiseEvent evTcpRequest(Me, sbc)
    End Sub

    ''' <summary>
    ''' Applies one send completion on the control's thread: it counts bytes and sends and raises
    ''' evTcpSendComplete. It moves to SENT only from an open-connection state and leaves any other
    ''' state as it is.
    ''' </summary>
    Private Sub SentHandler(ByVal iCnt As Integer)

        If Me.IsDisposed Then Return

        If m_sbc Is Nothing Then
            ' socket has just been disposed while BeginInvoke() was processed
            ' in SendCallback
            Return
        End If

        If m_sbc.bDisconnecting Then
            ' socket object is disposed while BeginInvoke() was processed
            ' in SendCallback
            Return
        End If

        m_i64SndBytes += iCnt
        m_i64SndPackets += 1
        RaiseEvent evTcpSendComplete(Me, iCnt)

        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_ACCEPTED,
                TCP_SOCKET_STATUS.TSS_CONNECTING,
                TCP_SOCKET_STATUS.TSS_CONNECTED,
                TCP_SOCKET_STATUS.TSS_RECEIVED,
                TCP_SOCKET_STATUS.TSS_SENDING,
                TCP_SOCKET_STATUS.TSS_SENT

                StatusHandler(TCP_SOCKET_STATUS.TSS_SENT)

            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Posts one BeginReceive on the current socket into its shared buffer. StatusHandler calls it
    ''' when a connection becomes ACCEPTED or CONNECTED, and ReceiveCallback posts it after each
    ''' non-empty receive. A missing socket counts as an error only when no disconnected state
    ''' explains it.
    ''' </summary>
    Private Function BeginReceiveHandler(ByVal e As BeginReceiveCaller) As Boolean
        If Me.IsDisposed Then Return False

        If m_sbc Is Nothing Then
            If m_eStatus <> TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST AndAlso m_eStatus <> TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF Then
                Dim ex As Exception = New Exception("Socket was nothing in status " & m_eStatus.ToString)
                ErrorHandler("BeginReceiveHandler called from " & e.ToString & " failed", ex)
            End If
            Return False
        End If

        Try
            m_sbc.Socket.BeginReceive(m_sbc.Buffer, 0, m_sbc.Buffer.Length, SocketFlags.None, New AsyncCallback(AddressOf ReceiveCallback), m_sbc)
            Return True
        Catch ex As Exception
            ErrorHandler("BeginReceiveHandler called from " & e.ToString & " failed in status " & m_eStatus.ToString, ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs on a pool thread for each BeginSend. The pending counter is decremented before any
    ''' early return, so the wait in Disconnect can end even when the result is dropped.
    ''' </summary>
    Private Sub SendCallback(ByVal ar As IAsyncResult)

        Threading.Interlocked.Decrement(m_iSendsPending)
        If Me.IsDisposed Then Return

        If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST Then
            Return
        End If

        If m_eStatus = TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF Then
            Return
        End If

        If m_eStatus = TCP_SOCKET_STATUS.TSS_ERROR Then
            Return
        End If

        Try

            Dim sbc As cSockBufCep = CType(ar.AsyncState, cSockBufCep)

            ' A socket disposed meanwhile is reported as an error instead of being passed to
            ' EndSend.
            If sbc.IsDisposed Then
                Dim ex As New Exception("Socket was already disposed in status " & m_eStatus.ToString)
                BeginInvoke(New delegateError(AddressOf ErrorHandler), New Object() {"SendCallback", ex})
                Return
            End If


            ' EndSend gives the number of bytes the system took for this send, which is what
            ' SentHandler counts.
            Dim iLen As Integer = sbc.Socket.EndSend(ar)

            If m_sbc IsNot Nothing Then
                If m_sbc.Socket Is sbc.Socket Then
                    If Me.IsHandleCreated Then
                        Me.BeginInvoke(New delegateSent(AddressOf SentHandler), New Object() {iLen})
                    End If
                End If
            End If

        Catch ex As Exception

            ' Usercontrol App handle may no longer exist while BeginInvoke is executed
            If m_sbc IsNot Nothing Then
                If Me.IsHandleCreated Then
                    Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), New Object() {"SendCallback", ex})
                End If
            End If

        End Try
    End Sub

    ''' <summary>
    ''' Runs on the control's thread with one chunk of received bytes; the statistics count the
    ''' bytes as they came off the wire. With AES, the chunk joins the reassembly buffer, every
    ''' complete frame is decrypted, and the joined plain text is raised once as evTcpDataArrival.
    ''' </summary>
    Private Sub ReceiveHandler(ByVal aby() As Byte)

        If Me.IsDisposed Then Return

        If m_sbc Is Nothing Then
            ' socket has just been disposed while BeginInvoke() was processed
            ' in ReceiveCallback
            Return
        End If

        If m_sbc.bDisconnecting Then
            ' socket object is disposed while BeginInvoke() was processed
            ' in ReceiveCallback
            Return
        End If

        m_i64RcvBytes += aby.Length
        m_i64RcvPackets += 1

        If m_aes IsNot Nothing Then
            ' These Static locals survive between calls, one set per control instance.
            ' lngWaitingBytes is the body length of a frame whose 4-byte prefix is already
            ' consumed, and abyCollected holds the bytes not used yet.
            Static lngWaitingBytes As Integer = 0
            Static abyCollected() As Byte = {}
            Static aesOfCache As cAesManager = Nothing
            If aesOfCache IsNot m_aes Then ' a new connection or key: what the old stream left is void
                lngWaitingBytes = 0
                abyCollected = {}
                aesOfCache = m_aes
            End If
            Dim aby2() As Byte
            Dim lngPacketsDecoded As Integer = 0
            Dim lngBytesDecoded As Integer = 0
            Dim lngInputBufferPosition As Integer
            Dim lngOutputBufferPosition As Integer

            ' The new chunk is appended to the leftover bytes, and aby is then emptied so it can
            ' collect the decrypted output.
            lngOutputBufferPosition = abyCollected.Length ' first free space in colecting byte array
            ReDim Preserve abyCollected(lngOutputBufferPosition + aby.Length - 1)
            aby.CopyTo(abyCollected, lngOutputBufferPosition)
            aby = {}
            lngInputBufferPosition = 0 ' next first byte of declining byte collection

            ' Loops while the pending body fits in the collected bytes. Example, a 36-byte frame
            ' arriving as 20 then 16 bytes: the first call reads length 32 and moves to position
            ' 4, and 4+32 > 20 ends the loop with 16 bytes kept and 32 waiting. The second call
            ' has 32 bytes, 0+32 <= 32, so the body is decrypted and the buffer empties.
            While (lngInputBufferPosition + lngWaitingBytes <= abyCollected.Length)

                If lngWaitingBytes < 0 Then
                    RaiseEvent evTcpError(Me, "ReceiveHandler.AesDecode: BytesToRead is " & lngWaitingBytes)
                    lngWaitingBytes = 0
                    Exit While
                End If

                If lngWaitingBytes > 0 Then
                    ' extract next decypherable byte-array from abyCollected
                    ReDim aby2(lngWaitingBytes - 1)

                    Array.Copy(abyCollected, lngInputBufferPosition, aby2, 0, lngWaitingBytes)
                    lngInputBufferPosition = lngInputBufferPosition + lngWaitingBytes ' move to next packet starting point

                    ' Decrypt gets exactly one frame body. A failed frame is reported and skipped;
                    ' the position has already moved past it, so the following frames still line
                    ' up.
                    aby2 = m_aes.Decrypt(aby2)

                    If aby2 IsNot Nothing AndAlso aby2.Length Then
                        lngPacketsDecoded += 1
                        lngBytesDecoded += aby2.Length
                        lngOutputBufferPosition = aby.Length
                        ReDim Preserve aby(lngOutputBufferPosition + aby2.Length - 1)
                        aby2.CopyTo(aby, lngOutputBufferPosition)
                    Else
                        RaiseEvent evTcpError(Me, "ReceiveHandler.AesDecode: Decrypt failed: " & m_aes.LastError)
                    End If
                End If

                ' A prefix is read only when all four bytes are present; a shorter tail stays in
                ' abyCollected for the next chunk.
                If abyCollected.Length - lngInputBufferPosition >= 4 Then
                    lngWaitingBytes = BitConverter.ToInt32(abyCollected, lngInputBufferPosition)

                    ' A length below 1 cannot describe a frame, so decoding stops for this call
                    ' with an error event.
                    If lngWaitingBytes < 1 Then
                        RaiseEvent evTcpError(Me, "ReceiveHandler.AesDecode: Invalid value " & lngWaitingBytes & " received for BytesToRead")
                        lngWaitingBytes = 0
                        Exit While
                    End If

                    lngInputBufferPosition += 4
                Else
                    lngWaitingBytes = 0
                    Exit While
                End If
            End While

            ' Keeps only the unread tail. When the loop ended on an incomplete body, the tail
            ' starts after the consumed prefix, which is why lngWaitingBytes must carry over to
            ' the next call.
            ReDim aby2(abyCollected.Length - lngInputBufferPosition - 1)
            Array.Copy(abyCollected, lngInputBufferPosition, aby2, 0, abyCollected.Length - lngInputBufferPosition)
            abyCollected = aby2
            RaiseEvent evAesDecoderStatus(Me, lngPacketsDecoded, lngBytesDecoded, abyCollected.Length, lngWaitingBytes)
            ' no DoEvents here
        End If ' m_aes isNot Nothing

        ' In AES mode, a chunk that completes no frame raises no data event.
        If aby.Length Then
            RaiseEvent evTcpDataArrival(Me, aby)
        End If

        ' Uses the same open-connection states as SentHandler, so a late receive never overrides a
        ' disconnect or error state.
        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_ACCEPTED,
                TCP_SOCKET_STATUS.TSS_CONNECTING,
                TCP_SOCKET_STATUS.TSS_CONNECTED,
                TCP_SOCKET_STATUS.TSS_RECEIVED,
                TCP_SOCKET_STATUS.TSS_SENDING,
                TCP_SOCKET_STATUS.TSS_SENT

                StatusHandler(TCP_SOCKET_STATUS.TSS_RECEIVED)

            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Central error path on the control's thread. Socket errors 10053 and 10054 count as the peer
    ''' closing: the reason is stored, DISCONNECTED_BY_REMOTE_HOST is set and no evTcpError is
    ''' raised. Every other error raises evTcpError with the built message and then moves to
    ''' TSS_ERROR, which resets the socket.
    ''' </summary>
    Private Sub ErrorHandler(ByVal sMsg As String, Optional ByVal ex As Exception = Nothing)
        ' signal, that an error is handled => StatusHandler() writes error status

        If Me.IsDisposed Then Return

        If ex IsNot Nothing Then
            If Len(sMsg) Then sMsg = sMsg & " - "
            ' The type is compared exactly, so only SocketException itself gets the error-code
            ' text; any other exception gets its full ToString plus the current status.
            If ex.GetType Is GetType(SocketException) Then
                Dim tsex As SocketException = CType(ex, SocketException)
                sMsg = sMsg & "Error " & tsex.ErrorCode & ": "
                Select Case tsex.ErrorCode
                    Case 10053, 10054

                        ' An established connection was aborted by the software in your host machine
                        ' details: windows or programs running on your PC caused the abort

                        ' An existing connection was forcibly closed by the remote host.
                        ' Your ISP's host or your program has closed the connection
                        ' probably on the socket object you use on your side (check where you close it)

                        ' After this error, connection is removed from internal die on both sides,
                        ' i.e. it cannot be used anymore. We must dispose(close) this connection.
                        If tsex.ErrorCode = 10053 Then
                            m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_error_10053
                        Else
                            m_eDisconnectReason = TCP_DISCONNECT_DETECTION.TDD_error_10054
                        End If

                        StatusHandler(TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST)
                        ResetSocket()
                        Exit Sub

                    Case 10048
                        sMsg = sMsg & "Port " & m_sbc.Cep.Port & " is already in use!"

                    Case Else
                        sMsg = sMsg & tsex.Message

                End Select
            Else
                sMsg = sMsg & ex.ToString & " in status=" & m_eStatus.ToString
            End If
        End If

        RaiseEvent evTcpError(Me, sMsg)

        StatusHandler(TCP_SOCKET_STATUS.TSS_ERROR, sMsg)

    End Sub

    ''' <summary>
    ''' The only place where m_eStatus changes. ACCEPTED and CONNECTED start the receive loop and
    ''' show the new state only if that worked. The disconnected states start the blocking time and
    ''' raise evTcpClosed, and the disconnected and error states reset the socket.
    ''' </summary>
    Private Sub StatusHandler(ByVal eStatus As TCP_SOCKET_STATUS, Optional ByVal sCmt As String = "")
        If Me.IsDisposed Then Return

        m_eStatus = eStatus

        Dim sTime As String = DAT_GetCurrentTimeInDisplayFormat().Substring(11, 8)
        Dim sEncrypted As String = If(IsEncrypted, "§", "-")
        ' The flag only decides whether the address labels are refreshed at the end;
        ' evTcpConnected itself is raised only for CONNECTED.
        Dim bRaiseEvTcpConnected As Boolean = False

        Select Case m_eStatus
            Case TCP_SOCKET_STATUS.TSS_IDLE
                pbStatus.BackColor = SystemColors.Control

            Case TCP_SOCKET_STATUS.TSS_LISTENING
                pbStatus.BackColor = Color.Blue
                labStatus.Text = sTime & ": Listening..."
                labDir.Text = "<" & sEncrypted & "-"
                bRaiseEvTcpConnected = True ' incoming connections...

            Case TCP_SOCKET_STATUS.TSS_ACCEPTED
                ' If BeginReceive fails, ErrorHandler has already set a failure state, so the
                ' accepted display is skipped.
                If BeginReceiveHandler(BeginReceiveCaller.BRC_StatusHandler_ACCEPTED) Then
                    pbStatus.BackColor = Color.Lime
                    labStatus.Text = sTime & ": Connection accepted"
                    labDir.Text = "<" & sEncrypted & "-"
                    bRaiseEvTcpConnected = True
                End If

            Case TCP_SOCKET_STATUS.TSS_CONNECTING
                pbStatus.BackColor = Color.Yellow
                labStatus.Text = sTime & ": Connecting..."
                labDir.Text = "-" & sEncrypted & ">"
                bRaiseEvTcpConnected = True

            Case TCP_SOCKET_STATUS.TSS_CONNECTED
                If BeginReceiveHandler(BeginReceiveCaller.BRC_StatusHandler_CONNECTED) Then
                    pbStatus.BackColor = Color.Lime
                    labStatus.Text = sTime & ": Connect OK"
                    labDir.Text = "-" & sEncrypted & ">"
                    bRaiseEvTcpConnected = True
                    RaiseEvent evTcpConnected(Me)
                End If

            Case TCP_SOCKET_STATUS.TSS_RECEIVED
                pbStatus.BackColor = Color.Lime
                labStatus.Text = sTime & ": Receive OK"

            Case TCP_SOCKET_STATUS.TSS_SENDING
                pbStatus.BackColor = Color.Yellow
                labStatus.Text = sTime & ": Sending..."

            Case TCP_SOCKET_STATUS.TSS_SENT
                pbStatus.BackColor = Color.Lime
                labStatus.Text = sTime & ": Send OK"

            Case TCP_SOCKET_STATUS.TSS_DISCONNECTING
                pbStatus.BackColor = Color.DarkGray
                labStatus.Text = sTime & ": Disconnecting..."
                labDir.Text = "-#-"

            Case TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_REMOTE_HOST
                ' Starts the two-second period during which IsBusy stays true.
                StartBlockingTime()
                Dim sCloseInfo As String = "from remote host detected by " & Replace(m_eDisconnectReason.ToString.Substring(4), "_", " ")
                labStatus.Text = sTime & ": Disconnected " & sCloseInfo
                labDir.Text = "--#"
                ' Subscribers see this event while the socket still exists; the socket is closed
                ' and reset afterwards.
                RaiseEvent evTcpClosed(Me, sCloseInfo)
                If m_sbc IsNot Nothing Then
                    ' 2017-10-15 in case of disconnect in connecting phase, m_sbc is already disposed by disconnect
                    m_sbc.Socket.Close()
                    ResetSocket()
                End If

            Case TCP_SOCKET_STATUS.TSS_DISCONNECTED_BY_MYSELF
                StartBlockingTime()
                Dim sCloseInfo As String = "from myself detected by " & Replace(m_eDisconnectReason.ToString.Substring(4), "_", " ")
                labStatus.Text = sTime & ": Disconnected " & sCloseInfo
                labDir.Text = "#--"
                ' Here the reset comes before evTcpClosed, so subscribers already see a control
                ' without a socket.
                ResetSocket()
                RaiseEvent evTcpClosed(Me, sCloseInfo)

            Case TCP_SOCKET_STATUS.TSS_ERROR
                ' something went wrong and the connection is therefore reset and closed
                ResetSocket()
                pbStatus.BackColor = Color.Red
                labStatus.BackColor = Color.Red
                labStatus.Text = sTime & ": Error"
                labDir.Text = "Err"

        End Select

        ' The optional comment, such as the message from ErrorHandler, is appended to the status
        ' text.
        If Len(sCmt) Then labStatus.Text &= " " & sCmt


        If bRaiseEvTcpConnected Then
            labStatus.BackColor = SystemColors.Control

            ' Reading LocalCep and RemoteCep again here also refreshes LocalCepError and
            ' RemoteCepError.
            labLocalAddress.Text = If(LocalCep Is Nothing, "no local CEP available" & If(LocalCepError Is Nothing, "", ": " & LocalCepError), LocalCep.ToString)
            labRemoteAddress.Text = If(RemoteCep Is Nothing, "no remote CEP available" & If(RemoteCepError Is Nothing, "", ": " & RemoteCepError), RemoteCep.ToString)

        End If

    End Sub

    Private Sub ctlDnsLocal_evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles ctlDnsLocal.evDnsHostNameResult
        RaiseEvent evDnsResultLocal(sender, eDnsStatus, sIpa, sDnsName)
    End Sub

    Private Sub ctlDnsRemote_evDnsHostNameResult(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles ctlDnsRemote.evDnsHostNameResult
        RaiseEvent evDnsResultRemote(sender, eDnsStatus, sIpa, sDnsName)
    End Sub

    ''' <summary>
    ''' Ends the blocking time two seconds after StartBlockingTime; from then on, IsBusy depends
    ''' only on whether a socket exists.
    ''' </summary>
    Private Sub timBlockingTime_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timBlockingTime.Tick
        timBlockingTime.Stop()
        pbStatus.BackColor = Color.White
        m_bBlockingTime = False
    End Sub

    ''' <summary>
    ''' Shows the idle state once the control has loaded.
    ''' </summary>
    Private Sub ctlTcpSock_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        StatusHandler(TCP_SOCKET_STATUS.TSS_IDLE)
    End Sub

    ''' <summary>
    ''' Disposing the control closes the owned connection and releases the AES manager.
    ''' </summary>
    Private Sub Me_evDispose(ByVal bDisposing As Boolean) Handles MyBase.evDispose
        DisposeObj(m_sbc)
        DisposeObj(m_aes)
    End Sub

    ''' <summary>
    ''' Builds the status report shown on a click on the status label or either address label. For a
    ''' listener or an accepted socket the peer is the "from" side; for a client it is the local
    ''' side.
    ''' </summary>
    Private Sub labStatus_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles labStatus.Click, labLocalAddress.Click, labRemoteAddress.Click
        Dim sFromAddress As String
        Dim sToAddress As String

        If IsTcpSvr Then
            sToAddress = FormatCepDescription(LocalCep, LocalCepError, ctlDnsLocal.GetHostName)
            sFromAddress = FormatCepDescription(RemoteCep, RemoteCepError, ctlDnsRemote.GetHostName)
        Else
            sToAddress = FormatCepDescription(RemoteCep, RemoteCepError, ctlDnsRemote.GetHostName)
            sFromAddress = FormatCepDescription(LocalCep, LocalCepError, ctlDnsLocal.GetHostName)
        End If
        Dim sb As New System.Text.StringBuilder
        sb.AppendLine("TCP/IP connection on " & Environment.MachineName & " at " & Now.ToString("dd.MM.yyyy HH:mm:ss"))
        sb.AppendLine("  from " & sFromAddress)
        sb.AppendLine("    to " & sToAddress & ":")
        sb.AppendLine("")
        sb.AppendLine(labStatus.Text)
        sb.AppendLine("  " & m_i64SndBytes & " bytes sent in " & m_i64SndPackets & " packets")
        sb.AppendLine("  " & m_i64RcvBytes & " bytes received " & m_i64RcvPackets & " packets")
        sb.AppendLine("")
        If m_i64FirstByteSent <> 0 Then
            sb.AppendLine("First byte sent: " & DAT_i64ToDateTime(m_i64FirstByteSent).ToString("HH:mm:ss.fff"))
            sb.AppendLine("")
        End If
        If m_i64LastByteSent <> 0 Then
            sb.AppendLine("Last byte sent: " & DAT_i64ToDateTime(m_i64LastByteSent).ToString("HH:mm:ss.fff"))
            sb.AppendLine("")
        End If
        If m_i64FirstByteReceived <> 0 Then
            sb.AppendLine("First byte received: " & DAT_i64ToDateTime(m_i64FirstByteReceived).ToString("HH:mm:ss.fff"))
            sb.AppendLine("")
        End If
        If m_i64LastByteReceived <> 0 Then
            sb.AppendLine("Last byte received: " & DAT_i64ToDateTime(m_i64LastByteReceived).ToString("HH:mm:ss.fff"))
            sb.AppendLine("")
        End If

        If IsConnected Then sb.AppendLine("- connection is connected")
        If IsEncrypted Then sb.AppendLine("- connection is encrypted §")
        If IsTcpSvr Then sb.AppendLine("- local socket is the TCP server <--")
        If Len(m_sLocalCepError) Then sb.AppendLine("Local CEP: " & m_sLocalCepError)
        If Len(m_sRemoteCepError) Then sb.AppendLine("Remote CEP: " & m_sRemoteCepError)
        ' Substring(4) drops the first four characters of each DNS status name.
        sb.AppendLine("Status of local DNS query: " & LocalHostNameStatus.ToString.Substring(4))
        sb.AppendLine("Status of remote DNS query: " & RemoteHostNameStatus.ToString.Substring(4))
        Dim frmPopup As frmPopupMsg = AccVb_TextDisplay(sb.ToString, "TCP/IP socket status", 10, -36, 640, 320, True, 0D)
        frmPopup.rtb.Font = New System.Drawing.Font(System.Drawing.FontFamily.GenericMonospace, 10)
    End Sub

    ''' <summary>
    ''' Turns a port string and a host name or address into an endpoint; every failure raises
    ''' evTcpError prefixed with sModule and returns Nothing. For example, " 80 " is trimmed to 80,
    ''' "0" and "70000" fail the range check, and a number too large for Integer fails in CInt and
    ''' gives the format message.
    ''' </summary>
    Private Function GetCEP(ByVal sHostNameOrAddress As String, ByVal sTcpPort As String, ByVal sModule As String) As IPEndPoint
        Dim lngPort As Integer = 0

        Try
            sTcpPort = Trim(sTcpPort)

            If IsNumeric(sTcpPort) Then

                lngPort = CInt(sTcpPort)

            Else
                RaiseEvent evTcpError(Me, sModule & ": TCP-Port '" & sTcpPort & "' is not numeric")
                Return Nothing
            End If

        Catch ex As Exception
            RaiseEvent evTcpError(Me, sModule & ": Invalid TCP-Port format '" & sTcpPort & "'")
            Return Nothing
        End Try


        If lngPort < 1 Or lngPort > 65535 Then
            RaiseEvent evTcpError(Me, sModule & ": Invalid TCP-Port number " & lngPort)
            Return Nothing
        End If

        If Len(sHostNameOrAddress) = 0 Then
            RaiseEvent evTcpError(Me, sModule & ": No IP address specified")
            Return Nothing
        End If

        Dim ipa As IPAddress = New IPAddress(0)
        ' A literal address, IPv4 or IPv6, is used as given; only names go to DNS.
        Dim bParseResult As Boolean = IPAddress.TryParse(sHostNameOrAddress, ipa)
        If bParseResult = False Then
            ' sHostNameOrAddress isn't an IP-address, but a DNS name or what it should be

            Try
                Dim bAddressFound As Boolean = False, bAddressDuplicate As Boolean = False
                Dim sbHostAddresses As New StringBuilder
                ' Synchronous lookup that keeps only IPv4 results. The first one is used and all
                ' are listed in a warning, so a host with only IPv6 entries is reported as having
                ' no suitable address.
                Dim aHostAddrs() As IPAddress = Dns.GetHostAddresses(sHostNameOrAddress)
                For Each hostaddr As IPAddress In aHostAddrs

                    If hostaddr.AddressFamily = AddressFamily.InterNetwork Then

                        If bAddressFound Then
                            bAddressDuplicate = True
                            sbHostAddresses.Append(";")
                        Else
                            bAddressFound = True
                            ipa = hostaddr
                        End If

                        sbHostAddresses.Append(hostaddr.ToString)

                    End If
                Next

                If bAddressFound = False Then
                    RaiseEvent evTcpError(Me, sModule & ": No suitable IP address entry found in DNS for host '" & sHostNameOrAddress & "'")
                    Return Nothing
                End If

                If bAddressDuplicate Then
                    RaiseEvent evTcpWarning(Me, "TcpSocket.GetCEP for " & sModule & ": Multiple IP addresses available for '" & sHostNameOrAddress & "': " & sbHostAddresses.ToString & " - we are using the first one!")
                End If

            Catch ex As Exception
                RaiseEvent evTcpError(Me, sModule & ": Invalid host name or IP address '" & sHostNameOrAddress & "': " & ex.ToString)
                Return Nothing
            End Try

        End If

        Return New IPEndPoint(ipa, lngPort)

    End Function

    Private Function FormatCepDescription(ByVal cep As IPEndPoint, ByRef sErr As String, ByRef sHostName As String) As String
        Return _
            cep.AddressFamily.ToString & " " &
            cep.Address.ToString & ":" &
            cep.Port &
            If(sErr Is Nothing, "", ": " & sErr) &
            " (" & sHostName & ")"
    End Function

    ''' <summary>
    ''' Marks the control busy for 2000 ms and shows black in the status box until
    ''' timBlockingTime_Tick.
    ''' </summary>
    Private Sub StartBlockingTime()
        m_bBlockingTime = True
        pbStatus.BackColor = Color.Black
        timBlockingTime.Interval = 2000
        timBlockingTime.Start()
    End Sub

    ''' <summary>
    ''' Zeroes all statistics and disposes the owned connection, and with it the socket of the
    ''' connection object. It runs before any new socket is assigned and from the disconnected and
    ''' error states.
    ''' </summary>
    Private Sub ResetSocket()
        m_i64SndBytes = 0
        m_i64RcvBytes = 0
        m_i64SndPackets = 0
        m_i64RcvPackets = 0

        m_i64FirstByteSent = 0
        m_i64LastByteSent = 0
        m_i64FirstByteReceived = 0
        m_i64LastByteReceived = 0

        DisposeObj(m_sbc)
    End Sub
#End Region
End Class
