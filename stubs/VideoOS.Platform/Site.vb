' Part of the stand-in for the video management SDK: the simulated site and its playback.
Imports System.Collections.ObjectModel
Imports System.Drawing.Imaging
Imports System.Globalization
Imports System.IO
Imports VideoOS.Platform
Imports VideoOS.Platform.Messaging
Imports VideoOS.Platform.SDK.Platform

Namespace MipStandIn

    ''' <summary>The site described by vms-site.txt beside the program, with the state of its devices.</summary>
    Public Class Site
        Public Shared Property Current As Site
        Public Shared ReadOnly StartTime As Date = Date.UtcNow

        Public ReadOnly Servers As New List(Of String)
        Public ReadOnly Users As New Dictionary(Of String, String)
        Public ReadOnly SiteItem, SystemItem, CameraGroup As Item
        Private ReadOnly m_oHardware As Item
        Private ReadOnly m_dicWired As New Dictionary(Of String, String)

        Private Sub New()
            Dim oServer As New ServerId
            SiteItem = New Item("Site", Kind.Server, oServer)
            CameraGroup = SiteItem.Add(New Item("All Cameras", Kind.Folder, oServer))
            SystemItem = New Item("System", Kind.Server, oServer)
            m_oHardware = SystemItem.Add(New Item("Hardware", Kind.Folder, oServer))
            SystemItem.Add(New Item("/RuleFolder", Kind.Folder, oServer))
        End Sub

        Public Shared Function Load() As Site
            Dim s As New Site
            Dim oServer As ServerId = s.SiteItem.FQID.ServerId
            For Each sLine As String In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "vms-site.txt"))
                Dim a() As String = sLine.Split({" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
                If a.Length < 2 OrElse a(0).StartsWith("#") Then Continue For
                Select Case a(0)
                    Case "server" : s.Servers.AddRange(a.Skip(1))
                    Case "user" : s.Users(a(1)) = If(a.Length > 2, a(2), "")
                    Case "camera"
                        Dim cam As Item = s.CameraGroup.Add(New CameraItem(a(1), oServer))
                        If a.Length > 2 AndAlso a(2).StartsWith("ptz=") Then cam.Properties("PTZ") = a(2).Substring(4)
                    Case "preset"
                        s.Find(a(1)).Add(New Item(a(2), Kind.Preset, oServer)).Position =
                            a.Skip(3).Take(3).Select(Function(x) Double.Parse(x, CultureInfo.InvariantCulture)).ToArray
                    Case "microphone", "speaker"
                        s.Find(a(1)).Related.Add(New Item(a(2), If(a(0) = "speaker", Kind.Speaker, Kind.Microphone), oServer))
                    Case "output"
                        s.m_oHardware.Add(New Item(a(1), Kind.Output, oServer))
                    Case "input"
                        s.m_oHardware.Add(New Item(a(1), Kind.InputEvent, oServer))
                        If a.Length > 2 Then s.m_dicWired(a(1)) = a(2)
                End Select
            Next
            Return s
        End Function

        ''' <summary>Every item of the site, depth first.</summary>
        Public Function AllItems() As List(Of Item)
            Dim lst As New List(Of Item)
            Dim walk As Action(Of Item) = Sub(i)
                                              lst.Add(i)
                                              lst.AddRange(i.Related)
                                              i.Children.ForEach(walk)
                                          End Sub
            walk(SiteItem)
            walk(SystemItem)
            Return lst
        End Function

        Public Function Find(sName As String) As Item
            Return AllItems.First(Function(i) i.Name = sName)
        End Function

        ''' <summary>Whether an output or input is active, a microphone listened to or a speaker transmitting.</summary>
        Public Function GetState(sName As String) As Boolean
            Return Find(sName).State
        End Function

        ''' <summary>Switches an output, and the inputs wired to it, and reports each as an event.</summary>
        Public Sub SetOutput(sName As String, bActive As Boolean)
            Find(sName).State = bActive
            Publish("Output " & If(bActive, "Activated", "Deactivated"), sName)
            For Each kv In m_dicWired.Where(Function(w) w.Value = sName)
                SetInput(kv.Key, bActive)
            Next
        End Sub

        Public Sub SetInput(sName As String, bActive As Boolean)
            Find(sName).State = bActive
            Publish("Input " & If(bActive, "Activated", "Deactivated"), sName)
        End Sub

        ''' <summary>Delivers the event to the receivers of Server.NewEventsIndication, on a worker thread.</summary>
        Private Sub Publish(sMessage As String, sSource As String)
            Dim msg As New Message("Server.NewEventsIndication") With {.Data = New List(Of Data.BaseEvent) From {
                New Data.BaseEvent With {.EventHeader = New Data.EventHeader With {.Type = "System Event", .Message = sMessage,
                    .Timestamp = Date.UtcNow, .Source = New Data.EventSource With {.Name = sSource}}}}}
            ' Delivered one after the other, in the order they happened, as the server sends them.
            SyncLock MessageCommunication.Receivers
                Dim lst As List(Of MessageReceiver) = MessageCommunication.Receivers.Where(Function(kv) kv.Key = msg.MessageId).Select(Function(kv) kv.Value).ToList
                s_tskDelivery = s_tskDelivery.ContinueWith(Sub(t) lst.ForEach(Sub(r) r(msg, Nothing, Nothing)))
            End SyncLock
        End Sub

        Private Shared s_tskDelivery As Threading.Tasks.Task = Threading.Tasks.Task.FromResult(0)

        ''' <summary>The server's answer to a message sent to an item.</summary>
        Friend Function Handle(msg As Message, oItem As Item) As Collection(Of Object)
            Dim col As New Collection(Of Object)
            Dim cam As CameraItem = TryCast(oItem, CameraItem)
            Select Case msg.MessageId
                Case "Control.PTZMoveCommand"
                    Dim p() As Double = cam.GetPosition
                    Select Case CStr(msg.Data)
                        Case "Left" : p(0) -= 0.1
                        Case "Right" : p(0) += 0.1
                        Case "Up" : p(1) -= 0.1
                        Case "Down" : p(1) += 0.1
                        Case "Home" : p = {0, 0, 0}
                    End Select
                    cam.SetPosition(p(0), p(1), p(2))
                Case "Control.PTZGetAbsoluteRequest"
                    If cam IsNot Nothing AndAlso cam.Properties.ContainsKey("PTZ") AndAlso cam.Properties("PTZ") = "Yes" Then
                        Dim p() As Double = cam.GetPosition
                        col.Add(New PTZGetAbsoluteRequestData With {.Pan = p(0), .Tilt = p(1), .Zoom = p(2)})
                    End If
                Case "Control.PTZMoveAbsoluteCommand"
                    Dim d As PTZMoveAbsoluteCommandData = CType(msg.Data, PTZMoveAbsoluteCommandData)
                    cam.SetPosition(d.Pan, d.Tilt, d.Zoom)
                Case "Control.PTZMoveStartCommand"
                    Dim d As PTZMoveStartCommandData2 = CType(msg.Data, PTZMoveStartCommandData2)
                    cam.StartMove({d.Pan, d.Tilt, d.Zoom}, {d.PanSpeed, d.TiltSpeed, d.ZoomSpeed})
                Case "Control.PTZMoveStopCommand"
                    cam.StopMove()
                Case "Control.TriggerCommand"
                    If oItem.Position IsNot Nothing Then
                        CType(oItem.Parent, CameraItem).SetPosition(oItem.Position(0), oItem.Position(1), oItem.Position(2))
                    End If
                Case "Control.OutputActivate", "Control.OutputDeactivate"
                    SetOutput(oItem.Name, msg.MessageId = "Control.OutputActivate")
            End Select
            Return col
        End Function

        ''' <summary>A frame of the camera at a time: its name, position, the time and a scene that moves with PTZ.</summary>
        Public Shared Function RenderFrame(oCam As Item, t As Date, iWidth As Integer, iHeight As Integer, sKind As String) As Bitmap
            Dim cam As CameraItem = TryCast(oCam, CameraItem)
            Dim p() As Double = If(cam Is Nothing, {0.0, 0.0, 0.0}, cam.GetPosition)
            Dim bmp As New Bitmap(iWidth, iHeight)
            Using g As Graphics = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 14)
                g.Clear(Color.FromArgb(30, 40, 60))
                Dim r As Single = CSng(iHeight / 4 * (1 + p(2)))
                Dim x As Single = CSng(iWidth / 2 * (1 - p(0))), y As Single = CSng(iHeight / 2 * (1 - p(1)))
                g.FillEllipse(Brushes.Goldenrod, x - r, y - r, 2 * r, 2 * r)
                g.DrawString(If(oCam Is Nothing, "?", oCam.Name) & " (" & sKind & ")" & vbLf &
                             String.Format(CultureInfo.InvariantCulture, "pan {0:0.00} tilt {1:0.00} zoom {2:0.00}", p(0), p(1), p(2)) & vbLf &
                             t.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture) & " UTC", f, Brushes.White, 10, 10)
            End Using
            Return bmp
        End Function

        Public Shared Function Jpeg(bmp As Bitmap, iQuality As Integer) As Byte()
            Dim enc As ImageCodecInfo = ImageCodecInfo.GetImageEncoders.First(Function(c) c.FormatID = ImageFormat.Jpeg.Guid)
            Dim ep As New EncoderParameters(1)
            ep.Param(0) = New EncoderParameter(Encoder.Quality, CLng(Math.Max(1, Math.Min(100, iQuality))))
            Using ms As New MemoryStream
                bmp.Save(ms, enc, ep)
                Return ms.ToArray
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The one playback clock: recordings hold a frame per second from 24 hours before the start of
    ''' the program until now. Connected viewers show the frame at the playback time in playback mode.
    ''' </summary>
    Public Module Playback
        Private ReadOnly s_lstViewers As New List(Of Client.ImageViewerControl)
        Private s_tim As Timer
        Private s_iDirection As Integer

        Public Property Time As Date?

        Friend Sub Attach(v As Client.ImageViewerControl)
            If Not s_lstViewers.Contains(v) Then s_lstViewers.Add(v)
            If Time.HasValue Then Show(v)
        End Sub

        Friend Sub Detach(v As Client.ImageViewerControl)
            s_lstViewers.Remove(v)
        End Sub

        Friend Sub Command(d As PlaybackCommandData)
            Select Case d.Command
                Case "Goto" : MoveTo(d.DateTime)
                Case "Next" : MoveTo(Time.GetValueOrDefault(Date.UtcNow).AddSeconds(1))
                Case "Previous" : MoveTo(Time.GetValueOrDefault(Date.UtcNow).AddSeconds(-1))
                Case "Play", "PlayForward" : Start(1)
                Case "PlayReverse" : Start(-1)
                Case "PlayStop" : [Stop]()
            End Select
        End Sub

        Private Sub Start(iDirection As Integer)
            s_iDirection = iDirection
            If s_tim Is Nothing Then
                s_tim = New Timer With {.Interval = 500}
                AddHandler s_tim.Tick, Sub() MoveTo(Time.GetValueOrDefault(Date.UtcNow).AddSeconds(s_iDirection))
            End If
            s_tim.Start()
        End Sub

        Friend Sub [Stop]()
            If s_tim IsNot Nothing Then s_tim.Stop()
        End Sub

        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return s_tim IsNot Nothing AndAlso s_tim.Enabled
            End Get
        End Property

        ''' <summary>Snaps to the recorded second within the recordings and shows it.</summary>
        Private Sub MoveTo(t As Date)
            If t.Kind = DateTimeKind.Local Then t = t.ToUniversalTime
            Dim tMin As Date = Site.StartTime.AddHours(-24), tMax As Date = Date.UtcNow
            t = New Date(Math.Max(tMin.Ticks, Math.Min(tMax.Ticks, t.Ticks)), DateTimeKind.Utc)
            Time = New Date(t.Ticks - t.Ticks Mod TimeSpan.TicksPerSecond, DateTimeKind.Utc)
            s_lstViewers.ToList.ForEach(AddressOf Show)
        End Sub

        Private Sub Show(v As Client.ImageViewerControl)
            If EnvironmentManager.Instance.Mode = Mode.ClientPlayback Then v.ShowFrame(Time.Value)
        End Sub
    End Module

    ''' <summary>
    ''' The class adds no members to the interface, so it records nothing, unlike the SDK's PC audio
    ''' recorder, which captures sound from the computer's microphone.
    ''' </summary>
    Friend Class PcAudioRecorder
        Implements Data.IAudioRecorder
    End Class
End Namespace
