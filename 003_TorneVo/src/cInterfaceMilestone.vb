' Connects to one VMS server through the VideoOS platform SDK, fills the main form's camera combo
' box from the server configuration, and then serves one selected camera at a time. CamSelect must
' run before any live image, compression, PTZ, preset or audio call, because it builds the JPEG
' live source and wires up the microphone and speaker related to that camera. Live frames, IO
' changes, errors and status texts reach the caller only through the class events, and the status
' texts are plain strings or "key=value" pairs. IO lines sit in one dictionary: FillIOList fills
' it, server event messages update it, and ToggleOutput, GetIOCount and GetIOState read it using
' keys built as "<camera>_S<n>".
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports VideoOS
Imports VideoOS.Platform.Live
Imports VideoOS.Platform.SDK.UI.Controls
Imports VideoOS.Platform.SDK.Platform
Imports VideoOS.Platform.SDK.Media
Imports System.Drawing
Imports System.Drawing.Bitmap
Imports System.Math
Imports VideoOS.Platform
Imports System.Runtime.CompilerServices
Imports System.Collections.ObjectModel
Imports VideoOS.Platform.SDK
Imports VideoOS.Platform.SDK.Export
Imports VideoOS.Platform.Util
Imports VideoOS.Platform.Messaging
Imports System.Collections.Generic
Imports VideoOS.Platform.SDK.Environment
Imports VideoOS.Platform.Live.LiveSourceSettings
Imports VideoOS.Platform.Data
Imports VideoOS.Platform.Client
Imports VideoOS.Platform.AlarmConnection


