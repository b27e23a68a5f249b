Option Explicit On

Imports System.Threading
Imports TimeCheck.BackgroundCheck

Friend Module TimeUpdater
  Dim _nistTimer As Timer
  ''' <summary>
  ''' Checks run every four hours. A zero initial delay makes the first check fire as soon as the
  ''' timer is created.
  ''' </summary>
  Private ReadOnly RecheckInterval As New TimeSpan(4, 0, 0)
  Private ReadOnly InitialCheckInterval As TimeSpan = TimeSpan.Zero
  ''' <summary>
  ''' The debug intervals are copies of the normal ones, so debug mode runs on the same schedule.
  ''' </summary>
  Private ReadOnly DebugRecheckInterval As TimeSpan = RecheckInterval
  Private ReadOnly DebugInitialCheckInterval As TimeSpan = InitialCheckInterval
  ''' <summary>
  ''' The 30-second tolerance is handed to CheckAndFix on every tick.
  ''' </summary>
  Private ReadOnly AcceptableDiff as new TimeSpan(0, 0, 30)
  Public Sub StartTimeUpdater()
    Dim cb As New TimerCallback(AddressOf CheckTime)
    Dim initIv = If(IsDebugMode(), DebugInitialCheckInterval, InitialCheckInterval)
    Dim recheckIv = If(IsDebugMode(), DebugRecheckInterval, RecheckInterval)
    ' The timer is held in a module field so it stays referenced and keeps firing.
    _nistTimer = New Timer(cb, Nothing, initIv, recheckIv)
  End Sub

  Private Sub CheckTime(state As Object)
    CheckAndFix(AcceptableDiff)
  End Sub
End Module
