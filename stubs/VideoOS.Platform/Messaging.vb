' Part of the stand-in for the video management SDK: messages, events, live frames, viewers and audio.
Imports System.Drawing.Imaging
Imports System.IO

Namespace VideoOS.Platform.Messaging
    Public Class Message
        Public Sub New(sMessageId As String)
            MessageId = sMessageId
        End Sub
        Public ReadOnly Property MessageId As String
        Public Property Data As Object
    End Class

    Public Class CommunicationIdFilter
        Friend ReadOnly Id As String
        Public Sub New(sMessageId As String)
            Id = sMessageId
        End Sub
    End Class

    Public Enum EndPointType
        Server
        Client
    End Enum

    ''' <summary>Delivers server messages (e.g. Server.NewEventsIndication) to the registered receivers.</summary>
    Public Class MessageCommunication
        Friend Shared ReadOnly Receivers As New List(Of KeyValuePair(Of String, MessageReceiver))

        Public Function RegisterCommunicationFilter(receiver As MessageReceiver, filter As CommunicationIdFilter, endPoint As FQID, eEndPointType As EndPointType) As Object
            SyncLock Receivers
                Receivers.Add(New KeyValuePair(Of String, MessageReceiver)(filter.Id, receiver))
            End SyncLock
            Return receiver
        End Function
    End Class

    Public Class MessageCommunicationManager
        Private Shared ReadOnly s_oComm As New MessageCommunication

        ''' <summary>
        ''' Start does nothing in this stub, and Get works without it; in the SDK, Start sets up the
        ''' message communication for the given server.
        ''' </summary>
        Public Shared Sub Start(oServerId As ServerId)
        End Sub

        Public Shared Function [Get](oServerId As ServerId) As MessageCommunication
            Return s_oComm
        End Function
    End Class

    Public Structure PTZGetAbsoluteRequestData
        Public Pan, Tilt, Zoom As Double
    End Structure

    Public Structure PTZMoveAbsoluteCommandData
        Public Pan, Tilt, Zoom, Speed As Double
    End Structure

    Public Structure PTZMoveStartCommandData2
        Public Pan, PanSpeed, Tilt, TiltSpeed, Zoom, ZoomSpeed As Double
    End Structure

    Public Class PlaybackCommandData
        Public Property Command As String
        Public Property DateTime As Date
        Public Property Speed As Double
    End Class
End Namespace

Namespace VideoOS.Platform.Data
    Public Interface IAudioRecorder
    End Interface

    Public Class EventSource
        Public Property Name As String
    End Class

    Public Class EventHeader
        Public Property Type As String
        Public Property Message As String
        Public Property Timestamp As Date
        Public Property Source As EventSource
    End Class

    Public Class BaseEvent
        Public Property EventHeader As EventHeader
    End Class

    ''' <summary>Sends the PC microphone to a camera speaker; the speaker is transmitting between TransmitStart and TransmitStop.</summary>
    Public Class OutgoingSpeakerController
        Private m_oSpeaker As Item

        Public Sub Close(Optional iTimeoutMSec As Integer = 100)
            TransmitStop()
            m_oSpeaker = Nothing
        End Sub

        Public Sub Init(oRecorder As IAudioRecorder)
        End Sub

        Public Function Connect(oSpeakerFQID As FQID, Optional iTimeoutMSec As Integer = 10000) As Boolean
            m_oSpeaker = oSpeakerFQID.Item
            Return True
        End Function

        Public Sub TransmitStart()
            If m_oSpeaker IsNot Nothing Then m_oSpeaker.State = True
        End Sub

        Public Sub TransmitStop()
            If m_oSpeaker IsNot Nothing Then m_oSpeaker.State = False
        End Sub
    End Class
End Namespace

