' Abstract base for protocol endpoints that run over a TCP connection held in a ctlTcpRcp object.
' It opens, sends on and closes that connection for derived classes, and turns the socket's events
' into protected events they can handle. m_oTcp is assigned only in IRcp.Init and is cleared on
' disconnect, close or dispose. Incoming data is offered to the derived class, which claims it by
' setting bThisIsForMe. Status text lives in p_losStatus, whose slot 0 tracks the TCP layer. The
' nested cTcpInfo keeps a snapshot of the tied socket plus the DNS results that socket reports.
Imports System.Net
Imports AccVbLib

Public MustInherit Class cRcpBase
  Inherits AccVbLib.cAccVbClass
  Implements TelveRen.IRcp

#Region "Members"
  Protected Const cnstRcpString As String = "8K;6äB#cc(23L*9§b_@b!dB-\0jHnq2+"
  ''' <summary>
  ''' WithEvents, so the handlers below follow every reassignment: setting it to Nothing detaches
  ''' them.
  ''' </summary>
  Private WithEvents m_oTcp As ctlTcpRcp
  Private m_tcpinfo As cTcpInfo
  ''' <summary>
  ''' Read by the dispose handler. IRcp.DisconnectTcpAtDispose can set it False, so the reference is
  ''' dropped without calling Disconnect.
  ''' </summary>
  Private m_bDisconnectTcpAtDispose As Boolean = True
  <Obsolete("This value is permanent False, use IsDisposed instead")>
  Protected p_bDisposed As Boolean = False

  ''' <summary>
  ''' Address and port of the last TcpConnect call. GetRemoteCep and GetRemoteCepWithoutPort fall
  ''' back to them while no remote IP is known.
  ''' </summary>
  Protected p_sIpaToConnect As String = ""
  Protected p_sPortToConnect As String = ""

  Public Enum DISCONNECTREASON
    DCR_LOGOUTFORCED = 0
    DCR_DISCONNECTRECEIVED = 1
    DCR_CMDTIMEOUT = 2
    DCR_TCPCLOSED = 3
    DCR_LOGOUTOK = 4
    DCR_TCPERROR = 5
    DCR_CONNECTFAILED = 6
    DCR_SENDOKFAILED = 7
    DCR_AUTHFAILED = 8
    DCR_TRYRECONNECT = 9
    DCR_RCPERROR = 10
    DCR_FATAL = 11
  End Enum

  Protected p_sRcpName As String = ""
  Protected p_sLocalRcpEndpoint As String = ""
  Protected p_sLocalHostName As String = "" 'c:\windows\system32\drivers\etc\hosts
  ''' <summary>
  ''' Cleared by TcpDisconnect and by the close handler. It is filled by a valid remote DNS result
  ''' (only while empty) or, once a connection is accepted, by evGetRcpRemoteProtocol.
  ''' </summary>
  Protected p_sRemoteHostName As String = "" 'c:\windows\system32\drivers\etc\hosts
  Protected p_sRemoteRcpEndpoint As String = ""
  ''' <summary>
  ''' Per-layer status texts, where index 0 is the TCP layer. The constructor seeds that entry so
  ''' the many p_losStatus(0) writes always have a slot.
  ''' </summary>
  Protected p_losStatus As New List(Of String)
  ''' <summary>
  ''' Re-entrancy guard for TcpDisconnect. evTcpError also checks it, so errors raised while closing
  ''' are dropped.
  ''' </summary>
  Protected p_bDisconnecting As Boolean = False
#End Region

