Option Explicit On
Option Infer Off
Option Strict On

Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports AccVbLib.DateAndTimeLib
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class ctlUdpSock

#Region "Internals"
  Private Delegate Sub delegateError(sDescription As String, ex As Exception)
  Private Delegate Sub delegateReceiveData(aby() As Byte, us As UdpState)
  Private Delegate Sub delegateSent(lCnt As Integer, us As UdpState)
  ''' <summary>
  ''' A value type, so each assignment or state object gets its own copy of client and endpoint.
  ''' </summary>
  Private Structure UdpState
    Public uc As UdpClient
    Public iep As IPEndPoint
  End Structure
  Private Class cUdpFragment
    Private m_aby() As Byte
    Private m_iep As IPEndPoint
    Private m_sHostname As String
    Private m_bBroadcast As Boolean
    Public Sub New(aby() As Byte, iep As IPEndPoint, sHostname As String, bBroadcast As Boolean)
      m_aby = aby
      m_iep = iep
      m_sHostname = sHostname
      m_bBroadcast = bBroadcast
    End Sub
    Public ReadOnly Property aby As Byte()
      Get
        Return m_aby
      End Get
    End Property
    Public ReadOnly Property iep As IPEndPoint
      Get
        Return m_iep
      End Get
    End Property
    Public ReadOnly Property sHostname As String
      Get
        Return m_sHostname
      End Get
    End Property
    Public ReadOnly Property bBroadcast As Boolean
      Get
        Return m_bBroadcast
      End Get
    End Property
    ''' <summary>
    ''' Appends the first iBytesToCopy bytes of aby. A count of 0 leaves the buffer unchanged.
    ''' </summary>
    Public Sub AddData(aby() As Byte, iBytesToCopy As Integer)
      Dim iOldLen As Integer = m_aby.Length
      ReDim Preserve m_aby(iOldLen + iBytesToCopy - 1)
      Array.Copy(aby, 0, m_aby, iOldLen, iBytesToCopy)
    End Sub
  End Class

  Private m_us As UdpState
  Private m_qDataSnd As New Queue(Of cUdpFragment)
  Private m_bBusySnd As Boolean = False
  Private m_i64SndBytes As Long = 0
  Private m_i64RcvBytes As Long = 0
  Private m_i64SndPackets As Long = 0
  Private m_i64RcvPackets As Long = 0
  Private m_i64FirstByteSent As Long = 0
  Private m_i64LastByteSent As Long = 0
  Private m_i64FirstByteReceived As Long = 0
  Private m_i64LastByteReceived As Long = 0
  Private m_iMtu As Integer = 1454
  Private m_iMtuSnd As Integer = 0
  Private m_iMtuRcv As Integer = 0
  Private m_ufGather As cUdpFragment = Nothing
  Private m_bClosing As Boolean = False

#End Region
#Region "Externals"

  Public Event evUdpDataArrival(sender As ctlUdpSock, aby() As Byte)
  Public Event evUdpSendComplete(sender As ctlUdpSock, lCnt As Integer)
  Public Event evError(ByRef sErrMsg As String)

