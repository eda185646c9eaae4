Imports AccVbLib
Imports MipStandIn
Imports TorneVo
Imports Xunit

''' <summary>The program's main window as the program starts it (the default instance), with both stand-ins.</summary>
Public Class ProgramFixture
    Implements IDisposable

    ''' <summary>
    ''' The one Ebues every test in TorneVoTests talks through; its two ports are passed to the
    ''' program on the command line below, and Dispose disposes it last.
    ''' </summary>
    Public ReadOnly Eb As Ebues
    Friend ReadOnly Form As frmMain

    ''' <summary>
    ''' The order matters: the command line is set before the first read of My.Forms.frmMain, which
    ''' creates the default instance on first access. Login is only attempted once the program has
    ''' connected to Eb, and the constructor throws if either wait fails.
    ''' </summary>
    Public Sub New()
        TcpFixture.Port()
        Eb = New Ebues()
        ' The arguments are joined with tabs and split again on vbTab. ioaddresslist gives Cam1's
        ' outputs and inputs the names the tests later look up, so S2 is Siren (btnOUT2) and L2 is
        ' WindowIn (btnIN2).
        AccVbLib.AccVbLib.AccVb_CmdLineArgs = New cStringList(String.Join(vbTab, "so=S1", "bq=B1", "showvideo=1", "bqipa=localhost", "bqusr=admin",
            "bqpwd=admin", "ioaddresslist=Cam1_S1=Light,Cam1_S2=Siren,Cam1_L1=DoorIn,Cam1_L2=WindowIn", "atv=0",
            "ebuesipa=127.0.0.1", "bqarcpport=" & Eb.BqaPort, "bqaidx=1", "eitpport=" & Eb.EitpPort), vbTab)
        ' The form is created and shown inside Ui.Run so that its handle and all its controls
        ' belong to the UI thread; Invoke hands the created form back to the test thread.
        Form = Ui.Run(Function()
                          Dim f As frmMain = TorneVo.My.MyProject.Forms.frmMain
                          ' HookTerminate clears Terminated and resets the app status, so only
                          ' terminations from this program run are recorded.
                          AccVbLib.AccVbLib.AccVb_SilentMode = True
                          Ui.HookTerminate()
                          f.Show()
                          Return f
                      End Function)
        If Not Eb.WaitOutput("evt typ=connect") Then Throw New Exception("no BQA_RCP connection")
        ' The three-camera status is what LoginListsCamerasAndReportsToEbues and later camera
        ' indexes 0 to 2 rely on.
        Ui.Run(Sub() Form.cbConnect.PerformClick())
        If Not Eb.WaitOutput("txt=camcount=3") Then Throw New Exception("no login")
    End Sub

    ''' <summary>Types a remote command at EBÜS and waits until the status holding sStatus comes back.</summary>
    Public Function Remote(sCommand As String, Optional sStatus As String = Nothing) As Boolean
        ' The mark is taken before typing, so a matching status already sent by an earlier step
        ' cannot satisfy the wait.
        Dim iMark As Integer = Eb.Mark
        Eb.Type(sCommand)
        ' With no sStatus it returns True at once and nothing is awaited.
        Return sStatus Is Nothing OrElse Eb.WaitOutput("txt=" & sStatus, iFrom:=iMark)
    End Function

    Public Sub SelectCamera(iIndex As Integer)
        ' The index is read on the UI thread. The select is typed only when it differs, and the
        ' call then waits for dohide, the last of the statuses a selection sends (see
        ' SelectingACameraReportsWhatItOffers), so the test starts after they are all in. The
        ' Remote result is not checked.
        If Ui.Run(Function() Form.cmbBqCams.SelectedIndex) <> iIndex Then Remote("select cam=" & iIndex, "dohide")
    End Sub

    ''' <summary>A mark behind every status that earlier steps sent: the program answers a query typed now after them.</summary>
    Public Function Settled() As Integer
        Dim iMark As Integer = Eb.Mark
        ' The reply's wait result is ignored; on a timeout the returned mark is still taken.
        Eb.Type("get camname1")
        Eb.WaitOutput("txt=camname001=", iFrom:=iMark)
        Return Eb.Mark
    End Function

    ''' <summary>
    ''' Ends the in-process program while the UI loop still runs (the program itself ends with End):
    ''' its live source stops, a frame still being drawn is handed on, and the form goes.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' m_oMSClient is a non-public property of frmMain, so it is reached by reflection and
            ' cast to cInterfaceMilestone before LiveMode is turned off.
            Ui.Run(Sub() CType(GetType(frmMain).GetProperty("m_oMSClient", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form), cInterfaceMilestone).LiveMode = False)
            Threading.Thread.Sleep(500)
            Ui.Run(Sub() Form.Dispose())
        Finally
            ' In Finally so the Eb side is disposed even when a UI step throws.
            Eb.Dispose()
        End Try
    End Sub
End Class

Partial Public Class TorneVoTests
    Implements IClassFixture(Of ProgramFixture)

    ''' <summary>
    ''' xUnit builds a new TorneVoTests for each test but hands every one the same ProgramFixture,
    ''' so all tests share one running program. Tests therefore restore what they change: password,
    ''' host, camera list and inputs.
    ''' </summary>
    Private ReadOnly P As ProgramFixture
    Private ReadOnly F As frmMain

    Public Sub New(oFixture As ProgramFixture)
        P = oFixture
        F = oFixture.Form
    End Sub

    <Fact>
    Public Sub LoginListsCamerasAndReportsToEbues()
        ' Assertions run on the UI thread; a failure there is rethrown by Control.Invoke on the
        ' test thread.
        Ui.Run(Sub()
                   Assert.Equal({"Cam1", "Cam2", "Cam3"}, F.cmbBqCams.Items.Cast(Of Object).Select(Function(o) o.ToString))
                   Assert.Equal(Color.LimeGreen, F.cbConnect.BackColor)
               End Sub)
        Assert.True(P.Eb.WaitOutput("txt=connected"))
    End Sub
