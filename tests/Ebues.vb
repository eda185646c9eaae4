Imports System.Threading

''' <summary>The EBÜS stand-in, started as a process of its own as the README starts it.</summary>
Public Class Ebues
    Implements IDisposable

    Private ReadOnly m_p As Process
    Private ReadOnly m_lsOut As New List(Of String)
    Public ReadOnly BqaPort As Integer = Ui.FreePort, EitpPort As Integer = Ui.FreePort
    Public ReadOnly OutDir As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "ebues-" & Guid.NewGuid.ToString("N"))).FullName

    Public Sub New(Optional sArgs As String = "")
        Dim psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EbuesServer.exe") & """ bqaport=" & BqaPort &
                                        " eitpport=" & EitpPort & " out=" & OutDir & " " & sArgs) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        m_p = Process.Start(psi)
        AddHandler m_p.OutputDataReceived, Sub(s, e)
                                               If e.Data IsNot Nothing Then SyncLock m_lsOut : m_lsOut.Add(e.Data) : End SyncLock
                                           End Sub
        m_p.BeginOutputReadLine()
        If Not WaitOutput("EBÜS stand-in") Then Throw New Exception("EBÜS stand-in did not start")
    End Sub

    ''' <summary>Types a line at the stand-in.</summary>
    Public Sub Type(sLine As String)
        m_p.StandardInput.WriteLine(sLine)
        m_p.StandardInput.Flush()
    End Sub

    ''' <summary>The number of lines printed so far, to wait for lines printed after it.</summary>
    Public Function Mark() As Integer
        SyncLock m_lsOut
            Return m_lsOut.Count
        End SyncLock
    End Function

    ''' <summary>Waits until the stand-in printed a line holding s (from line iFrom on).</summary>
    Public Function WaitOutput(s As String, Optional iMs As Integer = 10000, Optional iFrom As Integer = 0, Optional bWholeEnd As Boolean = False) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew
        Do
            SyncLock m_lsOut
                If m_lsOut.Skip(iFrom).Any(Function(l) If(bWholeEnd, l.EndsWith(s), l.Contains(s))) Then Return True
            End SyncLock
            If sw.ElapsedMilliseconds > iMs Then Return False
            Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>The lines printed from line iFrom on that hold s.</summary>
    Public Function Lines(s As String, Optional iFrom As Integer = 0) As String()
        SyncLock m_lsOut
            Return m_lsOut.Skip(iFrom).Where(Function(l) l.Contains(s)).ToArray
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_p.HasExited Then m_p.Kill()
    End Sub
End Class
