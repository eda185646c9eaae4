Option Strict On : Option Explicit On
Public Class frmHostTab
  Public Sub New()
    ' Dieser Aufruf ist für den Designer erforderlich.
    InitializeComponent()

    ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

  End Sub

  Private Sub frmHostTab_p_evHostTabChecked() Handles Me.p_evHostTabChecked
    AccVbLib.AccVbLib.TimerMgr.Subscribe(Me, AccVbLib.frmTimerMgr.TIMER_TYPE.Duration13_5Seconds, True)
  End Sub
  ''' <summary>
  ''' While visible, the counter is reset each tick so every tick reloads. While hidden, it counts
  ''' down from 12, so with 13.5 second ticks the reload happens every 162 seconds.
  ''' </summary>
  Private Sub Me_evTimer(ByRef eTimerType As AccVbLib.frmTimerMgr.TIMER_TYPE, ByRef dblTimerValue As Double) Handles Me.evTimer
    ' Refresh routine: while the form is visible, the host table is reloaded on every timer tick,
    ' while it is hidden only on every 12th tick.
    Static i32RefreshCtr As Integer = 0
    If Me.Visible = True Then
      i32RefreshCtr = 0
    Else
      i32RefreshCtr = i32RefreshCtr - 1
    End If
    If i32RefreshCtr < 1 Then
      i32RefreshCtr = 12 ' while hidden, renew only every 12th tick
      LoadHostTab()
      UpdateDisplay()
    End If

  End Sub
End Class