Namespace VideoOS.Platform.Live
    Public Class LiveSourceContent
        Public Content As Byte()
    End Class

    Public Class LiveContentEventArgs
        Inherits EventArgs
        Public Exception As Exception
        Public LiveContent As LiveSourceContent
    End Class

    ''' <summary>Live JPEG frames of a camera, raised on a worker thread while LiveModeStart is set.</summary>
    Public Class JPEGLiveSource
        Private ReadOnly m_oCam As Item
        Private m_tim As Threading.Timer
        Private m_iCompression As Integer = 75, m_iPending As Integer = 75
        Private m_bSuspended As Boolean

        Public Event LiveContentEvent As EventHandler

        Public Sub New(oItem As Item)
            m_oCam = oItem
        End Sub

        Public Property LiveModeStart As Boolean
        ''' <summary>
        ''' Width and Height are fixed at 640 by 480 in this stub and cannot be set, unlike the
        ''' SDK's JPEGLiveSource, where the caller sets them to choose the size of the frames it
        ''' receives.
        ''' </summary>
        Public ReadOnly Property Width As Integer = 640
        Public ReadOnly Property Height As Integer = 480

        ''' <summary>The JPEG quality (1..100); a change made after SuspendSettingsUpdate applies at ResumeSettingsUpdate.</summary>
        Public Property Compression As Integer
            Get
                Return m_iCompression
            End Get
            Set(value As Integer)
                m_iPending = value
                If Not m_bSuspended Then m_iCompression = value
            End Set
        End Property

        Public Sub SuspendSettingsUpdate()
            m_bSuspended = True
        End Sub

        Public Sub ResumeSettingsUpdate()
            m_bSuspended = False
            m_iCompression = m_iPending
        End Sub

        Public Sub Init()
            m_tim = New Threading.Timer(AddressOf Tick, Nothing, 250, 250)
        End Sub

        Public Sub Close()
            If m_tim IsNot Nothing Then m_tim.Dispose()
            m_tim = Nothing
            LiveModeStart = False
        End Sub

        Private Sub Tick(state As Object)
            If Not LiveModeStart OrElse m_tim Is Nothing OrElse Not Threading.Monitor.TryEnter(Me) Then Return
            Try
                Using bmp As Bitmap = MipStandIn.Site.RenderFrame(m_oCam, Date.UtcNow, Width, Height, "live")
                    Dim e As New LiveContentEventArgs With {.LiveContent = New LiveSourceContent With {.Content = MipStandIn.Site.Jpeg(bmp, m_iCompression)}}
                    RaiseEvent LiveContentEvent(Me, e)
                End Using
            Finally
                Threading.Monitor.Exit(Me)
            End Try
        End Sub
    End Class
End Namespace

Namespace VideoOS.Platform.Client
    Public Class ImageDisplayedEventArgs
        Inherits EventArgs
    End Class

    Public Class RecordedImageReceivedEventArgs
        Inherits EventArgs
        Public Property DateTime As Date
    End Class

    Public Delegate Sub ImageDisplayedHandler(sender As Object, e As ImageDisplayedEventArgs)
    Public Delegate Sub RecordedImageReceivedHandler(sender As Object, e As RecordedImageReceivedEventArgs)

    ''' <summary>Shows the recorded frame of its camera at the playback time, in playback mode.</summary>
    Public Class ImageViewerControl
        Inherits UserControl

        Private m_bmp As Bitmap

        Public Event RecordedImageReceivedEvent As RecordedImageReceivedHandler
        Public Event ImageDisplayedEvent As ImageDisplayedHandler

        Friend Sub New()
            DoubleBuffered = True
        End Sub

        Public Property CameraFQID As FQID
        Public Property EnableVisibleHeader As Boolean
        Public Property EnableVisibleCameraName As Boolean
        Public Property EnableMouseControlledPtz As Boolean
        Public Property EnableMousePtzEmbeddedHandler As Boolean
        Public Property Selected As Boolean
        Public Property EnableDigitalZoom As Boolean
        Public Property EnableRecordedImageDisplayedEvent As Boolean

        Public Function ConfigureOverlayText(bEnable As Boolean) As Boolean
            Return True
        End Function

        Public Sub Initialize()
        End Sub

        ''' <summary>Follows the playback of CameraFQID; with a playback time set, that frame is shown at once.</summary>
        Public Sub Connect()
            MipStandIn.Playback.Attach(Me)
        End Sub

        Public Sub Disconnect()
            MipStandIn.Playback.Detach(Me)
        End Sub

        Public Function GetCurrentDisplayedImageAsBitmap() As Bitmap
            Return If(m_bmp Is Nothing, Nothing, New Bitmap(m_bmp))
        End Function

        Friend Sub ShowFrame(t As Date)
            If CameraFQID Is Nothing OrElse IsDisposed Then Return
            m_bmp = MipStandIn.Site.RenderFrame(CameraFQID.Item, t, 640, 480, "recorded")
            Invalidate()
            RaiseEvent ImageDisplayedEvent(Me, New ImageDisplayedEventArgs)
            If EnableRecordedImageDisplayedEvent Then RaiseEvent RecordedImageReceivedEvent(Me, New RecordedImageReceivedEventArgs With {.DateTime = t})
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If m_bmp IsNot Nothing Then e.Graphics.DrawImage(m_bmp, ClientRectangle)
            MyBase.OnPaint(e)
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            Disconnect()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>Plays a camera microphone; the microphone is listened to between StartLive and Disconnect.</summary>
    Public Class AudioPlayerControl
        Inherits UserControl

        Friend Sub New()
        End Sub

        Public Property MicrophoneFQID As FQID

        Public Sub Initialize()
        End Sub

        Public Sub Connect()
        End Sub

        Public Sub StartLive()
            If MicrophoneFQID IsNot Nothing Then MicrophoneFQID.Item.State = True
        End Sub

        Public Sub Disconnect()
            If MicrophoneFQID IsNot Nothing Then MicrophoneFQID.Item.State = False
        End Sub

        Public Sub Close()
            Disconnect()
        End Sub
    End Class

    Public Class PlaybackUserControl
        Inherits UserControl
    End Class
End Namespace