#End Region

  ' Initialise new form
  Public Sub New()
    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Public Function Send(aby As Byte(), sHostNameOrAddress As String, iUdpPort As Integer, Optional bBroadcast As Boolean = False) As Boolean
    labDir.Text = ""
    If Len(sHostNameOrAddress) = 0 Then
      labStatus.Text = "No target IP address specified!"
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End If

    Dim iepTo As IPEndPoint = Nothing

    ' Try to resolve the IP address of the target host
    Dim ip As IPAddress = Nothing
    Dim bIpAddressOk As Boolean = IPAddress.TryParse(sHostNameOrAddress, ip)
    If Not bIpAddressOk Then
      ' Not an IP address - try to get number from DNS
      Try
        Dim bFound As Boolean = False
        Dim bSeveral As Boolean = False
        Dim sbSuitable As New StringBuilder
        Dim ipEntries() As IPAddress = Dns.GetHostAddresses(sHostNameOrAddress)
        For Each ipE As IPAddress In ipEntries
          ' Only IPv4 entries are taken, and the first one is used. A host with only IPv6
          ' addresses is reported as not found.
          If ipE.AddressFamily = Sockets.AddressFamily.InterNetwork Then
            If bFound Then
              bSeveral = True
              sbSuitable.Append(";")
            Else
              bFound = True
              ip = ipE
            End If
            sbSuitable.Append(ipE.ToString)
          End If
        Next
        If Not bFound Then
          labStatus.Text = "No suitable IP address entry found in DNS for host '" & sHostNameOrAddress & "'"
          pbStatus.BackColor = Drawing.Color.Red
          Return False
        End If
        If bSeveral Then
          labStatus.Text = "Multiple IP addresses available for '" & sHostNameOrAddress & "': " & sbSuitable.ToString & " - we are using the first one!"
        End If
      Catch ex As Exception
        labStatus.Text = "Invalid host name or IP address '" & sHostNameOrAddress & "': " & ex.ToString
        pbStatus.BackColor = Drawing.Color.Red
        Return False
      End Try
    End If
    If ip Is Nothing Then
      labStatus.Text = "Invalid IP address '" & sHostNameOrAddress & "'"
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End If

    ' A datagram cannot be addressed to port 0, so it is rejected before any queueing.
    If iUdpPort = 0 Then
      labStatus.Text = "Sending UDP data to port 0 is not allowed!"
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    ElseIf iUdpPort < 0 OrElse iUdpPort > 65535 Then
      labStatus.Text = "UDP port '" & iUdpPort & "' is out of range!"
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End If

    Try
      iepTo = New IPEndPoint(ip, iUdpPort)
    Catch ex As Exception
      labStatus.Text = "Exception at ctlUdpSock.Receive.IPEndPoint(" & If(Len(sHostNameOrAddress) <> 0, sHostNameOrAddress & ":", "") & iUdpPort & "): " & ex.ToString
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End Try
    Dim iMtu As Integer = m_iMtu

    ' loop through the data and create fragments if necessary
    '
    If m_ufGather Is Nothing Then
      ' The direct path is only taken when nothing is in flight, queued or gathering and the data
      ' fits one packet. Otherwise it falls through so datagrams keep their order.
      If m_bBusySnd OrElse m_qDataSnd.Count <> 0 OrElse aby.Length > iMtu Then
      Else
        Dim uf As _
          New cUdpFragment(aby, iepTo, sHostNameOrAddress, bBroadcast)
        Return SendPacket(uf)
      End If
    Else
      ' Gather-Buffer can only hold data to the same iepTo
      If m_ufGather.iep.Port <> iepTo.Port OrElse _
         Not m_ufGather.iep.Equals(iepTo) Then
        ' A different target flushes the gather buffer into the queue first, so the new data is
        ' fragmented on its own and the order is kept.
        m_qDataSnd.Enqueue(m_ufGather)
        m_ufGather = Nothing
      Else
        ' Tops up the gather buffer to exactly iMtu. Example with iMtu 1454: 1000 bytes gathered
        ' and 600 new gives iAvail 454, a full 1454-byte packet is queued, and the other 146 bytes
        ' go on to fragmenting.
        Dim iAvail As Integer = Math.Min(aby.Length, iMtu - m_ufGather.aby.Length)
        m_ufGather.AddData(aby, iAvail)
        If iAvail < aby.Length Then
          ' copy remaining data
          Dim iToCopy As Integer = aby.Length - iAvail
          Dim abyRem(0 To iToCopy - 1) As Byte
          Array.Copy(aby, iAvail, abyRem, 0, iToCopy)
          aby = abyRem
        Else
          ' An empty array skips the fragment loop when the new data fitted completely.
          ReDim aby(-1)
        End If
        If m_ufGather.aby.Length = iMtu Then
          m_qDataSnd.Enqueue(m_ufGather)
          m_ufGather = Nothing
        End If
      End If
    End If
    If m_ufGather Is Nothing AndAlso aby.Length <> 0 Then
      ' break into MTU-sized fragments
      For iOfs As Integer = 0 To aby.Length - 1 Step iMtu
        Dim iToCopy As Integer = Math.Min(iMtu, aby.Length - iOfs)

        Dim abyFrag(0 To iToCopy - 1) As Byte
        Array.Copy(aby, iOfs, abyFrag, 0, iToCopy)
        Dim ufFrag As New cUdpFragment(abyFrag, iepTo, sHostNameOrAddress, bBroadcast)
        If ufFrag.aby.Length < iMtu Then
          ' possibly to be gathered with later data
          m_ufGather = ufFrag
          Exit For
        Else
          m_qDataSnd.Enqueue(ufFrag)
        End If
      Next iOfs
    End If

    ' The timer keeps calling TrySend until the queue is empty. A gather buffer is only sent once
    ' the queue has drained, so data sent later to the same target can still join it.
    Timer1.Start()
    Return TrySend()
  End Function

  Public Function Receive(iUdpPort As Integer, Optional ByVal sHostName As String = Nothing) As Boolean
    ' Closing the previous client and resetting every counter comes first, so each Receive starts
    ' from zero.
    StopUdp()

    Dim ip As IPAddress = IPAddress.Any
    If Len(sHostName) <> 0 Then
      ' TryParse sets ip to Nothing on failure, which the next check relies on.
      IPAddress.TryParse(sHostName, ip)
      If ip Is Nothing Then
        labStatus.Text = "Invalid IP address '" & sHostName & "'"
        pbStatus.BackColor = Drawing.Color.Red
        Return False
      End If
    End If

    ' Port 0 is accepted here and lets the system pick the local port, unlike Send.
    If iUdpPort < 0 OrElse iUdpPort > 65535 Then
      labStatus.Text = "UDP port '" & iUdpPort & "' is out of range!"
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End If

    Dim iep As IPEndPoint = Nothing
    Try
      iep = New IPEndPoint(ip, iUdpPort)
    Catch ex As Exception
      labStatus.Text = "Exception at ctlUdpSock.Receive.IPEndPoint(" & If(Len(sHostName) <> 0, sHostName & ":", "") & iUdpPort & "): " & ex.ToString
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End Try
    m_us.iep = iep
    Try
      m_us.uc = New UdpClient(iep)
    Catch SckEx As SocketException
      Select Case SckEx.ErrorCode
        ' 10048 is the Winsock code for an address already in use.
        Case 10048 ' Address already in use
          labStatus.Text = CStr(If(Len(sHostName) <> 0, "UDP " & sHostName & ":", "UDP port ") & _
                           iUdpPort & " is already in use. Only one usage of each socket address (protocol/network address/port) is normally permitted!")
        Case Else
          labStatus.Text = "SocketException " & SckEx.ErrorCode & " at ctlUdpSock.Receive.UdpClient(" & If(Len(sHostName) <> 0, sHostName & ":", "") & iUdpPort & "): " & SckEx.ToString
      End Select
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    Catch ex As Exception
      labStatus.Text = "Exception at ctlUdpSock.Receive.UdpClient(" & If(Len(sHostName) <> 0, sHostName & ":", "") & iUdpPort & "): " & ex.ToString
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End Try

    Try
      m_us.uc.BeginReceive(AddressOf ReceiveCallback, m_us)
    Catch SckEx As SocketException
      Select Case SckEx.ErrorCode
        Case Else
          labStatus.Text = "SocketException " & SckEx.ErrorCode & " at ctlUdpSock.Receive.BeginReceive(" & If(Len(sHostName) <> 0, sHostName & ":", "") & iUdpPort & "): " & SckEx.ToString
      End Select
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    Catch ex As Exception
      labStatus.Text = "Exception at ctlUdpSock.Receive.BeginReceive" & If(Len(sHostName) <> 0, sHostName & ":", "") & iUdpPort & "): " & ex.ToString
      pbStatus.BackColor = Drawing.Color.Red
      Return False
    End Try

    labDir.Text = "<--"
    labLocalAddress.Text = iep.ToString()
    labStatus.Text = "Waiting for incoming data on UDP port " & iep.Port & " ..."
    pbStatus.BackColor = Drawing.Color.Cyan
    Return True
  End Function

  Public Function StopUdp() As Boolean
    m_qDataSnd.Clear()
    m_ufGather = Nothing
    m_i64SndBytes = 0
    m_i64RcvBytes = 0
    m_i64SndPackets = 0
    m_i64RcvPackets = 0
    m_i64FirstByteSent = 0
    m_i64LastByteSent = 0
    m_i64FirstByteReceived = 0
    m_i64LastByteReceived = 0
    m_iMtuSnd = 0
    m_iMtuRcv = 0
    m_bBusySnd = False
    labDir.Text = ""
    labStatus.Text = "socket closed"
    labLocalAddress.Text = ""
    labRemoteAddress.Text = ""
    pbStatus.BackColor = SystemColors.Control

    ' Returns False when no client was ever created, but labels and counters are reset anyway.
    If m_us.uc Is Nothing Then
      Return False
    End If
    ' The flag is only true during Close, which is when the pending receive callback fires.
    m_bClosing = True
    m_us.uc.Close()
    m_bClosing = False
    Return True
  End Function

  Public Property Mtu As Integer
    Get
      Return m_iMtu
    End Get
    Set(value As Integer)
      ' Clamped to at least 1, since a zero step would keep the fragment loop from advancing.
      m_iMtu = Math.Max(1, value)
    End Set
  End Property

  Public ReadOnly Property RemoteHostName As String
    Get
      Return ctlDnsRemote.GetHostName
    End Get
  End Property

  Public ReadOnly Property RemoteHostNameStatus As ctlDnsHostName.GETHOSTNAMESTAT
    Get
      Return ctlDnsRemote.GetHostNameStatus
    End Get
  End Property


