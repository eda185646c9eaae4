' Stand-in for the video management SDK (VideoOS.Platform, the "MIP SDK") and the server it talks
' to. It holds only the types and members the program calls, in the namespaces it imports, and
' models a small site read from vms-site.txt beside the program (see MipStandIn.Site): login is
' checked, live frames are JPEGs drawn from the camera's state, PTZ and preset commands move the
' camera, output commands switch outputs and come back as events, recorded frames exist for the
' last 24 hours.
Imports System.Collections.ObjectModel
Imports System.Net

Namespace VideoOS.Platform

    Public Enum HasChildren
        No
        Yes
    End Enum

    Public Enum SearchResult
        OK
        MoreFound
    End Enum

    Public Enum Mode
        ClientSetup = 1
        ClientLive = 2
        ClientPlayback = 3
    End Enum

    Public NotInheritable Class Kind
        Public Shared ReadOnly Server As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000001")
        Public Shared ReadOnly Camera As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000002")
        Public Shared ReadOnly Preset As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000003")
        Public Shared ReadOnly Microphone As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000004")
        Public Shared ReadOnly Speaker As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000005")
        Public Shared ReadOnly Output As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000006")
        Public Shared ReadOnly InputEvent As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000007")
        Public Shared ReadOnly Folder As New Guid("6A1C4A30-0B7E-4C2E-9A51-000000000008")
    End Class

    Public Class ServerId
    End Class

    Public Class FQID
        Public Property Kind As Guid
        Public Property ServerId As ServerId
        Public Property ObjectId As Guid = Guid.NewGuid
        Friend Item As Item
    End Class

    ''' <summary>A configuration item: camera, preset, microphone, speaker, output, input or folder.</summary>
    Public Class Item
        Public Property FQID As FQID
        Public Property Name As String
        Public Property Properties As New Dictionary(Of String, String)
        Friend ReadOnly Children As New List(Of Item)
        Friend ReadOnly Related As New List(Of Item)
        Friend Parent As Item
        ''' <summary>Output or input active, microphone listened to, speaker transmitting.</summary>
        Friend State As Boolean
        ''' <summary>The stored position of a preset.</summary>
        Friend Position As Double()

        Friend Sub New(sName As String, gKind As Guid, oServer As ServerId)
            Name = sName
            FQID = New FQID With {.Kind = gKind, .ServerId = oServer, .Item = Me}
        End Sub

        Friend Function Add(oChild As Item) As Item
            Children.Add(oChild)
            oChild.Parent = Me
            Return oChild
        End Function

        Public ReadOnly Property HasChildren As HasChildren
            Get
                Return If(Children.Count > 0, VideoOS.Platform.HasChildren.Yes, VideoOS.Platform.HasChildren.No)
            End Get
        End Property

        Public Function GetChildren() As List(Of Item)
            Return New List(Of Item)(Children)
        End Function

        Public Function GetRelated() As List(Of Item)
            Return New List(Of Item)(Related)
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Delegate Function MessageReceiver(message As Messaging.Message, destination As FQID, sender As FQID) As Object

    Public Class MIPException
        Inherits Exception
        Public Sub New(sMsg As String)
            MyBase.New(sMsg)
        End Sub
    End Class

    Public Class Configuration
        Public Shared ReadOnly Property Instance As New Configuration

        ''' <summary>The camera group, whose children are the cameras and their presets.</summary>
        Public Function GetItemsByKind(gKind As Guid) As List(Of Item)
            Dim lst As New List(Of Item)
            If gKind = Kind.Camera AndAlso MipStandIn.Site.Current IsNot Nothing Then lst.Add(MipStandIn.Site.Current.CameraGroup)
            Return lst
        End Function

        ''' <summary>"/" gives the site and the system root; other texts the items whose name holds them.</summary>
        Public Function GetItemsBySearch(sSearch As String, iMaxCount As Integer, iTimeoutSeconds As Integer, ByRef result As SearchResult) As List(Of Item)
            ' The timeout is ignored and the result is always OK, even when Take cuts the list at
            ' iMaxCount; the SDK instead reports MoreFound when more items match than were
            ' returned.
            result = SearchResult.OK
            Dim oSite As MipStandIn.Site = MipStandIn.Site.Current
            If oSite Is Nothing Then Return New List(Of Item)
            If sSearch = "/" Then Return New List(Of Item) From {oSite.SiteItem, oSite.SystemItem}
            Return oSite.AllItems.Where(Function(i) i.Name.Contains(sSearch)).Take(iMaxCount).ToList
        End Function
    End Class

    Public Class EnvironmentManager
        Private m_eMode As Mode = Mode.ClientLive

        Public Shared ReadOnly Property Instance As New EnvironmentManager

        ''' <summary>
        ''' Setting these switches has no effect in this stub; in the SDK they turn on trace output.
        ''' </summary>
        Public Property TraceFunctionCalls As Boolean
        Public Property TraceMessageCommunication As Boolean
        Public Property TracePlaybackDetails As Boolean
        Public Property TraceSendDetails As Boolean

        Public ReadOnly Property MasterSite As FQID
            Get
                Return If(MipStandIn.Site.Current Is Nothing, Nothing, MipStandIn.Site.Current.SiteItem.FQID)
            End Get
        End Property

        ''' <summary>Back to live mode stops the playback.</summary>
        Public Property Mode As Mode
            Get
                Return m_eMode
            End Get
            Set(value As Mode)
                m_eMode = value
                If value <> VideoOS.Platform.Mode.ClientPlayback Then MipStandIn.Playback.Stop()
            End Set
        End Property

        Public Function SendMessage(message As Messaging.Message, destination As FQID) As Collection(Of Object)
            If MipStandIn.Site.Current Is Nothing OrElse destination Is Nothing Then Return New Collection(Of Object)
            Return MipStandIn.Site.Current.Handle(message, destination.Item)
        End Function

        ''' <summary>Messages without destination go to the playback controller.</summary>
        Public Function SendMessage(message As Messaging.Message) As Collection(Of Object)
            If message.MessageId = "SmartClient.PlaybackCommand" Then MipStandIn.Playback.Command(CType(message.Data, Messaging.PlaybackCommandData))
            Return New Collection(Of Object)
        End Function
    End Class

    Public Class ClientControl
        Public Shared ReadOnly Property Instance As New ClientControl

        Public Function GenerateAudioPlayerControl() As Client.AudioPlayerControl
            Return New Client.AudioPlayerControl
        End Function

        Public Function GeneratePcAudioRecorder() As Data.IAudioRecorder
            Return New MipStandIn.PcAudioRecorder
        End Function

        Public Function GenerateImageViewerControl() As Client.ImageViewerControl
            Return New Client.ImageViewerControl
        End Function
    End Class
