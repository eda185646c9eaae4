Imports AccVbLib
Imports LorvoRia
Imports Xunit

Public Class LorvoRiaTests
    ''' <summary>
    ''' Tests search this list for the termination texts DCR_LOGOUTOK and DCR_LOGOUTFORCED after a
    ''' session ends.
    ''' </summary>
    Private ReadOnly m_lsTerm As List(Of String) = Ui.Terminated

    Public Sub New()
        ' xUnit builds a new instance of the class for every test, so these two calls run before
        ' each test.
        TcpFixture.Port()
        Ui.HookTerminate()
    End Sub

    ''' <summary>
    ''' When lsUrl is given, each evBqaClntUrl is stored as "first argument:url", for example
    ''' "1:select cam=1". Passing Nothing adds no handler. The port is passed to Connect as text.
    ''' </summary>
    Private Shared Function ConnectBqa(eb As Ebues, sPwd As String, sBqa As String, Optional lsUrl As List(Of String) = Nothing) As cRcpClntBqa
        Return Ui.Run(Function()
                          Dim c As New cRcpClntBqa("Milestone", "tester")
                          If lsUrl IsNot Nothing Then AddHandler c.evBqaClntUrl, Sub(i, u) lsUrl.Add(i & ":" & u)
                          c.Connect("127.0.0.1", eb.BqaPort.ToString, sPwd, sBqa)
                          Return c
                      End Function)
    End Function

    <Fact>
    Public Sub BqaClientLogsInSelectsReceivesUrlsAndEndsOnCmdEnd()
        Using eb As New Ebues()
            ConnectBqa(eb, "", "1")
            Assert.True(eb.WaitOutput("evt typ=connect idx=1"))
        End Using
        Using eb As New Ebues("pwd=secret bqa=2")
            Dim lsUrl As New List(Of String)
            ConnectBqa(eb, "secret", "2", lsUrl)
            Assert.True(eb.WaitOutput("evt typ=connect idx=1"))
            Assert.True(eb.WaitOutput("auth OK"))
            eb.Type("select cam=1")
            Assert.True(Ui.WaitFor(Function() lsUrl.Contains("1:select cam=1")))
            eb.Type("end")
            Assert.True(eb.WaitOutput("logout"))
            Assert.True(Ui.WaitFor(Function() m_lsTerm.Any(Function(s) s.Contains("DCR_LOGOUTOK"))))
        End Using
    End Sub

    <Fact>
    Public Sub BqaClientDisconnectsWhenSelectFailsAndEndsOnWrongPassword()
        Using eb As New Ebues("pwd=secret bqa=2")
            Dim c As cRcpClntBqa = ConnectBqa(eb, "secret", "9")
            Assert.True(eb.WaitOutput("select bqa 9 failed"))
            Assert.True(eb.WaitOutput("BQA_RCP closed"))
            Assert.False(Ui.Run(Function() c.IsTcpConnected))
            ConnectBqa(eb, "wrong", "2")
            Assert.True(eb.WaitOutput("auth failed"))
            Assert.True(Ui.WaitFor(Function() m_lsTerm.Any(Function(s) s.Contains("DCR_LOGOUTFORCED"))))
        End Using
    End Sub

    <Fact>
    Public Sub EitpImageClientSendsImagesAndChecksAcknowledgements()
        Using eb As New Ebues()
            Dim aby() As Byte = {&HFF, &HD8, &HFF, &HE0, 0, 13, 10, 200, &HFF, &HD9}
            Dim lsSent As New List(Of String), lsErr As New List(Of String)
            Dim bConnected As Boolean
            Dim c As EitpImageClient = Ui.Run(Function()
                                                  Dim x As New EitpImageClient
                                                  AddHandler x.evConnected, Sub() bConnected = True
                                                  AddHandler x.evImgSent, Sub(so, bq, tc, t) lsSent.Add(so & ":" & bq & ":" & tc & ":" & t)
                                                  AddHandler x.evError, Sub(s) lsErr.Add(s)
                                                  x.Connect("127.0.0.1", eb.EitpPort.ToString, "1")
                                                  Return x
                                              End Function)
            Assert.True(Ui.WaitFor(Function() bConnected))
            Assert.True(Ui.Run(Function() c.SendImg("S1", "B1", "20261215120000000", 4, 3, VIDEOWINTYP.VWT_LIVE, aby)))
            Assert.True(Ui.WaitFor(Function() lsSent.Count = 1))
            ' The fields are source, BQA, timecode and the event's fourth argument. The stored
            ' file is named source_BQA_timecode_N, where N is 1 for this VWT_LIVE image and 3 for
            ' the VWT_HIST image in the next test.
            Assert.Equal("S1:B1:20261215120000000:1", lsSent(0))
            Assert.Equal(aby, IO.File.ReadAllBytes(IO.Path.Combine(eb.OutDir, "S1_B1_20261215120000000_1.jpg")))
            ' Two images are sent back to back. The test expects exactly one evError, naming
            ' timecode 20261215120000001, while the count of sent images still reaches 2.
            Ui.Run(Sub()
                       c.SendImg("S1", "B1", "20261215120000001", 4, 3, VIDEOWINTYP.VWT_LIVE, aby)
                       c.SendImg("S1", "B1", "20261215120000002", 4, 3, VIDEOWINTYP.VWT_LIVE, aby)
                   End Sub)
            Assert.True(Ui.WaitFor(Function() lsErr.Count = 1 AndAlso lsSent.Count = 2))
            Assert.Contains("20261215120000001", lsErr(0))
        End Using
    End Sub

