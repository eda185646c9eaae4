' Thin BQA client on top of cRcpClntBqaBase. Connect passes the address, port, password and BQA
' index to the base class, which runs the login and BQA selection. Each VBR line that the base
' forwards after the BQA is selected is split here into a command event and a URL event, and both
' carry the line's index.
Option Strict Off
Option Explicit On 

Imports AccVbLib
Imports AccVbLib.AccVbLib

''' <summary>
''' BQA-RCP-Client der Vms verbindet sich zum BQA-RCP-Server eines BQA, der im SERVERLISTENER läuft
''' </summary>
Public Class cRcpClntBqa
	Inherits cRcpClntBqaBase

    Public Event evBqaClntCmd(ByVal lIdx As Integer, ByVal sCmd As String)
    Public Event evBqaClntUrl(ByVal lIdx As Integer, ByVal sUrl As String)

    Public Sub New(sLocalRcpEndpoint As String, sMyLoginName As String)
        MyBase.New(sLocalRcpEndpoint, sMyLoginName)
    End Sub

    Private Sub Me_evDispose() Handles Me.evDispose
        RemoveHandler evCmdReceived, AddressOf EventhandlerCmdReceived
    End Sub

    Public Overloads Sub Connect(ByRef sIpAddress As String, ByRef sTcpPort As String, ByRef sRcpPwd As String, ByRef sBqaIndex As String)
        Call BqaRcpConnect(sIpAddress, sTcpPort, sRcpPwd, sBqaIndex)
    End Sub

    ''' <summary>
    ''' Rückgabekanal vom BQA: empfangene VBR-Kommandos und URLs als Ereignisse weiterreichen
    ''' </summary>
    Private Sub EventhandlerCmdReceived(ByVal oRcpLine As cStringList) Handles MyBase.evCmdReceived
        Dim lIdx As Integer

        lIdx = oRcpLine.GetValue("idx")
        ' An idx of 0 is turned into 1, so listeners always receive an index of at least 1. A line
        ' that carries both cmd and url raises both events with the same index.
        If lIdx = 0 Then	'Nur in der 1. Zeile
            lIdx = 1
        End If
        If oRcpLine.ExistValue("cmd") Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".EventhandlerCmdReceived cmd: " & oRcpLine.sList, 10)
            RaiseEvent evBqaClntCmd(lIdx, oRcpLine.GetValue("cmd"))
        End If
        If oRcpLine.ExistValue("url") Then
            LogMgr.LogMsg(Me, Me.GetType().ToString & ".EventhandlerCmdReceived url: " & oRcpLine.sList, 10)
            RaiseEvent evBqaClntUrl(lIdx, oRcpLine.GetValue("url"))
        End If
    End Sub

End Class
