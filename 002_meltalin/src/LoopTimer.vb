' Runs timers from one background polling thread. Every 10 ms, TLoopTimerPool checks each
' registered TLoopTimer against its Interval and queues due callbacks to the ThreadPool. The pool
' holds timers only through WeakReferences and drops a timer once it has been collected. Start
' must run before a timer is polled, because it sets StartTick and registers the timer. Timers
' that are not AutoReset are removed and disabled by the pool after one firing.
Imports Microsoft.VisualBasic
Imports System.Threading

Friend Class TLoopTimerPool

    Private Counter As New TCounter(0, 1, False)

    Private List As New ArrayList
    ''' <summary>
    ''' Created with the pool but not started until Init. TLoopTimer.TimerPool calls Init once, when
    ''' it first creates the pool.
    ''' </summary>
    Private Thread As New Thread(AddressOf Execute)

    Public Sub Init()
        ' A background thread does not keep the process alive after foreground threads end.
        Thread.IsBackground = True
        Thread.Start()
    End Sub

    ''' <summary>
    ''' Errors from a pass are swallowed so the loop never ends. The 10 ms sleep sets the
    ''' resolution, so a timer fires a little after its interval, not exactly on it.
    ''' </summary>
    Private Sub Execute()
        Do
            Try
                RaiseTimers()
            Catch
            End Try
            Thread.Sleep(10)
        Loop
    End Sub

    Private Sub RaiseTimers()
        Dim Ticks As Long = TPerformanceCounter.GetTicks
        'Muss auch gesperrt werden, damit nach dem Abfragevorgang keine Elemente hinzugefügt
        SyncLock List.SyncRoot
            ' Walks backwards so that RemoveAt(i) does not shift entries that have not been
            ' visited yet.
            For i As Integer = List.Count - 1 To 0 Step -1
                Dim TimerWeakReference As WeakReference = DirectCast(List(i), WeakReference)
                Dim Timer As TLoopTimer = DirectCast(TimerWeakReference.Target, TLoopTimer)
                If Timer IsNot Nothing Then
                    ' The comparison is strict. With Interval 100, a pass that measures exactly
                    ' 100 does not fire, and the next pass, about 10 ms later, does.
                    If TPerformanceCounter.GetMiliSeconds(Timer.StartTick, Ticks) > Timer.Interval Then
                        Dim e As New TTimerElapsedEventArgs(Now)
                        ' While a previous callback for this timer is still running, the tick is
                        ' dropped rather than queued, so callbacks for one timer do not overlap.
                        ' A one-shot timer then stays registered and is tried again next pass.
                        If Not Timer.IsElapsing Then
                            Timer.IsElapsing = True
                            ' A one-shot timer is removed and marked disabled before its callback
                            ' is queued, so it fires once.
                            If Not Timer.AutoReset Then
                                List.RemoveAt(i)
                                Timer._Enabled = False
                            End If
                            Try
                                ThreadPool.QueueUserWorkItem(AddressOf Timer.CallBackFunc, e)
                            Catch
                                ' If queuing fails, the flag is cleared so a later pass can try
                                ' again.
                                Timer.IsElapsing = False
                            End Try
                        End If
                        ' StartTick resets to this pass's tick even when the tick was dropped, so
                        ' the next interval counts from this pass.
                        If Timer.AutoReset Then
                            Timer.StartTick = Ticks
                        End If
                    End If
                Else
                    ' The target has been garbage-collected, so the dead entry is removed.
                    List.RemoveAt(i)
                    TimerWeakReference.Target = Nothing
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Compares by reference under the lock, so registering a live timer twice adds no second
    ''' entry.
    ''' </summary>
    Public Sub RegisterTimer(ByVal Timer As TLoopTimer)
        SyncLock List.SyncRoot
            For i As Integer = 0 To List.Count - 1
                Dim TimerWeakReference As WeakReference = DirectCast(List(i), WeakReference)
                If TimerWeakReference.IsAlive Then
                    Dim TLoopTimer As TLoopTimer = DirectCast(TimerWeakReference.Target, TLoopTimer)
                    If TLoopTimer Is Timer Then Exit Sub
                End If
            Next
            List.Add(New WeakReference(Timer))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing inside the forward loop is fine only because the loop exits right after the
    ''' removal.
    ''' </summary>
    Public Sub UnregisterTimer(ByVal Timer As TLoopTimer)
        SyncLock List.SyncRoot
            For i As Integer = 0 To List.Count - 1
                Dim TimerWeakReference As WeakReference = DirectCast(List(i), WeakReference)
                If TimerWeakReference.IsAlive Then
                    Dim TLoopTimer As TLoopTimer = DirectCast(TimerWeakReference.Target, TLoopTimer)
                    If TLoopTimer Is Timer Then
                        List.RemoveAt(i)
                        TimerWeakReference.Target = Nothing
                        Exit Sub
                    End If
                End If
            Next
        End SyncLock
    End Sub

