' Turns text commands from the remote client connection into actions on the main form, and sends
' replies back through SendStatus. The constructor connects the terminate, command and image-sent
' events, and evDispose disconnects them. EventHandlerBqaClntUrl first logs each command. It then
' matches whole commands, which mostly click form buttons or start camera moves. After that it
' looks for prefixed commands, which carry an index, a value or a timestamp at fixed character
' offsets.
Imports TelveRen.TcpMgr
Imports AccVbLib
Imports AccVbLib.AccVbLib
Imports AccVbLib.DateAndTimeLib
Imports LorvoRia
Imports VideoOS.Platform
Imports VideoOS.Platform.Client
Imports VideoOS.Platform.SDK.Media

' MIP-SDK reference: https://doc.developer.milestonesys.com/mipsdk/html/index.html

Partial Class frmMain
    Inherits LorvoRia.cMainBqaClnt

    ''' <summary>
    ''' Shared application object that the constructor passes to the base class before anything else
    ''' runs.
    ''' </summary>
    Public Shared sh_oApp As New LorvoRia.cAppBqaClient("Milestone", True, False)

    Private Shared sh_oRcpClntEitp As New LorvoRia.EitpImageClient

    Private m_PlaybackUserControl As New PlaybackUserControl

    ''' <summary>
    ''' Holds nine elements, indexed 0 to 8. The constructor sets indices 1 to 8 to -1 and leaves
    ''' index 0 at 0.
    ''' </summary>
    Private m_OUT_State(8) As Integer
    Private m_sSo As String = ""
    Private m_sBq As String = ""
    Private m_bSendFrame As Boolean = True
    Private m_bMoveRight As Boolean = False
    Private m_bMoveLeft As Boolean = False
    Private m_bMoveUp As Boolean = False
    Private m_bMoveDown As Boolean = False
    Private m_bMoveZoomIn As Boolean = False
    Private m_bMoveZoomOut As Boolean = False

    ''' <summary>
    ''' The base constructor and InitializeComponent run first, so the controls exist before the
    ''' handlers that use them are connected and before the media environment is initialized.
    ''' </summary>
    Public Sub New()
        MyBase.New(sh_oApp)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        AddHandler evTerminate, AddressOf TerminateHandler
        AddHandler evBqaClntUrl, AddressOf EventHandlerBqaClntUrl
        AddHandler evEitpImgSent, AddressOf EventHandlerEitpImgSent

        VideoOS.Platform.SDK.Media.Environment.Initialize()

        For i = 1 To 8
            m_OUT_State(i) = -1
        Next
    End Sub

    ''' <summary>
    ''' Removes exactly the three handlers added in New, so the events no longer point at this form
    ''' once it is disposed.
    ''' </summary>
    Private Sub frmMain_evDispose(bDisposing As Boolean) Handles Me.evDispose
        RemoveHandler evTerminate, AddressOf TerminateHandler
        RemoveHandler evBqaClntUrl, AddressOf EventHandlerBqaClntUrl
        RemoveHandler evEitpImgSent, AddressOf EventHandlerEitpImgSent
    End Sub

    ''' <summary>
    ''' End stops the whole process at once. No further form closing logic runs after it.
    ''' </summary>
    Private Sub TerminateHandler()
        End
    End Sub

#Region "Handling Events from EBUE/BÜS"

    ''' <summary>
    ''' Whole commands are matched exactly in the Select Case. Prefixed commands are found with
    ''' InStr, but their arguments are read with Mid at offsets that assume the prefix starts the
    ''' string. The camname, select cam, preset, center and GetHistImg checks form one ElseIf chain,
    ''' so at most one of them runs per command.
    ''' </summary>
    Private Sub EventHandlerBqaClntUrl(ByVal sUrl As String)
        Dim iPresetNumber As Integer
        Dim iIOCount As Integer
        Dim sPresetStatus As String
        Dim tHistorical As Date
        Dim iIndex As Integer

        ' Every command is logged here, including unknown ones and ones that fail their checks
        ' further down.
        lbStatus.Items.Add("EBÜS -> BQA Client: " & sUrl)

        Select Case sUrl
            Case "connect"
                cbConnect.PerformClick()

            Case "logout"
                AccVb_Terminate("logout received via BQA_RCP")

            Case "listening on"
                cbAudioListeningOn.PerformClick()

            Case "listening off"
                cbAudioListeningOff.PerformClick()

            Case "speaking on"
                cbAudioSpeakingOn.PerformClick()

            Case "speaking off"
                cbAudioSpeakingOff.PerformClick()

            Case "ptz left"
                MoveCamLeftContinuesly()

            Case "ptz right"
                MoveCamRightContinuesly()

            Case "ptz up"
                MoveCamUpContinuesly()

            Case "ptz down"
                MoveCamDownContinuesly()

            Case "ptz zoom out"
                MoveCamZoomOutContinuesly()

            Case "ptz zoom in"
                MoveCamZoomInContinuesly()

            Case "ptz home"
                MoveCamHome()

            Case "ptz stop"
                MoveCamStop()

            Case "get docount"
                ' The name is taken from the current selection; without one (e.g. before the login) the count stays 0.
                If cmbBqCams.SelectedItem IsNot Nothing Then iIOCount = m_oMSClient.GetIOCount(cmbBqCams.SelectedItem.ToString())
                ' A count of 0 sends no reply, so the remote side gets no answer when no camera is
                ' selected.
                If (iIOCount > 0) Then
                    SendStatus("docount=" & iIOCount.ToString())
                    txtIOCount.Text = iIOCount.ToString()
                End If


            ' Resolution levels 1, 2 and 3 map to compression 75, 50 and 25. The handler is called
            ' directly, as PerformClick does nothing while the PTZ tab holding the button is hidden.
            Case "select res 1"
                txtNewCompression.Text = "75"
                btnSetCompression_Click(Nothing, Nothing)

            Case "select res 2"
                txtNewCompression.Text = "50"
                btnSetCompression_Click(Nothing, Nothing)

            Case "select res 3"
                txtNewCompression.Text = "25"
                btnSetCompression_Click(Nothing, Nothing)

            Case "get presetcount"
                ' The reply keeps spaces around the equals sign ("presetcount = 3"), unlike
                ' "docount=3".
                SendStatus("presetcount = " & m_oMSClient.PresetList.Count.ToString())

            Case "StartHistMode"
                chbHistorical.Checked = True
                ' CheckedChanged does not fire when the box already has this state, so the direct
                ' call still runs the mode switch.
                chbHistorical_CheckedChanged(Nothing, Nothing)
            Case "StartLiveMode"
                chbHistorical.Checked = False
                chbHistorical_CheckedChanged(Nothing, Nothing)
            Case "play hist bwd"
                btnHistPlayBwd.PerformClick()
            Case "play hist step bwd"
                btnHistStepBack.PerformClick()
            Case "play hist stop"
                btnHistStop.PerformClick()
            Case "play hist step fwd"
                btnHistStepFwd.PerformClick()
            Case "play hist fwd"
                btnHistPlayFwd.PerformClick()
        End Select ' sUrl

        If (InStr(sUrl, "get dostate") <> 0) Then
            ' "get dostate" is 11 characters, so everything after it is the index. For example,
            ' "get dostate3" gives 3.
            If Integer.TryParse(Mid(sUrl, 12), iIndex) Then
                Call GetDoState(iIndex)
            End If
        End If

        If (InStr(sUrl, "set dostate") <> 0) Then
            ' Only one digit is read as the index. The value starts after one separator character,
            ' so "set dostate3=1" gives index 3 and value "1".
            If Integer.TryParse(Mid(sUrl, 12, 1), iIndex) Then
                Call SetDoState(iIndex, Mid(sUrl, 14))
            End If
        End If

        If (InStr(sUrl, "get camname") <> 0) Then
            If Integer.TryParse(Mid(sUrl, 12), iIndex) AndAlso iIndex >= 1 AndAlso iIndex <= cmbBqCams.Items.Count Then
                ' The index is 1-based and padded in the reply. "get camname2" replies
                ' "camname002=" followed by the second list entry.
                Call SendStatus("camname" & Mid(sUrl, 12).PadLeft(3, "0"c) & "=" & cmbBqCams.Items(iIndex - 1).ToString)
            End If
        ElseIf (InStr(sUrl, "select cam=") <> 0) Then
            ' The index is 0-based here. -1 clears the selection.
            If Integer.TryParse(Mid(sUrl, 12), iIndex) AndAlso iIndex >= -1 AndAlso iIndex < cmbBqCams.Items.Count Then
                cmbBqCams.SelectedIndex = iIndex
            End If
        ElseIf (InStr(sUrl, "select preset") <> 0) Then
            ' One separator character is skipped after the 13-character prefix. "select preset 4"
            ' selects list entry 3 and then triggers the set-preset button.
            If Integer.TryParse(Mid(sUrl, 15), iIndex) Then
                iPresetNumber = iIndex - 1

                If (iPresetNumber >= 0 AndAlso iPresetNumber < cboPresets.Items.Count) Then

                    cboPresets.SelectedIndex = iPresetNumber
                    btnSetPreset.PerformClick()
                End If
            End If

        ElseIf (InStr(sUrl, "get presetname") <> 0) Then
            ' The 1-based index follows the 14-character prefix directly. "get presetname5"
            ' replies "presetname005=" followed by the fifth preset's name.
            If Integer.TryParse(Mid(sUrl, 15), iIndex) AndAlso iIndex >= 1 AndAlso iIndex <= m_oMSClient.PresetList.Count Then
                iPresetNumber = iIndex
                sPresetStatus = "presetname" & iPresetNumber.ToString("D3") & "=" & m_oMSClient.PresetList.Item(iPresetNumber - 1).Name
                Call SendStatus(sPresetStatus)
            End If

        ElseIf (InStr(sUrl, "center=") <> 0) Then
            Call SendStatus("")

        ElseIf (InStr(sUrl, "GetHistImg") <> 0) Then
            ' One character after "GetHistImg" is skipped, and the next 17 characters are read as
            ' a canonical timestamp and converted to local time.
            tHistorical = AccVbLib.DateAndTimeLib.DAT_CanonicFormatToDateTime(Mid(sUrl, 12, 17)).ToLocalTime
            ' The time is checked against the picker's bounds, because a DateTimePicker throws
            ' when Value is set outside MinDate and MaxDate.
            If tHistorical <= dtpHistorical.MaxDate AndAlso tHistorical >= dtpHistorical.MinDate Then
                dtpHistorical.Value = tHistorical
                btnHistPic.PerformClick()
            Else
                SendStatus("Angeforderte Historienzeit ist nicht in gültigen Grenzen")
            End If

        End If

    End Sub

#End Region

End Class
