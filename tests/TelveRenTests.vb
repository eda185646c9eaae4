Imports TelveRen
Imports Xunit

Public Class TelveRenTests
    Private Shared Function Connect(sPwd As String, Optional bEncrypt As Boolean = False, Optional iPort As Integer = 0) As TestClnt
        ' The shared listener is started even when another port is given, so TcpMgr and TestSvr
        ' are set up before any connect; iPort 0 means that listener's port.
        Dim iListenPort As Integer = TcpFixture.Port
        If iPort = 0 Then iPort = iListenPort
        Return Ui.Run(Function()
                          Dim c As New TestClnt
                          c.RcpConnect("127.0.0.1", "", iPort.ToString, sPwd, Nothing, 30, bEncrypt)
                          Return c
                      End Function)
    End Function

    <Fact>
    Public Sub RcpClientLogsInWithPasswordAnswersAliveAndLogsOut()
        Dim c As TestClnt = Connect("secret")
        ' AliveOk counts alive confirmations only while authenticated, so a count above zero shows
        ' the session running after login.
        Assert.True(Ui.WaitFor(Function() c.RcpGetConStat = cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID))
        Assert.True(Ui.WaitFor(Function() c.AliveOk > 0, 5000))
        Ui.Run(Sub() c.RcpLogout())
        Assert.True(Ui.WaitFor(Function() c.RcpGetConStat = cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED))
        Assert.Empty(c.Errors)
    End Sub

    <Fact>
    Public Sub RcpLoginWorksEncrypted()
        Dim c As TestClnt = Connect("secret", True)
        Assert.True(Ui.WaitFor(Function() c.RcpGetConStat = cRcpClntNplBase.CONSTAT.CONSTAT_AUTHVALID))
        ' IsEncrypted is False without a Tcp connection, so True also shows the connection exists.
        Assert.True(Ui.Run(Function() c.IsEncrypted))
        Assert.True(Ui.WaitFor(Function() c.AliveOk > 0, 5000))
    End Sub

    <Fact>
    Public Sub RcpWrongPasswordEndsInAuthFailed()
        ' TestSvr's password is secret, so this login must fail, closing the connection with an
        ' error text starting Authentifizierung.
        Dim c As TestClnt = Connect("wrong")
        Assert.True(Ui.WaitFor(Function() c.RcpGetConStat = cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED))
        Assert.Contains(c.Errors, Function(s) s.StartsWith("Authentifizierung"))
    End Sub

    <Fact>
    Public Sub RcpRefusedConnectionRaisesError()
        ' No listener is started on this port, so the connect is refused.
        Dim c As TestClnt = Connect("secret", iPort:=Ui.FreePort)
        Assert.True(Ui.WaitFor(Function() c.Errors.Count > 0))
        Assert.Equal(cRcpClntNplBase.CONSTAT.CONSTAT_CLOSED, Ui.Run(Function() c.RcpGetConStat))
    End Sub

    <Fact>
    Public Sub RcpConnectWithAnInvalidKeyIsNotAccepted()
        Using cl As New RawClient(TcpFixture.Port)
            cl.Send("connect tester to TEST_RCP acryt=%%%" & vbCrLf)
            ' Lets the server handle the connect line before the command follows.
            Threading.Thread.Sleep(300)
            cl.Send("cmd=alive" & vbTab & "id=1" & vbCrLf)
            ' Receive also returns when the peer closes or the 5 s read timeout throws, so the
            ' command must go unanswered however the wait ends.
            Assert.DoesNotContain("rsp=", cl.Receive(Function(s) s.Contains("rsp=")))
        End Using
    End Sub

    <Fact>
    Public Sub ListenTimeoutClosesSilentConnection()
        TcpFixture.Port()
        Dim iPort As Integer = Ui.FreePort
        ' A second listener on its own port, expected to close a connection that sends nothing;
        ' Read returning 0 within the 6 s timeout shows the close, while a timeout would throw and
        ' fail.
        Ui.Run(Sub() TcpMgr.Listen(iPort.ToString, , True, 1))
        Using cl As New Net.Sockets.TcpClient("127.0.0.1", iPort)
            cl.ReceiveTimeout = 6000
            Assert.Equal(0, cl.GetStream.Read(New Byte(9) {}, 0, 10))
        End Using
    End Sub

    <Fact>
    Public Sub SendsBeforeDisconnectAreDeliveredWithoutError()
        TcpFixture.Port()
        Dim lsErr As New List(Of String)
        Dim lsn As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lsn.Start()
        Try
            ' Ten rounds make a race between the last sends and Disconnect more likely to show.
            For i As Integer = 1 To 10
                Dim t As ctlTcpRcp = Ui.Run(Function() TcpMgr.Connect(Nothing, "127.0.0.1", CType(lsn.LocalEndpoint, Net.IPEndPoint).Port.ToString))
                Using cl As Net.Sockets.TcpClient = lsn.AcceptTcpClient()
                    Assert.True(Ui.WaitFor(Function() t.IsConnected))
                    Ui.Run(Sub()
                               AddHandler t.evTcpError, Sub(sender, sModule, sMsg, ByRef bProcessed) lsErr.Add(sMsg)
                               For Each sLine As String In {"one", "two", "three"}
                                   t.Send(sLine & vbCrLf)
                               Next
                               t.Disconnect()
                           End Sub)
                    cl.ReceiveTimeout = 5000
                    ' ReadToEnd returns only when the peer closes, so all three lines must arrive
                    ' before the disconnect takes effect.
                    Assert.Equal("one" & vbCrLf & "two" & vbCrLf & "three" & vbCrLf, New IO.StreamReader(cl.GetStream).ReadToEnd)
                End Using
            Next
            ' Gives an error raised late by a closed connection time to reach the list.
            Threading.Thread.Sleep(300)
            Assert.Empty(lsErr)
        Finally
            lsn.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EncryptedStreamStartsAnewWithANewConnection()
        Dim abyKey() As Byte = Enumerable.Range(1, 33).Select(Function(i) CByte(i)).ToArray
        Dim abyPkt() As Byte = New AccVbLib.cAesManager(abyKey).Encrypt(Text.Encoding.ASCII.GetBytes("hello"))
        ' Puts the packet length in front as four bytes in the machine's byte order.
        Dim abyFrame() As Byte = BitConverter.GetBytes(abyPkt.Length).Concat(abyPkt).ToArray
        Dim lsRcv As New List(Of String), lsErr As New List(Of String)
        Dim lsn As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lsn.Start()
        Dim sock As ctlTcpSock = Ui.Run(Function()
                                            Dim s As New ctlTcpSock
                                            Dim h As IntPtr = s.Handle
                                            AddHandler s.evTcpDataArrival, Sub(sender, aby) lsRcv.Add(Text.Encoding.ASCII.GetString(aby))
                                            AddHandler s.evTcpError, Sub(sender, sMsg) lsErr.Add(sMsg)
                                            Return s
                                        End Function)
        Try
            ' The first peer drops in the middle of a packet; the second sends a whole one.
            For Each iLen As Integer In {abyFrame.Length - 5, abyFrame.Length}
                ' The same socket is connected again in each round, after the previous connection
                ' has wound down.
                Assert.True(Ui.WaitFor(Function() Not sock.IsBusy))
                Ui.Run(Sub() sock.Connect("127.0.0.1", CType(lsn.LocalEndpoint, Net.IPEndPoint).Port.ToString))
                Using cl As Net.Sockets.TcpClient = lsn.AcceptTcpClient()
                    Assert.True(Ui.WaitFor(Function() sock.IsConnected))
                    Ui.Run(Sub() sock.ActivateAes(abyKey))
                    ' In the first round the last five bytes are left out before the peer closes;
                    ' the second round sends the whole frame.
                    cl.GetStream.Write(abyFrame, 0, iLen)
                    Threading.Thread.Sleep(300)
                End Using
            Next
            Assert.True(Ui.WaitFor(Function() lsRcv.Count > 0))
            ' Exactly one hello and no error: the unfinished frame from the first connection must
            ' not be joined with the second's bytes.
            Assert.Equal({"hello"}, lsRcv)
            Assert.Empty(lsErr)
        Finally
            lsn.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ListenOnAPortInUseNamesThePort()
        TcpFixture.Port()
        Dim lsn As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        lsn.Start()
        Try
            Dim iPort As Integer = CType(lsn.LocalEndpoint, Net.IPEndPoint).Port
            ' Listen is expected to return Nothing for a taken port and to log a message naming
            ' it.
            Assert.Null(Ui.Run(Function() TcpMgr.Listen(iPort.ToString, "127.0.0.1")))
            Assert.Contains(AccVbLib.AccVbLib.LogMgr.GetEntries, Function(s) s.Contains("Port " & iPort & " is already in use!"))
        Finally
            lsn.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ParseIpPortAcceptsOnlyPortNumbers()
        Dim sErr As String = Nothing
        Assert.Equal(8080US, ParseIpPort(" 8080 ", sErr))
        Assert.Null(sErr)
        ' Zero and 65536 lie outside 1 to 65535, abc is no number and 1e20 uses exponent notation;
        ' each must give 0 and an error text, while surrounding spaces are allowed.
        For Each s As String In {"0", "65536", "abc", "1e20"}
            sErr = Nothing
            Assert.Equal(0US, ParseIpPort(s, sErr))
            Assert.NotNull(sErr)
        Next
    End Sub
End Class