#Region "Receive"

  ' The EndSend() method is implemented in the asynchronous callback method, called SendCallback(). The EndSend()
  ' method takes both an IAsyncResult instance, ar, as well as the Socket instance, us, which gets passed in via
  ' the state object. The method returns an integer that tells you how many bytes were sent. Ideally, this value
  ' is equal to the amount you expected to get sent. If for some reason the Socket was unable to send all the
  ' data you requested to be sent, you will need to resend the remaining portion yourself.
  Private Sub SendCallback(ar As IAsyncResult)
    ' Retrieve the UdpClientt from the async state object.
    Dim us As UdpState = CType(ar.AsyncState, UdpState)
    Dim uc As UdpClient = us.uc

    ' Complete the sending.
    Dim iSent As Integer = 0

    Try
      iSent = uc.EndSend(ar)
      ' Without a window handle there is no BeginInvoke. The completion event and counters for
      ' this packet are then skipped, though the busy flag is still cleared.
      If Me.IsHandleCreated Then
        Me.BeginInvoke(New delegateSent(AddressOf SentHandler), iSent, us)
      End If
    Catch ex As Exception
      If Me.IsHandleCreated Then
        Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), "SendCallback - ", ex)
      End If
    End Try
    ' TrySend is not called from here. SentHandler or the timer sends the next packet on the UI
    ' thread.
    m_bBusySnd = False
  End Sub

  'In this case, since the ReceiveCallback() is called on a background thread, we need to check to see if it is 
  'creating a control in the main thread. If it is, we need to handle the method using Control.Invoke instead. 
  'In addition, you should also verify that the handle has actually been created for the Form instance before 
  'attempting to invoke this method on it. This is done by examining the return value of the 
  'Control.IsHandleCreated property. If all I wanted to do was redraw the Form, a simple call 
  'to the Control.Invalidate method in ReceiveCallback() would be the easiest way to handle it. However, since 
  'I want to get the string that was received from the server back in the main thread
  Private Sub ReceiveCallback(ar As System.IAsyncResult)
    ' get out if we are currently closing down the socket
    '
    If m_bClosing Then
      Return
    End If

    ' Retrieve the UdpClientt from the async state object.
    Dim us As UdpState = CType(ar.AsyncState, UdpState)
    Dim uc As UdpClient = us.uc

    ' Complete reading the data off of the client.
    If Not uc Is Nothing Then
      If uc.Client Is Nothing Then
        ' our listen thread has been stopped by someone else

        Exit Sub
      End If

      ' Make sure we're listening on the correct socket
      If uc IsNot m_us.uc Then
        Exit Sub
      End If
      ' A tick count of 0 means "nothing yet". StopUdp resets these, and the status popup skips
      ' zero values.
      If m_i64FirstByteReceived = 0 Then
        m_i64FirstByteReceived = Now.Ticks
      End If
      ' EndReceive sets the local copy us.iep to the sender's endpoint. That copy is handed to
      ' ReceiveHandler to display and resolve the sender.
      Dim aby() As Byte
      Try
        aby = uc.EndReceive(ar, us.iep)
      Catch ex As SocketException
        ' e.g. a reset reported for an earlier send to a port without listener: it is shown, and listening goes on
        If Me.IsHandleCreated Then
          Me.BeginInvoke(New delegateError(AddressOf ErrorHandler), "ReceiveCallback - ", ex)
        End If
        us.uc.BeginReceive(AddressOf ReceiveCallback, us)
        Return
      End Try
      m_i64LastByteReceived = Now.Ticks
      If Me.IsHandleCreated Then
        ' Data is passed to the UI thread so the event and label updates run where the controls
        ' live.
        Me.BeginInvoke(New delegateReceiveData(AddressOf ReceiveHandler), aby, us)
      End If

      ' Each datagram re-arms the receive, so listening goes on until the socket is closed.
      us.uc.BeginReceive(AddressOf ReceiveCallback, us)
    End If
  End Sub

  ''' <summary>
  ''' The event is raised before the counters change, so handlers still see the earlier totals. The
  ''' TrySend at the end chains the next queued packet.
  ''' </summary>
  Private Sub SentHandler(iCnt As Integer, us As UdpState)
    RaiseEvent evUdpSendComplete(Me, iCnt)
    m_i64SndPackets += 1
    If iCnt <> 0 Then
      m_i64SndBytes += iCnt
      m_iMtuSnd = Math.Max(m_iMtuSnd, iCnt)
    End If
    labStatus.Text = m_i64SndBytes & " bytes sent in " & m_i64SndPackets & " packets, MTU: " & m_iMtuSnd & " bytes" &
       If(m_qDataSnd.Count <> 0,
          ", SendQueue: " & m_qDataSnd.Count & " packets", "")
    pbStatus.BackColor = Drawing.Color.Lime
    TrySend()
  End Sub

  'you will need to guarantee ReceiveHandler() is called in the UI thread without actually calling it or marshalling checks.
  Private Sub ReceiveHandler(aby() As Byte, us As UdpState)
    RaiseEvent evUdpDataArrival(Me, aby)
    m_i64RcvPackets += 1
    If aby.Length <> 0 Then
      m_i64RcvBytes += aby.Length
      m_iMtuRcv = Math.Max(m_iMtuRcv, aby.Length)
    End If
    labRemoteAddress.Text = us.iep.ToString
    labStatus.Text = m_i64RcvBytes & " bytes received in " & m_i64RcvPackets & " packets, MTU: " & m_iMtuRcv & " bytes"
    pbStatus.BackColor = Drawing.Color.Lime

    If ctlDnsRemote.IPAddress Is Nothing OrElse Not ctlDnsRemote.IPAddress.Equals(us.iep.Address) Then
      ctlDnsRemote.SetIpAddress(us.iep.Address)
    End If
  End Sub

