' Part of the AccVbLib stand-in: base classes with a dispose event and timer ticks.

''' <summary>Dispose runs once: IsDisposed becomes True first, then evDispose is raised.</summary>
Public Class cAccVbClass
    Implements IDisposable, ITimer

    Public Event evDispose()
    Public Event evTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)

    Private m_bDisposed As Boolean

    Public Property InstanceName As String

    Public Sub New()
        InstanceName = Me.GetType.Name
    End Sub

    Public Function IsDisposed() As Boolean
        Return m_bDisposed
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_bDisposed Then Return
        m_bDisposed = True
        TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TT_ALL)
        RaiseEvent evDispose()
    End Sub

    Private Function OnTimer(eTimerType As frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) As Boolean Implements ITimer.OnTimer
        If m_bDisposed Then Return False
        RaiseEvent evTimer(eTimerType, dblTimerValue)
        Return True
    End Function
End Class

''' <summary>Form base: dispose, timer and language events.</summary>
Public Class AccVbForm
    Inherits Form
    Implements ITimer

    Public Event evDispose(bDisposing As Boolean)
    Public Event evTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)
    ''' <summary>Raised when the form loads and whenever the application language changes.</summary>
    Public Event evLanguage()
    Public Event evLogin(ByRef sUsrName As String)
    Public Event evLogout(ByRef sUsrName As String)

    Shared Sub New()
        AddHandler Application.ApplicationExit, Sub() AccVb_AppStatus = APPSTATUS.AS_Closing
    End Sub

    Public Sub New()
        AddHandler AccVbLib.evLanguage, AddressOf LanguageHandler
    End Sub

    Private Sub LanguageHandler()
        RaiseEvent evLanguage()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        RaiseEvent evLanguage()
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>A close asked for by Application.Exit or the system marks the application as closing.</summary>
    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If e.CloseReason <> CloseReason.UserClosing AndAlso e.CloseReason <> CloseReason.None Then
            AccVb_AppStatus = APPSTATUS.AS_Closing
        End If
        MyBase.OnFormClosing(e)
    End Sub

    ''' <summary>evDispose is raised for Dispose, not for the finalizer (whose objects may be gone already).</summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Not IsDisposed Then
            RemoveHandler AccVbLib.evLanguage, AddressOf LanguageHandler
            TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TT_ALL)
            RaiseEvent evDispose(disposing)
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Function OnTimer(eTimerType As frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) As Boolean Implements ITimer.OnTimer
        If IsDisposed Then Return False
        RaiseEvent evTimer(eTimerType, dblTimerValue)
        Return True
    End Function
End Class

''' <summary>UserControl base: dispose and timer events.</summary>
Public Class AccVbUserControl
    Inherits UserControl
    Implements ITimer

    Public Event evDispose(bDisposing As Boolean)
    Public Event evTimer(ByRef eTimerType As frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double)

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso Not IsDisposed Then
            TimerMgr.Unsubscribe(Me, frmTimerMgr.TIMER_TYPE.TT_ALL)
            RaiseEvent evDispose(disposing)
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Function OnTimer(eTimerType As frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) As Boolean Implements ITimer.OnTimer
        If IsDisposed Then Return False
        RaiseEvent evTimer(eTimerType, dblTimerValue)
        Return True
    End Function
End Class