End Namespace

Namespace VideoOS.Platform.Login
    Public Class Util
        Public Shared Function BuildCredentialCache(uri As Uri, sUserName As String, sPassword As String, sAuthType As String) As CredentialCache
            Dim cc As New CredentialCache
            cc.Add(uri, sAuthType, New NetworkCredential(sUserName, sPassword))
            Return cc
        End Function
    End Class
End Namespace

Namespace VideoOS.Platform.SDK
    Public NotInheritable Class Environment
        Private Shared ReadOnly s_dicCredentials As New Dictionary(Of String, ICredentials)

        ''' <summary>
        ''' Does nothing here; in the SDK this call sets up the SDK environment and has to come
        ''' before the other SDK calls.
        ''' </summary>
        Public Shared Sub Initialize()
        End Sub

        ''' <summary>
        ''' bSecureOnly and bMasterOnly are ignored here, unlike in the SDK, which uses them when it
        ''' connects. Only the credentials are kept, under the URI text, for Login to check.
        ''' </summary>
        Public Shared Sub AddServer(bSecureOnly As Boolean, uri As Uri, credentials As ICredentials, bMasterOnly As Boolean)
            s_dicCredentials(uri.ToString) = credentials
        End Sub

        ''' <summary>Loads the site; an unknown host or wrong user or password fails as the server would.</summary>
        Public Shared Sub Login(uri As Uri, bMasterOnly As Boolean)
            Dim oSite As MipStandIn.Site = MipStandIn.Site.Load()
            If Not oSite.Servers.Contains(uri.DnsSafeHost, StringComparer.OrdinalIgnoreCase) Then
                Throw New SDK.Platform.ServerNotFoundMIPException(uri.DnsSafeHost)
            End If
            Dim cred As NetworkCredential = Nothing
            If s_dicCredentials.ContainsKey(uri.ToString) Then cred = s_dicCredentials(uri.ToString).GetCredential(uri, "Basic")
            Dim sPwd As String = Nothing
            ' Empty user: the logged-in Windows user, which the site accepts.
            If cred Is Nothing OrElse (Len(cred.UserName) > 0 AndAlso Not (oSite.Users.TryGetValue(cred.UserName, sPwd) AndAlso sPwd = cred.Password)) Then
                Throw New SDK.Platform.InvalidCredentialsMIPException(uri.DnsSafeHost)
            End If
            MipStandIn.Site.Current = oSite
        End Sub

        ''' <summary>
        ''' Does nothing here; in the SDK this reads the server's configuration. In this stub, Login
        ''' has already loaded the whole site.
        ''' </summary>
        Public Shared Sub LoadConfiguration(uri As Uri)
        End Sub
    End Class
End Namespace

Namespace VideoOS.Platform.SDK.UI
    Public NotInheritable Class Environment
        ''' <summary>
        ''' Does nothing here, while the SDK's UI environment is set up by this call.
        ''' </summary>
        Public Shared Sub Initialize()
        End Sub
    End Class
