' Sends images to a remote instance over TCP using a line-based protocol. Connecting opens TCP,
' then the handler for the TCP connection sends a handshake line. Only the reply line "connect OK"
' marks the protocol as connected. After that, SendImg sends a tab-separated header followed by
' the raw image bytes, and the ID of the image is remembered. Incoming data is split into CRLF
' lines by m_oDefragLines. Each completed line is checked against the remembered ID as an
' acknowledgement. Progress is written to this instance's slot in the shared status list.
Option Explicit On
Option Infer Off

Imports TelveRen
Imports AccVbLib

''' <summary>Image Transfer Protocol </summary>
''' <history>
''' V1.0.4 10.04.2014 Beta Release
''' V2.0.0 06.11.18 Unicode removed
''' V2.0.5 05.06.20 requires defragline object instead of chr(255)-parsing
''' </history>
Public Class EitpImageClient
    Inherits cRcpBase

    ''' <summary>
    ''' Passed to the base constructor together with the protocol name. The handshake line is built
    ''' from p_sLocalRcpEndpoint and p_sRcpName.
    ''' </summary>
    Private Const cnstLocalEndpoint = "EBÜS ImageTransfer Client Ver2"
    Private Const cnstRcpName = "EITP2"

    ''' <summary>
    ''' Set in New to the list count before this instance adds its first entry, so it points at that
    ''' entry.
    ''' </summary>
    Private m_iMyStatusIdx As Integer   'ExplorerTree-Status of this instance of this class
    ''' <summary>
    ''' True only after the remote replies "connect OK", not merely after TCP connects. It gates
    ''' SendImg and decides how incoming lines are read.
    ''' </summary>
    Private m_bRcpConnected As Boolean
    Private m_sBuf As String
    ''' <summary>
    ''' ID of the image awaiting acknowledgement, in the form "so:bq:time-&gt;type", e.g.
    ''' "A:3:12-&gt;1" for so=A, bq=3, time=12, type VWT_LIVE. Empty means none is pending.
    ''' </summary>
    Private m_sSentImg As String    'just for checking, if ACK is received from remote instance
    ''' <summary>
    ''' Incremented per send attempt and decremented again if either send step fails.
    ''' </summary>
    Private m_lImgCtrSent As Integer
    ''' <summary>
    ''' Either unset or a tab-prefixed "bqaidx=" field, which SendImg appends right after the time
    ''' field of each header.
    ''' </summary>
    Private m_sBqaIdx As String
    ''' <summary>
    ''' Splits the incoming stream at CRLF and raises evLineComplete per line.
    ''' </summary>
    Private WithEvents m_oDefragLines As cDefragLines

