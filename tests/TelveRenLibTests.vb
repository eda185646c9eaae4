Imports System.Net
Imports TelveRen
Imports Xunit

Public Class TelveRenLibTests
    ''' <summary>
    ''' Puts a file in the folder the fixture's HTTP module serves and hands back its bytes for
    ''' comparison.
    ''' </summary>
    Private Shared Function Www(sFile As String, aby() As Byte) As Byte()
        IO.File.WriteAllBytes(IO.Path.Combine(TcpFixture.HttpRoot, sFile), aby)
        Return aby
    End Function

    <Fact>
    Public Sub HttpServerSendsFileWithContentType()
        ' Seven bytes, hence the expected Content-Length of 7.
        Dim aby() As Byte = Www("pic.jpg", {&HFF, &HD8, &HFF, &HE0, 1, 2, 3})
        Using cl As New RawClient(TcpFixture.Port)
            Dim s As String = cl.HttpGet("/pic.jpg")
            Assert.StartsWith("HTTP/1.1 200 OK", s)
            Assert.Contains("Content-Type: image/jpeg", s)
            Assert.Contains("Content-Length: 7" & vbCrLf, s)
            ' RawClient decodes with the same code page, one character per byte, so this compares
            ' the served bytes exactly.
            Assert.EndsWith(vbCrLf & vbCrLf & Text.Encoding.GetEncoding(1252).GetString(aby), s)
            ' The connection stays open: the next answer follows the body right away.
            cl.Send("GET /pic.jpg HTTP/1.1" & vbCrLf & "Host: localhost" & vbCrLf & vbCrLf)
            ' Receive appends to one buffer for the whole connection, so after the second request
            ' it returns both answers, s twice.
            Assert.Equal(s & s, cl.Receive(Function(r) r.Length >= 2 * s.Length))
        End Using
    End Sub

    <Fact>
    Public Sub HttpRequestHandlerAnswersInstead()
        ' Only dyn.txt gets an answer; other paths keep aby unset. The test expects the path
        ' without its leading slash and the query without the question mark, so /dyn.txt?a=1 gives
        ' q=a=1.
        Dim h As frmTcpMgr.evHttpRequestEventHandler = Sub(sender, ByRef sPath, ByRef sQuery, ByRef aby, ByRef bHandled)
                                                            If sPath = "dyn.txt" Then aby = Text.Encoding.ASCII.GetBytes("q=" & sQuery)
                                                        End Sub
        ' Starts the shared listener so TcpMgr is initialised before a handler is attached.
        TcpFixture.Port()
        Ui.Run(Sub() AddHandler TcpMgr.evHttpRequest, h)
        Try
            Using cl As New RawClient(TcpFixture.Port)
                Assert.Contains(vbCrLf & vbCrLf & "q=a=1", cl.HttpGet("/dyn.txt?a=1"))
            End Using
        Finally
            ' Removed in Finally so the handler cannot answer other tests' requests, even after a
            ' failed assertion.
            Ui.Run(Sub() RemoveHandler TcpMgr.evHttpRequest, h)
        End Try
    End Sub

    ''' <summary>The answer of a request after which the server closes: whole, up to its close header.</summary>
    Private Shared Function HttpGetClosing(sPath As String) As String
        Using cl As New RawClient(TcpFixture.Port)
            Dim s As String = cl.HttpGet(sPath)
            ' The answer must end right after the Connection: close header, with no body after the
            ' blank line.
            Assert.EndsWith("Connection: close" & vbCrLf & vbCrLf, s)
            Return s
        End Using
    End Function

    <Fact>
    Public Sub HttpServerRefusesBadPathsMissingFilesAndNoRoot()
        ' Climbing out of the root, plainly or percent-encoded, naming a drive, or starting with
        ' extra slashes must each give 403.
        For Each sPath As String In {"/../secret.txt", "/%2e%2e/secret.txt", "/C:/x.txt", "///server/x.txt"}
            Assert.StartsWith("HTTP/1.1 403 Forbidden", HttpGetClosing(sPath))
        Next
        Assert.StartsWith("HTTP/1.1 404 Not Found", HttpGetClosing("/missing.html"))
        Dim sRoot As String = TcpFixture.HttpRoot
        ' The module handler in TcpFixture reads HttpRoot each time it runs, so modules built
        ' while it is Nothing have no folder; such a module is expected to answer 423.
        TcpFixture.HttpRoot = Nothing
        Try
            Assert.StartsWith("HTTP/1.1 423 Locked", HttpGetClosing("/index.html"))
        Finally
            ' Every later connection builds its HTTP module from this field, so it is put back in
            ' any case.
            TcpFixture.HttpRoot = sRoot
        End Try
    End Sub

    <Fact>
    Public Sub MirrorConfirmsAndEchoes()
        Using cl As New RawClient(TcpFixture.Port)
            ' The echo text starts in the same write as the connect line; the answer must be the
            ' confirmation followed by all text after that line.
            cl.Send("connect Tester to Mirror" & vbCrLf & "first ")
            cl.Send("second")
            Assert.Equal("connect OK" & vbCrLf & "first second", cl.Receive(Function(s) s.EndsWith("second")))
        End Using
    End Sub

    <Fact>
    Public Sub HttpClientsGetAndPost()
        Dim iPort As Integer = Servers.StartHttp()
        Dim lsBodies As New List(Of String)
        Dim c48 As cClntHttp48 = Ui.Run(Function() New cClntHttp48)
        Dim c As cClntHttp = Ui.Run(Function() New cClntHttp)
        ' Each body is joined with the X-Test header value, so a lost header shows in the compared
        ' text.
        AddHandler c48.evDataReceived, Sub(aby, ByRef sHost, hdr) lsBodies.Add(Text.Encoding.UTF8.GetString(aby) & "|" & hdr("X-Test"))
        AddHandler c.evDataReceived, Sub(ByRef aby, ByRef sHost, hdr) lsBodies.Add(Text.Encoding.UTF8.GetString(aby) & "|" & hdr("X-Test"))
        Ui.Run(Sub()
                   c48.SendHttpReq("http://127.0.0.1:" & iPort & "/a")
                   c48.SendHttpReq("http://127.0.0.1:" & iPort, "/p", "posted48")
                   c.SendHttpReq("http://127.0.0.1:" & iPort & "/b")
               End Sub)
        Assert.True(Ui.WaitFor(Function() lsBodies.Count = 3))
        ' Answers may come back in any order, so they are sorted; g comes before p, giving the
        ' expected order.
        Assert.Equal({"got GET /a|1", "got GET /b|1", "posted48|1"}, lsBodies.OrderBy(Function(s) s).ToArray)
    End Sub

    <Fact>
    Public Sub HttpClientRaisesErrorWhenServerIsUnreachable()
        Dim lsErr As New List(Of String)
        Dim c48 As cClntHttp48 = Ui.Run(Function() New cClntHttp48)
        Dim c As cClntHttp = Ui.Run(Function() New cClntHttp)
        AddHandler c48.evError, Sub(ByRef s) lsErr.Add(s)
        AddHandler c.evError, Sub(ByRef s) lsErr.Add(s)
        ' Nothing in this test listens on this port, so each of the three requests is expected to
        ' raise one evError.
        Dim sHost As String = "http://127.0.0.1:" & Ui.FreePort
        Ui.Run(Sub()
                   c48.SendHttpReq(sHost & "/a")
                   c48.SendHttpReq(sHost, "/p", "posted48")
                   c.SendHttpReq(sHost, "/p", "posted")
               End Sub)
        Assert.True(Ui.WaitFor(Function() lsErr.Count = 3))
    End Sub

    Private Shared Function NewSmtp(iPort As Integer) As cClntSmtp
        Return Ui.Run(Function()
                          Dim f As New cClntSmtp
                          f.tbSmtpServer.Text = "127.0.0.1"
                          f.NudSmtpPort.Value = iPort
                          ' TLS is off because the test server in Servers speaks plain SMTP only.
                          f.chbSmtpTLS.Checked = False
                          f.chbEnable.Checked = True
                          f.tbEmailFrom.Text = "bqa@localhost"
                          f.tbEmailTo.Text = "ops@localhost"
                          f.Show()
                          Return f
                      End Function)
    End Function

    <Fact>
    Public Sub SmtpSendsQueuedMailsAndTheCheckButtonATestMail()
        Dim f As cClntSmtp = NewSmtp(Servers.StartSmtp())
        Dim iSent, iAll As Integer
        AddHandler f.evEmailSent, Sub() iSent += 1
        AddHandler f.evAllEmailsSent, Sub() iAll += 1
        Ui.Run(Sub()
                   ' Both mails are expected to be accepted; evEmailSent fires per mail and
                   ' evAllEmailsSent once, after the second.
                   Assert.True(f.SendEmail("one", "first body"))
                   Assert.True(f.SendEmail("two", "second body"))
               End Sub)
        Assert.True(Ui.WaitFor(Function() iAll = 1, 15000))
        Assert.Equal(2, iSent)
        ' Servers.Mails is shared by every SMTP test, so the bodies are looked for anywhere in it.
        Assert.Contains(Servers.Mails, Function(m) m.Contains("first body"))
        Assert.Contains(Servers.Mails, Function(m) m.Contains("second body"))
        ' The check button sends a test mail; success shows in the status text and a lime button.
        Ui.Run(Sub() f.cbCheckServer.PerformClick())
        Assert.True(Ui.WaitFor(Function() f.Status = "Test E-Mail sent OK!", 15000))
        Assert.Equal(Color.Lime, Ui.Run(Function() f.cbCheckServer.BackColor))
        Ui.Run(Sub() f.cbSendEmail.PerformClick())
        Assert.True(Ui.WaitFor(Function() iSent = 3, 15000))
        ' Given while one is being sent, a mail waits; a mail refused meanwhile leaves the send going.
        Ui.Run(Sub() f.SendEmail("slow four", "fourth body"))
        ' The subject of the mail just given ends up in its DATA text, so the test server holds
        ' its reply for 3 s while the status shows the send in progress.
        Assert.True(Ui.WaitFor(Function() f.Status.EndsWith("in progress..."), 5000))
        Ui.Run(Sub()
                   Assert.True(f.SendEmail("five", "fifth body"))
                   ' A bad recipient is refused at once with False, yet the slow mail completes
                   ' and the queued fifth follows it.
                   Assert.False(f.SendEmail("bad", "x", sEmailTo:="not an address"))
               End Sub)
        Assert.True(Ui.WaitFor(Function() iSent = 5, 15000))
        Assert.Contains(Servers.Mails, Function(m) m.Contains("fifth body"))
    End Sub

    <Fact>
    Public Sub SmtpErrorsAndStop()
        Dim f As cClntSmtp = NewSmtp(Servers.StartSmtp())
        Dim lsErr As New List(Of String)
        Dim sCanceled As String = Nothing
        AddHandler f.evError, Sub(s) lsErr.Add(s)
        AddHandler f.evEmailCanceled, Sub(s) sCanceled = s
        ' The error is raised before SendEmail returns, so exactly one is asserted without
        ' waiting.
        Assert.False(Ui.Run(Function() f.SendEmail("bad", "x", sEmailTo:="not an address")))
        Assert.Single(lsErr)
        Ui.Run(Sub() f.SendEmail("slow", "x"))
        Assert.True(Ui.WaitFor(Function() f.Status.EndsWith("in progress..."), 5000))
        ' evEmailCanceled has fired by the time StopEmail returns, since its text is checked
        ' without waiting.
        Ui.Run(Sub() f.StopEmail())
        Assert.Equal("Sending of email was stopped", sCanceled)
        ' No test server was started on this port, so the send fails, adding the second error and
        ' turning the send button red.
        Dim g As cClntSmtp = NewSmtp(Ui.FreePort)
        AddHandler g.evError, Sub(s) lsErr.Add(s)
        Ui.Run(Sub() g.SendEmail("refused", "x"))
        Assert.True(Ui.WaitFor(Function() lsErr.Count = 2, 15000))
        Assert.Equal(Color.Red, Ui.Run(Function() g.cbSendEmail.BackColor))
    End Sub

    <Fact>
    Public Sub UdpDeliversFragmentsAndStops()
        Dim iPort As Integer = Ui.FreePort
        Dim lsRcv As New List(Of Byte())
        Dim rcv As ctlUdpSock = Nothing, snd As ctlUdpSock = Nothing
        Ui.Run(Sub()
                   rcv = New ctlUdpSock : snd = New ctlUdpSock
                   ' Reading Handle makes both controls create their window handles before use.
                   Dim h As IntPtr = rcv.Handle : h = snd.Handle
                   AddHandler rcv.evUdpDataArrival, Sub(s, aby) lsRcv.Add(aby)
                   Assert.True(rcv.Receive(iPort, "127.0.0.1"))
                   snd.Mtu = 1000
                   ' With an Mtu of 1000 the 2500 bytes are expected as 1000, 1000 and 500; values
                   ' repeat every 251, so a misplaced fragment changes the compared sequence.
                   snd.Send(Enumerable.Range(0, 2500).Select(Function(i) CByte(i Mod 251)).ToArray, "127.0.0.1", iPort)
               End Sub)
        Assert.True(Ui.WaitFor(Function() lsRcv.Count = 3))
        Assert.Equal({1000, 1000, 500}, lsRcv.Select(Function(a) a.Length).ToArray)
        Assert.Equal(Enumerable.Range(0, 2500).Select(Function(i) CByte(i Mod 251)), lsRcv.SelectMany(Function(a) a))
        Ui.Run(Sub()
                   rcv.StopUdp()
                   snd.Send({1, 2, 3}, "127.0.0.1", iPort)
               End Sub)
        ' Time for the three bytes to arrive if StopUdp had not stopped the receiver.
        Threading.Thread.Sleep(500)
        Assert.Equal(3, Ui.Run(Function() lsRcv.Count))
    End Sub

    <Fact>
    Public Sub DnsNamesAndAddresses()
        Dim lsStat As New List(Of ctlDnsHostName.GETHOSTNAMESTAT)
        Dim ctl As ctlDnsHostName = Ui.Run(Function()
                                               Dim c As New ctlDnsHostName
                                               Dim h As IntPtr = c.Handle
                                               AddHandler c.evDnsHostNameResult, Sub(s, st, ByRef ipa, ByRef name) lsStat.Add(st)
                                               c.SetIpAddress("127.0.0.1")
                                               Return c
                                           End Function)
        Assert.Equal("localhost", Ui.Run(Function() ctl.GetHostName))
        Ui.Run(Sub() ctl.SetIpAddress("127.0.0.2"))
        Assert.True(Ui.WaitFor(Function() ctl.GetHostNameStatus = ctlDnsHostName.GETHOSTNAMESTAT.HNS_HostNameValid))
        Ui.Run(Sub() ctl.SetIpAddress("300.1.2.3"))
        ' 300 is no valid octet; the invalid status is expected from the event at once.
        Assert.Equal(ctlDnsHostName.GETHOSTNAMESTAT.HNS_InvalidIpAddress, lsStat.Last)

        Dim lsRes As New List(Of cDnsAsync.cDnsAsyncData)
        Dim dns As cDnsAsync = Ui.Run(Function() New cDnsAsync(ctl, "test"))
        AddHandler dns.evGetIpaResult, Sub(s, d) lsRes.Add(d)
        Ui.Run(Sub()
                   ' Both lookups report through evGetIpaResult in either order, so results are
                   ' picked out by host name.
                   Assert.NotEqual(0L, dns.GetIpa("localhost"))
                   ' The .invalid top-level domain is reserved and never resolves, so this lookup
                   ' must carry an error text.
                   dns.GetIpa("no.such.host.invalid")
               End Sub)
        Assert.True(Ui.WaitFor(Function() lsRes.Count = 2))
        Assert.Equal("127.0.0.1", lsRes.Single(Function(d) d.m_sHostNameOrAddress = "localhost").m_ipa.ToString)
        Assert.NotNull(lsRes.Single(Function(d) d.m_sHostNameOrAddress <> "localhost").m_sError)
    End Sub

    <Fact>
    Public Sub SecurityProtocolSelectorReturnsTheChosenVersion()
        Ui.Run(Sub()
                   Dim sel As New ctlSecurityProtocolTypeSelector
                   Dim h As IntPtr = sel.Handle
                   Assert.Contains("Tls12", sel.Items.Cast(Of String))
                   sel.Text = "Tls12"
                   Assert.Equal(SecurityProtocolType.Tls12, sel.GetSelectedSecurityProtcolType)
                   sel.Text = "nonsense"
                   Assert.Equal(SecurityProtocolType.SystemDefault, sel.GetSelectedSecurityProtcolType)
               End Sub)
    End Sub

    <Fact>
    Public Sub TcpWindowShowsOneRowPerSlot()
        TcpFixture.Port()
        Ui.Run(Sub()
                   ' TcpFixture initialised TcpMgr with 50, so 50 slots are expected, each a
                   ' control on the window, at least one listening.
                   Assert.Equal(50, TcpMgr.TcpList.Count)
                   Assert.All(TcpMgr.TcpList, Sub(t) Assert.True(TcpMgr.Controls.Contains(t)))
                   Assert.Contains(TcpMgr.TcpList, Function(t) t.Status.Contains("Listening..."))
               End Sub)
    End Sub
End Class

Public Class HostTabTests
    <Fact>
    Public Sub HostTableCreatesOwnEntryEncryptedAndAnswersLookups()
        ' A GUID in the folder name keeps each run's host table apart.
        Dim sDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "hosttab-" & Guid.NewGuid.ToString("N"))).FullName
        Dim sFile As String = IO.Path.Combine(sDir, "hosts.tab"), sDefs As String = IO.Path.Combine(sDir, "services.txt")
        IO.File.WriteAllText(sDefs, "token" & vbTab & "de" & vbLf & "VMS" & vbTab & "Videomanagement" & vbLf & "BQA" & vbTab & "Bildquelle" & vbLf)
        Dim sReady As String = Nothing
        TcpFixture.Port()
        Ui.Run(Sub() AddHandler HostTab.evHostTabReady, Sub(n, ip) sReady = n & "|" & ip)
        Ui.Post(Sub() HostTab.Check(sFile, sDefs, "VMS", "4711", "pw"))
        ' With several addresses on this PC the address dialog comes up: take the first.
        Assert.True(Ui.WaitFor(Function()
                                   ' Accepting the address dialog whenever it shows lets the test
                                   ' run on machines with one address or several.
                                   If NetworkAdaptors.Visible Then NetworkAdaptors.AcceptButton.PerformClick()
                                   Return sReady IsNot Nothing
                               End Function))
        Dim sName As String = sReady.Split("|"c)(0), sIp As String = sReady.Split("|"c)(1)
        Ui.Run(Sub()
                   Assert.Equal(sName, HostTab.GetNameFromIpAddress(sIp))
                   Assert.Equal(sIp, HostTab.GetIpAddressFromName(sName))
                   ' Host lists give each name followed by vbCrLf.
                   Assert.Equal(sName & vbCrLf, HostTab.GetHostListByService("VMS"))
                   Assert.Equal("pw", HostTab.GetRcpPwdByIpa(sIp))
                   Assert.Equal("4711", HostTab.GetTcpPortByIpa(sIp))
                   HostTab.AddService("BQA")
                   HostTab.RemoveService("VMS")
                   ' After adding BQA and removing VMS, BQA is the host's only service.
                   Assert.Equal("BQA", HostTab.GetHostServices())
                   HostTab.Show()
                   HostTab.tbNewHostName.Text = "Other"
                   HostTab.cbNew.PerformClick()
                   HostTab.tbIpAddress.Text = "10.1.2.3"
                   ' The later lookup expects the service checked at index 1 to be BQA.
                   HostTab.lbServices.SetItemChecked(1, True)
                   HostTab.lbServices.SelectedIndex = 1
                   HostTab.cbOK.PerformClick()
               End Sub)
        Dim sStored As String = IO.File.ReadAllText(sFile)
        ' The stored file must not hold the host name as plain text.
        Assert.DoesNotContain(sName, sStored)
        sReady = Nothing
        ' Checking the same file for BQA reloads the table, now with both hosts.
        Ui.Post(Sub() HostTab.Check(sFile, sDefs, "BQA"))
        Assert.True(Ui.WaitFor(Function() sReady IsNot Nothing))
        Ui.Run(Sub()
                   Assert.Equal(2, HostTab.GetHostCount)
                   Assert.Equal("10.1.2.3", HostTab.GetIpAddressFromName("Other"))
                   Assert.Equal(sName & vbCrLf & "Other" & vbCrLf, HostTab.GetHostListByService("BQA"))
               End Sub)
    End Sub
End Class