End Namespace

Namespace VideoOS.Platform.SDK.Media
    Public NotInheritable Class Environment
        ''' <summary>
        ''' Does nothing here, while the SDK's media environment is set up by this call.
        ''' </summary>
        Public Shared Sub Initialize()
        End Sub
    End Class
End Namespace

Namespace VideoOS.Platform.SDK.Platform
    ''' <summary>A camera with its PTZ position, which moves while a continuous move runs.</summary>
    Public Class CameraItem
        Inherits Item

        Private ReadOnly m_adPos(2) As Double
        Private ReadOnly m_adSpeed(2) As Double
        Private ReadOnly m_sw As Stopwatch = Stopwatch.StartNew

        Friend Sub New(sName As String, oServer As ServerId)
            MyBase.New(sName, Kind.Camera, oServer)
        End Sub

        ''' <summary>Pan and tilt in [-1, 1], zoom in [0, 1].</summary>
        Friend Function GetPosition() As Double()
            SyncLock m_adPos
                Dim dt As Double = m_sw.Elapsed.TotalSeconds
                m_sw.Restart()
                For i As Integer = 0 To 2
                    m_adPos(i) = Math.Max(If(i = 2, 0, -1), Math.Min(1, m_adPos(i) + m_adSpeed(i) * dt))
                Next
                Return CType(m_adPos.Clone, Double())
            End SyncLock
        End Function

        Friend Sub SetPosition(dPan As Double, dTilt As Double, dZoom As Double)
            GetPosition()
            SyncLock m_adPos
                m_adPos(0) = Math.Max(-1, Math.Min(1, dPan))
                m_adPos(1) = Math.Max(-1, Math.Min(1, dTilt))
                m_adPos(2) = Math.Max(0, Math.Min(1, dZoom))
            End SyncLock
        End Sub

        ''' <summary>Direction -1, 0 or 1 per axis at its speed (clamped to [0, 1]) per second.</summary>
        Friend Sub StartMove(adDirection As Double(), adSpeed As Double())
            GetPosition()
            For i As Integer = 0 To 2
                m_adSpeed(i) = Math.Sign(adDirection(i)) * Math.Max(0, Math.Min(1, adSpeed(i)))
            Next
        End Sub

        Friend Sub StopMove()
            StartMove({0, 0, 0}, {0, 0, 0})
        End Sub
    End Class

    Public Class ServerNotFoundMIPException
        Inherits MIPException
        Public Sub New(sServer As String)
            MyBase.New(sServer)
        End Sub
    End Class

    Public Class InvalidCredentialsMIPException
        Inherits MIPException
        Public Sub New(sHost As String)
            MyBase.New(sHost)
        End Sub
    End Class
End Namespace