#Region "dispose-mgmt"

    ''' <summary>
    ''' Detaches the TCP handlers and resets the image counter.
    ''' </summary>
    Private Sub Me_evDispose() Handles Me.evDispose
        RemoveHandler evTcpConnected, AddressOf EventhandlerTcpConnected
        RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        RemoveHandler evTcpError, AddressOf EventhandlerTcpError
        RemoveHandler evTcpClosed, AddressOf EventhandlerTcpClosed

        m_lImgCtrSent = 0

    End Sub
#End Region

#Region "Events"

    Public Event evConnected()
    Public Event evImgSent(sSo As String, sBq As String, sTc As String, eType As VIDEOWINTYP)
    Public Event evError(sMsg As String)

#End Region

    ''' <summary>Returns success of connect-handshake</summary>
    ''' <param name="sBqaIdx">currently not used</param>
    ''' <remarks>connect-status is available in property IsConnected</remarks>
    Public Function Connect(sIpAddress As String, sTcpPort As String, Optional sBqaIdx As String = "") As Boolean
        ' A non-empty index is stored. An empty one leaves any earlier value in place.
        If Len(sBqaIdx) Then
            m_sBqaIdx = vbTab + "bqaidx=" + sBqaIdx
        End If
        ' The result only reflects the TCP connect. Protocol readiness comes later through
        ' evConnected and IsConnected.
        Connect = MyBase.TcpConnect(sIpAddress, sTcpPort, System.Text.Encoding.Default, True)
    End Function
    Public Sub Disconnect()
        m_bRcpConnected = False
        MyBase.TcpDisconnect()
    End Sub
    Public ReadOnly Property IsConnected As Boolean
        Get
            IsConnected = m_bRcpConnected
        End Get
    End Property

    ''' <returns>success of call to file sent</returns>
    Function SendImg(sSo As String, sBq As String, sTc As String, iWidth As Integer, iHeight As Integer, eType As VIDEOWINTYP,
                     ByVal aby() As Byte) As Boolean
        SendImg = False
        ' Refuses to send before the "connect OK" handshake has arrived.
        If Not m_bRcpConnected Then
            LogMgr.LogMsg(Me, Me.GetType.ToString + ".SendImg: Could not send image because EITP2 is not connected", 2)
            Return False
        End If
        ' A missing acknowledgement is only logged. Sending continues and overwrites the pending
        ' ID.
        If Len(m_sSentImg) Then
            LogMgr.LogMsg(Me, Me.GetType.ToString & ".SendImg(" & sSo & ":" & sBq & ":" & sTc & "->" & eType &
                          ") was called, but acknowledge for previous image '" & m_sSentImg & "' was not received yet", 2)
        End If

        'contruct and send header
        Dim sHeader As String = "so=" & sSo &
                           vbTab & "bq=" & sBq &
                           vbTab & "time=" & sTc & m_sBqaIdx &
                           vbTab & "wid=" & iWidth &
                           vbTab & "hei=" & iHeight &
                           vbTab & "type=" & eType &
                           vbTab & "imglen=" & aby.Length & vbCrLf

        ' Recorded before sending so an acknowledgement arriving quickly can already match. The
        ' enum is concatenated as its number, in the same way the ack handler builds its ID.
        m_sSentImg = sSo & ":" & sBq & ":" & sTc & "->" & eType
        m_lImgCtrSent += 1
        p_losStatus(m_iMyStatusIdx) = m_lImgCtrSent & ". image sending..."

        ' Header first, then bytes. A failure at either step clears the pending ID and rolls the
        ' counter back.
        If Not MyBase.TcpSend(sHeader) Then
            p_losStatus(m_iMyStatusIdx) = "could not send header of img " & m_lImgCtrSent
            m_sSentImg = ""
            m_lImgCtrSent -= 1
            Exit Function
        End If

        'send bytes
        If Not MyBase.TcpSend(aby) Then
            p_losStatus(m_iMyStatusIdx) = "could not send binary data of img " & m_lImgCtrSent
            m_sSentImg = ""
            m_lImgCtrSent -= 1
            Exit Function
        End If

        SendImg = True
    End Function

    ''' <summary>
    ''' Sends the protocol handshake once TCP is up. TCP logging is switched off only if that send
    ''' succeeds.
    ''' </summary>
    Private Sub EventhandlerTcpConnected() Handles Me.evTcpConnected
        Dim sMsg As String = "connect " + p_sLocalRcpEndpoint +
                             " to " + p_sRcpName + vbCrLf
        If Not MyBase.TcpSend(sMsg) Then
            ErrorHandler(Me.GetType.ToString,
                                      MultiLang_Row(1267, "Absenden der Protokoll-Anmeldung ist fehlgeschlagen") + "!")
            Exit Sub
        End If
        MyBase.TcpDisableLogging()
    End Sub

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean) Handles Me.evTcpIncomingData
        ' Raw data is only buffered here. Complete lines arrive through
        ' m_oDefragLines_evLineComplete.
        m_oDefragLines.Analyse(sData)
    End Sub
    Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean) Handles Me.evTcpError
        ' Marks the error as handled before reporting it through this class's own path.
        bProcessed = True
        ErrorHandler(sModule, sMsg)
    End Sub
    Private Sub EventhandlerTcpClosed() Handles Me.evTcpClosed
        p_losStatus(m_iMyStatusIdx) = "closed"

        ' Resets protocol state so a new handshake is required.
        m_bRcpConnected = False
        m_sBuf = ""
        m_sSentImg = ""
    End Sub

    Private Sub m_oDefragLines_evLineComplete(ByRef sLine As String) Handles m_oDefragLines.evLineComplete
        Dim sSo As String
        Dim sBq As String
        Dim sTc As String
        Dim eType As VIDEOWINTYP

        ' Before the handshake, only the exact line "connect OK" matters. After it, every line is
        ' treated as an acknowledgement.
        If m_bRcpConnected Then
            'image transmitted was transmitted
            Dim oSl As New cStringList(sLine, vbTab)
            sSo = oSl.GetValue("so", "")
            sBq = oSl.GetValue("bq", "")
            sTc = oSl.GetValue("time", "")
            Dim sStatus As String = oSl.GetValue("status", "")
            ' The type is parsed to a number so the rebuilt ID matches the format used in SendImg.
            eType = AccVb_String2Int32(oSl.GetValue("type", ""))
            cObjectMgr.DisposeObj(oSl)
            Dim sId As String = sSo & ":" & sBq & ":" & sTc & "->" & eType
            ' A mismatch, including an ack when nothing is pending, is reported as an error and
            ' the pending ID is kept.
            If sId = m_sSentImg Then
                m_sSentImg = ""
                RaiseEvent evImgSent(sSo, sBq, sTc, eType)
                p_losStatus(m_iMyStatusIdx) = m_lImgCtrSent &
                                              ". image sent, remaining buflen = " & Len(m_sBuf) &
                                              ", status message from remote instance: " & sStatus
            Else
                ErrorHandler(Me.GetType.ToString, "Die Gegenstelle hat den Empfang von Bild '" & sId &
                                                  "' bestätigt, gesendet wurde aber Bild '" & m_sSentImg & "', status message from remote instance: " & sStatus)
                p_losStatus(m_iMyStatusIdx) = "Error: Unexpected sentreceipt, remaining buflen = " & Len(m_sBuf) &
                                              ", status message from remote instance: " & sStatus
            End If
        Else
            If sLine = "connect OK" Then
                p_losStatus(m_iMyStatusIdx) = "OK"
                m_bRcpConnected = True
                RaiseEvent evConnected()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs at level 3, shows a fatal message, then raises evError with the module-prefixed text.
    ''' </summary>
    Private Sub ErrorHandler(sModule As String, sMsg As String)
        If Len(sModule) Then sModule = sModule + ": "
        LogMgr.LogMsg(Me, Me.GetType.ToString + " with protocol " + p_sRcpName _
                    + " connected to " + RemoteRcpEndpointDescription + " receives TcpError: Status=" _
                    + GetStatus(-1) + ", Msg=" + sModule + sMsg, 3)
        AccVb_Msg(Me, MSGLEVEL.FATALERR, MultiLang_Row(1290, "Protokoll-Modul") + " " + p_sLocalRcpEndpoint,
                  sModule + sMsg, "", Nothing, "", "RcpErrEITP2", accOkOnlyX, True, True)
        RaiseEvent evError(sModule + sMsg)
    End Sub


    Public Sub New()
        MyBase.New(cnstLocalEndpoint, cnstRcpName)

        'init status display
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("disconnected")

        For Each en As VIDEOWINTYP In System.Enum.GetValues(GetType(VIDEOWINTYP))
            Select Case en
                Case VIDEOWINTYP.VWT_ALL
                    p_losStatus.Add("count msgs from all types: " & en)
                Case Else
                    p_losStatus.Add("count msgs of type " & en)
            End Select
        Next

        'init defrag
        m_oDefragLines = New cDefragLines(vbCrLf, True, False)
    End Sub

End Class

Public Module LorvoRiaGlobal
    ''' <summary>
    ''' Values are transmitted as numbers in the "type" header field and parsed back from
    ''' acknowledgements.
    ''' </summary>
    Public Enum VIDEOWINTYP
        VWT_ALL = -1
        VWT_ALRM = 0
        VWT_LIVE = 1
        VWT_PREA = 2
        VWT_HIST = 3
        VWT_PREVIEW = 4
    End Enum
End Module
