' Part of the AccVbLib stand-in: periodic ticks for subscribed objects, delivered on the thread
' that subscribed first (the UI thread) by one WinForms timer per timer type.

Public Interface ITimer
    ''' <summary>Raises the object's evTimer; False when the object is disposed and drops out.</summary>
    Function OnTimer(eTimerType As frmTimerMgr.TIMER_TYPE, dblTimerValue As Double) As Boolean
End Interface

Public Class frmTimerMgr
    Public Enum TIMER_TYPE
        TT_ALL = 0
        TMT_10ms = 1
        TMT_100ms = 2
        TT_READ_TCP = 3
        TT_1SEC = 4
        TT_1_SEC = 4
        TimerEveryneSecond = 4
        TT_RTO = 5
        Duration13_5Seconds = 6
        TM_CHECK_HTAB_STATE = 6
    End Enum

    Private ReadOnly m_dicSubscribers As New Dictionary(Of TIMER_TYPE, List(Of ITimer))
    Private ReadOnly m_dicTimers As New Dictionary(Of TIMER_TYPE, Timer)

    Private Shared Function GetPeriodMs(e As TIMER_TYPE) As Integer
        Select Case e
            Case TIMER_TYPE.TMT_10ms : Return 10
            Case TIMER_TYPE.TMT_100ms, TIMER_TYPE.TT_READ_TCP : Return 100
            Case TIMER_TYPE.Duration13_5Seconds : Return 13500
            Case Else : Return 1000
        End Select
    End Function

    ''' <summary>Subscribing an object twice for the same type has no further effect.</summary>
    Public Sub Subscribe(o As ITimer, e As TIMER_TYPE, Optional bOnce As Boolean = True)
        If e = TIMER_TYPE.TT_ALL Then Return
        If Not m_dicSubscribers.ContainsKey(e) Then
            m_dicSubscribers(e) = New List(Of ITimer)
            Dim tim As New Timer With {.Interval = GetPeriodMs(e)}
            AddHandler tim.Tick, Sub() Tick(e)
            m_dicTimers(e) = tim
            tim.Start()
        End If
        If Not m_dicSubscribers(e).Contains(o) Then m_dicSubscribers(e).Add(o)
    End Sub

    ''' <summary>TT_ALL removes the object from every timer type.</summary>
    Public Sub Unsubscribe(o As ITimer, e As TIMER_TYPE)
        For Each kv In m_dicSubscribers
            If e = TIMER_TYPE.TT_ALL OrElse kv.Key = e Then kv.Value.Remove(o)
        Next
    End Sub

    Private Sub Tick(e As TIMER_TYPE)
        For Each o As ITimer In m_dicSubscribers(e).ToArray
            Try
                If Not o.OnTimer(e, GetPeriodMs(e) / 1000) Then m_dicSubscribers(e).Remove(o)
            Catch ex As Exception
                AccVb_AppError("TimerMgr(" & e.ToString & ")", ex.ToString)
            End Try
        Next
    End Sub
End Class
