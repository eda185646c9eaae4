Imports TelveRen

''' <summary>
''' TelveRen in use: one listening port whose connections go to the HTTP module (serving a folder)
''' or the mirror module, and the TCP connection window. Closing the window ends the example.
''' Usage: TelveRenExample.exe port=8080 root=/path/to/folder
''' </summary>
Module Program
    Sub Main()
        Dim sErr As String = Nothing
        Dim iPort As UShort = ParseIpPort(AccVbLib.AccVbLib.AccVb_CmdLineArgs.GetValue("port", "8080"), sErr)
        Dim sRoot As String = AccVbLib.AccVbLib.AccVb_CmdLineArgs.GetValue("root", Environment.CurrentDirectory)
        If iPort = 0 Then
            Console.Error.WriteLine(sErr)
            Return
        End If
        TcpMgr.Init(Nothing, 20)
        AddHandler TcpMgr.evAddRcpModules, Sub(lst As List(Of IRcp))
                                               lst.Add(New cRcpSvrHttp(sRoot))
                                               lst.Add(New cRcpSvrMirror)
                                           End Sub
        If TcpMgr.Listen(iPort.ToString, cnstIpV4AddressAny) Is Nothing Then Return
        TcpMgr.Show()
        AddHandler TcpMgr.VisibleChanged, Sub() If Not TcpMgr.Visible Then Application.ExitThread()
        Application.Run()
    End Sub
End Module
