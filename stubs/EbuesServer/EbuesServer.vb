' Stand-in for the EBÜS control system, the peer of a BQA client. It listens on 127.0.0.1:
'  - BQA_RCP (bqaport=): connect, get version, login (with please authenticate and auth when it has
'    a password, pwd=), select bqa (only the index bqa=, default 1), alive, logout. Each line typed
'    on standard input goes to the selected clients as a remote command (rsp=vbr, idx=1, url=<line>);
'    the line "end" goes as cmd=end. Every event and status a client sends is printed.
'  - EITP2 and the older EITP (eitpport=): connect OK, then each image (header line and bytes) is
'    written to the folder out= (default: the current folder), its header printed and acknowledged.
' Usage: EbuesServer.exe bqaport=4600 eitpport=4601 [pwd=secret] [bqa=1] [out=folder]
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports AccVbLib

Module EbuesServer
    ''' <summary>The key the BQA_RCP clients encode their authentication with.</summary>
    Private Const RCPKEY As String = "RCP_KEY_PLACEHOLDER"
    Private Const MC_EITP As String = "magic code=EBÜS Bildübertragung "

    Private ReadOnly s_lstSelected As New List(Of Peer)
    Private s_sPwd, s_sBqa, s_sOut As String

    Sub Main()
        Dim args As cStringList = AccVb_CmdLineArgs
        s_sPwd = args.GetValue("pwd", "")
        s_sBqa = args.GetValue("bqa", "1")
        s_sOut = args.GetValue("out", Directory.GetCurrentDirectory())
        Directory.CreateDirectory(s_sOut)
        Serve(CInt(args.GetValue("bqaport", "4600")), AddressOf BqaRcp)
        Serve(CInt(args.GetValue("eitpport", "4601")), AddressOf Eitp)
        Print("EBÜS stand-in: BQA_RCP on 127.0.0.1:" & args.GetValue("bqaport", "4600") & ", EITP on 127.0.0.1:" & args.GetValue("eitpport", "4601"))
        Do
            Dim sLine As String = Console.ReadLine()
            If sLine Is Nothing Then Thread.Sleep(Timeout.Infinite)
            Dim sRsp As String = "rsp=vbr" & vbTab & "idx=1" & vbTab & If(sLine = "end", "cmd=end", "url=" & sLine)
            SyncLock s_lstSelected
                For Each p As Peer In s_lstSelected
                    p.WriteLine(sRsp)
                Next
            End SyncLock
        Loop
    End Sub

    Private Sub Print(s As String)
        SyncLock s_lstSelected
            Console.WriteLine(s)
        End SyncLock
    End Sub

    Private Sub Serve(iPort As Integer, session As Action(Of Peer))
        Dim lsn As New TcpListener(IPAddress.Loopback, iPort)
        lsn.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim p As New Peer(lsn.AcceptTcpClient())
                                    Dim ts As New Thread(Sub()
                                                             Try
                                                                 session(p)
                                                             Catch ex As IOException
                                                             End Try
                                                             SyncLock s_lstSelected
                                                                 s_lstSelected.Remove(p)
                                                             End SyncLock
                                                             p.Close()
                                                         End Sub) With {.IsBackground = True}
                                    ts.Start()
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>One BQA_RCP client, as the NPL server side answers it.</summary>
    Private Sub BqaRcp(p As Peer)
        Dim sLine As String = p.ReadLine()
        If sLine Is Nothing OrElse Not sLine.StartsWith("connect ") OrElse Not sLine.Contains(" to BQA_RCP") Then Return
        p.WriteLine("connect OK")
        Print("BQA_RCP " & sLine)
        Dim iAid As Integer = New Random().Next(1, 100000000)
        Do
            sLine = p.ReadLine()
            If sLine Is Nothing Then Exit Do
            Dim sl As New cStringList(sLine, vbTab)
            Select Case sl.GetValue("cmd", "")
                Case "get version"
                    p.WriteLine("rsp=get version OK" & vbTab & "product=EBÜS stand-in" & vbTab & "version=" & My.Application.Info.Version.ToString & vbTab & "protocol=BQA_RCP")
                Case "login"
                    Print("login " & sl.GetValue("name", ""))
                    p.WriteLine(If(s_sPwd = "", "rsp=login OK", "rsp=please authenticate" & vbTab & "aid=" & iAid))
                Case "auth"
                    Dim aby() As Byte = AccVb_Hex2aByte(sl.GetValue("auth", ""), True)
                    Dim bOk As Boolean
                    Using sec As New cSEC(RCPKEY)
                        bOk = sec.Decode(aby, False) AndAlso Encoding.GetEncoding(1252).GetString(aby) = s_sPwd & iAid
                    End Using
                    Print("auth " & If(bOk, "OK", "failed"))
                    p.WriteLine(If(bOk, "rsp=login OK", "rsp=auth failed" & vbTab & "cmt=invalid authentication"))
                Case "alive"
                    p.WriteLine("rsp=alive OK")
                Case "select bqa"
                    Dim sBqa As String = sl.GetValue("bqa", "")
                    If sBqa = s_sBqa Then
                        p.WriteLine("rsp=select bqa OK")
                        SyncLock s_lstSelected
                            s_lstSelected.Add(p)
                        End SyncLock
                    Else
                        p.WriteLine("rsp=select bqa failed" & vbTab & "cmt=BQA " & sBqa & " is not known here")
                    End If
                    Print("select bqa " & sBqa & If(sBqa = s_sBqa, " OK", " failed"))
                Case "evt"
                    Print("evt typ=" & sl.GetValue("typ", "") & " idx=" & sl.GetValue("idx", "") & " txt=" & sl.GetValue("txt", ""))
                Case "logout"
                    p.WriteLine("rsp=logout OK")
                    Print("logout")
                Case Else
                    p.WriteLine("rsp=unknown BQA_RCP command" & vbTab & "rpt=" & AccVb_Escaping(sLine))
            End Select
        Loop
        Print("BQA_RCP closed")
    End Sub

    ''' <summary>One image client: EITP2 (header line, then imglen bytes) or EITP (text framed by magic codes).</summary>
    Private Sub Eitp(p As Peer)
        Dim sLine As String = p.ReadLine()
        If sLine Is Nothing OrElse Not sLine.StartsWith("connect ") Then Return
        Dim bV2 As Boolean = sLine.EndsWith(" to EITP2")
        ' EITP2 clients write text in the system's encoding, EITP clients in code page 1252, in which the line was read (it keeps every byte).
        If bV2 Then p.Enc = Encoding.Default : sLine = p.Enc.GetString(Encoding.GetEncoding(1252).GetBytes(sLine))
        p.WriteLine("connect OK")
        Print(If(bV2, "EITP2 ", "EITP ") & sLine)
        Do
            sLine = p.ReadLine()
            If sLine Is Nothing Then Exit Do
            Dim sl As New cStringList(sLine, vbTab)
            Dim aby() As Byte
            If bV2 Then
                aby = p.ReadBytes(CInt(sl.GetValue("imglen", "0")))
            Else
                aby = p.ReadUntil(p.Enc.GetBytes(MC_EITP & "Ende" & vbCrLf))
            End If
            Dim sKey As String = "so=" & sl.GetValue("so", "") & vbTab & "bq=" & sl.GetValue("bq", "") & vbTab &
                                 "time=" & sl.GetValue("time", "") & vbTab & "type=" & sl.GetValue("type", "")
            Dim sFile As String = Path.Combine(s_sOut, Text.RegularExpressions.Regex.Replace(
                                  sl.GetValue("so", "") & "_" & sl.GetValue("bq", "") & "_" & sl.GetValue("time", "") & "_" & sl.GetValue("type", ""), "[^A-Za-z0-9_-]", "_") & ".jpg")
            File.WriteAllBytes(sFile, aby)
            Print(If(bV2, "EITP2 image ", "EITP image ") & AccVb_Escaping(sLine) & " -> " & sFile)
            p.WriteLine(If(bV2, sKey & vbTab & "status=OK", MC_EITP & "bestätigt" & vbTab & sKey))
        Loop
    End Sub

    ''' <summary>A connection read as lines (CRLF) and bytes.</summary>
    Private Class Peer
        Private ReadOnly m_cl As TcpClient
        Private ReadOnly m_st As NetworkStream
        Public Enc As Encoding = Encoding.GetEncoding(1252)

        Public Sub New(cl As TcpClient)
            m_cl = cl
            m_st = cl.GetStream
        End Sub

        Public Function ReadLine() As String
            Dim aby() As Byte = ReadUntil(New Byte() {13, 10})
            Return If(aby Is Nothing, Nothing, Enc.GetString(aby))
        End Function

        ''' <summary>The bytes before the marker (the marker is read too); Nothing when the peer closed.</summary>
        Public Function ReadUntil(abyMark() As Byte) As Byte()
            Dim ms As New MemoryStream
            Do
                Dim b As Integer = m_st.ReadByte()
                If b < 0 Then Return Nothing
                ms.WriteByte(CByte(b))
                Dim buf() As Byte = ms.GetBuffer
                If ms.Length >= abyMark.Length AndAlso
                   Enumerable.Range(0, abyMark.Length).All(Function(i) buf(CInt(ms.Length) - abyMark.Length + i) = abyMark(i)) Then
                    Return ms.ToArray.Take(CInt(ms.Length) - abyMark.Length).ToArray
                End If
            Loop
        End Function

        Public Function ReadBytes(n As Integer) As Byte()
            Dim aby(n - 1) As Byte
            Dim i As Integer = 0
            While i < n
                Dim k As Integer = m_st.Read(aby, i, n - i)
                If k = 0 Then Throw New IOException("closed")
                i += k
            End While
            Return aby
        End Function

        Public Sub WriteLine(s As String)
            Dim aby() As Byte = Enc.GetBytes(s & vbCrLf)
            SyncLock Me
                m_st.Write(aby, 0, aby.Length)
            End SyncLock
        End Sub

        Public Sub Close()
            m_cl.Close()
        End Sub
    End Class
End Module
