' Drives one selected camera of the video-management system through the cInterfaceMilestone object
' held in m_oMSClient: it logs in, picks a camera, shows or forwards its frames, moves it by pan,
' tilt and zoom, and switches its outputs. Load reads the settings from the command line and
' creates m_oMSClient. It may then start timAutoConnect, whose tick clicks cbConnect, and that
' click runs Login and FillIOList. A camera change calls CamSelect and then enables the PTZ and
' preset controls the new camera offers. State shared across handlers includes the output states
' in m_OUT_State (-1 unknown, 0 open, 1 closed), the six m_bMove flags that guard press-and-hold
' moves, and m_bSendFrame, which asks for one frame to be sent.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Windows.Forms
Imports AccVbLib

Partial Friend Class frmMain
    Inherits LorvoRia.cMainBqaClnt

    ''' <summary>
    ''' EventHandler damit Client an den EbüsServer sendet
    ''' </summary>
    Private Sub EventHandlerEitpImgSent(ByVal sSo As String, ByVal sBq As String, ByVal sTc As String, ByVal eType As LorvoRia.LorvoRiaGlobal.VIDEOWINTYP)
        ' Arms a single frame send: the next m_oMSClient_evNewImg call forwards a frame. It clears
        ' this flag only when SendImg reports success, so a failed send is retried with the
        ' following frame.
        m_bSendFrame = True
    End Sub

    ''' <summary>
    ''' Puts the PTZ and preset controls back into their idle state and zeroes the move and speed
    ''' boxes. It runs at load and on every camera change, before the new camera's capabilities turn
    ''' back on what it supports; chbHistorical is left enabled here.
    ''' </summary>
    Public Sub DisablePanelsAndControls()
        grpPTZ.Enabled = False

        btnSetPreset.Enabled = False
        ' Unbinding empties the preset combo, so presets of a previous camera cannot be picked;
        ' cmbBqCams_SelectedIndexChanged binds PresetList again only when PresetsAvailable is
        ' true.
        cboPresets.DataSource = Nothing

        chbHistorical.Enabled = True

        txtPANValue.Text = "0"
        txtPANSpeed.Text = "0"

        txtTILTValue.Text = "0"
        txtTILTSpeed.Text = "0"

        txtZOOMValue.Text = "0"
        txtZOOMSpeed.Text = "0"

    End Sub

    ''' <summary>
    ''' Every setting is read from a command-line key (so, bq, showvideo, bqipa, bqusr, bqpwd,
    ''' ioaddresslist, atv, autoconnect), and each falls back to the default passed to GetValue when
    ''' the key is absent.
    ''' </summary>
    Private Sub frmMain_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim ttp As ToolTip = New ToolTip()
        DisablePanelsAndControls()
        ttp.SetToolTip(btnSetPreset, "Aktiviere Preset")

        m_sSo = AccVbLib.AccVb_CmdLineArgs.GetValue("so", "")
        m_sBq = AccVbLib.AccVb_CmdLineArgs.GetValue("bq", "")
        chbShowVideo.Checked = AccVb_String2Boolean(AccVbLib.AccVb_CmdLineArgs.GetValue("showvideo", ""))

        tbBqIpa.Text = AccVbLib.AccVb_CmdLineArgs.GetValue("bqipa", "")
        tbBqUsr.Text = AccVbLib.AccVb_CmdLineArgs.GetValue("bqusr", "")
        tbBqPwd.Text = AccVbLib.AccVb_CmdLineArgs.GetValue("bqpwd", "")
        tbIOAdressList.Text = AccVbLib.AccVb_CmdLineArgs.GetValue("ioaddresslist", "")

        Try
            ' Under Option Strict Off the string is converted to an Integer implicitly. A missing
            ' or non-numeric value fails that conversion, and an index the combo does not have is
            ' rejected by the combo itself; both land in the Catch, which selects the first
            ' authentication type.
            ComboAuthType.SelectedIndex = AccVbLib.AccVb_CmdLineArgs.GetValue("atv", "")
        Catch ex As Exception
            ComboAuthType.SelectedIndex = 0
        End Try

        ' Creating the client here hooks up the Handles m_oMSClient handlers below. Until Load has
        ' run, m_oMSClient is Nothing, which the audio and output handlers check for.
        m_oMSClient = New cInterfaceMilestone()

        ' Len gives the length of the address, and Option Strict Off lets it act as a Boolean, so
        ' any non-empty address counts as True. AndAlso skips the length test when autoconnect is
        ' false.
        If AccVbLib.AccVb_String2Boolean(AccVbLib.AccVb_CmdLineArgs.GetValue("autoconnect", "")) AndAlso Len(tbBqIpa.Text) Then
            ' Starting the timer instead of connecting directly moves the connect to a later tick,
            ' after Load has returned.
            timAutoConnect.Start()
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the embedded viewer for the camera selected in cmbBqCams. That selection must be a
    ''' VideoOS.Platform.Item: TryCast gives Nothing for anything else, and item.FQID would then
    ''' throw.
    ''' </summary>
    Public Sub ImageViewerControlInitialize()
        Dim item As VideoOS.Platform.Item = TryCast(cmbBqCams.SelectedItem, VideoOS.Platform.Item)
        If m_ImageViewer IsNot Nothing Then
            AccVbLib.LogMgr.LogMsg(Me, "ImageViewer Control Verbindung wird abgebaut", 2)
            ' Teardown errors are swallowed, so a viewer that fails to disconnect or dispose is
            ' still replaced by the new one below.
            Try
                m_ImageViewer.Disconnect()
                panelPlayback.Controls.Clear()
                m_ImageViewer.Dispose()
                m_ImageViewer = Nothing
            Catch ex As Exception
            End Try
        End If

        ' The new control is docked into panelPlayback first. It is then given its camera and
        ' display options, and Initialize and then Connect are called last.
        m_ImageViewer = VideoOS.Platform.ClientControl.Instance.GenerateImageViewerControl()

        m_ImageViewer.Dock = DockStyle.Fill
        panelPlayback.Controls.Clear()
        panelPlayback.Controls.Add(m_ImageViewer)

        m_ImageViewer.CameraFQID = item.FQID
        m_ImageViewer.EnableVisibleHeader = True
        m_ImageViewer.EnableVisibleCameraName = True
        m_ImageViewer.EnableMouseControlledPtz = True
        m_ImageViewer.EnableMousePtzEmbeddedHandler = True
        m_ImageViewer.Selected = True
        m_ImageViewer.EnableDigitalZoom = True
        m_ImageViewer.ConfigureOverlayText(True)
        m_ImageViewer.Visible = True
        m_ImageViewer.Width = 640
        m_ImageViewer.Height = 480

        ' Turns on the recorded-image event, so the viewer can report playback frames as well as
        ' live ones.
        m_ImageViewer.EnableRecordedImageDisplayedEvent = True
        m_ImageViewer.Initialize()

        AccVbLib.LogMgr.LogMsg(Me, "ImageViewer Control Verbindung wird aufgebaut", 2)
        m_ImageViewer.Connect()
    End Sub

    Private Sub timAutoConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timAutoConnect.Tick
        ' Stopping first makes auto-connect a one-shot, so only one connect click is performed.
        timAutoConnect.Stop()
        cbConnect.PerformClick()
    End Sub

    ''' <summary>
    ''' Logs in with the values in the form's boxes. The I/O list, however, is filled from the
    ''' ioaddresslist command-line key again rather than from tbIOAdressList, so edits to that box
    ''' are not used here.
    ''' </summary>
    Private Sub cbConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbConnect.Click
        ' Green is set before Login runs, and m_oMSClient_evError turns the button red, so its
        ' colour shows the last outcome.
        cbConnect.BackColor = Color.LimeGreen
        m_oMSClient.Login(tbBqIpa.Text, tbBqUsr.Text, tbBqPwd.Text, ComboAuthType.SelectedIndex)
        m_oMSClient.FillIOList(AccVbLib.AccVb_CmdLineArgs.GetValue("ioaddresslist", ""))
        ' All nine output states, 0 to 8, start as unknown (-1). The btnOUT handlers treat -1 like
        ' 0, so the first click on any output closes it.
        m_OUT_State(0) = -1
        m_OUT_State(1) = -1
        m_OUT_State(2) = -1
        m_OUT_State(3) = -1
        m_OUT_State(4) = -1
        m_OUT_State(5) = -1
        m_OUT_State(6) = -1
        m_OUT_State(7) = -1
        m_OUT_State(8) = -1

        'fetch Kamera Id and I/O besides Name in IO List
        Dim iIoCount As Integer

        ' With no camera selected yet the count is taken as 0 and nothing is reported; the count
        ' is sent again on each camera change.
        If cmbBqCams.SelectedItem Is Nothing Then
            iIoCount = 0
        Else
            iIoCount = m_oMSClient.GetIOCount(cmbBqCams.SelectedItem.ToString)
        End If

        If iIoCount > 0 Then

            ' The count goes out as a "docount=" status only when it is positive; for example, 4
            ' I/Os send "docount=4" and show 4 in txtIOCount.
            Me.SendStatus("docount=" & iIoCount.ToString)
            txtIOCount.Text = iIoCount.ToString
        End If


        'Button für historische Bilder freigeben
        chbHistorical.Enabled = True

    End Sub

    Private Sub cbLogout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        cbConnect.BackColor = SystemColors.ButtonFace
    End Sub

    ''' <summary>
    ''' On each new camera, output states 1 to 8 become unknown again while index 0 keeps its value.
    ''' The controls are then reset, and the camera is handed to CamSelect together with the audio
    ''' panels. Finally, "dohide" is sent, the I/O count is reported, and PTZ and presets are
    ''' enabled according to the new camera.
    ''' </summary>
    Private Sub cmbBqCams_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbBqCams.SelectedIndexChanged
        '
        ' Ressourcen freigeben und in's Start-Bild switchen
        '

        m_OUT_State(1) = -1
        m_OUT_State(2) = -1
        m_OUT_State(3) = -1
        m_OUT_State(4) = -1
        m_OUT_State(5) = -1
        m_OUT_State(6) = -1
        m_OUT_State(7) = -1
        m_OUT_State(8) = -1

        DisablePanelsAndControls()
        grpPTZ.Enabled = False

        ' In historical mode the existing viewer is pointed at the new camera and reconnected.
        ' This needs ImageViewerControlInitialize to have created m_ImageViewer first.
        If chbHistorical.Checked Then

            Dim item As VideoOS.Platform.Item = TryCast(cmbBqCams.SelectedItem, VideoOS.Platform.Item)
            m_ImageViewer.CameraFQID = item.FQID

            m_ImageViewer.Connect()

        End If

        ' CamSelect runs before the capability, preset and compression reads below, so those reads
        ' come after the switch to the new camera.
        m_oMSClient.CamSelect(Me.cmbBqCams.SelectedItem, Me.panAudioSend, Me.panAudioReceive)

        Me.SendStatus("dohide")

        ' This reads SelectedItem.ToString without the Nothing check that cbConnect_Click makes,
        ' so it assumes a camera is selected.
        Dim iIoCount As Integer = m_oMSClient.GetIOCount(cmbBqCams.SelectedItem.ToString)

        If iIoCount > 0 Then

            Me.SendStatus("docount=" & iIoCount.ToString)
            txtIOCount.Text = iIoCount.ToString
        Else
            ' When no I/Os match, the message goes both to the status list and to the log at level
            ' 2, and txtIOCount keeps its previous text.
            lbStatus.Items.Add("Keine I/O's in dem Parameter der IO Liste gefunden für Kamera: " & cmbBqCams.SelectedItem.ToString)
            LogMgr.LogMsg(Me, "Keine I/O's in dem Parameter der IO Liste gefunden für Kamera: " & cmbBqCams.SelectedItem.ToString, 2)
        End If

        If m_oMSClient.PTZAvailable Then

            grpPTZ.Enabled = True

        End If

        If m_oMSClient.PresetsAvailable Then

            cboPresets.Enabled = True
            btnSetPreset.Enabled = True
            ' The bound list fills cboPresets, and btnSetPreset_Click passes the chosen entry to
            ' MoveToPreset.
            cboPresets.DataSource = m_oMSClient.PresetList

        End If

        ' Compression is read again for the newly selected camera, so the box shows its value
        ' rather than the previous camera's.
        txtCompression.Text = m_oMSClient.GetCompression.ToString

    End Sub


    ''' <summary>
    ''' Each audio button only switches receiving or sending on the existing client, and does
    ''' nothing while m_oMSClient is Nothing, as before Load has created it.
    ''' </summary>
    Private Sub cbAudioListeningOn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbAudioListeningOn.Click

        If m_oMSClient Is Nothing Then


        Else

            m_oMSClient.AudioReceive(True)

        End If

    End Sub

    Private Sub cbAudioListeningOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbAudioListeningOff.Click

        If m_oMSClient Is Nothing Then


        Else

            m_oMSClient.AudioReceive(False)

        End If

    End Sub

    Private Sub cbAudioSpeakingOn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbAudioSpeakingOn.Click

        If m_oMSClient Is Nothing Then


        Else

            m_oMSClient.AudioSend(True)

        End If

    End Sub

    Private Sub cbAudioSpeakingOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbAudioSpeakingOff.Click

        If m_oMSClient Is Nothing Then


        Else

            m_oMSClient.AudioSend(False)

        End If

    End Sub


    ''' <summary>
    ''' Looks up items in the configuration and then searches the second search result (index 1) for
    ''' names containing "/RuleFolder", so at least two results are needed. The check box itself
    ''' then shows armed ("Scharf", red) or disarmed ("Unscharf", default colour).
    ''' </summary>
    Private Sub chkActiveInactive_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkActiveInactive.CheckedChanged

        Dim sFolder As String = "/RuleFolder"

        Dim stateList As List(Of VideoOS.Platform.Item)
        Dim ruleList As List(Of VideoOS.Platform.Item)
        Dim searchResult As VideoOS.Platform.SearchResult

        ruleList = VideoOS.Platform.Configuration.Instance.GetItemsBySearch("/", 1, 10, searchResult)

        stateList = m_oMSClient.getItemsWithStringInName(ruleList(1), sFolder)

        If chkActiveInactive.Checked Then
            chkActiveInactive.BackColor = Color.Red
            chkActiveInactive.Text = "Scharf"
        Else
            chkActiveInactive.Text = "Unscharf"
            chkActiveInactive.BackColor = SystemColors.Control
        End If

    End Sub

    ''' <summary>
    ''' Builds a status line with the current time in the culture's format and the camera name when
    ''' one is selected, for example "&lt;time&gt; Cam1 BQA Client -&gt; EBÜS: dohide". The line
    ''' goes into lbStatus, while SendStatus gets the bare sStatus without time or camera.
    ''' </summary>
    Private Sub m_oMSClient_evNewStatus(ByVal sStatus As String) Handles m_oMSClient.evNewStatus
        '
        ' Im List Control die Status Messages ausgeben
        '
        Dim sLine As String

        If cmbBqCams.SelectedItem Is Nothing Then

            ' The CrLf becomes part of the list item text itself.
            sLine = DateTime.Now & " BQA Client -> EBÜS: " & sStatus & ControlChars.CrLf

        Else

            sLine = DateTime.Now & " " & Me.cmbBqCams.SelectedItem.ToString & " BQA Client -> EBÜS: " & sStatus & ControlChars.CrLf

        End If

        lbStatus.Items.Add(sLine)

        '
        ' Notification senden
        '
        SendStatus(sStatus)

    End Sub

    ''' <summary>
    ''' The client can raise this off the UI thread. In that case the call is queued onto the UI
    ''' thread with the same arguments, and the raising thread returns at once without waiting for
    ''' it.
    ''' </summary>
    Private Sub m_oMSClient_evNewImg(ByVal sTc As String, ByVal w As Integer, ByVal h As Integer, ByVal eType As LorvoRia.LorvoRiaGlobal.VIDEOWINTYP, ByVal abImg() As Byte, ByRef bSuccess As Boolean) Handles m_oMSClient.evNewImg
        '
        ' EBÜS Client aufgerufen mit Parameter "nodetach"
        '
        ' Sub wird vom MSClientObj ausgelöst wenn neues Bild da ist
        ' (am Interface PictureBox oder an BQA-Home-Server senden
        ' je nach Parametrierung beim Start von BQA-Home-Client):

        If InvokeRequired Then
            BeginInvoke(New m_oMSClient_evNewImg_Delegate(AddressOf Me.m_oMSClient_evNewImg), sTc, w, h, eType, abImg, bSuccess)
        Else

            ' Display happens only when showvideo is on. FromStream decodes whatever image format
            ' the bytes hold, and the bitmap built from it replaces the picture.
            If Me.chbShowVideo.Checked Then
                '
                ' Split Client (BQA + View)
                '
                Dim ms As New MemoryStream(abImg)
                ' The previous image is kept and disposed only after the new one is in place, so
                ' the PictureBox never holds a disposed image.
                Dim imgOld As Image = Me.PictureBox1.Image
                ' A copy is shown, as an image read from a stream needs that stream while it lives.
                Using img As Image = System.Drawing.Image.FromStream(ms)
                    Me.PictureBox1.Image = New Bitmap(img)
                End Using
                ' The stream can be closed here because the PictureBox shows a separate Bitmap
                ' copy, not the image read from the stream.
                ms.Close()
                If imgOld IsNot Nothing Then imgOld.Dispose()

            End If

            '
            ' send current image on UserCommand
            '
            If m_bSendFrame Then

                ' The frame is sent only when requested. An exception is logged at level 3 and
                ' leaves m_bSendFrame set, so the next frame tries again.
                Try
                    ' The frame always goes out typed as VWT_LIVE, whatever eType was raised
                    ' with.
                    SendImg(sTc, w, h, LorvoRia.LorvoRiaGlobal.VIDEOWINTYP.VWT_LIVE, abImg, bSuccess)

                    If bSuccess Then
                        m_bSendFrame = False
                    End If

                Catch ex As Exception
                    AccVbLib.LogMgr.LogMsg(Me, "############################## Exception ex: " & ex.Message & " beim senden per SendImg() ist aufgetreten", 3)
                End Try

                ' Resolution is taken from the frame that was just offered for sending, and is
                ' updated only when a send was requested; a 1280 by 720 frame, for example, sets
                ' XResolution 1280 and YResolution 720.
                m_oMSClient.XResolution = w
                m_oMSClient.YResolution = h
                txtXResolution.Text = m_oMSClient.XResolution.ToString
                txtYResolution.Text = m_oMSClient.YResolution.ToString

                txtCompression.Text = m_oMSClient.GetCompression.ToString

            End If

        End If

    End Sub

    ''' <summary>
    ''' Shows the error, turns the connect button red, and reports it as two statuses in this order:
    ''' "msg=" followed by the error text, then "dss=Fehler".
    ''' </summary>
    Public Sub m_oMSClient_evError(ByVal sError As String) Handles m_oMSClient.evError

        labStatus.Text = sError
        cbConnect.BackColor = Color.Red

        SendStatus("msg=" & sError)
        SendStatus("dss=Fehler")

    End Sub

    Private Sub btnSetPreset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetPreset.Click

        ' The combo's selected entry, which comes from PresetList, is passed on unchanged.
        m_oMSClient.MoveToPreset(Me.cboPresets.SelectedItem)

    End Sub

    ''' <summary>
    ''' Clears every press-and-hold flag before stopping, so the next press on any direction button
    ''' starts a new move.
    ''' </summary>
    Private Sub MoveCamStop()
        m_bMoveRight = False
        m_bMoveLeft = False
        m_bMoveDown = False
        m_bMoveUp = False
        m_bMoveZoomIn = False
        m_bMoveZoomOut = False
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)
    End Sub

    ''' <summary>
    ''' Moves only when all three boxes parse as numbers; btnSetAbsolutePosition_Click instead sends
    ''' 0 for any box that fails to parse.
    ''' </summary>
    Private Sub btnSetPos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim dPanValue As Double
        Dim dTiltValue As Double
        Dim dZoomValue As Double

        If Double.TryParse(Me.txtPANAbsolutePosition.Text, dPanValue) AndAlso Double.TryParse(Me.txtTILTAbsolutePosition.Text, dTiltValue) AndAlso Double.TryParse(Me.txtZOOMAbsolutePosition.Text, dZoomValue) Then
            m_oMSClient.SetCamPos(cmbBqCams.SelectedItem, dPanValue, dTiltValue, dZoomValue)
        End If

    End Sub

    ''' <summary>
    ''' A box that fails to parse leaves its value at 0; for example, a pan speed of "abc" sends pan
    ''' speed 0.
    ''' </summary>
    Private Sub btnStartMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStartMove.Click
        Dim dPanValue As Double
        Dim dPanSpeed As Double
        Dim dTiltValue As Double
        Dim dTiltSpeed As Double
        Dim dZoomValue As Double
        Dim dZoomSpeed As Double

        Double.TryParse(Me.txtPANValue.Text, dPanValue)
        Double.TryParse(Me.txtPANSpeed.Text, dPanSpeed)
        Double.TryParse(Me.txtTILTValue.Text, dTiltValue)
        Double.TryParse(Me.txtTILTSpeed.Text, dTiltSpeed)
        Double.TryParse(Me.txtZOOMValue.Text, dZoomValue)
        Double.TryParse(Me.txtZOOMSpeed.Text, dZoomSpeed)

        m_oMSClient.StartCamMove(cmbBqCams.SelectedItem, dPanValue, dPanSpeed, dTiltValue, dTiltSpeed, dZoomValue, dZoomSpeed)

    End Sub

    ''' <summary>
    ''' The flag makes repeated MouseDown calls without a MouseUp do nothing. The values are written
    ''' into the boxes and parsed back, so the boxes show what was sent. Here tilt -1 at speed 0.25
    ''' is used for up, and every other axis is 0.
    ''' </summary>
    Private Sub MoveCamUpContinuesly()
        Dim dPanValue As Double
        Dim dPanSpeed As Double
        Dim dTiltValue As Double
        Dim dTiltSpeed As Double
        Dim dZoomValue As Double
        Dim dZoomSpeed As Double


        If Not m_bMoveUp Then
            Me.txtPANValue.Text = "0"
            Me.txtPANSpeed.Text = "0"

            Me.txtTILTValue.Text = "-1"
            ' The text is written and parsed with the current culture, so it reads back as 0.25
            ' whatever the decimal sign.
            Me.txtTILTSpeed.Text = CStr(0.25)

            Me.txtZOOMValue.Text = "0"
            Me.txtZOOMSpeed.Text = "0"

            Double.TryParse(Me.txtPANValue.Text, dPanValue)
            Double.TryParse(Me.txtPANSpeed.Text, dPanSpeed)
            Double.TryParse(Me.txtTILTValue.Text, dTiltValue)
            Double.TryParse(Me.txtTILTSpeed.Text, dTiltSpeed)
            Double.TryParse(Me.txtZOOMValue.Text, dZoomValue)
            Double.TryParse(Me.txtZOOMSpeed.Text, dZoomSpeed)

            ' The flag is set before StartCamMove. If that call throws, the flag stays set and
            ' further presses are ignored until MouseUp clears it.
            m_bMoveUp = True
            m_oMSClient.StartCamMove(cmbBqCams.SelectedItem, dPanValue, dPanSpeed, dTiltValue, dTiltSpeed, dZoomValue, dZoomSpeed)

        End If

    End Sub

    ''' <summary>
    ''' Same sequence as the up move, with tilt +1 at speed 0.25.
    ''' </summary>
    Private Sub MoveCamDownContinuesly()
        Dim dPanValue As Double
        Dim dPanSpeed As Double
        Dim dTiltValue As Double
        Dim dTiltSpeed As Double
        Dim dZoomValue As Double
        Dim dZoomSpeed As Double

        If Not m_bMoveDown Then
            Me.txtPANValue.Text = "0"
            Me.txtPANSpeed.Text = "0"

            Me.txtTILTValue.Text = "1"
            Me.txtTILTSpeed.Text = CStr(0.25)

            Me.txtZOOMValue.Text = "0"
            Me.txtZOOMSpeed.Text = "0"

            Double.TryParse(Me.txtPANValue.Text, dPanValue)
            Double.TryParse(Me.txtPANSpeed.Text, dPanSpeed)
            Double.TryParse(Me.txtTILTValue.Text, dTiltValue)
            Double.TryParse(Me.txtTILTSpeed.Text, dTiltSpeed)
            Double.TryParse(Me.txtZOOMValue.Text, dZoomValue)
            Double.TryParse(Me.txtZOOMSpeed.Text, dZoomSpeed)

            m_bMoveDown = True
            m_oMSClient.StartCamMove(cmbBqCams.SelectedItem, dPanValue, dPanSpeed, dTiltValue, dTiltSpeed, dZoomValue, dZoomSpeed)

        End If

    End Sub


    ''' <summary>
    ''' Pan +1 at speed 0.25; tilt and zoom stay 0.
    ''' </summary>
    Private Sub MoveCamRightContinuesly()
        Dim dPanValue As Double
        Dim dPanSpeed As Double
        Dim dTiltValue As Double
        Dim dTiltSpeed As Double
        Dim dZoomValue As Double
        Dim dZoomSpeed As Double

        If Not m_bMoveRight Then
            Me.txtPANValue.Text = "1"
            Me.txtPANSpeed.Text = CStr(0.25)

            Me.txtTILTValue.Text = "0"
            Me.txtTILTSpeed.Text = "0"

            Me.txtZOOMValue.Text = "0"
            Me.txtZOOMSpeed.Text = "0"

            Double.TryParse(Me.txtPANValue.Text, dPanValue)
            Double.TryParse(Me.txtPANSpeed.Text, dPanSpeed)
            Double.TryParse(Me.txtTILTValue.Text, dTiltValue)
            Double.TryParse(Me.txtTILTSpeed.Text, dTiltSpeed)
            Double.TryParse(Me.txtZOOMValue.Text, dZoomValue)
            Double.TryParse(Me.txtZOOMSpeed.Text, dZoomSpeed)

            m_bMoveRight = True
            m_oMSClient.StartCamMove(cmbBqCams.SelectedItem, dPanValue, dPanSpeed, dTiltValue, dTiltSpeed, dZoomValue, dZoomSpeed)

        End If

    End Sub


    ''' <summary>
    ''' Pan -1 at speed 0.25, guarded by m_bMoveLeft.
    ''' </summary>
    Private Sub MoveCamLeftContinuesly()
        Dim dPanValue As Double
        Dim dPanSpeed As Double
        Dim dTiltValue As Double
        Dim dTiltSpeed As Double
        Dim dZoomValue As Double
        Dim dZoomSpeed As Double

        If Not m_bMoveLeft Then
            Me.txtPANValue.Text = "-1"
            Me.txtPANSpeed.Text = CStr(0.25)

            Me.txtTILTValue.Text = "1"
            Me.txtTILTSpeed.Text = "0"

            Me.txtZOOMValue.Text = "0"
            Me.txtZOOMSpeed.Text = "0"

            Double.TryParse(Me.txtPANValue.Text, dPanValue)
            Double.TryParse(Me.txtPANSpeed.Text, dPanSpeed)
            Double.TryParse(Me.txtTILTValue.Text, dTiltValue)
            Double.TryParse(Me.txtTILTSpeed.Text, dTiltSpeed)
            Double.TryParse(Me.txtZOOMValue.Text, dZoomValue)
            Double.TryParse(Me.txtZOOMSpeed.Text, dZoomSpeed)

            m_bMoveLeft = True
            m_oMSClient.StartCamMove(cmbBqCams.SelectedItem, dPanValue, dPanSpeed, dTiltValue, dTiltSpeed, dZoomValue, dZoomSpeed)

        End If

    End Sub

    ''' <summary>
    ''' Zoom +1 at speed 0.25; pan and tilt stay 0.
    ''' </summary>
    Private Sub MoveCamZoomInContinuesly()
        Dim dPanValue As Double
        Dim dPanSpeed As Double
        Dim dTiltValue As Double
        Dim dTiltSpeed As Double
        Dim dZoomValue As Double
        Dim dZoomSpeed As Double

        If Not m_bMoveZoomIn Then
            Me.txtPANValue.Text = "0"
            Me.txtPANSpeed.Text = "0"

            Me.txtTILTValue.Text = "0"
            Me.txtTILTSpeed.Text = "0"

            Me.txtZOOMValue.Text = "1"
            Me.txtZOOMSpeed.Text = CStr(0.25)

            Double.TryParse(Me.txtPANValue.Text, dPanValue)
            Double.TryParse(Me.txtPANSpeed.Text, dPanSpeed)
            Double.TryParse(Me.txtTILTValue.Text, dTiltValue)
            Double.TryParse(Me.txtTILTSpeed.Text, dTiltSpeed)
            Double.TryParse(Me.txtZOOMValue.Text, dZoomValue)
            Double.TryParse(Me.txtZOOMSpeed.Text, dZoomSpeed)

            m_bMoveZoomIn = True
            m_oMSClient.StartCamMove(cmbBqCams.SelectedItem, dPanValue, dPanSpeed, dTiltValue, dTiltSpeed, dZoomValue, dZoomSpeed)

        End If

    End Sub

    ''' <summary>
    ''' Zoom -1 at speed 0.25; pan and tilt stay 0.
    ''' </summary>
    Private Sub MoveCamZoomOutContinuesly()
        Dim dPanValue As Double
        Dim dPanSpeed As Double
        Dim dTiltValue As Double
        Dim dTiltSpeed As Double
        Dim dZoomValue As Double
        Dim dZoomSpeed As Double

        If Not m_bMoveZoomOut Then
            Me.txtPANValue.Text = "0"
            Me.txtPANSpeed.Text = "0"

            Me.txtTILTValue.Text = "0"
            Me.txtTILTSpeed.Text = "0"

            Me.txtZOOMValue.Text = "-1"
            Me.txtZOOMSpeed.Text = CStr(0.25)

            Double.TryParse(Me.txtPANValue.Text, dPanValue)
            Double.TryParse(Me.txtPANSpeed.Text, dPanSpeed)
            Double.TryParse(Me.txtTILTValue.Text, dTiltValue)
            Double.TryParse(Me.txtTILTSpeed.Text, dTiltSpeed)
            Double.TryParse(Me.txtZOOMValue.Text, dZoomValue)
            Double.TryParse(Me.txtZOOMSpeed.Text, dZoomSpeed)

            m_bMoveZoomOut = True
            m_oMSClient.StartCamMove(cmbBqCams.SelectedItem, dPanValue, dPanSpeed, dTiltValue, dTiltSpeed, dZoomValue, dZoomSpeed)

        End If

    End Sub

    Private Sub btnStopMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopMove.Click
        ' Unlike MoveCamStop, this leaves the m_bMove flags as they are.
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)
    End Sub


    Private Sub lbStatus_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lbStatus.MouseDown

        ' A right click on the status list clears all its entries.
        If e.Button = MouseButtons.Right Then

            lbStatus.Items.Clear()

        End If

    End Sub

    Private Sub btnLeft_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnLeft.MouseDown

        ' Each direction button works as press-and-hold: MouseDown starts a continuous move, and
        ' MouseUp clears that move's flag and stops the camera.
        MoveCamLeftContinuesly()

    End Sub

    Private Sub btnLeft_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnLeft.MouseUp

        ' The flag is cleared before the stop call, so the next press is not blocked by the guard
        ' in MoveCamLeftContinuesly.
        m_bMoveLeft = False
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)

    End Sub

    Private Sub btnRight_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnRight.MouseDown

        MoveCamRightContinuesly()

    End Sub

    Private Sub btnRight_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnRight.MouseUp

        ' Ends the right move and re-arms MoveCamRightContinuesly for the next press.
        m_bMoveRight = False
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)

    End Sub

    Private Sub btnUp_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnUp.MouseDown

        MoveCamUpContinuesly()

    End Sub

    Private Sub btnUp_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnUp.MouseUp

        ' Ends the up move and re-arms MoveCamUpContinuesly for the next press.
        m_bMoveUp = False
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)

    End Sub

    Private Sub btnDown_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDown.MouseDown

        MoveCamDownContinuesly()

    End Sub

    Private Sub btnDown_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnDown.MouseUp

        ' Ends the down move and re-arms MoveCamDownContinuesly for the next press.
        m_bMoveDown = False
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)

    End Sub

    Private Sub btnZoomMinus_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnZoomMinus.MouseDown

        MoveCamZoomOutContinuesly()

    End Sub

    Private Sub btnZoomMinus_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnZoomMinus.MouseUp

        ' Ends the zoom-out move and re-arms MoveCamZoomOutContinuesly for the next press.
        m_bMoveZoomOut = False
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)

    End Sub

    Private Sub btnZoomPlus_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnZoomPlus.MouseDown

        MoveCamZoomInContinuesly()

    End Sub

    Private Sub btnZoomPlus_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnZoomPlus.MouseUp

        ' Ends the zoom-in move and re-arms MoveCamZoomInContinuesly for the next press.
        m_bMoveZoomIn = False
        m_oMSClient.StopCamMove(cmbBqCams.SelectedItem)

    End Sub

    Private Sub btnHome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHome.Click

        Call MoveCamHome()

    End Sub

    Private Sub btnSetCompression_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetCompression.Click

        Dim iNewComp As Integer
        ' A box that fails to parse leaves iNewComp at 0, which the range check below then
        ' rejects.
        Integer.TryParse(txtNewCompression.Text, iNewComp)

        ' Only 1 to 100 is sent; for example "0", "150" or text are ignored, while "75" calls
        ' SetCompression(75).
        If iNewComp > 0 And iNewComp <= 100 Then
            m_oMSClient.SetCompression(iNewComp)
        End If

    End Sub

    Private Sub btnGetPos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGetPos.Click
        Dim dPanValue As Double
        Dim dTiltValue As Double
        Dim dZoomValue As Double

        ' GetCamPos fills the three values ByRef. They are shown with the current culture's
        ' format, which btnSetAbsolutePosition_Click parses back with the same culture.
        m_oMSClient.GetCamPos(cmbBqCams.SelectedItem, dPanValue, dTiltValue, dZoomValue)
        Me.txtPANAbsolutePosition.Text = dPanValue.ToString
        Me.txtTILTAbsolutePosition.Text = dTiltValue.ToString
        Me.txtZOOMAbsolutePosition.Text = dZoomValue.ToString

    End Sub

    Private Sub btnSetAbsolutePosition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetAbsolutePosition.Click
        Dim dPanValue As Double
        Dim dTiltValue As Double
        Dim dZoomValue As Double

        ' A box that fails to parse sends 0 for that axis instead of skipping the move.
        Double.TryParse(txtPANAbsolutePosition.Text, dPanValue)
        Double.TryParse(txtTILTAbsolutePosition.Text, dTiltValue)
        Double.TryParse(txtZOOMAbsolutePosition.Text, dZoomValue)

        m_oMSClient.SetCamPos(cmbBqCams.SelectedItem, dPanValue, dTiltValue, dZoomValue)

    End Sub

    Private Sub MoveCamHome()
        m_oMSClient.MoveCamHome(cmbBqCams.SelectedItem)
    End Sub

    ''' <summary>
    ''' Records the output as closed (1) in the same m_OUT_State entry the btnOUT handlers toggle,
    ''' and addresses the output by the selected camera's name. This needs a selected camera and an
    ''' Output index that m_OUT_State has.
    ''' </summary>
    Public Sub ActivateOutput(ByVal Output As Integer)
        If m_oMSClient Is Nothing Then
            lbStatus.Items.Add("Milestone Interface existiert nicht")
        Else
            lbStatus.Items.Add("Aktiviere Ausgang " & Output.ToString & " an Kamera: " & cmbBqCams.Text)
            m_oMSClient.ToggleOutput(Me.cmbBqCams.SelectedItem.ToString, Output, True)
            m_OUT_State(Output) = 1
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of ActivateOutput: switches the output off and records it as open (0).
    ''' </summary>
    Public Sub DeactivateOutput(ByVal Output As Integer)
        If m_oMSClient Is Nothing Then
            lbStatus.Items.Add("Milestone Interface existiert nicht")
        Else
            lbStatus.Items.Add("Deaktiviere Ausgang " & Output.ToString & " an Kamera: " & cmbBqCams.Text)
            m_oMSClient.ToggleOutput(Me.cmbBqCams.SelectedItem.ToString, Output, False)
            m_OUT_State(Output) = 0
        End If
    End Sub

    'Button Public Output 1: 