#Region "Constructor"

  ''' <summary>
  ''' The local host name starts as this machine's name and is later replaced by the socket's
  ''' LocalHost. bIsTcpSvr only seeds cTcpInfo until a socket is tied.
  ''' </summary>
  Public Sub New(ByRef sLocalRcpEndpoint As String, ByRef sRcpName As String, Optional bIsTcpSvr As Boolean = False)
    m_tcpinfo = New cTcpInfo(bIsTcpSvr)
    p_sLocalRcpEndpoint = sLocalRcpEndpoint
    p_sLocalHostName = Net.Dns.GetHostName
    p_sRcpName = sRcpName
    p_losStatus.Add("")
  End Sub

  ''' <summary>
  ''' Runs on the base class dispose event. It calls Disconnect(True) unless DisconnectTcpAtDispose
  ''' was set False, then drops the socket so its events stop reaching this instance.
  ''' </summary>
  Private Sub Me_evDispose() Handles MyBase.evDispose
    If m_oTcp IsNot Nothing Then
      If m_bDisconnectTcpAtDispose Then
        m_oTcp.Disconnect(True)
      End If
      m_oTcp = Nothing
    End If
  End Sub

  Public Function IsTcpConnected() As Boolean
    If m_oTcp Is Nothing Then
      Return False
    End If
    Return m_oTcp.IsConnected
  End Function
#End Region

#Region "Properties"


  Public ReadOnly Property TcpInfo As cTcpInfo
    Get
      Return m_tcpinfo
    End Get
  End Property

  Public ReadOnly Property LocalRcpEndpointDescription As String
    Get
      Return GetLocalInstanceName() & "@" & p_sLocalHostName & "(" & GetLocalCep() & ")"
    End Get
  End Property
  Public ReadOnly Property RemoteRcpEndpointDescription As String
    Get
      Return GetRemoteInstanceName() & "@" & p_sRemoteHostName & "(" & GetRemoteCep() & ")"
    End Get
  End Property

  Public ReadOnly Property RemoteRcpEndpointDescriptionWithoutPort As String
    Get
      Return GetRemoteInstanceName() & "@" & p_sRemoteHostName & "(" & GetRemoteCepWithoutPort() & ")"
    End Get
  End Property

  ''' <summary>
  ''' Falls back to the protocol name while no remote endpoint name is set.
  ''' </summary>
  Public Function GetRemoteInstanceName() As String
    If Len(p_sRemoteRcpEndpoint) = 0 Then Return p_sRcpName
    Return p_sRemoteRcpEndpoint
  End Function

  ''' <summary>
  ''' A negative index joins all layers, putting " - " only before non-empty entries. For example,
  ''' {"Connected","","Auth ok"} gives "Connected - Auth ok". An index at or past the end yields "".
  ''' </summary>
  Public Function GetStatus(Optional ByVal iProtocolLayerIdx As Integer = -1) As String
    If iProtocolLayerIdx < 0 Then
      Dim sb As New Text.StringBuilder
      For Each sStatus As String In p_losStatus
        If sb.Length > 0 AndAlso Len(sStatus) > 0 Then sb.Append(" - ")
        sb.Append(sStatus)
      Next
      Return sb.ToString()
    End If
    If iProtocolLayerIdx < p_losStatus.Count Then
      Return p_losStatus(iProtocolLayerIdx)
    End If
    Return ""
  End Function

  <Obsolete("use TcpInfo instead")>
  Public ReadOnly Property RemoteDnsName As String
    Get
      If Tcp Is Nothing Then Return ""
      Return Tcp.RemoteHost
    End Get
  End Property
#End Region

#Region "children might use this events, easyer to attach just once here"
  ''' <summary>
  ''' Raised from the private socket handlers below. The incoming-data events pass bThisIsForMe
  ''' ByRef so a handler can claim the packet.
  ''' </summary>
  Protected Event evTcpConnected()
  Protected Event evTcpAccepted()
  Protected Event evAesDecoderStatus(iTcpIdx As Integer, iAesPacketsDecoded As Integer, iAesBytesDecoded As Integer, iAesBytesWaiting As Integer, iAesNextPacketLength As Integer)
  Protected Event evTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean)
  Protected Event evTcpIncomingBytes(ByRef aby() As Byte, ByRef bThisIsForMe As Boolean)
  Protected Event evTcpSent(iCnt As Integer)
  Protected Event evTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean)
  Protected Event evTcpClosed()
#End Region

#Region "Protcted Methods for children"
  Protected ReadOnly Property Tcp() As ctlTcpRcp
    Get
      Return m_oTcp
    End Get
  End Property

  ''' <summary>
  ''' Drops any existing socket first and remembers the target for the remote description. Returns
  ''' True only when TcpMgr.Connect returns an object. Status becomes "Connected" only in the
  ''' evTcpConnected handler.
  ''' </summary>
  Protected Function TcpConnect(sIpAddress As String, sPort As String,
                                Optional StringEncoder As System.Text.Encoding = Nothing,
                                Optional bNoDelay As Boolean = True) As Boolean
    If IsDisposed() Then Return False
    If m_oTcp IsNot Nothing Then TcpDisconnect()
    p_sIpaToConnect = sIpAddress
    p_sPortToConnect = sPort
    p_losStatus(0) = "Connecting..."
    Return (TcpMgr.Connect(Me, sIpAddress, sPort, StringEncoder, bNoDelay) IsNot Nothing)
  End Function

  ''' <summary>
  ''' Returns False without sending when disposed, when no socket is held, or when the wrapper has
  ''' no ctlTcpSock1. Otherwise it returns the wrapper's own result.
  ''' </summary>
  Protected Function TcpSend(ByRef aby As Byte()) As Boolean
    If IsDisposed() Then Return False
    If m_oTcp Is Nothing Then Return False
    If m_oTcp.ctlTcpSock1 Is Nothing Then Return False
    Return m_oTcp.Send(aby)
  End Function

  Protected Function TcpSend(ByRef sData As String) As Boolean
    If IsDisposed() Then Return False
    If m_oTcp Is Nothing Then Return False
    If m_oTcp.ctlTcpSock1 Is Nothing Then Return False
    Return m_oTcp.Send(sData)
  End Function

  ''' <summary>
  ''' Returns False if disposed or already inside a disconnect. The log line is written before the
  ''' socket is released, while TcpIndex and the endpoint descriptions can still read it.
  ''' </summary>
  Protected Function TcpDisconnect() As Boolean
    If IsDisposed() Then Return False
    If p_bDisconnecting Then Return False
    p_bDisconnecting = True
    p_losStatus(0) = "Disconnecting..."
    If m_oTcp IsNot Nothing Then
      LogMgr.LogMsg(Me, "TCP[" & TcpIndex & "] " & Me.GetType().ToString() & ".TcpDisconnect '" & LocalRcpEndpointDescription & "', connected via " & p_sRcpName & " on TCP[" & TcpIndex & "] " & TcpInfo.DirectionString & " " & RemoteRcpEndpointDescription, 13)
      m_oTcp.Disconnect(False)
      ' Clearing the WithEvents field also detaches every socket handler in this class.
      m_oTcp = Nothing
    End If
    ' Reset so the next remote DNS result, which is only taken while this is empty, can fill it.
    p_sRemoteHostName = ""
    p_bDisconnecting = False
    Return True
  End Function

  Protected Function TcpDisableLogging() As Boolean
    If m_oTcp Is Nothing Then Return False
    m_oTcp.Logging = False
    Return True
  End Function

  Protected ReadOnly Property TcpIndex As Integer
    Get
      ' -1 means no socket is held.
      If m_oTcp Is Nothing Then Return -1
      Return m_oTcp.index
    End Get
  End Property
