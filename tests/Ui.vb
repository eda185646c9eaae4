Imports System.Threading

''' <summary>
''' Runs the code under test on one UI thread with a message loop, as the program does; the test
''' thread only waits.
''' </summary>
Public Module Ui
    Private s_ctl As Control

    Sub New()
        Dim ready As New ManualResetEvent(False)
        Dim holder(0) As Control
        Dim exStart As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    holder(0) = New Control()
                                    Dim h As IntPtr = holder(0).Handle
                                Catch ex As Exception
                                    exStart = ex
                                Finally
                                    ready.Set()
                                End Try
                                If exStart Is Nothing Then Application.Run()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.WaitOne()
        If exStart IsNot Nothing Then Throw New InvalidOperationException("no UI thread (X display?)", exStart)
        s_ctl = holder(0)
        ' The message loop is ended before the test domain unloads, which cannot abort it while it waits for X.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() s_ctl.Invoke(New Action(AddressOf Application.ExitThread))
        AccVbLib.AccVbLib.AccVb_SilentMode = True
        HookTerminate()
    End Sub

    ''' <summary>The reasons AccVb_Terminate was called with, since the last HookTerminate.</summary>
    Public ReadOnly Terminated As New List(Of String)

    ''' <summary>Keeps the test process alive when the code under test ends the program, and records it; the program works on.</summary>
    Public Sub HookTerminate()
        Terminated.Clear()
        AccVbLib.AccVbLib.AccVb_AppStatus = AccVbLib.AccVbLib.APPSTATUS.AS_Working
        AccVbLib.AccVbLib.AccVb_TerminateHandler = Sub(s)
                                                       Terminated.Add(s)
                                                       AccVbLib.AccVbLib.AccVb_AppStatus = AccVbLib.AccVbLib.APPSTATUS.AS_Working
                                                   End Sub
    End Sub

    Public Function Run(Of T)(f As Func(Of T)) As T
        Return CType(s_ctl.Invoke(f), T)
    End Function

    Public Sub Run(a As Action)
        s_ctl.Invoke(a)
    End Sub

    ''' <summary>Starts the code on the UI thread without waiting for it (e.g. for a modal dialog).</summary>
    Public Sub Post(a As Action)
        s_ctl.BeginInvoke(a)
    End Sub

    ''' <summary>Polls the condition on the UI thread until it holds or the time is up.</summary>
    Public Function WaitFor(cond As Func(Of Boolean), Optional iMs As Integer = 10000) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do
            If Run(cond) Then Return True
            If sw.ElapsedMilliseconds > iMs Then Return False
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>A free TCP port on 127.0.0.1.</summary>
    Public Function FreePort() As Integer
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function
End Module
