' A form that owns a bounded pool of ctlTcpRcp controls, shown as stacked rows, and hands out an
' idle one for each outgoing connect, each listen and each accepted incoming socket. Init fills
' the pool in advance. GetFreeTcpCtl reuses the first control that is not busy and otherwise grows
' the pool up to m_lInstances. The IP checks, connection requests and module lists of the pooled
' controls are forwarded through this form's own events, so the application decides about
' addresses and protocol modules. Closing the form only hides it unless the application is
' exiting.
Imports System.Net
Imports System.Text
Imports AccVbLib

Partial Public Class frmTcpMgr
    ''' <summary>
    ''' Pixel height of one row. Row n is placed at y = 20 + 16*n, so index 3 sits at y = 68.
    ''' </summary>
    Const cnstTcpHeight As Integer = 16
 
    ''' <summary>
    ''' Encoding that Connect uses when the caller passes none, and the only one
    ''' ConnectionRequestHandler passes to Accept. Init may replace it.
    ''' </summary>
    Private m_enc As System.Text.Encoding = AccVbLib.AccVb_Encoding
    ''' <summary>
    ''' Upper limit of the pool. CreateNewTcpInstance returns Nothing once the list holds this many
    ''' controls. The limit is also shown in the window title.
    ''' </summary>
    Private m_lInstances As Integer = 200
    ''' <summary>
    ''' A control's position in this list equals the index it was given in Init, and
    ''' ConnectionRequestHandler passes the listener's IndexOf to Accept.
    ''' </summary>
    Private WithEvents m_oTcpList As List(Of ctlTcpRcp) = New List(Of ctlTcpRcp)

    Public Event evAddRcpModules(lstRcp As List(Of IRcp))

    <Obsolete("please use event evCheckIpAddressX instead")>
    Public Event evCheckIpAddress(cepIncomingTcpCall As IPEndPoint, ByRef bOk As Boolean)
    Public Event evCheckIpAddressX(sender As ctlTcpRcp, cepIncomingTcpCall As IPEndPoint, ByRef bOk As Boolean)

    Public Event evError(sender As ctlTcpRcp, ByRef sErrMsg As String)

    'Damit jede App seinen eigenen IpAdressenFilter ausführen kann wird für jede neue Verbindung beim Listen-Handler angefragt
    Public Event evTcpAccepted(oTcp As ctlTcpRcp)

    Friend Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' If the list already holds lInstances or more controls, the loop creates nothing, because
    ''' CreateNewTcpInstance refuses at the limit. A value of 0 or less leaves the pool empty and
    ''' makes every later request fail.
    ''' </summary>
    Public Sub Init(Optional StringEncoder As System.Text.Encoding = Nothing, Optional lInstances As Integer = 200)
        If StringEncoder IsNot Nothing Then
            m_enc = StringEncoder
        End If

        LogMgr.LogMsg(Me, "TcpMgr.Init creates " & lInstances & " TCP-controls...", 1)

        m_lInstances = lInstances
        For d = 1 To m_lInstances
            CreateNewTcpInstance()
        Next d

        'Das TCP/IP-Koonttrollelement muss sichtbar sein, sonst kommt der Socket nicht zust stande
        Show()
        Hide()
        LogMgr.LogMsg(Me, "TcpMgr.Init OK!", 1)
    End Sub

    ''' <summary>
    ''' Returns the connected control, or Nothing after raising evError. If the pool is exhausted,
    ''' evError receives Nothing as its sender.
    ''' </summary>
    Public Function Connect(oInitiator As IRcp, sIpAddress As String, sTcpPort As String,
                            Optional StringEncoder As System.Text.Encoding = Nothing,
                            Optional bNoDelay As Boolean = True) As ctlTcpRcp
        ' Label naming the requester in the pool-full message, for example "TcpMgr.Connect to
        ' host:port" when there is no initiator.
        Dim sInitiatorProtocol As String = "TcpMgr.Connect " & If(oInitiator Is Nothing, "to ", oInitiator.Protocol & " -> ") & sIpAddress & ":" & sTcpPort

        If StringEncoder Is Nothing Then
            StringEncoder = m_enc
        End If

        Connect = GetFreeTcpCtl(sInitiatorProtocol)
        If Connect Is Nothing Then
            'Ohne freien Socket kann die Verbindungsanfrage nicht akzeptiert werden
            RaiseEvent evError(Connect, "No more TCP sockets available to connect to " & sIpAddress & ":" & sTcpPort & " as wanted by " & If(oInitiator Is Nothing, "", oInitiator.Protocol))
        ElseIf Connect.Connect(oInitiator, sIpAddress, sTcpPort, StringEncoder, bNoDelay) Then
            'wir sind verbunden
        Else
            'Konnte b.z.w. wurde so nicht gestartet
            RaiseEvent evError(Connect, "Could not connect TCP to " & sIpAddress & ":" & sTcpPort & " as wanted by " & If(oInitiator Is Nothing, "", oInitiator.Protocol))
            ' The caller only gets Nothing, but the control stays in the pool and is handed out
            ' again once its IsBusy is False.
            Connect = Nothing
        End If
    End Function

    Public ReadOnly Property TcpList As List(Of ctlTcpRcp)
        Get
            Return m_oTcpList
        End Get
    End Property

    Public Event evHttpRequest(sender As cRcpSvrHttp, ByRef sPath As String, ByRef sQuery As String, ByRef aby() As Byte, ByRef bHandled As Boolean)

    ''' <summary>
    ''' Lets cRcpSvrHttp pass requests up to the application. Through the ByRef arguments a handler
    ''' can change the path, query and byte array and can set bHandled.
    ''' </summary>
    Friend Sub TelveRen_AnnounceHttpRequest(sender As cRcpSvrHttp, ByRef sPath As String, ByRef sQuery As String, ByRef aby() As Byte, ByRef bHandled As Boolean)
        RaiseEvent evHttpRequest(sender, sPath, sQuery, aby, bHandled)
    End Sub

    ''' <summary>
    ''' Follows the same pattern as Connect: a pooled control is taken, and Nothing is returned
    ''' after evError if none is free or listening fails.
    ''' </summary>
    Public Function Listen(sTcpPort As String, Optional sHostNameOrAddress As String = "",
                      Optional bNoDelay As Boolean = True, Optional i64ListenTimeoutSec As Long = 0) As ctlTcpRcp
        Listen = GetFreeTcpCtl("Listen on TCP/IP-Port " & sTcpPort)
        If Listen Is Nothing Then
            'Ohne freien Socket kann die Verbindungsanfrage nicht akzeptiert werden
            RaiseEvent evError(Listen, "No more TCP sockets available to listen on TCP port " & sTcpPort)
        ElseIf Listen.Listen(sTcpPort, sHostNameOrAddress, bNoDelay, i64ListenTimeoutSec) Then
            'wir sind verbunden
        Else
            'Konnte b.z.w. wurde so nicht gestartet
            RaiseEvent evError(Listen, "Could not listen on TCP port " & sTcpPort)
            Listen = Nothing
        End If
    End Function

    ''' <summary>
    ''' Builds a new list on each call, holding the dispatchers of the controls that currently have
    ''' one, in pool order.
    ''' </summary>
    Public Function GetDispatcherList() As List(Of cRcpDispatcher)
        GetDispatcherList = New List(Of cRcpDispatcher)
        For Each o In m_oTcpList
            If o.RcpDispatcher IsNot Nothing Then GetDispatcherList.Add(o.RcpDispatcher)
        Next
    End Function
    ''' <summary>
    ''' The obsolete event is raised first. Both events share bOk, so handlers of evCheckIpAddressX
    ''' see any value set by handlers of the old event.
    ''' </summary>
    Private Sub CheckIpAddressHandler(sender As ctlTcpRcp, cep As IPEndPoint, ByRef bOk As Boolean)
        RaiseEvent evCheckIpAddress(cep, bOk)
        RaiseEvent evCheckIpAddressX(sender, cep, bOk)
    End Sub

    ''' <summary>
    ''' The listening control stays on its port, while a different pooled control takes over the
    ''' socket. This may grow the pool.
    ''' </summary>
    Private Sub ConnectionRequestHandler(sender As ctlTcpRcp, sbc As ctlTcpSock.cSockBufCep, i64ListenTimeoutSec As Long)
        'Eine Socket-Verbindungsanfrage wird empfangen,
        'wir suchen einen freien Socket, der es annimmt
        'und starten das Rcp-Protokoll
        Dim oCtl As ctlTcpRcp = GetFreeTcpCtl("Connection Request from " & sbc.Socket.RemoteEndPoint.ToString)
        If oCtl Is Nothing Then
            'Ohne freien Socket kann die Verbindungsanfrage nicht akzeptiert werden
            RaiseEvent evError(oCtl, "No more TCP sockets available to accept incoming TCP request on port " & sender.LocalPort)
        ElseIf oCtl.Accept(m_oTcpList.IndexOf(sender), sbc, m_enc, i64ListenTimeoutSec) Then
            'Der Anfrage wird durch den TCP Control wird nun abgearbeitet
            RaiseEvent evTcpAccepted(oCtl)
        Else
            '... andernfalls wird der Socket nicnt angenommen
            'bei false wurde die accept-Anfrage zurück gewiesen
            RaiseEvent evError(oCtl, "Could not accept incoming TCP request on port " & sender.LocalPort)
        End If
    End Sub

    Private Sub AddRcpModulesHandler(sender As ctlTcpRcp, lstRcp As List(Of IRcp))
        RaiseEvent evAddRcpModules(lstRcp)
    End Sub

    Private Sub Me_evLanguage() Handles MyBase.evLanguage
        ' The %0 placeholder is filled with the pool limit.
        Text = " " & AccVb_AppFamily & " " & AccVb_AppComponent & " - " & f_ml.GetText(106, "TCP/IP Verbindungs-Liste (bis zu %0 Verbindungen)", m_lInstances)
        labNr.Text = f_ml.GetRow(107, "Nr.")
        LabLocalIP.Text = f_ml.GetRow(108, "lokale IP")
        labRemoteIP.Text = f_ml.GetRow(109, "Gegenstelle IP")
        labRemoteHostName.Text = f_ml.GetRow(116, "Remote hostname (DNS)")
        labTCPstatus.Text = f_ml.GetRow(110, "TCP Status")
        labRCPstatus.Text = f_ml.GetRow(111, "Protocol modules [home <--> guest]: RCP Status")
    End Sub

    ''' <summary>
    ''' Detaches the three handlers that CreateNewTcpInstance attached to each pooled control.
    ''' </summary>
    Private Sub Me_evDispose(bDisposing As Boolean) Handles MyBase.evDispose
        For Each oCtl In m_oTcpList
            RemoveHandler oCtl.evCheckIpAddress, AddressOf CheckIpAddressHandler
            RemoveHandler oCtl.evConnectionRequest, AddressOf ConnectionRequestHandler
            RemoveHandler oCtl.evAddRcpModules, AddressOf AddRcpModulesHandler
        Next
    End Sub

    Private Sub frmTcpMgr_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only while the application is exiting is the pool cleared and the close allowed.
        ' Otherwise the close is cancelled and the form is hidden, so the pooled connections keep
        ' running.
        If AccVb_AppStatus = APPSTATUS.IsExiting Then
            'erst das Beenden zulassen, wenn sich alle TCP-Ctls ausloggen konnten
            m_oTcpList.Clear()
        Else
            Hide()
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' The scan is linear, so the lowest idle row wins. The pool grows only when every existing
    ''' control is busy. If growth fails, a catastrophic message naming sRequester is shown and
    ''' Nothing is returned.
    ''' </summary>
    Private Function GetFreeTcpCtl(sRequester As String) As ctlTcpRcp
        '1. Existierende freie TCP/IP-Ctl durchsuchen
        For Each oCtl In m_oTcpList
            If Not oCtl.IsBusy Then
                Return oCtl
            End If
        Next
        'Keinen freien-Instanz gefunden,
        '2. neue Instanz generieren
        GetFreeTcpCtl = CreateNewTcpInstance()
        If GetFreeTcpCtl Is Nothing Then
            AccVb_Msg(Me, MSGLEVEL.CatastrophicError, f_ml.GetRow(112, "TCP-Manager"),
                        f_ml.GetText(113, "Die maximale Anzahl TCP/IP-Verbindungen ist erreicht.\rDie aktuelle Verbindungsanforderung von '%0' kann daher nicht mehr bedient werden.",
                        sRequester),
                        f_ml.GetRow(115, "Beenden Sie andere Verbindungen und versuchen Sie es dann erneut"),
                        Nothing, "", "TcpErr_TcpMgr.GetFreeTcpCtl",
                        MSG_ACCEPTSTAT.KeepLatch, False, False)
        End If
    End Function

    Private Function CreateNewTcpInstance() As ctlTcpRcp
        ' The current count becomes the new index, so indices run from 0 to m_lInstances - 1 and
        ' always match the list positions.
        Dim lNewIndex As Integer = m_oTcpList.Count

        If lNewIndex >= m_lInstances Then
            Return Nothing
        Else
            CreateNewTcpInstance = New ctlTcpRcp
            m_oTcpList.Add(CreateNewTcpInstance)
            With CreateNewTcpInstance
                .Parent = Me
                ' Rows start 20 pixels from the top, below the header labels, and step down by
                ' cnstTcpHeight.
                .Location = New System.Drawing.Point(2, 20 + cnstTcpHeight * lNewIndex)
                .Height = cnstTcpHeight
                .Init(lNewIndex)
                .Visible = True
            End With
            Controls.Add(CreateNewTcpInstance)

            ' These handlers are removed again in Me_evDispose.
            AddHandler CreateNewTcpInstance.evCheckIpAddress, AddressOf CheckIpAddressHandler
            AddHandler CreateNewTcpInstance.evConnectionRequest, AddressOf ConnectionRequestHandler
            AddHandler CreateNewTcpInstance.evAddRcpModules, AddressOf AddRcpModulesHandler
        End If

    End Function
End Class