#End Region

#Region "Interface for TCPMgr"

  ''' <summary>
  ''' Takes the socket handed in and snapshots it into TcpInfo. Data received before this call is
  ''' offered once to the derived class. If the class claims it, this instance registers itself for
  ''' the socket and sets the status to accepted.
  ''' </summary>
  Private Sub IRcp_Init(ByVal oTCP As ctlTcpRcp) Implements IRcp.Init
    m_oTcp = oTCP
    m_tcpinfo.TieTcp(m_oTcp)
    Dim sFirstPacket As String = m_oTcp.ReceivedStringsUntilNow()
    ' Len used as a Boolean: any non-empty string counts as true.
    If Len(sFirstPacket) Then
      Dim bIsForMe As Boolean = False
      RaiseEvent evTcpIncomingData(sFirstPacket, bIsForMe)
      ' A handler may have disconnected during the event, leaving m_oTcp Nothing.
      If m_oTcp Is Nothing Then Return
      If bIsForMe Then
        m_oTcp.RegisterRcpForThisSocket(Me, False)
        p_sLocalHostName = m_oTcp.LocalHost
        p_losStatus(0) = "Connection accepted"
      End If
    End If
  End Sub

  Private ReadOnly Property IRcp_TCP() As ctlTcpRcp Implements TelveRen.IRcp.TCP
    Get
      Return m_oTcp
    End Get
  End Property

  Private ReadOnly Property Protocol() As String Implements TelveRen.IRcp.Protocol
    Get
      Return p_sLocalRcpEndpoint
    End Get
  End Property

  Private WriteOnly Property DisconnectTcpAtDispose As Boolean Implements IRcp.DisconnectTcpAtDispose
    Set(value As Boolean)
      m_bDisconnectTcpAtDispose = value
    End Set
  End Property
#End Region

#Region "Tcp Events (private)"
  ''' <summary>
  ''' The socket gathers descriptions from every attached handler into one ByRef string. Each
  ''' handler appends its part after ", ", e.g. "A" becomes "A, Srv".
  ''' </summary>
  Private Sub m_oTcp_evGetRcpLocalProtocol(Sender As ctlTcpRcp, ByRef s As String) Handles m_oTcp.evGetRcpLocalProtocol
    If Len(s) Then s = s & ", "
    s = s & p_sLocalRcpEndpoint
  End Sub

  Private Sub m_oTcp_evGetRcpRemoteProtocol(Sender As ctlTcpRcp, ByRef s As String) Handles m_oTcp.evGetRcpRemoteProtocol
    If Len(s) Then s = s & ", "
    s = s & GetRemoteInstanceName()
    ' The remote host name is taken from the socket only after a connection was accepted. It then
    ' overwrites any earlier DNS result.
    If m_tcpinfo.IsConnectionAccepted Then
      p_sRemoteHostName = m_oTcp.RemoteHost
      If Len(p_sRemoteHostName) Then
        s = s & "@" & p_sRemoteHostName
      End If
    End If
  End Sub

  Private Sub m_oTcp_evGetRcpStatus(Sender As ctlTcpRcp, ByRef s As String) Handles m_oTcp.evGetRcpStatus
    If Len(s) Then s = s & ", "
    s = s & GetStatus()
  End Sub

  ''' <summary>
  ''' Ignored once disposed. Derived classes are notified before the status turns "Connected", and
  ''' bHandled tells the socket the event was consumed.
  ''' </summary>
  Private Sub m_oTcp_evTcpConnected(Sender As ctlTcpRcp, ByRef bHandled As Boolean) Handles m_oTcp.evTcpConnected
    If IsDisposed() Then Return
    LogMgr.LogMsg(Me, "TCP[" & TcpIndex & "] " & Me.GetType().ToString() & ".evTcpConnected from '" & p_sLocalRcpEndpoint & "' to " & m_oTcp.RemoteIP & ":" & m_oTcp.RemotePort & " with protocol " & p_sRcpName, 13)
    p_sLocalHostName = Dns.GetHostName()
    RaiseEvent evTcpConnected()
    p_losStatus(0) = "Connected"
    bHandled = True
  End Sub

  Private Sub m_oTcp_evTcpAccepted(Sender As ctlTcpRcp) Handles m_oTcp.evTcpAccepted
    RaiseEvent evTcpAccepted()
    p_losStatus(0) = "Accepted"
  End Sub

  Private Sub m_oTcp_evDnsResultLocal(sender As ctlDnsHostName, hostnamestatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String) Handles m_oTcp.evDnsResultLocal
    p_sLocalHostName = m_oTcp.LocalHost
  End Sub
  ''' <summary>
  ''' Only a valid result is stored, and only while no name is known, so an existing name is never
  ''' replaced here.
  ''' </summary>
  Private Sub m_oTcp_evDnsResultRemote(sender As ctlDnsHostName, eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sHostName As String) Handles m_oTcp.evDnsResultRemote
    If eDnsStatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid Then
      If Len(p_sRemoteHostName) = 0 Then
        p_sRemoteHostName = sHostName
      End If
    End If
  End Sub

  Private Sub m_oTcp_evAesDecoderStatus(sender As ctlTcpRcp, iTcpIdx As Integer, iAesPacketsDecoded As Integer, iAesBytesDecoded As Integer, iAesBytesWaiting As Integer, iAesNextPacketLength As Integer) Handles m_oTcp.evAesDecoderStatus
    RaiseEvent evAesDecoderStatus(iTcpIdx, iAesPacketsDecoded, iAesBytesDecoded, iAesBytesWaiting, iAesNextPacketLength)
  End Sub

  ''' <summary>
  ''' Offers the string to the derived class. A claim returns this instance through the ByRef oRcp,
  ''' marks TcpInfo accepted and refreshes the local host name. The Nothing check covers a handler
  ''' that closed the connection.
  ''' </summary>
  Private Sub m_oTcp_evTcpReceiveString(Sender As ctlTcpRcp, ByRef sData As String, ByRef oRcp As IRcp) Handles m_oTcp.evTcpReceiveString
    If IsDisposed() Then Return
    Dim bIsForMe As Boolean = False
    RaiseEvent evTcpIncomingData(sData, bIsForMe)
    If m_oTcp Is Nothing Then Return
    If bIsForMe Then
      oRcp = Me
      m_tcpinfo.ThisIsForMe()
      p_sLocalHostName = m_oTcp.LocalHost
      p_losStatus(0) = "Connection accepted"
    End If
  End Sub

  ''' <summary>
  ''' Byte counterpart of the string handler above, with the same claiming rules.
  ''' </summary>
  Private Sub m_oTcp_evTcpReceive(Sender As ctlTcpRcp, ByRef aby() As Byte, ByRef oRcp As IRcp) Handles m_oTcp.evTcpReceive
    If IsDisposed() Then Return
    Dim bIsForMe As Boolean = False
    RaiseEvent evTcpIncomingBytes(aby, bIsForMe)
    If m_oTcp Is Nothing Then Return
    If bIsForMe Then
      oRcp = Me
      m_tcpinfo.ThisIsForMe()
      p_sLocalHostName = m_oTcp.LocalHost
      p_losStatus(0) = "Connection accepted"
    End If
  End Sub

  Private Sub m_oTcp_evTcpSentX(ByVal Sender As ctlTcpRcp, ByVal iCnt As Integer) Handles m_oTcp.evTcpSentX
    RaiseEvent evTcpSent(iCnt)
  End Sub

  ''' <summary>
  ''' Errors after dispose or during TcpDisconnect are dropped; otherwise derived classes may mark
  ''' them processed.
  ''' </summary>
  Private Sub m_oTcp_evTcpError(ByVal Sender As ctlTcpRcp, ByVal sModule As String, ByVal sMsg As String, ByRef bProcessed As Boolean) Handles m_oTcp.evTcpError
    If IsDisposed() Then Return
    If p_bDisconnecting Then Return
    RaiseEvent evTcpError(sModule, sMsg, bProcessed)
    p_losStatus(0) = "Error"
  End Sub

  Private Sub m_oTcp_evTcpClosed(ByVal Sender As Object) Handles m_oTcp.evTcpClosed
    ' Logged before the dispose check, so a close is logged even for a disposed instance.
    LogMgr.LogMsg(Me, "TCP[" & TcpIndex & "] " & Me.GetType().ToString() & ".evTcpClosed for '" & p_sLocalRcpEndpoint & "', connected via " & p_sRcpName & " to '" & RemoteRcpEndpointDescription & "'", 13)
    If IsDisposed() Then Return
    ' Derived classes are notified while Tcp still returns the closing socket. Afterwards the
    ' field is cleared and TieTcp(Nothing) resets the snapshot to empty values.
    RaiseEvent evTcpClosed()
    m_oTcp = Nothing
    m_tcpinfo.TieTcp(Nothing)
    p_losStatus(0) = "Closed"
    p_sLocalHostName = ""
    p_sRemoteHostName = ""
  End Sub
#End Region

#Region "Private functions"

  Private Function GetLocalInstanceName() As String
    If Len(p_sLocalRcpEndpoint) = 0 Then Return p_sRcpName
    Return p_sLocalRcpEndpoint
  End Function

  ''' <summary>
  ''' "?" without a socket or while the local IP equals cnstIpV4AddressAny.
  ''' </summary>
  Private Function GetLocalCep() As String
    If m_oTcp Is Nothing Then Return "?"
    If m_oTcp.LocalIP = cnstIpV4AddressAny Then Return "?"
    Return m_oTcp.LocalIP & ":" & m_oTcp.LocalPort
  End Function

  Private Function GetRemoteCep() As String
    If m_oTcp Is Nothing OrElse m_oTcp.RemoteIP = cnstIpV4AddressAny Then
      If Len(p_sIpaToConnect) Then
        Return p_sIpaToConnect & ":" & p_sPortToConnect
      Else : Return "?"
      End If
    End If
    Return m_oTcp.RemoteIP & ":" & m_oTcp.RemotePort
  End Function
  Private Function GetRemoteCepWithoutPort() As String
    If m_oTcp Is Nothing OrElse m_oTcp.RemoteIP = cnstIpV4AddressAny Then
      If Len(p_sIpaToConnect) Then
        Return p_sIpaToConnect
      Else : Return "?"
      End If
    End If
    Return m_oTcp.RemoteIP
  End Function

