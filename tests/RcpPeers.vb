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

    ''' <summary>The folder the HTTP module serves; Nothing gives a module without one.</summary>
    Public HttpRoot As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "telveren-www-" & Process.GetCurrentProcess.Id)).FullName

    ''' <summary>Initialises TcpMgr and starts listening on the first call.</summary>
    Public Function Port() As Integer
        If s_iPort = 0 Then
            s_iPort = Ui.FreePort
            Ui.Run(Sub()
                       TcpMgr.Init(Nothing, 50)
                       AddHandler TcpMgr.evAddRcpModules, Sub(lst As List(Of IRcp))
                                                                  lst.Add(New TestSvr)
                                                                  lst.Add(If(HttpRoot Is Nothing, New cRcpSvrHttp(), New cRcpSvrHttp(HttpRoot)))
                                                                  lst.Add(New cRcpSvrMirror)
                                                              End Sub
                       TcpMgr.Listen(s_iPort.ToString, "127.0.0.1")
                   End Sub)
        End If
        Return s_iPort
    End Function
End Module

''' <summary>A raw TCP client for the servers under test (text in Windows-1252).</summary>
Public Class RawClient
    Implements IDisposable

    Private ReadOnly m_cl As New Net.Sockets.TcpClient
    Private ReadOnly m_enc As Text.Encoding = Text.Encoding.GetEncoding(1252)
    Private ReadOnly m_sb As New Text.StringBuilder

    Public Sub New(iPort As Integer)
        m_cl.Connect("127.0.0.1", iPort)
        m_cl.ReceiveTimeout = 5000
    End Sub

    Public Sub Send(s As String)
        Dim aby() As Byte = m_enc.GetBytes(s)
        m_cl.GetStream.Write(aby, 0, aby.Length)
    End Sub

    ''' <summary>Reads until the condition holds on all text received, or the peer closes.</summary>
    Public Function Receive(bDone As Func(Of String, Boolean)) As String
        Dim buf(65535) As Byte
        Try
            Do Until bDone(m_sb.ToString)
                Dim n As Integer = m_cl.GetStream.Read(buf, 0, buf.Length)
                If n = 0 Then Exit Do
                m_sb.Append(m_enc.GetString(buf, 0, n))
            Loop
        Catch ex As IO.IOException
        End Try
        Return m_sb.ToString
    End Function

    ''' <summary>An HTTP GET: the whole answer, up to the end of the body that Content-Length gives.</summary>
    Public Function HttpGet(sPath As String) As String
        Send("GET " & sPath & " HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
        Return Receive(Function(s)
                           Dim iHead As Integer = s.IndexOf(vbCrLf & vbCrLf)
                           Dim m = Text.RegularExpressions.Regex.Match(s, "Content-Length: (\d+)")
                           Return iHead >= 0 AndAlso m.Success AndAlso s.Length >= iHead + 4 + CInt(m.Groups(1).Value)
                       End Function)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_cl.Close()
    End Sub
End Class