End Class

Friend Class TLoopTimer

    Friend StartTick As Long
    Private Shared _TimerPool As TLoopTimerPool
    Private Shared ReadOnly _TimerPoolLock As New Object
    ''' <summary>
    ''' Creates the single shared pool on first use and starts its thread. The lock ensures that
    ''' concurrent first callers do not create two pools.
    ''' </summary>
    Private Shared ReadOnly Property TimerPool() As TLoopTimerPool
        Get
            SyncLock _TimerPoolLock
                If _TimerPool Is Nothing Then
                    _TimerPool = New TLoopTimerPool
                    _TimerPool.Init()
                End If
                Return _TimerPool
            End SyncLock
        End Get
    End Property

    Private _Interval As Double
    ''' <summary>
    ''' Set by the pool when a callback is queued and cleared in CallBackFunc. While it is True,
    ''' further ticks for this timer are dropped.
    ''' </summary>
    Friend IsElapsing As Boolean = False

    Public Property Interval() As Double
        Get
            Return _Interval
        End Get
        Set(ByVal value As Double)
            _Interval = value
        End Set
    End Property

    ''' <summary>
    ''' Runs on a ThreadPool thread. Finally clears IsElapsing even if an Elapsed handler throws, so
    ''' the timer does not stay blocked.
    ''' </summary>
    Public Sub CallBackFunc(ByVal [State] As Object)
        Try
            RaiseEvent Elapsed(Me, DirectCast([State], TTimerElapsedEventArgs))
        Finally
            IsElapsing = False
        End Try
    End Sub

    Public Event Elapsed As TTimerElapsedEventHandler

    ''' <summary>
    ''' Friend so that the pool can clear it after a one-shot firing without going through Stop.
    ''' </summary>
    Friend _Enabled As Boolean
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            If _Enabled = value Then
            Else
                If value Then
                    Start()
                Else
                    [Stop]()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Calling Start on a running timer does nothing and does not restart its interval. Otherwise
    ''' the first firing counts from the StartTick recorded here.
    ''' </summary>
    Public Sub Start()
        If _Enabled Then
        Else
            _Enabled = True
            StartTick = TPerformanceCounter.GetTicks()
            TimerPool.RegisterTimer(Me)
        End If
    End Sub


    Public Sub [Stop]()
        If _Enabled = False Then
        Else
            _Enabled = False
            TimerPool.UnregisterTimer(Me)
        End If
    End Sub

    Private _AutoReset As Boolean = False
    Public Property AutoReset() As Boolean
        Get
            Return _AutoReset
        End Get
        Set(ByVal value As Boolean)
            _AutoReset = value
        End Set
    End Property

    ''' <summary>
    ''' AutoReset stays False unless set, so a new TLoopTimer fires once per Start.
    ''' </summary>
    Public Sub New(ByVal Interval As Double)
        Me.Interval = Interval
    End Sub

End Class