#End Region

#Region "cls cTcpInfo"
  ''' <summary>
  ''' Snapshot of one connection's addresses, ports and flags taken at TieTcp. It is not refreshed
  ''' afterwards, except for DNS names and the accepted flag, which follow the tied socket's events.
  ''' </summary>
  Public Class cTcpInfo

    ''' <summary>
    ''' WithEvents, so re-tying moves the DNS, accept and close handlers to the new socket.
    ''' </summary>
    Private WithEvents m_oTcp As ctlTcpRcp = Nothing
    Private m_sLocalIpa As String = ""
    Private m_iLocalPort As Integer = 0
    Private m_sRemoteIpa As String = ""
    Private m_iRemotePort As Integer = 0
    ''' <summary>
    ''' Nothing until the first local DNS result arrives; likewise for the remote name.
    ''' </summary>
    Private m_sLocalDnsName As String
    Private m_eLocalDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT = ctlDnsHostName.GETHOSTNAMESTAT.HNS_Idle
    Private m_sRemoteDnsName As String
    Private m_eRemoteDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT = ctlDnsHostName.GETHOSTNAMESTAT.HNS_Idle
    Private m_bIsTcpSvr As Boolean = False
    Private m_bIsConnected As Boolean = False
    ''' <summary>
    ''' Set by ThisIsForMe or the socket's accept event and cleared by its close event. TieTcp
    ''' leaves it unchanged.
    ''' </summary>
    Private m_bIsConnectionAccepted As Boolean = False
    Private m_bIsEncrypted As Boolean = False

    Sub New(Optional ByVal bIsTcpSvr As Boolean = False)
      m_bIsTcpSvr = bIsTcpSvr
    End Sub

    Public InstanceName As String = ""
    Public Protocol As String = ""

    ''' <summary>
    ''' Copies the socket's current values. Passing Nothing resets them to empty or zero and sets
    ''' the server and encrypted flags to False.
    ''' </summary>
    Public Sub TieTcp(Optional ByVal oTcp As ctlTcpRcp = Nothing)
      m_oTcp = oTcp
      If m_oTcp IsNot Nothing Then
        m_sLocalIpa = m_oTcp.LocalIP
        m_iLocalPort = m_oTcp.LocalPort
        m_sRemoteIpa = m_oTcp.RemoteIP
        m_iRemotePort = m_oTcp.RemotePort
        m_bIsTcpSvr = m_oTcp.IsTcpSvr
        m_bIsConnected = m_oTcp.IsConnected
        m_bIsEncrypted = m_oTcp.IsEncrypted
      Else
        m_sLocalIpa = ""
        m_iLocalPort = 0
        m_sRemoteIpa = ""
        m_iRemotePort = 0
        m_bIsTcpSvr = False
        m_bIsConnected = False
        m_bIsEncrypted = False
      End If
    End Sub

    Public Sub ThisIsForMe()
      m_bIsConnectionAccepted = True
    End Sub