#Disable Warning BC42105 ' Funktion beendet nicht für alle Codepfade einen Wert zurück
#Disable Warning BC42105 ' Funktion beendet nicht für alle Codpfade einen Wert zurück
    ''' <summary>
    ''' Each btnOUT handler cycles its output through three states. Unknown (-1) and open (0) both
    ''' send "close", turn the button yellow and become 1; closed (1) sends "open", turns it green
    ''' and becomes 0. Starting from -1, clicks therefore go close, open, close.
    ''' </summary>
    Private Sub btnOUT1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT1.Click
        If m_OUT_State(1) = 0 Then
            ' These handlers go through SetDoState rather than ActivateOutput or DeactivateOutput,
            ' so no line is added to lbStatus.
            SetDoState(1, "close")
            btnOUT1.BackColor = Color.Yellow
            m_OUT_State(1) = 1
        ElseIf m_OUT_State(1) = 1 Then
            SetDoState(1, "open")
            btnOUT1.BackColor = Color.Green
            m_OUT_State(1) = 0
        ElseIf m_OUT_State(1) = -1 Then
            SetDoState(1, "close")
            btnOUT1.BackColor = Color.Yellow
            m_OUT_State(1) = 1
        End If
    End Sub
#Enable Warning BC42105 ' Funktion beendet nicht für alle Codpfade einen Wert zurück
#Enable Warning BC42105 ' Funktion beendet nicht für alle Codepfade einen Wert zurück


    ''' <summary>
    ''' Same three-state cycle as btnOUT1_Click, for output 2.
    ''' </summary>
    Private Sub btnOUT2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT2.Click
        If m_OUT_State(2) = 0 Then
            SetDoState(2, "close")
            btnOUT2.BackColor = Color.Yellow
            m_OUT_State(2) = 1
        ElseIf m_OUT_State(2) = 1 Then
            SetDoState(2, "open")
            btnOUT2.BackColor = Color.Green
            m_OUT_State(2) = 0
        ElseIf m_OUT_State(2) = -1 Then
            SetDoState(2, "close")
            btnOUT2.BackColor = Color.Yellow
            m_OUT_State(2) = 1
        End If
    End Sub

    ''' <summary>
    ''' Same three-state cycle, for output 3.
    ''' </summary>
    Private Sub btnOUT3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT3.Click
        If m_OUT_State(3) = 0 Then
            SetDoState(3, "close")
            btnOUT3.BackColor = Color.Yellow
            m_OUT_State(3) = 1
        ElseIf m_OUT_State(3) = 1 Then
            SetDoState(3, "open")
            btnOUT3.BackColor = Color.Green
            m_OUT_State(3) = 0
        ElseIf m_OUT_State(3) = -1 Then
            SetDoState(3, "close")
            btnOUT3.BackColor = Color.Yellow
            m_OUT_State(3) = 1
        End If
    End Sub

    ''' <summary>
    ''' Same three-state cycle, for output 4.
    ''' </summary>
    Private Sub btnOUT4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT4.Click
        If m_OUT_State(4) = 0 Then
            SetDoState(4, "close")
            btnOUT4.BackColor = Color.Yellow
            m_OUT_State(4) = 1
        ElseIf m_OUT_State(4) = 1 Then
            SetDoState(4, "open")
            btnOUT4.BackColor = Color.Green
            m_OUT_State(4) = 0
        ElseIf m_OUT_State(4) = -1 Then
            SetDoState(4, "close")
            btnOUT4.BackColor = Color.Yellow
            m_OUT_State(4) = 1
        End If
    End Sub


    ''' <summary>
    ''' Same three-state cycle, for output 5.
    ''' </summary>
    Private Sub btnOUT5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT5.Click
        If m_OUT_State(5) = 0 Then
            SetDoState(5, "close")
            btnOUT5.BackColor = Color.Yellow
            m_OUT_State(5) = 1
        ElseIf m_OUT_State(5) = 1 Then
            SetDoState(5, "open")
            btnOUT5.BackColor = Color.Green
            m_OUT_State(5) = 0
        ElseIf m_OUT_State(5) = -1 Then
            SetDoState(5, "close")
            btnOUT5.BackColor = Color.Yellow
            m_OUT_State(5) = 1
        End If
    End Sub

    ''' <summary>
    ''' Same three-state cycle, for output 6.
    ''' </summary>
    Private Sub btnOUT6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT6.Click
        If m_OUT_State(6) = 0 Then
            SetDoState(6, "close")
            btnOUT6.BackColor = Color.Yellow
            m_OUT_State(6) = 1
        ElseIf m_OUT_State(6) = 1 Then
            SetDoState(6, "open")
            btnOUT6.BackColor = Color.Green
            m_OUT_State(6) = 0
        ElseIf m_OUT_State(6) = -1 Then
            SetDoState(6, "close")
            btnOUT6.BackColor = Color.Yellow
            m_OUT_State(6) = 1
        End If
    End Sub


    ''' <summary>
    ''' Same three-state cycle, for output 7. A reset to -1 on connect or camera change makes the
    ''' next click close the output.
    ''' </summary>
    Private Sub btnOUT7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOUT7.Click
        If m_OUT_State(7) = 0 Then
            SetDoState(7, "close")
            btnOUT7.BackColor = Color.Yellow
            m_OUT_State(7) = 1
        ElseIf m_OUT_State(7) = 1 Then
            SetDoState(7, "open")
            btnOUT7.BackColor = Color.Green
            m_OUT_State(7) = 0
        ElseIf m_OUT_State(7) = -1 Then
            SetDoState(7, "close")
            btnOUT7.BackColor = Color.Yellow
            m_OUT_State(7) = 1

        End If
    End Sub

End Class