End Class

Partial Public Class TorneVoTests
    ''' <summary>
    ''' OnMouseDown and OnMouseUp are protected, so they are invoked by reflection to raise the
    ''' control's mouse handlers without a real pointer. The args give the button, one click at
    ''' (1,1) and no wheel delta. Callers must already be on the UI thread.
    ''' </summary>
    Private Shared Sub Mouse(ctl As Control, bDown As Boolean, Optional eButton As MouseButtons = MouseButtons.Left)
        GetType(Control).GetMethod(If(bDown, "OnMouseDown", "OnMouseUp"), Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            Invoke(ctl, {New MouseEventArgs(eButton, 1, 1, 1, 0)})
    End Sub

    ''' <summary>The camera position as btnGetPos shows it.</summary>
    Private Function Pos() As Double()
        ' Pos switches to the PTZ tab before clicking and returns {pan, tilt, zoom}. Double.Parse
        ' uses the current culture. When called from a WaitFor condition it is already on the UI
        ' thread, where Invoke runs the delegate directly.
        Return Ui.Run(Function()
                          F.tcBQA.SelectedTab = F.tcpPTZ
                          F.btnGetPos.PerformClick()
                          Return {F.txtPANAbsolutePosition, F.txtTILTAbsolutePosition, F.txtZOOMAbsolutePosition}.Select(Function(t) Double.Parse(t.Text)).ToArray
                      End Function)
    End Function

    <Fact>
    Public Sub LoginErrorsTurnTheButtonRedAndAreReported()
        Dim iMark As Integer = P.Eb.Mark
        Ui.Run(Sub()
                   F.tbBqPwd.Text = "wrong"
                   F.cbConnect.PerformClick()
                   ' The red colour is checked in the same UI call as the click, so the click
                   ' handler itself must set it.
                   Assert.Equal(Color.Red, F.cbConnect.BackColor)
               End Sub)
        ' Both messages are searched from the same mark, so their order between themselves is not
        ' checked.
        Assert.True(P.Eb.WaitOutput("txt=msg=Benutzername und/oder Passwort falsch: localhost", iFrom:=iMark))
        Assert.True(P.Eb.WaitOutput("txt=dss=Fehler", iFrom:=iMark))
        Ui.Run(Sub()
                   F.tbBqPwd.Text = "admin"
                   F.tbBqIpa.Text = "nohost"
                   F.cbConnect.PerformClick()
                   ' The host is put back in the same UI call, so the remote connect below logs in
                   ' to localhost again.
                   F.tbBqIpa.Text = "localhost"
               End Sub)
        Assert.True(P.Eb.WaitOutput("txt=msg=Server nicht gefunden: nohost", iFrom:=iMark))
        Assert.True(P.Remote("connect", "camcount=3"))
        Assert.Equal(Color.LimeGreen, Ui.Run(Function() F.cbConnect.BackColor))
    End Sub

    <Fact>
    Public Sub SelectingACameraReportsWhatItOffers()
        ' Starting after Settled keeps statuses from earlier tests out of the five lines read
        ' below.
        Dim iMark As Integer = P.Settled()
        Ui.Run(Sub() F.cmbBqCams.SelectedIndex = 1)
        Assert.True(P.Eb.WaitOutput("txt=dohide", iFrom:=iMark))
        ' Index 1 is Cam2: no presets, audio receive only, no PTZ. Each line is cut after "txt=",
        ' four characters.
        Assert.Equal({"presetcount=0", "audio receive available", "audio send disabled", "PTZ disabled", "dohide"},
                     P.Eb.Lines("txt=", iMark).Take(5).Select(Function(l) l.Substring(l.IndexOf("txt=") + 4)))
        Assert.False(Ui.Run(Function() F.grpPTZ.Enabled))
        ' A fresh mark so the audio status awaited below must come from the selection of camera 0.
        iMark = P.Eb.Mark
        Assert.True(P.Remote("select cam=0", "PTZ available"))
        Assert.True(P.Eb.WaitOutput("txt=audio send available", iFrom:=iMark))
        Ui.Run(Sub()
                   Assert.True(F.grpPTZ.Enabled)
                   Assert.Equal({"Gate", "Door"}, F.cboPresets.Items.Cast(Of Object).Select(Function(o) o.ToString))
               End Sub)
    End Sub

    <Fact>
    Public Sub LiveFramesAreShownAndStreamedOnePerAcknowledgement()
        P.SelectCamera(0)
        Dim iMark As Integer = P.Eb.Mark
        Assert.True(P.Eb.WaitOutput("EITP2 image so=S1\tbq=B1", iFrom:=iMark))
        ' The mark is read only after the first image line was found, so this waits for a second
        ' frame.
        Assert.True(P.Eb.WaitOutput("EITP2 image so=S1\tbq=B1", iFrom:=P.Eb.Mark))
        ' The image line names its file after " -> "; the last such line since the mark is used.
        Dim sFile As String = P.Eb.Lines("EITP2 image", iMark).Last.Split({" -> "}, StringSplitOptions.None)(1)
        Assert.Contains("\ttype=1\t", P.Eb.Lines("EITP2 image", iMark).Last)
        ' Using disposes the image, which releases the file Image.FromFile keeps open.
        Using img As Image = Image.FromFile(sFile)
            Assert.Equal(640, img.Width)
        End Using
        Ui.Run(Sub()
                   Assert.NotNull(F.PictureBox1.Image)
                   Assert.Equal("640", F.txtXResolution.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub AudioListenAndSpeak()
        P.SelectCamera(0)
        Ui.Run(Sub() F.cbAudioListeningOn.PerformClick())
        ' Checked without waiting because the click's effect on Cam1-Mic is expected by the time
        ' Run returns; remote commands below arrive later and are polled with WaitFor.
        Assert.True(Site.Current.GetState("Cam1-Mic"))
        P.Remote("listening off")
        Assert.True(Ui.WaitFor(Function() Not Site.Current.GetState("Cam1-Mic")))
        P.Remote("speaking on")
        Assert.True(Ui.WaitFor(Function() Site.Current.GetState("Cam1-Speaker")))
        Ui.Run(Sub() F.cbAudioSpeakingOff.PerformClick())
        Assert.False(Site.Current.GetState("Cam1-Speaker"))
    End Sub

    <Fact>
    Public Sub PtzMovesStopsAndGoesHome()
        P.SelectCamera(0)
        Ui.Run(Sub() F.btnHome.PerformClick())
        ' Home must give exactly zero on all three axes before movement is measured.
        Assert.Equal({0.0, 0.0, 0.0}, Pos())
        Ui.Run(Sub() Mouse(F.btnRight, True))
        Threading.Thread.Sleep(300)
        Ui.Run(Sub() Mouse(F.btnRight, False))
        Dim p1() As Double = Pos()
        Assert.True(p1(0) > 0)
        Threading.Thread.Sleep(300)
        ' An unchanged position 300 ms after mouse-up shows the pan stopped on release.
        Assert.Equal(p1, Pos())
        P.Remote("ptz zoom in")
        Threading.Thread.Sleep(300)
        P.Remote("ptz stop")
        Assert.True(Ui.WaitFor(Function() Pos()(2) > 0))
        P.Remote("ptz home")
        Assert.True(Ui.WaitFor(Function() Pos().SequenceEqual({0.0, 0.0, 0.0})))
        Ui.Run(Sub()
                   ' Pan 0, tilt 1 at speed 1, so only tilt should grow between start and stop.
                   F.txtPANValue.Text = "0" : F.txtTILTValue.Text = "1" : F.txtTILTSpeed.Text = "1"
                   F.btnStartMove.PerformClick()
               End Sub)
        Threading.Thread.Sleep(300)
        Ui.Run(Sub() F.btnStopMove.PerformClick())
        Assert.True(Pos()(1) > 0)
    End Sub

    <Fact>
    Public Sub AbsolutePositionIsSetAndRead()
        P.SelectCamera(0)
        Ui.Run(Sub()
                   F.tcBQA.SelectedTab = F.tcpPTZ
                   F.txtPANAbsolutePosition.Text = "1" : F.txtTILTAbsolutePosition.Text = "-1" : F.txtZOOMAbsolutePosition.Text = "1"
                   F.btnSetAbsolutePosition.PerformClick()
                   ' Clearing PAN after setting proves Pos reads the camera again rather than
                   ' leftover text.
                   F.txtPANAbsolutePosition.Text = ""
               End Sub)
        Assert.Equal({1.0, -1.0, 1.0}, Pos())
    End Sub

    <Fact>
    Public Sub PresetsAreCountedNamedAndMovedTo()
        P.SelectCamera(0)
        Assert.True(P.Remote("get presetcount", "presetcount = 2"))
        Assert.True(P.Remote("get presetname1", "presetname001=Gate"))
        P.Remote("select preset 2")
        ' Preset 2 puts pan at -0.5; the sum with 0.5 must be within 0.001 of zero.
        Assert.True(Ui.WaitFor(Function() Math.Abs(Pos()(0) + 0.5) < 0.001))
        Ui.Run(Sub()
                   F.cboPresets.SelectedIndex = 0
                   F.btnSetPreset.PerformClick()
               End Sub)
        ' Preset index 0, Gate, has zoom 0.3, compared to three decimal places.
        Assert.Equal(0.3, Pos()(2), 3)
    End Sub

    <Fact>
    Public Sub CompressionIsSetByButtonAndRemotely()
        P.SelectCamera(0)
        Ui.Run(Sub() F.tcBQA.SelectedTab = F.tcpPlayback)
        P.Remote("select res 2")
        ' Resolution 2 gives compression 50 and resolution 1 gives 75; the button sets 30 in
        ' between.
        Assert.True(Ui.WaitFor(Function() F.txtCompression.Text = "50"))
        Ui.Run(Sub()
                   F.tcBQA.SelectedTab = F.tcpPTZ
                   F.txtNewCompression.Text = "30"
                   F.btnSetCompression.PerformClick()
               End Sub)
        Assert.True(Ui.WaitFor(Function() F.txtCompression.Text = "30"))
        P.Remote("select res 1")
        Assert.True(Ui.WaitFor(Function() F.txtCompression.Text = "75"))
    End Sub

    <Fact>
    Public Sub OutputsAreSwitchedAndQueried()
        P.SelectCamera(0)
        Ui.Run(Sub()
                   F.tcBQA.SelectedTab = F.tcpIO
                   F.btnOUT2.PerformClick()
                   Assert.Equal(Color.Yellow, F.btnOUT2.BackColor)
               End Sub)
        Assert.True(Site.Current.GetState("Siren"))
        Assert.True(P.Remote("get dostate2", "dostate2=1"))
        Ui.Run(Sub() F.btnOUT2.PerformClick())
        Assert.False(Site.Current.GetState("Siren"))
        P.Remote("set dostate2=close")
        Assert.True(Ui.WaitFor(Function() Site.Current.GetState("Siren")))
        ' The output is switched outside the program; after the pause dostate2 must report 0, so
        ' the query reads the live state.
        Site.Current.SetOutput("Siren", False)
        Threading.Thread.Sleep(500)
        Assert.True(P.Remote("get dostate2", "dostate2=0"))
        ' docount is 2 because ioaddresslist defines outputs S1 and S2 for Cam1.
        Assert.True(P.Remote("get docount", "docount=2"))
        Assert.Equal("2", Ui.Run(Function() F.txtIOCount.Text))
        ' Without a camera, as before the login, the query is passed over without an error.
        Ui.Run(Sub() F.cmbBqCams.Items.Clear())
        ' Only log entries written after this count are searched for exceptions.
        Dim iLog As Integer = AccVbLib.AccVbLib.LogMgr.GetEntries.Length
        P.Remote("get docount")
        ' Connect refills the camera list cleared above, for the tests that follow.
        Assert.True(P.Remote("connect", "camcount=3"))
        Assert.DoesNotContain(AccVbLib.AccVbLib.LogMgr.GetEntries.Skip(iLog), Function(s) s.Contains("Exception"))
    End Sub

    <Fact>
    Public Sub InputEventsColourTheButtonsAndAreReported()
        P.SelectCamera(0)
        Dim iMark As Integer = P.Eb.Mark
        Site.Current.SetInput("WindowIn", True)
        Assert.True(P.Eb.WaitOutput("txt=Signal2On", iFrom:=iMark))
        Assert.Equal(Color.Yellow, Ui.Run(Function() F.btnIN2.BackColor))
        Assert.True(P.Remote("set dostate1=close", "Signal1On"))
        Assert.True(P.Remote("set dostate1=open", "Signal1Off"))
        Assert.Equal(Color.Green, Ui.Run(Function() F.btnIN1.BackColor))
        ' WindowIn is reset so later tests start with input 2 off.
        Site.Current.SetInput("WindowIn", False)
    End Sub

    <Fact>
    Public Sub CameraNamesCenterAndArmLabel()
        ' Camera numbers are padded to three digits in the reply: camname3 becomes camname003.
        Assert.True(P.Remote("get camname3", "camname003=Cam3"))
        Dim iMark As Integer = P.Eb.Mark
        P.Remote("center=0.5,0.5")
        Assert.True(P.Eb.WaitOutput("txt=", iFrom:=iMark, bWholeEnd:=True))
        Ui.Run(Sub()
                   F.chkActiveInactive.Checked = True
                   Assert.Equal("Scharf", F.chkActiveInactive.Text)
                   F.chkActiveInactive.Checked = False
                   Assert.Equal("Unscharf", F.chkActiveInactive.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub PlaybackSendsRecordedImagesAndFollowsTheTransport()
        P.SelectCamera(0)
        ' UtcNow minus 30 minutes is the requested playback time. sT is 14 digits of date and time
        ' plus "000", 17 characters, the same form as the out-of-range time sent below.
        Dim t As Date = Date.UtcNow.AddMinutes(-30)
        Dim sT As String = t.ToString("yyyyMMddHHmmss") & "000"
        Ui.Run(Sub() F.tcBQA.SelectedTab = F.tcpPlayback)
        Assert.True(P.Remote("StartHistMode", "GotHistImgTime="))
        Assert.True(P.Remote("GetHistImg " & sT, "GotHistImgTime=" & sT))
        Assert.True(P.Eb.WaitOutput("time=" & sT & "\tbqaidx=1\twid=640\thei=480\ttype=3"))
        ' One step forward must land exactly one second after t.
        Assert.True(P.Remote("play hist step fwd", "GotHistImgTime=" & t.AddSeconds(1).ToString("yyyyMMddHHmmss") & "000"))
        P.Remote("play hist fwd")
        ' Playing must carry the time beyond t plus two seconds, past the single step above.
        Assert.True(Ui.WaitFor(Function() Playback.IsPlaying AndAlso Playback.Time.Value > t.AddSeconds(2)))
        Ui.Run(Sub() F.btnHistStop.PerformClick())
        Assert.False(Playback.IsPlaying)
        Assert.True(P.Remote("GetHistImg 17000101000000000", "Angeforderte Historienzeit ist nicht in gültigen Grenzen"))
        Assert.True(P.Remote("StartLiveMode", "audio receive available"))
        Assert.False(Ui.Run(Function() F.chbHistorical.Checked))
    End Sub

    <Fact>
    Public Sub WindowsAndStatusList()
        Ui.Run(Sub()
                   F.btnTCP.PerformClick()
                   Assert.True(TelveRen.TcpMgr.Visible)
                   TelveRen.TcpMgr.Hide()
                   F.btnLOG.PerformClick()
                   Assert.True(frmMain.sh_oApp.LogView.Visible)
                   frmMain.sh_oApp.LogView.Hide()
                   ' lbStatus is searched for recursively because it may sit inside a container
                   ' rather than directly on the form.
                   Dim lb As ListBox = CType(F.Controls.Find("lbStatus", True)(0), ListBox)
                   Assert.NotEqual(0, lb.Items.Count)
                   ' A right button press on the status list empties it.
                   Mouse(lb, True, MouseButtons.Right)
                   Assert.Equal(0, lb.Items.Count)
               End Sub)
    End Sub
End Class

''' <summary>The program as a user starts it, with both stand-ins.</summary>
Public Class ProgramProcessTests
    <Fact>
    Public Sub ProgramConnectsStreamsAndEndsOnLogoutAndOnCmdEnd()
        ' The whole run is repeated once ending with logout and once with end; each must make the
        ' process exit on its own within 15 seconds.
        For Each sEnd As String In {"logout", "end"}
            Using eb As New Ebues()
                ' The program is started under mono with space-separated arguments and
                ' autoconnect=1. Here only Cam1_S1 is mapped.
                Dim p As Process = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TorneVo.exe") &
                    """ so=S1 bq=B1 bqipa=localhost bqusr=admin bqpwd=admin ioaddresslist=Cam1_S1=Light atv=0 autoconnect=1 ebuesipa=127.0.0.1 bqarcpport=" &
                    eb.BqaPort & " bqaidx=1 eitpport=" & eb.EitpPort) With {.UseShellExecute = False})
                Try
                    ' The statuses of the auto connect are dropped when it ends before EBÜS has logged the client in; connect repeats it.
                    Assert.True(eb.WaitOutput("evt typ=connect", 30000))
                    eb.Type("connect")
                    Assert.True(eb.WaitOutput("txt=camcount=3", 30000))
                    Assert.True(eb.WaitOutput("EITP2 image so=S1", 10000))
                    eb.Type(sEnd)
                    Assert.True(p.WaitForExit(15000))
                Finally
                    ' A process that did not exit is killed, so a failed run does not leave the
                    ' program behind for the next loop or test.
                    If Not p.HasExited Then p.Kill()
                End Try
            End Using
        Next
    End Sub
End Class