#Region "Properties"

    Public ReadOnly Property LocalDnsName As String
      Get
        Return m_sLocalDnsName
      End Get
    End Property

    Public ReadOnly Property LocalDnsNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
      Get
        Return m_eLocalDnsStatus
      End Get
    End Property

    Public ReadOnly Property LocalIpa As String
      Get
        Return m_sLocalIpa
      End Get
    End Property

    Public ReadOnly Property LocalPort As Integer
      Get
        Return m_iLocalPort
      End Get
    End Property

    Public ReadOnly Property RemoteDnsName As String
      Get
        Return m_sRemoteDnsName
      End Get
    End Property

    Public ReadOnly Property RemoteDnsNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
      Get
        Return m_eRemoteDnsStatus
      End Get
    End Property

    Public ReadOnly Property RemoteIpa As String
      Get
        Return m_sRemoteIpa
      End Get
    End Property

    Public ReadOnly Property RemotePort As Integer
      Get
        Return m_iRemotePort
      End Get
    End Property

    Public ReadOnly Property IsTcpSvr As Boolean
      Get
        Return m_bIsTcpSvr
      End Get
    End Property


    Public ReadOnly Property IsConnected As Boolean
      Get
        Return m_bIsConnected
      End Get
    End Property

    Public ReadOnly Property IsConnectionAccepted As Boolean
      Get
        Return m_bIsConnectionAccepted
      End Get
    End Property

    Public ReadOnly Property IsEncrypted As Boolean
      Get
        Return m_bIsEncrypted
      End Get
    End Property

    ''' <summary>
    ''' The middle mark is "§" when encrypted and "-" otherwise, with iAdditionalArrowLength extra
    ''' dashes on each side. A client with length 1, encrypted, gives "--§-&gt;". A plain server
    ''' with length 0 gives "&lt;--".
    ''' </summary>
    Public Function DirectionToken(Optional iAdditionalArrowLength As Integer = 0) As String
      Dim sDash As String = StrDup(iAdditionalArrowLength, "-"c)
      Dim sIsEncryptedDash As String
      Dim sRes As String
      If m_bIsEncrypted Then sIsEncryptedDash = "§" Else sIsEncryptedDash = "-"
      If m_bIsTcpSvr Then
        sRes = "<" & sDash & sIsEncryptedDash & sDash & "-"
      Else
        sRes = "-" & sDash & sIsEncryptedDash & sDash & ">"
      End If
      Return sRes
    End Function

    ''' <summary>
    ''' Preposition used in log text: a server is "from" its peer, a client "to" it.
    ''' </summary>
    Public Function DirectionString() As String
      If m_bIsTcpSvr Then
        Return "from"
      End If
      Return "to"
    End Function

