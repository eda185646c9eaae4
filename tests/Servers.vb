Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Peers on this machine for the client tests: an HTTP server and an SMTP server.</summary>
Public Module Servers
    ''' <summary>Answers GET with "got GET &lt;path&gt;" and POST with its body, with header X-Test: 1.</summary>
    Public Function StartHttp() As Integer
        ' Serves requests one at a time on a background thread; the caller gets only the port
        ' number to build URLs from.
        Dim iPort As Integer = Ui.FreePort
        Dim lsn As New HttpListener
        lsn.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        lsn.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim ctx As HttpListenerContext = lsn.GetContext()
                                    Dim sBody As String = "got GET " & ctx.Request.Url.AbsolutePath
                                    ' A POST is answered with its own request body, so a client
                                    ' test can tell a GET from a POST by the text it gets back.
                                    If ctx.Request.HttpMethod = "POST" Then sBody = New IO.StreamReader(ctx.Request.InputStream).ReadToEnd
                                    Dim aby() As Byte = Text.Encoding.UTF8.GetBytes(sBody)
                                    ' The header is added before the body is written, because
                                    ' HttpListener sends the headers with the first write to the
                                    ' output stream.
                                    ctx.Response.Headers.Add("X-Test", "1")
                                    ctx.Response.OutputStream.Write(aby, 0, aby.Length)
                                    ctx.Response.Close()
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return iPort
    End Function

    ''' <summary>Received mails (the DATA part); a mail whose subject holds "slow" is answered after 3 s.</summary>
    Public ReadOnly Mails As New List(Of String)

    Public Function StartSmtp() As Integer
        ' Port 0 lets the system choose a free port; the port actually bound is read back from
        ' LocalEndpoint on return.
        Dim lsn As New TcpListener(IPAddress.Loopback, 0)
        lsn.Start()
        Dim t As New Thread(Sub()
                                Do
                                    Dim cl As TcpClient = lsn.AcceptTcpClient()
                                    ' Each connection gets its own thread, so a session held up by
                                    ' a slow mail does not keep the next client from being
                                    ' accepted.
                                    Dim th As New Thread(Sub() SmtpSession(cl)) With {.IsBackground = True}
                                    th.Start()
                                Loop
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return CType(lsn.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub SmtpSession(cl As TcpClient)
        Using cl
            Dim rd As New IO.StreamReader(cl.GetStream)
            Dim wr As New IO.StreamWriter(cl.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
            wr.WriteLine("220 localhost ESMTP test")
            Do
                Dim sLine As String = rd.ReadLine()
                If sLine Is Nothing Then Return
                ' Commands are told apart by their first four letters in upper case; any other
                ' command, such as MAIL or RCPT, just gets 250 OK.
                Select Case UCase(Left(sLine, 4))
                    Case "EHLO", "HELO" : wr.WriteLine("250 localhost")
                    Case "DATA"
                        wr.WriteLine("354 go ahead")
                        Dim sb As New Text.StringBuilder
                        Do
                            sLine = rd.ReadLine()
                            ' A line holding only a dot ends the mail text, as does the client
                            ' closing the connection.
                            If sLine = "." OrElse sLine Is Nothing Then Exit Do
                            sb.AppendLine(sLine)
                        Loop
                        If sb.ToString.Contains("slow") Then Thread.Sleep(3000)
                        ' Sessions run on separate threads, so adds to the shared list are
                        ' serialised.
                        SyncLock Mails
                            Mails.Add(sb.ToString)
                        End SyncLock
                        wr.WriteLine("250 queued")
                    Case "QUIT"
                        wr.WriteLine("221 bye")
                        Return
                    Case Else : wr.WriteLine("250 OK")
                End Select
            Loop
        End Using
    End Sub
End Module