Public Class cInterfaceMilestone

    ''' <summary>
    ''' Declared WithEvents so that m_MSLive_LiveContentEvent receives its frames. CamSelect closes
    ''' it and replaces it on every camera change, and it stays Nothing until the first CamSelect.
    ''' </summary>
    Private WithEvents m_MSLive As JPEGLiveSource
    ''' <summary>
    ''' Created once in the constructor. InitialisePCMicToSpeaker closes and re-initialises it for
    ''' each speaker it connects to.
    ''' </summary>
    Private m_MSOutgoingAudio As OutgoingSpeakerController
    ''' <summary>
    ''' Created once in the constructor and reused for every camera. CamSelect disconnects it and
    ''' points it at the new camera's microphone.
    ''' </summary>
    Private m_MSAudioPlayerControl As AudioPlayerControl
    Private m_Uri As System.Uri
    Private m_MSMessageCommunication As MessageCommunication

    ''' <summary>
    ''' Reset by CamSelect and set only when the selected camera's "PTZ" property equals "Yes".
    ''' </summary>
    Private isPTZAvaible As Boolean = False
    Private MessageFilter As CommunicationIdFilter

    Private m_liveMode As Boolean
    Public Enum CAM_DIRECTION
        HOME
        RIGHT
        LEFT
        UP
        DOWN
        ZOOM_IN
        ZOOM_OUT
    End Enum
    Public Enum MS_AUTHTYPE
        BASIC
        WINDOWS_CREDENTIALS
        LOCAL_WINDOWS_CREDENTIALS
    End Enum

    ''' <summary>
    ''' Holds the preset child items of the last camera with children. MoveToPreset takes these
    ''' items as its target.
    ''' </summary>
    Private listPresets As List(Of Item)
    Private isPresetsAvaible As Boolean = False
    Private nXResolution, nYResolution As Integer

    ''' <summary>
    ''' Keyed by the text before "=" in each FillIOList entry. The readers look entries up with
    ''' "&lt;camera&gt;_S&lt;n&gt;" keys, for example "Cam1_S2".
    ''' </summary>
    Private m_MSINOUTList As Dictionary(Of String, IOItem)
    ''' <summary>
    ''' Holds the payload of the most recent new-events message so that MessageReceiver can walk it.
    ''' </summary>
    Private eventObject As IEnumerable(Of BaseEvent)

    Private m_VideoItemList As List(Of Item)            'All known cameras
    Public m_CamItemList As List(Of Item)              'Cameras related to this computer (PC ID)

    Public Event evNewStatus(ByVal sStatus As String)
    Public Event evInputChanged(ByVal Input As String, ByVal State As IOItem.STATE)
    Public Event evNewImg(ByVal sTc As String, ByVal w As Integer, ByVal h As Integer, ByVal eType As LorvoRia.LorvoRiaGlobal.VIDEOWINTYP, ByVal abImg As Byte(), ByRef bSuccess As Boolean)
    Public Event evError(ByVal sError As String)


    Public Property PresetList As List(Of Item)
        Get
            Return listPresets
        End Get
        Set(value As List(Of Item))
            listPresets = value
        End Set
    End Property

    Public Property PresetsAvailable As Boolean
        Get
            Return isPresetsAvaible
        End Get
        Set(value As Boolean)
            isPresetsAvaible = value
        End Set
    End Property

    Public Property PTZAvailable As Boolean
        Get
            Return isPTZAvaible
        End Get
        Set(value As Boolean)
            isPTZAvaible = value
        End Set
    End Property

    ''' <summary>
    ''' The setter forwards the flag straight to m_MSLive, so it needs a live source from CamSelect
    ''' and throws before the first camera is selected.
    ''' </summary>
    Public Property LiveMode As Boolean
        Get
            Return m_liveMode
        End Get
        Set(value As Boolean)
            m_liveMode = value
            If value = False Then
                m_MSLive.LiveModeStart = False
            Else
                m_MSLive.LiveModeStart = True
            End If
        End Set
    End Property


    Public Property XResolution As Integer
        Get
            Return nXResolution
        End Get
        Set(value As Integer)
            nXResolution = value
        End Set
    End Property

    Public Property YResolution As Integer
        Get
            Return nYResolution
        End Get
        Set(value As Integer)
            nYResolution = value
        End Set
    End Property

    Public Property IOList As Dictionary(Of String, IOItem)
        Get
            Return m_MSINOUTList
        End Get
        Set(value As Dictionary(Of String, IOItem))
            m_MSINOUTList = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces the IO dictionary with entries parsed from "key=text" pairs separated by commas.
    ''' For example, "Cam1_S1=Door,Cam1_S2=Light" gives key Cam1_S1 with text Door and key Cam1_S2
    ''' with text Light, both in state UNDEFINED.
    ''' </summary>
    Public Sub FillIOList(IOList As String)
        Dim tmpIOName As String()
        Dim IOComp As String()
        Dim IOItem As IOItem
        'Clear list
        If (m_MSINOUTList.Count > 0) Then
            m_MSINOUTList.Clear()
        End If
        If IOList = "" Then
            'No texts available, surprising ..
            Return
        End If
        tmpIOName = IOList.Split(New Char() {","c})
        For i = 0 To tmpIOName.Length - 1
            'Add description for IO
            IOItem = New IOItem
            ' Only index 0 (the key) and index 1 (the text) are used, so any further "=" parts are
            ' ignored.
            IOComp = tmpIOName(i).Split(New Char() {"="c})
            IOItem.IOState = IOItem.STATE.UNDEFINED
            IOItem.IOText = IOComp(1)   'IOItemName
            ' A repeated key makes Add throw. The duplicate is logged and reported as a status,
            ' the first entry is kept, and the loop goes on with the next pair.
            Try
                m_MSINOUTList.Add(IOComp(0), IOItem)
            Catch ex As Exception
                'Es ist wahrscheinlich ein Eintrag mit gleichen Namen für Eingang/Ausgang in der Kameraconfig vorhanden
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "Fehler beim hinzufügen eines Eintrags (Ein-,Ausgang) in der IO Liste " & ex.Message, 5)
                RaiseEvent evNewStatus("msg=Fehler beim hinzufügen eines Eintrags (Ein-,Ausgang) in der IO Liste " & ex.Message)
                RaiseEvent evNewStatus("dss=Fehler")
            End Try
        Next i
    End Sub

    ''' <summary>
    ''' Both SDK environments must be initialised before any other SDK object is created, which is
    ''' why these calls come first. The collections are created here so that FillIOList and the
    ''' readers work before any login.
    ''' </summary>
    Public Sub New()
        VideoOS.Platform.SDK.Environment.Initialize()
        VideoOS.Platform.SDK.UI.Environment.Initialize()
        m_MSOutgoingAudio = New VideoOS.Platform.Data.OutgoingSpeakerController
        m_MSAudioPlayerControl = VideoOS.Platform.ClientControl.Instance.GenerateAudioPlayerControl()
        ' Turns on SDK tracing of function calls, message traffic, playback and send details.
        EnvironmentManager.Instance.TraceFunctionCalls = True
        EnvironmentManager.Instance.TraceMessageCommunication = True
        EnvironmentManager.Instance.TracePlaybackDetails = True
        EnvironmentManager.Instance.TraceSendDetails = True
        EnvironmentManager.Instance.TraceMessageCommunication = True
        m_VideoItemList = New List(Of VideoOS.Platform.Item)            'All known cameras
        m_CamItemList = New List(Of VideoOS.Platform.Item)              'Cameras related to this computer (PC ID)
        PresetList = New List(Of Item)
        m_MSINOUTList = New Dictionary(Of String, IOItem)               'Input/Output List
    End Sub

    ''' <summary>
    ''' Builds the server URI, registers credentials for the chosen auth type, logs in and loads the
    ''' configuration. It then lists the cameras in the main form's combo box and subscribes to
    ''' server event messages. Every failure ends with evError and an early return, so nothing after
    ''' the login runs unless the login succeeded.
    ''' </summary>
    Public Sub Login(ByVal sServer As String, ByVal sUsr As String, ByVal sPwd As String, Optional ByVal authtype As MS_AUTHTYPE = MS_AUTHTYPE.BASIC)
        Dim ErrString As String
        Dim camItem As Item
        ErrString = ""
        'Add server prefix if missing
        If Not sServer.StartsWith(Uri.UriSchemeHttps & Uri.SchemeDelimiter) And Not sServer.StartsWith(Uri.UriSchemeHttp & Uri.SchemeDelimiter) Then
            sServer = Uri.UriSchemeHttp & Uri.SchemeDelimiter & sServer
        End If
        Try
            m_Uri = New Uri(sServer)
        Catch ex As UriFormatException
            RaiseEvent evError(ex.Message)
            Return
        End Try
        ' WINDOWS_CREDENTIALS uses the given user and password as a network credential. BASIC
        ' wraps them in a credential cache for the "Basic" scheme. LOCAL_WINDOWS_CREDENTIALS
        ' ignores both values and uses the current process's default credentials.
        Select Case authtype
            Case MS_AUTHTYPE.WINDOWS_CREDENTIALS
                Dim netCredential = New System.Net.NetworkCredential(sUsr, sPwd)
                VideoOS.Platform.SDK.Environment.AddServer(False, m_Uri, netCredential, False)
            Case MS_AUTHTYPE.BASIC
                Dim basicCredential = VideoOS.Platform.Login.Util.BuildCredentialCache(m_Uri, sUsr, sPwd, "Basic")
                VideoOS.Platform.SDK.Environment.AddServer(False, m_Uri, basicCredential, False)
            Case MS_AUTHTYPE.LOCAL_WINDOWS_CREDENTIALS
                Dim netCredential As System.Net.NetworkCredential = System.Net.CredentialCache.DefaultNetworkCredentials
                VideoOS.Platform.SDK.Environment.AddServer(False, m_Uri, netCredential, False)
        End Select

        ' The specific SDK exceptions are caught first so that the user sees a German text that
        ' names the cause. Any other exception gets a generic text that includes the host.
        Try
            VideoOS.Platform.SDK.Environment.Login(m_Uri, False)
        Catch ex1 As ServerNotFoundMIPException
            ErrString = "Server nicht gefunden: " & ex1.Message
        Catch ex2 As InvalidCredentialsMIPException
            ErrString = "Benutzername und/oder Passwort falsch: " & ex2.Message
        Catch ex3 As Exception
            ErrString = "Ein anderer Fehler wurde verursacht: " & m_Uri.DnsSafeHost & " :" & ex3.Message
        End Try

        If (ErrString <> "") Then
            RaiseEvent evError(ErrString)
            Return
        End If

        RaiseEvent evNewStatus("connected")
        AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "Login to Milestone VMS successfull", 5)
        'Alle Speicherorte samt Unterpunkte aus dem MS VMS auslesen und
        VideoOS.Platform.SDK.Environment.LoadConfiguration(m_Uri)
        m_VideoItemList = Me.GetCamNames()
        If frmMain.cmbBqCams.Items.Count > 0 Then
            frmMain.cmbBqCams.Items.Clear()
        End If
        ' GetCamNames returns the cameras together with all of their descendant items. Only
        ' entries whose runtime type name is exactly the SDK CameraItem type reach the combo box.
        For Each camItem In m_VideoItemList
            If (String.Compare(camItem.GetType.ToString, "VideoOS.Platform.SDK.Platform.CameraItem") = 0) Then
                frmMain.cmbBqCams.Items.Add(camItem)
            End If
        Next
        If frmMain.cmbBqCams.Items.Count > 0 Then
            frmMain.cmbBqCams.SelectedIndex = 0
        End If
        RaiseEvent evNewStatus("camcount=" & frmMain.cmbBqCams.Items.Count.ToString)

        ' Message communication for the master site has to be started before Get can return its
        ' instance.
        MessageCommunicationManager.Start(EnvironmentManager.Instance.MasterSite.ServerId)

        m_MSMessageCommunication = VideoOS.Platform.Messaging.MessageCommunicationManager.Get(EnvironmentManager.Instance.MasterSite.ServerId)

        Dim msgFilter As VideoOS.Platform.MessageReceiver = New VideoOS.Platform.MessageReceiver(AddressOf MessageReceiver)


        'Register on Event Action
        Dim communicationObjectEvent = m_MSMessageCommunication.RegisterCommunicationFilter(msgFilter, New Messaging.CommunicationIdFilter("Server.NewEventsIndication"), Nothing, Messaging.EndPointType.Server)

    End Sub
    ''' <summary>
    ''' Logs every event in a new-events message and passes on only those whose header message
    ''' contains one of the four IO activation phrases. Other message ids and events are logged or
    ''' ignored. The return value is always Nothing.
    ''' </summary>
    Private Function MessageReceiver(ByVal message As VideoOS.Platform.Messaging.Message, ByVal destination As VideoOS.Platform.FQID, ByVal sender As VideoOS.Platform.FQID) As Object
        If (message.MessageId = "Server.NewEventsIndication") Then
            eventObject = message.Data
            For Each _ev In eventObject
                Dim msg As String = "Event header type: '" & _ev.EventHeader.Type & "' event header message: '" & _ev.EventHeader.Message & "' event header timestamp: '" & _ev.EventHeader.Timestamp & "' event header source name: '" & _ev.EventHeader.Source.Name & "'"
                AccVbLib.AccVbLib.LogMgr.LogMsg(Me, msg, 5)
                ' The match uses a case-sensitive Contains, so any header message that includes
                ' one of these phrases counts.
                If _ev.EventHeader.Message.Contains("Output Activated") Or _ev.EventHeader.Message.Contains("Input Activated") Or _ev.EventHeader.Message.Contains("Output Deactivated") Or _ev.EventHeader.Message.Contains("Input Deactivated") Then
                    StoreIOState(_ev)
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Finds every IO entry whose text exactly matches the event source name and sets its state
    ''' from the event message. Only input changes raise evInputChanged, while output changes only
    ''' update the stored state. A source name that matches no entry changes nothing.
    ''' </summary>
    Private Sub StoreIOState(ev As BaseEvent)

        Dim _eventItem As KeyValuePair(Of String, IOItem)
        Dim _ioitem As IOItem

        For Each _eventItem In m_MSINOUTList
            _ioitem = _eventItem.Value
            If (String.Compare(_ioitem.IOText, ev.EventHeader.Source.Name) = 0) Then
                If ev.EventHeader.Message.Contains("Output Activated") Then
                    _ioitem.IOState = IOItem.STATE.ACTIVE
                ElseIf ev.EventHeader.Message.Contains("Input Activated") Then
                    _ioitem.IOState = IOItem.STATE.ACTIVE
                    RaiseEvent evInputChanged(_ioitem.IOText, IOItem.STATE.ACTIVE)
                ElseIf ev.EventHeader.Message.Contains("Output Deactivated") Then
                    _ioitem.IOState = IOItem.STATE.INACTIVE

                ElseIf ev.EventHeader.Message.Contains("Input Deactivated") Then
                    _ioitem.IOState = IOItem.STATE.INACTIVE
                    RaiseEvent evInputChanged(_ioitem.IOText, IOItem.STATE.INACTIVE)
                End If
            End If
        Next _eventItem

    End Sub
    ''' <summary>
    ''' Switches all per-camera state to oCam. It closes the old live source, starts a new JPEG live
    ''' stream, reads the PTZ flag and presets, and enables the audio panels only when a related
    ''' microphone or speaker exists. It must run before the live, compression, preset and audio
    ''' methods.
    ''' </summary>
    Public Sub CamSelect(ByVal oCam As Object, ByVal panAudioSend As Panel, ByVal panAudioReceive As Panel)
        Dim _selItem As Item
        Dim _relatedItemList As List(Of Item)

        isPTZAvaible = False
        isPresetsAvaible = False
        If Not m_MSLive Is Nothing Then
            m_MSLive.Close()
        End If

        _selItem = TryCast(oCam, Item)
        ' The audio player is disconnected and closed before a new microphone FQID is assigned, so
        ' that no stream from the previous camera stays open.
        m_MSAudioPlayerControl.Disconnect()
        m_MSAudioPlayerControl.Close()

        m_MSLive = New JPEGLiveSource(_selItem)
        m_MSLive.Init()
        m_MSLive.LiveModeStart = True
        ' Setting LiveMode repeats the LiveModeStart assignment and also keeps m_liveMode in step
        ' with it.
        Me.LiveMode = True

        _relatedItemList = _selItem.GetRelated
        panAudioReceive.Enabled = False
        panAudioSend.Enabled = False

        ' A missing "PTZ" property leaves PTZ unavailable. Any value other than "Yes", such as
        ' "No" or "yes", also counts as unavailable.
        If _selItem.Properties.ContainsKey("PTZ") Then
            isPTZAvaible = True
            If String.Compare(_selItem.Properties.Item("PTZ"), "Yes") = 0 Then
                isPTZAvaible = True
            Else
                isPTZAvaible = False
            End If
        End If

        ' Only children whose kind is Preset are collected, so a camera with other children still
        ' reports the number of presets alone.
        If _selItem.HasChildren = VideoOS.Platform.HasChildren.Yes Then

            listPresets = New List(Of Item)
            For Each presetItem In _selItem.GetChildren
                If presetItem.FQID.Kind = Kind.Preset Then
                    isPresetsAvaible = True
                    listPresets.Add(presetItem)
                End If
            Next presetItem
            RaiseEvent evNewStatus("presetcount=" & PresetList.Count.ToString)
        Else
            'no presets
            RaiseEvent evNewStatus("presetcount=0")
        End If

        ' The status events are raised inside this loop. Each related item therefore repeats the
        ' audio and PTZ statuses as they stand at that point, and a camera with no related items
        ' raises none of them.
        For Each Related In _relatedItemList

            If Related.FQID.Kind = Kind.Microphone Then
                panAudioReceive.Enabled = True
                ' The microphone FQID must be set before Initialize, which prepares the player for
                ' AudioReceive.
                m_MSAudioPlayerControl.MicrophoneFQID = Related.FQID
                m_MSAudioPlayerControl.Initialize()
            End If
            If Related.FQID.Kind = Kind.Speaker Then
                panAudioSend.Enabled = True
                InitialisePCMicToSpeaker(Related)
            End If

            If panAudioReceive.Enabled Then
                RaiseEvent evNewStatus("audio receive available")
            Else
                RaiseEvent evNewStatus("audio receive disabled")
            End If

            If panAudioSend.Enabled Then
                RaiseEvent evNewStatus("audio send available")
            Else
                RaiseEvent evNewStatus("audio send disabled")
            End If
            If Me.PTZAvailable Then
                RaiseEvent evNewStatus("PTZ available")
            Else
                RaiseEvent evNewStatus("PTZ disabled")
            End If
        Next Related
    End Sub


    Private Delegate Sub m_Milestone_LiveContentReceived_Delegate(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Converts each live JPEG frame into an evNewImg event that carries a canonical timestamp and
    ''' the live source dimensions. Events that are not LiveContentEventArgs are dropped, and frames
    ''' that carry an exception are only logged.
    ''' </summary>
    Private Sub m_MSLive_LiveContentEvent(sender As Object, e As EventArgs) Handles m_MSLive.LiveContentEvent
        Dim ev As LiveContentEventArgs = TryCast(e, LiveContentEventArgs)
        Dim bSuccess As Boolean
        Dim sTc As String

        If ev Is Nothing Then
            Return
        End If

        'Fehler ??
        If IsNothing(ev.Exception) = False Then
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "m_MSLive_LiveContentEvent Live Bild empfangen Exception ist aufgetreten: " & ev.Exception.Message, 5)

            Return
        End If
        sTc = AccVbLib.DateAndTimeLib.DAT_GetCurrentTimeInCanonicFormat
        ' bSuccess starts False and is passed ByRef, so a handler may set it.
        bSuccess = False

        RaiseEvent evNewImg(sTc, m_MSLive.Width, m_MSLive.Height, LorvoRia.LorvoRiaGlobal.VIDEOWINTYP.VWT_LIVE, ev.LiveContent.Content, bSuccess)

    End Sub

    ''' <summary>
    ''' Walks every top-level camera-kind item depth-first through FillCamList. The result therefore
    ''' holds each camera followed by all of its descendants, not only cameras.
    ''' </summary>
    Private Function GetCamNames() As List(Of Item)
        Dim _list As New List(Of Item)
        For Each camItem As Item In Configuration.Instance.GetItemsByKind(Kind.Camera)
            FillCamList(camItem, _list)
        Next camItem
        Return _list
    End Function
    ''' <summary>
    ''' Left, Right, Up, Down and Home are sent as a relative PTZ move message whose data is the
    ''' command string itself. ZoomIn and ZoomOut are done by reading and rewriting the absolute
    ''' position instead. Any other command string, or an oCam that is not an Item, does nothing.
    ''' </summary>
    Public Sub CamCommand(ByVal oCam As Object, ByVal sCommand As String, ByVal Direction As CAM_DIRECTION)
        Dim command As Messaging.Message = New Messaging.Message("Control.PTZMoveCommand")
        Dim camItem As Item

        camItem = TryCast(oCam, Item)
        If camItem Is Nothing Then
            Return
        End If

        Select Case sCommand
            Case "Left"
                command.Data = sCommand
                EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
            Case "Right"
                command.Data = sCommand
                EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
            Case "Up"
                command.Data = sCommand
                EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
            Case "Down"
                command.Data = sCommand
                EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
            Case "ZoomIn"
                Me.ZoomIn(oCam)
            Case "ZoomOut"
                Me.ZoomOut(oCam)
            Case "Home"
                command.Data = sCommand
                EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
        End Select

    End Sub

    ''' <summary>
    ''' Reads the absolute PTZ position and raises zoom by 0.1 while it is below 1.0, then sends the
    ''' same pan and tilt with the new zoom. For example, zoom 0.4 becomes 0.5, while zoom 1.0 is
    ''' sent back unchanged. oCam must be an Item, and the first reply must be
    ''' PTZGetAbsoluteRequestData.
    ''' </summary>
    Public Sub ZoomIn(ByVal oCam As Object)
        Dim camItem As Item
        Dim getCoord As New VideoOS.Platform.Messaging.Message("Control.PTZGetAbsoluteRequest")
        Dim setCoord As New VideoOS.Platform.Messaging.Message("Control.PTZMoveAbsoluteCommand")
        camItem = TryCast(oCam, Item)
        Dim returnMessages As Collections.ObjectModel.Collection(Of Object) = VideoOS.Platform.EnvironmentManager.Instance.SendMessage(getCoord, camItem.FQID)
        Dim returnData As Messaging.PTZGetAbsoluteRequestData = CType(returnMessages.Item(0), Messaging.PTZGetAbsoluteRequestData)
        Dim sendData As Messaging.PTZMoveAbsoluteCommandData

        If returnData.Zoom < 1.0 Then
            returnData.Zoom = returnData.Zoom + 0.1
        End If
        sendData.Pan = returnData.Pan
        sendData.Tilt = returnData.Tilt
        sendData.Zoom = returnData.Zoom

        setCoord.Data = sendData
        returnMessages = VideoOS.Platform.EnvironmentManager.Instance.SendMessage(setCoord, camItem.FQID)
    End Sub

    ''' <summary>
    ''' Mirror of ZoomIn. It lowers zoom by 0.1 while it is above 0.0, so 0.5 becomes 0.4 and 0.0 is
    ''' sent back unchanged, with pan and tilt kept as read.
    ''' </summary>
    Public Sub ZoomOut(ByVal oCam As Object)
        Dim camItem As Item
        Dim getCoord As New VideoOS.Platform.Messaging.Message("Control.PTZGetAbsoluteRequest")
        Dim setCoord As New VideoOS.Platform.Messaging.Message("Control.PTZMoveAbsoluteCommand")
        camItem = TryCast(oCam, Item)
        Dim returnMessages As Collections.ObjectModel.Collection(Of Object) = VideoOS.Platform.EnvironmentManager.Instance.SendMessage(getCoord, camItem.FQID)
        Dim returnData As Messaging.PTZGetAbsoluteRequestData = CType(returnMessages.Item(0), Messaging.PTZGetAbsoluteRequestData)
        Dim sendData As Messaging.PTZMoveAbsoluteCommandData

        If returnData.Zoom > 0.0 Then
            returnData.Zoom = returnData.Zoom - 0.1
        End If
        sendData.Pan = returnData.Pan
        sendData.Tilt = returnData.Tilt
        sendData.Zoom = returnData.Zoom

        setCoord.Data = sendData
        returnMessages = VideoOS.Platform.EnvironmentManager.Instance.SendMessage(setCoord, camItem.FQID)

    End Sub

    ''' <summary>
    ''' Expects one of the preset items from PresetList, not the camera. Sending the trigger message
    ''' to the preset's FQID moves the camera to that preset. Any non-Item argument is ignored.
    ''' </summary>
    Public Sub MoveToPreset(ByVal oItem As Object)
        Dim command As Messaging.Message = New VideoOS.Platform.Messaging.Message("Control.TriggerCommand")
        Dim camItem As Item


        camItem = TryCast(oItem, Item)

        If camItem Is Nothing Then
            Return
        End If

        EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
    End Sub

    ''' <summary>
    ''' These wrappers pass the command string that CamCommand matches on, so the string must keep
    ''' its exact spelling and case.
    ''' </summary>
    Public Sub MoveCamLeft(ByVal oCam As Object)
        CamCommand(oCam, "Left", CAM_DIRECTION.LEFT)
    End Sub

    Public Sub MoveCamHome(ByVal oCam As Object)
        CamCommand(oCam, "Home", CAM_DIRECTION.HOME)
    End Sub
    Public Sub MoveCamRight(ByVal oCam As Object)
        CamCommand(oCam, "Right", CAM_DIRECTION.RIGHT)
    End Sub
    Public Sub MoveCamUp(ByVal oCam As Object)
        CamCommand(oCam, "Up", CAM_DIRECTION.UP)
    End Sub
    Public Sub MoveCamDown(ByVal oCam As Object)
        CamCommand(oCam, "Down", CAM_DIRECTION.DOWN)
    End Sub
    Public Sub CamZoomIn(ByVal oCam As Object)
        CamCommand(oCam, "ZoomIn", CAM_DIRECTION.ZOOM_IN)
    End Sub
    Public Sub CamZoomOut(ByVal oCam As Object)
        CamCommand(oCam, "ZoomOut", CAM_DIRECTION.ZOOM_OUT)
    End Sub
    ''' <summary>
    ''' Starts a continuous PTZ movement with the given per-axis values and speeds, passed through
    ''' unchanged. The camera keeps moving until StopCamMove sends the stop command.
    ''' </summary>
    Public Sub StartCamMove(ByVal oCam As Object, ByVal Pan As Double, ByVal PanSpeed As Double, ByVal Tilt As Double, ByVal TiltSpeed As Double, ByVal Zoom As Double, ByVal ZoomSpeed As Double)
        Dim command As New VideoOS.Platform.Messaging.Message("Control.PTZMoveStartCommand")
        Dim camItem As Item
        Dim response As System.Collections.ObjectModel.Collection(Of Object)
        Dim commandData As Messaging.PTZMoveStartCommandData2

        camItem = TryCast(oCam, Item)
        commandData.Pan = Pan
        commandData.PanSpeed = PanSpeed
        commandData.Tilt = Tilt
        commandData.TiltSpeed = TiltSpeed
        commandData.Zoom = Zoom
        commandData.ZoomSpeed = ZoomSpeed
        command.Data = commandData
        response = VideoOS.Platform.EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
    End Sub

    Public Sub StopCamMove(ByVal oCam As Object)
        Dim command As New VideoOS.Platform.Messaging.Message("Control.PTZMoveStopCommand")
        Dim camItem As Item
        Dim response As System.Collections.ObjectModel.Collection(Of Object)

        camItem = TryCast(oCam, Item)
        response = VideoOS.Platform.EnvironmentManager.Instance.SendMessage(command, camItem.FQID)

    End Sub

    ''' <summary>
    ''' Activates or deactivates output number Output of the named camera. The key is built as
    ''' "&lt;CameraName&gt;_S&lt;Output&gt;", for example "Cam1" and 2 give "Cam1_S2". The entry's
    ''' text is searched by exact name in the configuration tree, and the command goes to the first
    ''' match. A missing key or an unmatched name only raises error status events.
    ''' </summary>
    Public Sub ToggleOutput(ByVal CameraName As String, ByVal Output As Integer, ByVal State As Boolean)
        Dim camItem As Item
        Dim strIOName As String
        Dim currIOItem As IOItem
        Dim getTextResult As String
        Dim commandName As String
        Dim command As Messaging.Message
        Dim response As System.Collections.ObjectModel.Collection(Of Object)
        Dim listItems As List(Of Item)
        Dim listresult As List(Of Item)
        Dim searchResult As SearchResult

        If (State = True) Then
            commandName = "Control.OutputActivate"
        Else
            commandName = "Control.OutputDeactivate"
        End If
        command = New Messaging.Message(commandName)
        getTextResult = ""
        strIOName = String.Format("{0}_S{1}", CameraName, Output)
        currIOItem = New IOItem()
        If (m_MSINOUTList.TryGetValue(strIOName, currIOItem)) Then
            ' The search starts at "/", and only the second returned item (index 1) is used as the
            ' root of the name search. At least two results are needed here.
            listItems = VideoOS.Platform.Configuration.Instance.GetItemsBySearch("/", 1, 10, searchResult)
            listresult = getItemsWithStringInName(listItems.Item(1), currIOItem.IOText)
            If (listresult.Count > 0) Then
                camItem = listresult.Item(0)
                response = EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
                ' The stored state is set right after the command is sent, without waiting for the
                ' server's IO event, which will later set the same state through StoreIOState.
                If String.Compare(commandName, "Control.OutputActivate") = 0 Then
                    currIOItem.IOState = IOItem.STATE.ACTIVE
                ElseIf String.Compare(commandName, "Control.OutputDeactivate") = 0 Then
                    currIOItem.IOState = IOItem.STATE.INACTIVE
                End If
                Return
            End If
            AccVbLib.AccVbLib.LogMgr.LogMsg(Me, "Configuration error for Output, IO in Milestone VMS not active?", 3)
            RaiseEvent evNewStatus("msg=Konfigurations Fehler bei einem Eintrags (Ein-,Ausgang) in der IO Liste Key: " & strIOName & " IO nicht im Milestone VMS aktiv?")
            RaiseEvent evNewStatus("dss=Fehler")
            Return
        Else
            RaiseEvent evNewStatus("msg=Fehler beim auslesen eines Eintrags (Ein-,Ausgang) in der IO Liste Key: " & strIOName)
            RaiseEvent evNewStatus("dss=Fehler")
        End If

    End Sub

    ''' <summary>
    ''' Returns the camera's current absolute pan, tilt and zoom through the ByRef parameters. The
    ''' values are taken from the first reply to the absolute-position request.
    ''' </summary>
    Public Sub GetCamPos(ByVal oCam As Object, ByRef Pan As Double, ByRef Tilt As Double, ByRef Zoom As Double)
        Dim camItem As Item
        Dim command As New VideoOS.Platform.Messaging.Message("Control.PTZGetAbsoluteRequest")
        Dim arrValue As System.Collections.ObjectModel.Collection(Of Object)
        Dim data As Messaging.PTZGetAbsoluteRequestData

        camItem = TryCast(oCam, Item)
        arrValue = EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
        data = CType(arrValue.Item(0), Messaging.PTZGetAbsoluteRequestData)
        Pan = data.Pan
        Tilt = data.Tilt
        Zoom = data.Zoom

    End Sub

    ''' <summary>
    ''' Sends an absolute PTZ move to the given pan, tilt and zoom, always with speed 1.0.
    ''' </summary>
    Public Sub SetCamPos(ByVal oCam As Object, ByVal Pan As Double, ByVal Tilt As Double, ByVal Zoom As Double)
        Dim command As New VideoOS.Platform.Messaging.Message("Control.PTZMoveAbsoluteCommand")
        Dim camItem As Item
        Dim response As System.Collections.ObjectModel.Collection(Of Object)
        Dim commandData As Messaging.PTZMoveAbsoluteCommandData

        camItem = TryCast(oCam, Item)
        commandData.Pan = Pan
        commandData.Tilt = Tilt
        commandData.Zoom = Zoom
        commandData.Speed = 1.0
        command.Data = commandData
        response = EnvironmentManager.Instance.SendMessage(command, camItem.FQID)
    End Sub


    Private Sub PrintTree(ByVal item As Item)
        For Each child As Item In item.GetChildren()
            PrintTree(child)
        Next
    End Sub

    ''' <summary>
    ''' Appends every element of anotherList to list in order and returns list itself, so the
    ''' caller's list is changed in place.
    ''' </summary>
    Private Function appendListToList(list As List(Of Item), anotherList As List(Of Item)) As List(Of Item)

        For i As Integer = 0 To anotherList.Count - 1

            'Exit function if the last list is empty
            If (anotherList.Count = 0) Then
                Return list
            End If
            'Append the first element of the last list
            list.Add(anotherList(i))
        Next


        'Return the merged list
        Return list

    End Function

    Public Sub printList(list As List(Of Item))
        For i As Integer = 0 To list.Count - 1
        Next
    End Sub
    ''' <summary>
    ''' Collects every item in the subtree, the root included, whose Name equals searchString
    ''' exactly and with case. The order is depth-first, each node before its descendants. A tree
    ''' with no match returns an empty list, never Nothing.
    ''' </summary>
    Public Function getItemsWithStringInName(item As Item, searchString As String) As List(Of Item)
        'Sammler
        Dim ioitems As List(Of Item)
        ioitems = New List(Of Item)
        Dim subItems As List(Of Item)

        'Check if root node containing the searchString and add to list
        If item.Name.Equals(searchString) Then
            ioitems.Add(item)
        End If
        'Loop throughout children of node recursively searching for IOs
        For Each child As Item In item.GetChildren()
            subItems = getItemsWithStringInName(child, searchString)

            'Don't bother if no IOs were found
            If subItems.Count = 0 Then
            Else 'Append to results if necessary
                ioitems = appendListToList(ioitems, subItems)
            End If
        Next


        'Return the merged list
        Return ioitems
    End Function
    ''' <summary>
    ''' Adds item and then, recursively, all its descendants in depth-first preorder. A camera with
    ''' two presets therefore adds the camera followed by both presets.
    ''' </summary>
    Private Sub FillCamList(ByVal item As Item, ByRef camlist As List(Of Item))
        camlist.Add(item)

        For Each child As Item In item.GetChildren()
            item = child
            FillCamList(item, camlist)
        Next
    End Sub

    ''' <summary>
    ''' Connects the PC's audio recorder to the given speaker so that AudioSend can transmit. Items
    ''' that are not speakers are ignored. The controller is closed first so that a speaker from the
    ''' previous camera is released before it is initialised and connected again.
    ''' </summary>
    Private Sub InitialisePCMicToSpeaker(ByVal Speaker As Item)
        Dim oRecorder As VideoOS.Platform.Data.IAudioRecorder
        If Speaker.FQID.Kind <> Kind.Speaker Then
            Return
        End If
        m_MSOutgoingAudio.Close(0)

        ' Setup recorder
        ' ---------------------------------
        ' Notice that several PC microphones can be initialised and started and stopped seperately
        oRecorder = VideoOS.Platform.ClientControl.Instance.GeneratePcAudioRecorder()

        m_MSOutgoingAudio.Init(oRecorder)
        m_MSOutgoingAudio.Connect(Speaker.FQID, 10000)
    End Sub

    ''' <summary>
    ''' With start True, connects the audio player to the microphone set up in CamSelect and starts
    ''' live audio. With start False or no argument, it disconnects.
    ''' </summary>
    Public Sub AudioReceive(Optional ByVal start As Boolean = False)

        If IsNothing(m_MSAudioPlayerControl) Then
            Return
        End If

        If start Then
            m_MSAudioPlayerControl.Connect()
            m_MSAudioPlayerControl.StartLive()

        Else
            m_MSAudioPlayerControl.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' With start True, begins sending PC microphone audio to the speaker connected by
    ''' InitialisePCMicToSpeaker. With start False or no argument, it stops sending.
    ''' </summary>
    Public Sub AudioSend(Optional ByVal start As Boolean = False)
        If IsNothing(m_MSOutgoingAudio) Then
            Return
        End If

        If start Then
            m_MSOutgoingAudio.TransmitStart()
        Else
            m_MSOutgoingAudio.TransmitStop()
        End If

    End Sub

    Public Sub SwitchOUT(ByVal oCam As Object, ByVal IO As Integer)
    End Sub

#Region "nicht implementiert"
    Private Function GetItemsByKind(kind As String, searchResult As SearchResult) As List(Of VideoOS.Platform.Item)
        Dim foundItems As List(Of VideoOS.Platform.Item) = Configuration.Instance.GetItemsBySearch(kind, 1000, 5, searchResult)

        Return foundItems
    End Function

#End Region


    ''' <summary>
    ''' Both compression methods act on the current live source, so CamSelect must have run first.
    ''' </summary>
    Public Function GetCompression() As Integer

        Return m_MSLive.Compression
    End Function

    Public Sub SetCompression(ByVal Compression As Integer)
        ' Suspending updates around the assignment makes the new compression take effect in one
        ' settings update.
        m_MSLive.SuspendSettingsUpdate()
        m_MSLive.Compression = Compression
        m_MSLive.ResumeSettingsUpdate()
    End Sub


    ''' <summary>
    ''' Counts IO entries for the camera that are numbered consecutively from "_S1", checking at
    ''' most 8 keys. The number only advances on a hit, so "Cam1_S1", "Cam1_S2" and "Cam1_S4" give
    ''' 2, and a list without "Cam1_S1" gives 0.
    ''' </summary>
    Public Function GetIOCount(ByVal SelectedCameraName As String) As Integer
        Dim IOName As String
        Dim nResult As Integer = 0
        Dim nIONumber As Integer = 1

        If m_MSINOUTList.Count <= 0 Then
            Return 0
        End If

        For nCount = 1 To 8
            IOName = String.Format("{0}_S{1}", SelectedCameraName, nIONumber)
            If m_MSINOUTList.ContainsKey(IOName) Then
                nResult = nResult + 1
                nIONumber = nIONumber + 1
            End If
        Next
        Return nResult
    End Function

    ''' <summary>
    ''' Returns the stored state for "&lt;CameraName&gt;_S&lt;IONumber&gt;". An empty list or a
    ''' missing key gives UNDEFINED. The state is the last one set by FillIOList, a server IO event
    ''' or ToggleOutput.
    ''' </summary>
    Public Function GetIOState(ByVal CameraName As String, ByVal IONumber As Integer) As IOItem.STATE
        Dim IOName As String
        Dim currIOItem As IOItem
        currIOItem = New IOItem
        If (m_MSINOUTList.Count > 0) Then
            For nCount = 1 To 8
                IOName = String.Format("{0}_S{1}", CameraName, IONumber)
                If (m_MSINOUTList.ContainsKey(IOName)) Then
                    If (m_MSINOUTList.TryGetValue(IOName, currIOItem)) Then
                        Return currIOItem.IOState
                    End If

                End If
            Next
        End If
        Return IOItem.STATE.UNDEFINED
    End Function

    Public Sub GetHistoricalPicture(ByVal oCam As Object, ByVal ImageDateTime As DateTime)
        GetPlaybackImageWithDateTime(oCam, ImageDateTime)
    End Sub

    ' bis klar ist, wo die aufgezeichneten Bilder liegen, wird die "Playbackschwester" direkt aufgerufen
    Public Sub GetPlaybackImageWithDateTime(ByVal oCam As Object, ByVal ImageDateTime As DateTime)
        Dim camItem As Item

        camItem = TryCast(oCam, Item)

        Dim command As Messaging.Message = New VideoOS.Platform.Messaging.Message("SmartClient.PlaybackCommand")
        Dim commandData As VideoOS.Platform.Messaging.PlaybackCommandData = New VideoOS.Platform.Messaging.PlaybackCommandData

        commandData.DateTime = ImageDateTime.ToUniversalTime

        commandData.Command = "Goto"
        command.Data = commandData

        EnvironmentManager.Instance.SendMessage(command)

    End Sub

    ''' <summary>
    ''' This and the following playback methods each send one PlaybackCommand without a destination:
    ''' PlayReverse and Play run at speed 1.0, Next and Previous step, and PlayStop stops.
    ''' </summary>
    Public Sub GetPlaybackImagePlayBwd(ByVal oCam As Object)
        Dim camItem As Item

        camItem = TryCast(oCam, Item)
        Dim command As Messaging.Message = New VideoOS.Platform.Messaging.Message("SmartClient.PlaybackCommand")

        Dim commandData As VideoOS.Platform.Messaging.PlaybackCommandData = New VideoOS.Platform.Messaging.PlaybackCommandData
        commandData.Command = "PlayReverse"
        commandData.Speed = 1.0
        command.Data = commandData

        EnvironmentManager.Instance.SendMessage(command)

    End Sub

    Public Sub GetPlaybackImageNext(ByVal oCam As Object)
        Dim camItem As Item

        camItem = TryCast(oCam, Item)
        Dim command As Messaging.Message = New VideoOS.Platform.Messaging.Message("SmartClient.PlaybackCommand")

        Dim commandData As VideoOS.Platform.Messaging.PlaybackCommandData = New VideoOS.Platform.Messaging.PlaybackCommandData
        commandData.Command = "Next"
        command.Data = commandData

        EnvironmentManager.Instance.SendMessage(command)

    End Sub

    Public Sub GetPlaybackImageStop(ByVal oCam As Object)
        Dim camItem As Item

        camItem = TryCast(oCam, Item)
        Dim command As Messaging.Message = New VideoOS.Platform.Messaging.Message("SmartClient.PlaybackCommand")

        Dim commandData As VideoOS.Platform.Messaging.PlaybackCommandData = New VideoOS.Platform.Messaging.PlaybackCommandData
        commandData.Command = "PlayStop"
        command.Data = commandData

        EnvironmentManager.Instance.SendMessage(command)
    End Sub


    Public Sub GetPlaybackImagePrevious(ByVal oCam As Object)
        Dim camItem As Item

        camItem = TryCast(oCam, Item)
        Dim command As Messaging.Message = New VideoOS.Platform.Messaging.Message("SmartClient.PlaybackCommand")

        Dim commandData As VideoOS.Platform.Messaging.PlaybackCommandData = New VideoOS.Platform.Messaging.PlaybackCommandData
        commandData.Command = "Previous"
        command.Data = commandData

        EnvironmentManager.Instance.SendMessage(command)
    End Sub


    Public Sub GetPlaybackImagePlay(ByVal oCam As Object)
        Dim camItem As Item

        camItem = TryCast(oCam, Item)
        Dim command As Messaging.Message = New VideoOS.Platform.Messaging.Message("SmartClient.PlaybackCommand")

        Dim commandData As VideoOS.Platform.Messaging.PlaybackCommandData = New VideoOS.Platform.Messaging.PlaybackCommandData
        commandData.Command = "Play"
        commandData.Speed = 1.0
        command.Data = commandData

        EnvironmentManager.Instance.SendMessage(command)
    End Sub


    ''' <summary>
    ''' Sets AudioSend or AudioReceive to True when the camera has a related speaker or microphone.
    ''' Neither flag is ever set to False here, so the caller must initialise both to False before
    ''' the call.
    ''' </summary>
    Public Sub AudioAvailble(ByVal oCam As Object, ByRef AudioSend As Boolean, ByRef AudioReceive As Boolean)

        Dim _selItem As Item
        Dim _relatedItemList As List(Of Item)

        _selItem = TryCast(oCam, Item)
        _relatedItemList = _selItem.GetRelated

        For Each Related In _relatedItemList

            If Related.FQID.Kind = Kind.Speaker Then
                AudioSend = True
            End If
            If Related.FQID.Kind = Kind.Microphone Then
                AudioReceive = True
            End If
        Next

    End Sub

End Class
