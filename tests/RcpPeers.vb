Imports TelveRen

''' <summary>An NPL RCP client as a program derives it, recording what it is told.</summary>
Public Class TestClnt
    Inherits cRcpClntNplBase

    Public AliveOk As Integer
    Public Errors As New List(Of String)

    Public Sub New()
        MyBase.New("TestClient", "TEST_RCP", "tester", "TestKey", "1.0")
    End Sub

    Public ReadOnly Property IsEncrypted As Boolean
        Get
            Return Tcp IsNot Nothing AndAlso Tcp.IsEncrypted
        End Get
    End Property

    Private Sub OnLine() Handles MyBase.evRcpAliveOk
        If RcpGetConStat() = CONSTAT.CONSTAT_AUTHVALID Then AliveOk += 1
    End Sub

    Private Sub OnError(ByRef sModule As String, ByRef sMsg As String) Handles MyBase.evRcpError
        Errors.Add(sMsg)
    End Sub
End Class

''' <summary>An NPL RCP server module whose password is "secret".</summary>
Public Class TestSvr
    Inherits cRcpSvrNplBase

    Public Sub New()
        MyBase.New("TestService", "TEST_RCP", "TestKey")
    End Sub

    Private Sub OnPwd(ByRef sPwd As String, bPwdEncryption As Boolean) Handles MyBase.evGetRcpPassword
        sPwd = "secret"
    End Sub
End Class

''' <summary>One listening port for the tests, offering the protocol modules as a program does.</summary>
Public Module TcpFixture
    Private s_iPort As Integer

    ''' <summary>Initialises TcpMgr and starts listening on the first call.</summary>
    Public Function Port() As Integer
        If s_iPort = 0 Then
            s_iPort = Ui.FreePort
            Ui.Run(Sub()
                       TcpMgr.Init(Nothing, 20)
                       AddHandler TcpMgr.evAddRcpModules, Sub(lst As List(Of IRcp)) lst.Add(New TestSvr)
                       TcpMgr.Listen(s_iPort.ToString, "127.0.0.1")
                   End Sub)
        End If
        Return s_iPort
    End Function
End Module
