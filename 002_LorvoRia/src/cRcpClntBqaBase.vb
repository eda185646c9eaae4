' Client for the BQA_RCP protocol that logs in through cRcpClntNplBase, selects one BQA by index
' and then relays VBR lines to derived classes. Control runs as a chain of base-class events.
' BqaRcpConnect stores the index and calls RcpConnect, and the login-OK handler sends the select
' command. The line handler then moves eRcpStat from RS_SELECT_BQA to RS_BQA_SELECTED, and on to
' RS_END when the command end arrives. The state is kept in m_eRcpStat and copied as text into a
' slot of the shared p_losStatus list, and any disconnect that the base reports ends in
' AccVb_Terminate.
Option Strict On
Option Explicit On
Imports TelveRen
Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' Re-Implementierung von cRcpClntVb
''' </summary>
Public Class cRcpClntBqaBase
    Inherits cRcpClntNplBase
    Private Const MINVER_BQA_RCP As String = "1.12.0"
    Private Const cnstRcpName As String = "BQA_RCP"
    Private Const RCPKEY As String = "RCP_KEY_PLACEHOLDER"
    Private m_lBqaIndex As Integer
    Private m_eRcpStat As eRcpStat
    Private m_iMyStatusIdx As Integer
    Private m_sRcpPwd As String

    Public Sub New(sLocalRcpEndpoint As String, sMyLoginName As String)
        MyBase.New(sLocalRcpEndpoint, cnstRcpName, sMyLoginName, RCPKEY, MINVER_BQA_RCP)
        ' Reserves the next free slot in the shared status list. With three entries already
        ' present, this instance writes to index 3 from then on.
        m_iMyStatusIdx = p_losStatus.Count
        p_losStatus.Add("")
    End Sub

    Protected Event evCmdReceived(ByVal oRcpLine As cStringList)
    Protected Event evError(ByVal sMsg As String)
    Protected Event evDisconnected()

    Private Enum eRcpStat
        RS_IDLE
        RS_SELECT_BQA
        RS_BQA_SELECTED
        RS_END
        RS_DISCONNECTED
    End Enum

    Private Sub Me_evDispose() Handles Me.evDispose
        RemoveHandler evRcpLoginOk, AddressOf EventhandlerLoginOk
        RemoveHandler evRcpLineReceived, AddressOf EventhandlerRcpLineReceived
        RemoveHandler evRcpAliveOk, AddressOf EventhandlerAliveOk
        RemoveHandler evRcpError, AddressOf EventhandlerRcpError
        RemoveHandler evRcpDisconnectX, AddressOf EventhandlerRcpDisconnect
    End Sub

    Protected Function BqaRcpConnect(ByRef sIpAddress As String, ByRef sTcpPort As String, ByRef sRcpPwd As String, ByRef sBqaIndex As String) As Boolean
        Dim sParaLst As List(Of String)
        Dim sMsg As String

        Me.m_sRcpPwd = sRcpPwd
        ' The index is converted once here, and the login handler reuses it for the select
        ' command.
        Me.m_lBqaIndex = AccVb_String2Int32(sBqaIndex)
        sMsg = "Connect " & p_sLocalRcpEndpoint & " to BQA[" & sBqaIndex & "]@" & sIpAddress & ":" & sTcpPort
        LogMgr.LogMsg(Me, sMsg, 1)
        sParaLst = New List(Of String)
        ' The local endpoint name is sent as the devtype parameter of the login.
        sParaLst.Add("devtype=" & p_sLocalRcpEndpoint)
        BqaRcpConnect = Me.RcpConnect(sIpAddress, "", sTcpPort, sRcpPwd, sParaLst, 30, False)
    End Function

    Private Sub EventhandlerLoginOk() Handles Me.evRcpLoginOk
        '13.04.18 Select Bqa muss erst wenn Login erledigt
        Call RcpSendCmd("select bqa" & vbTab & "bqa=" & Me.m_lBqaIndex, "", 30)
        SetStatus(eRcpStat.RS_SELECT_BQA)
    End Sub

    Private Sub EventhandlerRcpLineReceived(ByRef sLine As String, ByRef sRsp As String, ByRef sId As String, ByRef bProcessed As Boolean) Handles Me.evRcpLineReceived
        ' The line is parsed as tab-separated key=value pairs, so cmt, cmd or url can be looked up
        ' by name.
        Dim oRcpLine As New cStringList(sLine, vbTab)

        ' Defaults to handled. Only the Case Else branch hands unknown responses back to the base
        ' class.
        bProcessed = True
        Try
            Select Case sRsp
                Case "select bqa OK"
                    ' A select bqa OK is accepted only while the client is waiting for it; in any
                    ' other state it goes to UnrequestedResponse. On acceptance the timeout is
                    ' reset, success is logged and a connect event is sent to the server.
                    If m_eRcpStat = eRcpStat.RS_SELECT_BQA Then
                        SetStatus(eRcpStat.RS_BQA_SELECTED)
                        Call RcpResetTimeout()
                        LogMgr.LogMsg(Me, "Connection to BQA[" & m_lBqaIndex & "]@" & Tcp.RemoteHost & " (" & Tcp.RemoteIP & ") via TCP[" & Tcp.index & "] was established successfully!", 1)
                        Call RcpSendEvent("connect", 1, "")
                    Else
                        UnrequestedResponse(sRsp, "")
                    End If
                Case "select bqa failed"
                    ' The cmt value carries the server's reason. ErrorHandler logs it, shows a
                    ' warning and disconnects.
                    ErrorHandler(Me.GetType().ToString & ".LineComplete", "BQA-Auswahl fehlgeschlagen, Grund: " & oRcpLine.GetValue("cmt"))
                Case "vbr"
                    ' Lines are forwarded only once the BQA is selected, but the end check below
                    ' runs in every state.
                    If m_eRcpStat = eRcpStat.RS_BQA_SELECTED Then
                        RaiseEvent evCmdReceived(oRcpLine)
                    End If
                    If oRcpLine.ExistValue("cmd") Then
                        Dim cmd As String = oRcpLine.GetValue("cmd")
                        If cmd = "end" Then
                            ' Disconnect checks for RS_END to decide between AccVb_Terminate and
                            ' RS_DISCONNECTED.
                            SetStatus(eRcpStat.RS_END)
                            LogMgr.LogMsg(Me, "VBR-Interpreter end", 1)
                            Call RcpLogout("")
                        End If
                    End If
                Case Else
                    bProcessed = False
            End Select
        Catch ex As Exception
            ' Exceptions are reported as a warning, together with the remote endpoint, the
            ' connection index when a Tcp object exists, and the escaped line. They are not
            ' rethrown.
            Dim sConnectionInfo As String = ""
            If Tcp IsNot Nothing Then
                sConnectionInfo = "Connection index: " & Tcp.index & vbCr
            End If
            AccVb_Msg(Me, MSGLEVEL.MSG8_WARN, Me.GetType.ToString, ex.ToString, "?", Nothing, "Remote endpoint: " & RemoteRcpEndpointDescription & vbCr & sConnectionInfo & "Received RCP line: " & AccVb_Escaping(sLine), "", MSG_ACCEPTSTAT.MAS_NONE, True, True)
        End Try
        ' Runs after the Try block, so the parsed line is also disposed after an exception.
        Call cObjectMgr.DisposeObj(oRcpLine)
    End Sub

    Private Sub EventhandlerAliveOk() Handles Me.evRcpAliveOk
    End Sub

    Private Sub EventhandlerRcpError(ByRef sModule As String, ByRef sMsg As String) Handles Me.evRcpError
        ' The separator is added only for a non-empty module, giving module: message or just
        ' message.
        If Len(sModule) <> 0 Then
            sModule = sModule & ": "
        End If
        LogMgr.LogMsg(Me, "RcpClntVi with protocol " & p_sRcpName & " receives TcpError: Status=" & GetStatus(-1) & ", Msg=" & sModule & sMsg, 3)
        RaiseEvent evError(sModule & sMsg)
        Call RcpLogout("")
    End Sub

    Private Sub EventhandlerRcpDisconnect(ByVal eReason As cRcpBase.DISCONNECTREASON, ByRef sReason As String) Handles MyBase.evRcpDisconnectX
        ' The state is reset and listeners are told before AccVb_Terminate is called with the
        ' disconnect reason.
        SetStatus(eRcpStat.RS_IDLE)
        RaiseEvent evDisconnected()
        AccVb_Terminate("BQA_RCP Disconnected cause " & eReason.ToString & ": " & sReason)
    End Sub


    Private Sub SetStatus(ByVal eRcpStat As eRcpStat)
        Me.m_eRcpStat = eRcpStat
        ' The status slot shows the enum name, for example RS_BQA_SELECTED.
        p_losStatus(m_iMyStatusIdx) = m_eRcpStat.ToString
    End Sub

    Private Sub Disconnect()
        Call TcpDisconnect()
        If m_eRcpStat = eRcpStat.RS_END Then
            AccVb_Terminate("Kommando End empfangen")
        Else
            SetStatus(eRcpStat.RS_DISCONNECTED)
        End If
    End Sub

    Private Sub ErrorHandler(ByVal sModule As String, ByVal sMsg As String)
        ' Logging comes first, so the logged status is read before Disconnect changes the state.
        LogMgr.LogMsg(Me, p_sLocalRcpEndpoint & ".OnErr: Status=" & GetStatus(-1) & ", Module=" & sModule & ", Msg=" & sMsg, 3)
        AccVb_Msg(Me, MSGLEVEL.MSG8_WARN, "VI_RCP", sMsg, "", Nothing, "", "", MSG_ACCEPTSTAT.MAS_NONE, True, True)
        Call Disconnect()
    End Sub

End Class