#Disable Warning BC40008
    ''' <summary>
    ''' BC40008 is Visual Basic's warning for using an obsolete member. It is switched off here
    ''' because this test uses the obsolete cRcpClntEitp.
    ''' </summary>
    <Fact>
    Public Sub ObsoleteEitpClientSendsBinaryImageByteForByte()
        Using eb As New Ebues()
            Dim ms As New IO.MemoryStream
            Using bmp As New Bitmap(64, 48)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.Orange)
                End Using
                bmp.Save(ms, Imaging.ImageFormat.Jpeg)
            End Using
            Dim aby() As Byte = ms.ToArray
            Dim lsSent As New List(Of String)
            Dim bConnected As Boolean
            Dim c As cRcpClntEitp = Ui.Run(Function()
                                               Dim x As New cRcpClntEitp
                                               AddHandler x.evConnected, Sub() bConnected = True
                                               AddHandler x.evImgSent, Sub(so, bq, tc, t) lsSent.Add(tc)
                                               x.Connect("127.0.0.1", eb.EitpPort.ToString)
                                               Return x
                                           End Function)
            Assert.True(Ui.WaitFor(Function() bConnected))
            Assert.True(Ui.Run(Function() c.SendImg("S1", "B1", "20261215120000000", VIDEOWINTYP.VWT_HIST, aby)))
            Assert.True(Ui.WaitFor(Function() lsSent.Count = 1))
            Assert.Equal(aby, IO.File.ReadAllBytes(IO.Path.Combine(eb.OutDir, "S1_B1_20261215120000000_3.jpg")))
            Assert.Contains("imglen=" & aby.Length & " -> ", eb.Lines("EITP image").Last)
        End Using
    End Sub
#Enable Warning BC40008

    ''' <summary>A BQA client form as a program derives it.</summary>
    Private Class MainForm
        Inherits cMainBqaClnt
        ''' <summary>
        ''' The event handlers fill these fields, and the test reads them through Ui.WaitFor.
        ''' </summary>
        Public Urls As New List(Of String), Images As New List(Of String), Terminated As Boolean

        Public Sub New()
            MyBase.New(New cAppBqaClient("Milestone", True, True))
            AddHandler evBqaClntUrl, Sub(s) Urls.Add(s)
            AddHandler evEitpImgSent, Sub(so, bq, tc, t) Images.Add(so & ":" & bq & ":" & tc)
            AddHandler evTerminate, Sub() Terminated = True
        End Sub
    End Class

    <Fact>
    Public Sub MainBqaClientFormJoinsCommandsStatusAndImages()
        Using eb As New Ebues("pwd=secret")
            AccVbLib.AccVbLib.AccVb_CmdLineArgs = New cStringList(String.Join(vbTab, "so=S1", "bq=B1", "ebuesipa=127.0.0.1", "bqarcpport=" & eb.BqaPort,
                                                                               "rcppwd=secret", "bqaidx=1", "eitpport=" & eb.EitpPort), vbTab)
            Dim f As MainForm = Ui.Run(Function() New MainForm)
            Assert.True(eb.WaitOutput("evt typ=connect"))
            eb.Type("ptz left")
            Assert.True(Ui.WaitFor(Function() f.Urls.Contains("ptz left")))
            Ui.Run(Sub() f.SendStatus("camcount=3"))
            Assert.True(eb.WaitOutput("evt typ=status idx=1 txt=camcount=3"))
            Dim bOk As Boolean
            ' bOk is filled in by SendImg. The source and BQA in the expected file name, S1 and
            ' B1, come from the so= and bq= arguments above, not from this call.
            Ui.Run(Sub() f.SendImg("20261215120000000", 2, 2, VIDEOWINTYP.VWT_LIVE, {1, 2, 3}, bOk))
            Assert.True(bOk)
            Assert.True(Ui.WaitFor(Function() f.Images.Contains("S1:B1:20261215120000000")))
            Assert.True(IO.File.Exists(IO.Path.Combine(eb.OutDir, "S1_B1_20261215120000000_1.jpg")))
            eb.Type("end")
            Assert.True(Ui.WaitFor(Function() f.Terminated))
            Ui.HookTerminate()
        End Using
    End Sub
End Class