#End Region

#Region "Dns Notification"
    Public Event evLocalDnsNameChanged(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)
    Public Event evRemoteDnsNameChanged(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String)

    ''' <summary>
    ''' Raises the change event only when the name differs, but stores the status on every result.
    ''' </summary>
    Private Sub m_oTcp_evDnsResultLocal(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles m_oTcp.evDnsResultLocal
      If m_sLocalDnsName <> sDnsName Then
        m_sLocalDnsName = sDnsName
        RaiseEvent evLocalDnsNameChanged(sender, eDnsStatus, sIpa, sDnsName)
      End If
      m_eLocalDnsStatus = eDnsStatus
    End Sub
    Private Sub m_oTcp_evDnsResultRemote(ByVal sender As ctlDnsHostName, ByVal eDnsStatus As ctlDnsHostName.GETHOSTNAMESTAT, ByRef sIpa As String, ByRef sDnsName As String) Handles m_oTcp.evDnsResultRemote
      If m_sRemoteDnsName <> sDnsName Then
        m_sRemoteDnsName = sDnsName
        RaiseEvent evRemoteDnsNameChanged(sender, eDnsStatus, sIpa, sDnsName)
      End If
      m_eRemoteDnsStatus = eDnsStatus
    End Sub

    Private Sub m_oTcp_evTcpAccepted(Sender As ctlTcpRcp) Handles m_oTcp.evTcpAccepted
      m_bIsConnectionAccepted = True
    End Sub
    Private Sub m_oTcp_evTcpClosed(Sender As ctlTcpRcp) Handles m_oTcp.evTcpClosed
      m_bIsConnectionAccepted = False
    End Sub

#End Region

  End Class
#End Region

End Class
