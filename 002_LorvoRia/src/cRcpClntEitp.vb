' Sends images to a remote station over a line-based text protocol, with all text encoded in code
' page 1252. Connect opens the TCP link, the connected handler sends a login line, and incoming
' data collects in m_sBuf until a connect OK line marks the protocol as connected. SendImg then
' wraps each image between a start header and an end line and stores its identifier in m_sSentImg.
' The receive handler cuts acknowledgement lines out of the buffer and raises evImgSent when one
' matches that identifier. Progress and errors go to this instance's slot in p_losStatus, and a
' closed connection clears the protocol state.
Option Strict Off
Option Explicit On

Imports TelveRen
Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' Klasse cRcpClntEitp, implementiert die Client-Seite von EITP.
''' Mit EITP werden Bilder vom VMS an die Gegenstelle übertragen.
''' Nach der Verbindung wird evConnected ausgelöst, nach der Bestätigung
''' eines gesendeten Bildes evImgSent.
''' </summary>
''' <remarks>
''' 15.01.09 Aus Leistungsgründen IP-Logging abgeschaltet
''' </remarks>
<System.Obsolete("use EitpImageClient instead")>
Public Class cRcpClntEitp
    Inherits cRcpBase
    Private Const cnstLocalEndpoint As String = "EBÜS ImageTransfer Client"
    Private Const cnstRcpName As String = "EITP"
    Private Const cnstMcStart As String = "magic code=EBÜS Bildübertragung Start"
    Private Const cnstMcEnd As String = "magic code=EBÜS Bildübertragung Ende"
    Private Const cnstMcAcknowledge As String = "magic code=EBÜS Bildübertragung bestätigt"

    Private m_iMyStatusIdx As Integer
    Private m_bRcpConnected As Boolean
    ''' <summary>
    ''' Received text that has not been consumed yet. Data can arrive in pieces, so lines are taken
    ''' out only once they are complete.
    ''' </summary>
    Private m_sBuf As String
    ''' <summary>
    ''' Identifier of the single image awaiting acknowledgement, in the form so:bq:time-&gt;type, or
    ''' empty when none is pending.
    ''' </summary>
    Private m_sSentImg As String
    Private m_lImgCtrSent As Integer

    Public Sub New()
        MyBase.New(cnstLocalEndpoint, cnstRcpName)
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("disconnected")
    End Sub

    Public Event evConnected()
    Public Event evImgSent(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String, ByVal eType As VIDEOWINTYP)
    Public Event evError(ByVal sMsg As String)

    Private Sub Me_evDispose() Handles Me.evDispose
        RemoveHandler evTcpConnected, AddressOf EventhandlerTcpConnected
        RemoveHandler evTcpIncomingData, AddressOf EventhandlerTcpIncomingData
        RemoveHandler evTcpError, AddressOf EventhandlerTcpError
        RemoveHandler evTcpClosed, AddressOf EventhandlerClosed
        m_lImgCtrSent = 0
    End Sub

    Public Overloads Function Connect(ByVal sIpAddress As String, ByVal sTcpPort As String) As Boolean
        ' Code page 1252 is single-byte, which lets SendImg carry binary image data as a string
        ' with one character per byte.
        Connect = TcpConnect(sIpAddress, sTcpPort, System.Text.Encoding.GetEncoding(1252), True)
    End Function

    Public Overloads Sub Disconnect()
        m_bRcpConnected = False
        Call TcpDisconnect()
    End Sub

    Public ReadOnly Property IsConnected() As Boolean
        Get
            IsConnected = m_bRcpConnected
        End Get
    End Property

    Public Function SendImg(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String, ByVal eType As VIDEOWINTYP, ByVal aby() As Byte) As Boolean
        Dim sHdr As String, sBuf As String, sChkID As String, sMsg As String

        If m_bRcpConnected = False Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".SendImg: Could not send image because EITP is not connected", 2)
            Return False
        End If
        sBuf = ""
        If Not aby Is Nothing Then
            ' One character per byte means imglen below equals the byte count: a 5000-byte image
            ' yields imglen=5000.
            sBuf = System.Text.Encoding.GetEncoding(1252).GetString(aby)
        End If

        ' The enum is concatenated as its numeric value, here and in the identifier. The
        ' acknowledgement side builds it the same way, so the two can be compared as strings.
        sHdr = cnstMcStart & vbTab & "so=" & sSo & vbTab & "bq=" & sBq & vbTab & "time=" & sTc & vbTab & "type=" & eType & vbTab & "imglen=" & Len(sBuf) & vbCrLf
        sMsg = sHdr & sBuf & cnstMcEnd & vbCrLf
        If Not TcpSend(sMsg) Then
            p_losStatus(m_iMyStatusIdx) = "could not send img " & m_lImgCtrSent + 1
            ' The image sent before stays pending: its acknowledgement may still come.
            Return False
        End If
        sChkID = sSo & ":" & sBq & ":" & sTc & "->" & eType
        ' Only one pending identifier is kept. A new send replaces it, so an acknowledgement for
        ' the earlier image is then reported as a mismatch.
        If Len(m_sSentImg) Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".SendImg: A new imgage was sent, but acknowledge for previous image was not received yet: " & sChkID & " != " & m_sSentImg, 2)
        End If
        m_sSentImg = sChkID

        m_lImgCtrSent = m_lImgCtrSent + 1
        p_losStatus(m_iMyStatusIdx) = m_lImgCtrSent & ". image sending..."
        SendImg = True
    End Function

    Private Sub EventhandlerTcpConnected() Handles Me.evTcpConnected
        Dim sMsg As String

        sMsg = "connect " & p_sLocalRcpEndpoint & " to " & p_sRcpName & vbCrLf
        If Not TcpSend(sMsg) Then
            Call ErrorHandler(Me.GetType().ToString, MultiLang_Row(1267, "Absenden der Protokoll-Anmeldung ist fehlgeschlagen") & "!")
            Exit Sub
        End If
        Call TcpDisableLogging()
    End Sub

    Private Sub EventhandlerTcpIncomingData(ByRef sData As String, ByRef bThisIsForMe As Boolean) Handles Me.evTcpIncomingData
        Dim lPos As Integer, lEndPos As Integer, oStrLst As cStringList, lEndHdrPos As Integer
        Dim eVideoWinTyp As VIDEOWINTYP, sChkID As String, sSo As String, sBq As String, sTc As String

        m_sBuf = m_sBuf & sData
        If Not m_bRcpConnected Then
            lPos = InStr(1, m_sBuf, "connect OK" & vbCrLf)
            If lPos Then
                ' Searching from lPos finds the CRLF that ends the connect OK line. Only that line
                ' is cut out, and the text before and after it is kept.
                lEndPos = InStr(lPos, m_sBuf, vbCrLf)
                m_sBuf = Microsoft.VisualBasic.Left(m_sBuf, lPos - 1) & Mid(m_sBuf, lEndPos + Len(vbCrLf))
                p_losStatus(m_iMyStatusIdx) = "OK"
                m_bRcpConnected = True
                RaiseEvent evConnected()
            End If
            ' The handler returns here in either case. Acknowledgements that arrived in the same
            ' chunk as connect OK stay buffered until more data comes in.
            Exit Sub
        End If
        oStrLst = New cStringList("", vbTab)
        lPos = InStr(1, m_sBuf, cnstMcAcknowledge)
        While lPos > 0
            lEndPos = InStr(lPos, m_sBuf, vbCrLf)
            ' An acknowledgement without its CRLF is incomplete, so it stays in the buffer for the
            ' next call.
            If lEndPos = 0 Then
                Exit While
            End If
            oStrLst.sList = Mid(m_sBuf, lPos, lEndPos - lPos)
            ' The line and its CRLF are removed before evaluation, so the next search starts again
            ' at the beginning of the shorter buffer.
            m_sBuf = Microsoft.VisualBasic.Left(m_sBuf, lPos - 1) & Mid(m_sBuf, lEndPos + Len(vbCrLf))
            sSo = oStrLst.GetValue("so")
            sBq = oStrLst.GetValue("bq")
            sTc = oStrLst.GetValue("time")
            eVideoWinTyp = AccVb_String2Int32(oStrLst.GetValue("type"))

            ' Example: so=3, bq=1, time=12 and type=2 give 3:1:12->2, which must equal the
            ' identifier stored by SendImg.
            sChkID = sSo & ":" & sBq & ":" & sTc & "->" & eVideoWinTyp
            If sChkID = m_sSentImg Then
                m_sSentImg = ""
                RaiseEvent evImgSent(sSo, sBq, sTc, eVideoWinTyp)
                p_losStatus(m_iMyStatusIdx) = CStr(m_lImgCtrSent) & ". image sent, remaining buflen = " & Len(m_sBuf)
            Else
                Call ErrorHandler(Me.GetType().ToString, "Die Gegenstelle hat den Empfang von Bild '" & sChkID & "' bestätigt, gesendet wurde aber Bild '" & m_sSentImg & "'")
                p_losStatus(m_iMyStatusIdx) = "Error: Unexpected sentreceipt, remaining buflen = " & Len(m_sBuf)
            End If
            lPos = InStr(1, m_sBuf, cnstMcAcknowledge)
        End While
        Call cObjectMgr.DisposeObj(oStrLst)
    End Sub

    Private Sub EventhandlerTcpError(ByRef sModule As String, ByRef sMsg As String, ByRef bProcessed As Boolean) Handles Me.evTcpError
        bProcessed = True
        Call ErrorHandler(sModule, sMsg)
    End Sub

    Private Sub EventhandlerClosed() Handles Me.evTcpClosed
        p_losStatus(m_iMyStatusIdx) = "closed"
        m_bRcpConnected = False
        ' Clearing the flag, buffer and pending identifier means a new connection must again see
        ' connect OK before images can be sent.
        m_sBuf = ""
        m_sSentImg = ""
    End Sub

    Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
        If Len(sModule) Then
            sModule = sModule & ": "
        End If
        LogMgr.LogMsg(Me, Me.GetType().ToString & " with protocol " & p_sRcpName & " connected to " & RemoteRcpEndpointDescription & " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sModule & sMsg, 3)
        Call AccVb_Msg(Me, MSGLEVEL.MSG8_WARN, MultiLang_Row(1290, "Protokoll-Modul") & " " & p_sLocalRcpEndpoint, sModule & sMsg, "", Nothing, "", "RcpErrClntEitp", MSG_ACCEPTSTAT.MAS_NONE, True, True)
        ' Unlike the BQA client, this handler does not disconnect. It only logs, shows a warning
        ' and raises evError.
        RaiseEvent evError(sModule & sMsg)
    End Sub

End Class