#End Region
#Region "Send"

  Private Sub ErrorHandler(sMsg As String, Optional ex As Exception = Nothing)
    If ex IsNot Nothing Then
      Select Case ex.GetType.Name
        Case "SocketException"
          Dim SckEx As SocketException = CType(ex, SocketException)
          sMsg &= "Error " & SckEx.ErrorCode & ": "
          Select Case SckEx.ErrorCode
            ' 10051 is the Winsock network-unreachable code.
            Case 10051
              sMsg &= "Network '" & m_us.iep.Address.ToString & "' is unreachable!"
            Case Else
              sMsg &= SckEx.Message
          End Select
        Case Else
          sMsg &= ex.ToString
      End Select
    End If

    labStatus.Text = sMsg
    pbStatus.BackColor = Drawing.Color.Red
    RaiseEvent evError(sMsg)
  End Sub

#End Region
#Region "Private functions and properties"

  Private Sub labStatus_Click(sender As Object, e As EventArgs) Handles labStatus.Click
    Dim sb As New StringBuilder

    sb.AppendLine("UDP/IP connection on " & System.Environment.MachineName & " at " & Now.ToString("dd.MM.yyyy HH:mm:ss"))
    sb.AppendLine("")
    sb.AppendLine("  " & labLocalAddress.Text & " " & labDir.Text & " " & ctlDnsRemote.GetHostName & "@" & labRemoteAddress.Text)
    sb.AppendLine("")
    sb.AppendLine(labStatus.Text)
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
    ' Drops the first four characters of the enum name before display.
    sb.AppendLine("Status of DNS query: " & RemoteHostNameStatus.ToString.Substring(4))

    Dim frmPopup As frmPopupMsg = AccVb_TextDisplay(sb.ToString, "UDP/IP socket status", 10, -36, 640, 240, True, 0D)
    frmPopup.rtb.Font = New Font(FontFamily.GenericMonospace, 10)
  End Sub

  Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
    TrySend()
  End Sub

  Private Function TrySend() As Boolean
    ' True here means "accepted", not "sent". The packet stays queued for SentHandler or the
    ' timer.
    If m_bBusySnd Then
      Return True
    End If
    ' With nothing queued, a held partial packet goes out now as its own datagram.
    If m_qDataSnd.Count = 0 Then
      Timer1.Stop()
      If m_ufGather IsNot Nothing Then
        Dim bRes As Boolean = SendPacket(m_ufGather)
        m_ufGather = Nothing
        Return bRes
      Else
        Return True
      End If
    End If
    Return SendPacket(m_qDataSnd.Dequeue)
  End Function

  ''' <summary>
  ''' Returns False only when BeginSend fails synchronously. Later send errors reach ErrorHandler
  ''' through SendCallback.
  ''' </summary>
  Private Function SendPacket(uf As cUdpFragment) As Boolean
    ' After Close the client's Client is Nothing, so a new unbound client is created. Its local
    ' port is chosen by the system, so it is not shown.
    If m_us.uc Is Nothing OrElse m_us.uc.Client Is Nothing Then
      m_us.uc = New UdpClient
    End If
    ' This overwrites the endpoint that Receive bound. ErrorHandler then reports the most recent
    ' send target.
    m_us.iep = uf.iep
    m_us.uc.EnableBroadcast = uf.bBroadcast
    Try
      ' The busy flag is set before BeginSend because SendCallback can run on a pool thread before
      ' BeginSend returns, and it clears the flag there; setting it afterwards could leave it
      ' stuck at True.
      m_bBusySnd = True
      If m_i64FirstByteSent = 0 Then
        m_i64FirstByteSent = Now.Ticks
      End If
      m_i64LastByteSent = Now.Ticks
      m_us.uc.BeginSend(uf.aby, uf.aby.Length, m_us.iep, AddressOf SendCallback, m_us)
      labLocalAddress.Text = "sorry, I don't know"
      labRemoteAddress.Text = m_us.iep.Address.ToString & ":" & m_us.iep.Port
      labDir.Text = "-->"
      If ctlDnsRemote.IPAddress Is Nothing OrElse Not ctlDnsRemote.IPAddress.Equals(m_us.iep.Address) Then
        ctlDnsRemote.SetIpAddress(m_us.iep.Address)
      End If
      pbStatus.BackColor = Drawing.Color.Yellow
    Catch SckEx As SocketException
      Select Case SckEx.ErrorCode
        Case 10013 ' Permission denied
          ' 10013 is the Winsock access-denied code. It is only read as a missing broadcast flag
          ' when the literal limited-broadcast address was given.
          If SckEx.ErrorCode = 10013 AndAlso uf.sHostname = cnstIpV4AddressLimitedBroadcast AndAlso Not m_us.uc.EnableBroadcast Then
            labStatus.Text = "Broadcast is not enabled!"
          Else
            labStatus.Text = "SocketException " & SckEx.ErrorCode & " at ctlUdpSock.Send.BeginSend(" & uf.aby.Length & " bytes --> " & uf.sHostname & ":" & m_us.iep.Port & "): " & SckEx.ToString
          End If
        Case Else
          labStatus.Text = "SocketException " & SckEx.ErrorCode & " at ctlUdpSock.Send.BeginSend(" & uf.aby.Length & " bytes --> " & uf.sHostname & ":" & m_us.iep.Port & "): " & SckEx.ToString
      End Select
      pbStatus.BackColor = Drawing.Color.Red
      m_bBusySnd = False
      Return False
    Catch ex As Exception
      labStatus.Text = "Exception at ctlUdpSock.Send.BeginSend(" & uf.aby.Length & " bytes --> " & uf.sHostname & ":" & m_us.iep.Port & "): " & ex.ToString
      pbStatus.BackColor = Drawing.Color.Red
      m_bBusySnd = False
      Return False
    End Try
    Return True
  End Function

#End Region

End Class
