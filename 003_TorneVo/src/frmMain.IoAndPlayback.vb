' Bridges a VideoOS.Platform client (m_oMSClient) and the BQA link for digital I/O and recorded
' video. Output clicks go through SetDoState, which switches the output and then reports the
' output count with SendStatus. Input events are moved onto the UI thread, matched to the selected
' camera's I/O entries, shown as button colours and reported as SignalNOn/SignalNOff.
' chbHistorical switches between live and playback: playback builds and connects m_ImageViewer,
' and live disconnects and disposes it. While m_bSendFrame is set, each recorded frame the viewer
' shows is JPEG-encoded and sent through SendImg with its timestamp.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Net.Sockets

Imports System
Imports System.IO

Imports LorvoRia
Imports LorvoRia.LorvoRiaGlobal
Imports AccVbLib
Imports TelveRen
Imports System.Runtime.InteropServices


Imports VideoOS.Platform
Imports VideoOS.Platform.Client
Imports VideoOS.Platform.Util
Imports VideoOS.Platform.UI

Partial Friend Class frmMain
    Inherits cMainBqaClnt

    ''' <summary>
    ''' Toggles output 8 using m_OUT_State(8) as a three-way flag: 0 means open (green), 1 means
    ''' closed (yellow), -1 means unknown. Unknown is handled like open, so the first click closes.
    ''' For example 0 gives "close", yellow and 1, and the next click gives "open", green and 0. Any
    ''' other value makes the click do nothing.
    ''' </summary>
    Private Sub btnOUT8_Click(sender As Object, e As EventArgs) Handles btnOUT8.Click
        If (m_OUT_State(8) = 0) Then
            SetDoState(8, "close")
            btnOUT8.BackColor = Color.Yellow ' Yellow = close
            m_OUT_State(8) = 1
        ElseIf (m_OUT_State(8) = 1) Then
            SetDoState(8, "open")
            btnOUT8.BackColor = Color.Green 'Green = open
            m_OUT_State(8) = 0
        ElseIf (m_OUT_State(8) = -1) Then
            SetDoState(8, "close")
            btnOUT8.BackColor = Color.Yellow ' Yellow = close
            m_OUT_State(8) = 1
        End If
    End Sub

    Private Sub btnTCP_Click(sender As Object, e As EventArgs) Handles btnTCP.Click
        Call AccVb_Display(TcpMgr, True, -30, -80, False)

    End Sub

    Private Sub btnLOG_Click(sender As Object, e As EventArgs) Handles btnLOG.Click
        Call AccVb_Display(sh_oApp.LogView, True, -30, -80, False)
    End Sub

    ''' <summary>
    ''' Reports the current state of one output on the selected camera as "dostateN=V". V is 0 for
    ''' INACTIVE, 1 for ACTIVE and 2 for any other state, so output 3 active sends "dostate3=1".
    ''' GetIOState is queried a second time for the ACTIVE test. A camera must be selected, because
    ''' SelectedItem.ToString is called on it.
    ''' </summary>
    Private Sub GetDoState(OutputNbr As Int32)

        ' Següente clausola if per spedire lo stato atturale dell' Output da EBÜS all` BQA-Client:

        If m_oMSClient.GetIOState(cmbBqCams.SelectedItem.ToString, OutputNbr) = IOItem.STATE.INACTIVE Then
            SendStatus("dostate" + OutputNbr.ToString + "=0")
        Else : If m_oMSClient.GetIOState(cmbBqCams.SelectedItem.ToString, OutputNbr) = IOItem.STATE.ACTIVE Then
                SendStatus("dostate" + OutputNbr.ToString + "=1")
            Else
                SendStatus("dostate" + OutputNbr.ToString + "=2")
            End If
        End If

    End Sub

    ''' <summary>
    ''' "close" activates the output and "open" deactivates it. Any other command leaves the output
    ''' alone but still sends the count.
    ''' </summary>
    Private Sub SetDoState(ByVal OutputNbr As Int32, ByVal sCmd As String)

        If sCmd = "close" Then
            Call ActivateOutput(OutputNbr)
        ElseIf sCmd = "open" Then
            Call DeactivateOutput(OutputNbr)
        End If

        ' touch output
        SendStatus("docount=" + m_oMSClient.GetIOCount(cmbBqCams.SelectedItem.ToString()).ToString())

    End Sub

    ''' <summary>
    ''' Has the same signature as m_oMSClient_InputChanged, so the handler can hand itself to
    ''' Invoke.
    ''' </summary>
    Private Delegate Sub m_oMSClient_evInputChanged_Delegate(ByVal Input As String, ByVal State As IOItem.STATE)

    Sub m_oMSClient_InputChanged(ByVal Input As String, ByVal State As IOItem.STATE) Handles m_oMSClient.evInputChanged
        Dim sInputNbr As String
        Dim sKey As String
        Dim io As IOItem

        ' The event can arrive on a worker thread, while the buttons must be changed on the UI
        ' thread. Invoke runs this same handler there with the same arguments, and the Exit Sub
        ' keeps the worker call from going on to touch the controls.
        If Me.InvokeRequired Then
            Invoke(New m_oMSClient_evInputChanged_Delegate(AddressOf m_oMSClient_InputChanged), Input, State)
            Exit Sub
        End If
        For Each kvpIO As KeyValuePair(Of String, IOItem) In m_oMSClient.IOList
            io = kvpIO.Value
            sKey = kvpIO.Key
            ' Entries are found by exact, case-sensitive text match on IOText. Several keys can
            ' share the text, so the loop keeps going after a match.
            If String.Compare(Input, io.IOText) = 0 Then
                ' Keys must begin with the selected camera's name, so input changes for other
                ' cameras are ignored here.
                If sKey.StartsWith(cmbBqCams.SelectedItem.ToString) Then
                    ' InStr is 1-based, so this takes everything after "_L". For "Cam_L3", InStr
                    ' gives 4 and Substring(5, 6-4-1) gives "3"; "Cam_L12" gives "12". With no
                    ' "_L", InStr is 0 and the key minus its first character is used.
                    sInputNbr = sKey.Substring(InStr(sKey, "_L") + 1, (sKey.Length - (InStr(sKey, "_L")) - 1))

                    ' Only inputs 1 to 8 have buttons; other numbers fall through unhandled. In
                    ' each case ACTIVE means yellow plus "SignalNOn", INACTIVE means green plus
                    ' "SignalNOff", and any other state turns the button gray with no message
                    ' sent.
                    Select Case sInputNbr
                        Case "1"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN1.BackColor = Color.Yellow
                                SendStatus("Signal1On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN1.BackColor = Color.Green
                                    SendStatus("Signal1Off")
                                Else
                                    btnIN1.BackColor = Color.Gray
                                End If
                            End If
                        Case "2"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN2.BackColor = Color.Yellow
                                SendStatus("Signal2On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN2.BackColor = Color.Green
                                    SendStatus("Signal2Off")
                                Else
                                    btnIN2.BackColor = Color.Gray
                                End If
                            End If
                        Case "3"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN3.BackColor = Color.Yellow
                                SendStatus("Signal3On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN3.BackColor = Color.Green
                                    SendStatus("Signal3Off")
                                Else
                                    btnIN3.BackColor = Color.Gray
                                End If
                            End If
                        Case "4"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN4.BackColor = Color.Yellow
                                SendStatus("Signal4On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN4.BackColor = Color.Green
                                    SendStatus("Signal4Off")
                                Else
                                    btnIN4.BackColor = Color.Gray
                                End If
                            End If
                        Case "5"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN5.BackColor = Color.Yellow
                                SendStatus("Signal5On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN5.BackColor = Color.Green
                                    SendStatus("Signal5Off")
                                Else
                                    btnIN5.BackColor = Color.Gray
                                End If
                            End If
                        Case "6"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN6.BackColor = Color.Yellow
                                SendStatus("Signal6On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN6.BackColor = Color.Green
                                    SendStatus("Signal6Off")
                                Else
                                    btnIN6.BackColor = Color.Gray
                                End If
                            End If
                        Case "7"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN7.BackColor = Color.Yellow
                                SendStatus("Signal7On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN7.BackColor = Color.Green
                                    SendStatus("Signal7Off")
                                Else
                                    btnIN7.BackColor = Color.Gray
                                End If
                            End If
                        Case "8"
                            If State = IOItem.STATE.ACTIVE Then
                                btnIN8.BackColor = Color.Yellow
                                SendStatus("Signal8On")
                            Else : If State = IOItem.STATE.INACTIVE Then
                                    btnIN8.BackColor = Color.Green
                                    SendStatus("Signal8Off")
                                Else
                                    btnIN8.BackColor = Color.Gray
                                End If
                            End If

                    End Select

                End If
            End If
        Next
    End Sub

    Private Sub chbHistorical_CheckedChanged(sender As Object, e As EventArgs) Handles chbHistorical.CheckedChanged
        Dim bAudioReceive As Boolean
        Dim bAudioSend As Boolean

        'pr¸ft ob derzeitiger Work-Status Live oder Playback ist und startet dementsprechend Requesting-Services

        If IsNothing(m_oMSClient) Then Return
        ' Playback path: the client leaves live mode, the global environment mode is set to
        ' playback, and a fresh viewer is set up before it is given the camera. The first image is
        ' then asked for at the picker's date and time.
        If chbHistorical.Checked Then
            m_oMSClient.LiveMode = False
            EnvironmentManager.Instance.Mode = Mode.ClientPlayback
            Call ImageViewerControlInitialize()
            ' The selected camera must be a VideoOS Item, because its FQID is read straight away.
            Dim camItem As Item = TryCast(cmbBqCams.SelectedItem, Item)

            m_ImageViewer.CameraFQID = camItem.FQID
            m_ImageViewer.Connect()
            m_oMSClient.GetPlaybackImageWithDateTime(cmbBqCams.SelectedItem, dtpHistorical.Value)
        Else
            ' Live path: the viewer is disconnected and disposed. Playback calls
            ' ImageViewerControlInitialize again before it uses m_ImageViewer.
            m_oMSClient.LiveMode = True
            EnvironmentManager.Instance.Mode = Mode.ClientLive
            m_ImageViewer.Disconnect()
            m_ImageViewer.Dispose()
            Dim nNbrOfOutputs As Int32 = m_oMSClient.GetIOCount(cmbBqCams.SelectedItem.ToString())
            ' With a count of 0 no "docount" is sent and txtIOCount keeps its old text.
            If nNbrOfOutputs > 0 Then
                Call SendStatus("docount=" + nNbrOfOutputs.ToString) 'hole nur die Anzahl der Ausgänge
                txtIOCount.Text = nNbrOfOutputs.ToString
            End If
            ' Both flags start False, and only those left True after the call are reported, each
            ' as its own status line.
            m_oMSClient.AudioAvailble(cmbBqCams.SelectedItem, bAudioSend, bAudioReceive)
            If bAudioSend = True Then
                SendStatus("audio send available")
            End If
            If bAudioReceive = True Then
                SendStatus("audio receive available")
            End If
        End If


    End Sub

    ''' <summary>
    ''' Asks for one recorded picture at the picker's time; the result comes back through the
    ''' client, not through this handler.
    ''' </summary>
    Private Sub btnHistPic_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHistPic.Click
        lbStatus.Items.Add("EBÜS -> BQA Client: GetHistImg mit Zeit: " & dtpHistorical.Value.ToString)
        m_oMSClient.GetHistoricalPicture(cmbBqCams.SelectedItem, dtpHistorical.Value)

    End Sub

    'Receive new image to send
    Private Delegate Sub m_oMSClient_evNewImg_Delegate(ByVal sTc As String, ByVal w As Int32, ByVal h As Int32, ByVal eType As VIDEOWINTYP, ByVal abImg As Byte(), ByRef bSuccess As Boolean)

    '---Video Frame Grabber------


    Private Sub m_ImageViewer_RecordedImageReceiveEvent(ByVal sender As Object, ByVal e As VideoOS.Platform.Client.RecordedImageReceivedEventArgs) Handles m_ImageViewer.RecordedImageReceivedEvent
        Dim abFrame As Byte()
        Dim sDate As String
        Dim bRes As Boolean


        LogMgr.LogMsg(Me, "Playback Bild von Milestone empfangen", 2)

        ' Frames are only grabbed on the UI thread. If the event comes on another thread, a
        ' message box is shown and that frame is dropped.
        If Me.InvokeRequired Then
            MsgBox("invoke required")
            Return
        End If
        ' The frame is taken from what the viewer shows, not from the event args, and its size is
        ' the one passed to SendImg. The frame taken before is freed first.
        If m_Bitmap IsNot Nothing Then m_Bitmap.Dispose()
        m_Bitmap = m_ImageViewer.GetCurrentDisplayedImageAsBitmap()
        If m_Bitmap Is Nothing Then Return



        If (Not m_Bitmap Is Nothing) Then


            ' read out and grab the frames of the actual image
            If m_bSendFrame Then
                ' JPEG encoding sits outside the Try, so an encoding error is not caught by the
                ' handler below.
                abFrame = ConvertImageType(m_Bitmap, Imaging.ImageFormat.Jpeg)
                Try
                    ' The timestamp comes from the event's recorded time, not the displayed
                    ' bitmap. The same canonic string labels the image and moves the BQA slider.
                    sDate = DateAndTimeLib.DAT_DateTimeToCanonicFormat(e.DateTime)
                    Call SendImg(sDate, m_Bitmap.Width, m_Bitmap.Height, VIDEOWINTYP.VWT_HIST, abFrame, bRes)

                    LogMgr.LogMsg(Me, "Playback Bild an EBÜS mit Timestamp: " & sDate & " SendImg Result: " & bRes.ToString, 2)
                    LogMgr.LogMsg(Me, "Slider in EBÜS setzen mit Timestamp: " & sDate, 2)
                    ' The slider time is sent even when SendImg did not succeed.
                    Call SendStatus("GotHistImgTime=" + sDate) 'Slider auf zeit setzen
                    If bRes Then
                        m_bSendFrame = False
                    End If
                Catch ex As Exception
                    LogMgr.LogMsg(Me, "Exception in Recorded Image Receive Event: " & ex.Message & " beim senden per SendImg() ist aufgetreten", 3)
                End Try
            End If
        End If
    End Sub

    Sub WriteImageToFile(ByVal FileName As String, ByVal ByteArray As Byte(), ByVal TimeStamp As DateTime)

        ' FileMode.Create overwrites any existing file of that name and creates it if missing.
        Dim oFileStream As New IO.FileStream(FileName, IO.FileMode.Create, IO.FileAccess.Write)
        oFileStream.Write(ByteArray, 0, ByteArray.Length)
        oFileStream.Close()
    End Sub

    'Bitmap to Byte-Array
    Function ConvertImageType(ByVal bmp As System.Drawing.Bitmap, _
        ByVal eFormat As System.Drawing.Imaging.ImageFormat) As Byte()
        ' The bitmap is encoded into memory in the given format; ToArray returns only the bytes
        ' written, whatever the stream's buffer size.
        Dim ms As New System.IO.MemoryStream
        bmp.Save(ms, eFormat)
        Return ms.ToArray
    End Function

    Private Sub m_ImageViewer_ImageDisplayedEvent(ByVal sender As Object, ByVal e As ImageDisplayedEventArgs) Handles m_ImageViewer.ImageDisplayedEvent
    End Sub

    ''' <summary>
    ''' Each playback button writes a line to lbStatus and then passes the selected camera to the
    ''' matching client call. Frames that result come back through RecordedImageReceivedEvent.
    ''' </summary>
    Private Sub btnHistPlayBwd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHistPlayBwd.Click

        lbStatus.Items.Add("EBÜS -> BQA Client: Playback rückwärts abspielen")
        m_oMSClient.GetPlaybackImagePlayBwd(cmbBqCams.SelectedItem)
    End Sub

    ''' <summary>
    ''' Steps one frame back from the current playback position.
    ''' </summary>
    Private Sub btnHistStepBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHistStepBack.Click

        lbStatus.Items.Add("EBÜS -> BQA Client: ein Bild zurück ")
        m_oMSClient.GetPlaybackImagePrevious(cmbBqCams.SelectedItem)
    End Sub

    ''' <summary>
    ''' Stops playback in either direction.
    ''' </summary>
    Private Sub btnHistStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHistStop.Click

        lbStatus.Items.Add("EBÜS -> BQA Client: Stop ")
        m_oMSClient.GetPlaybackImageStop(cmbBqCams.SelectedItem)
    End Sub

    ''' <summary>
    ''' Steps one frame forward from the current playback position.
    ''' </summary>
    Private Sub btnHistStepFwd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHistStepFwd.Click

        lbStatus.Items.Add("EBÜS -> BQA Client: ein Bild vor ")
        m_oMSClient.GetPlaybackImageNext(cmbBqCams.SelectedItem)
    End Sub

    ''' <summary>
    ''' Plays forward from the current position, the counterpart of btnHistPlayBwd.
    ''' </summary>
    Private Sub btnHistPlayFwd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnHistPlayFwd.Click

        lbStatus.Items.Add("EBÜS -> BQA Client: Playback vorwärts abspielen")
        m_oMSClient.GetPlaybackImagePlay(cmbBqCams.SelectedItem)
    End Sub



End Class
