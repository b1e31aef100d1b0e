' Wraps a TLoopTimer and forwards its Elapsed event on the pool thread. It runs the shared
' GlobalBeforeElapsed and GlobalAfterElapsed hooks around the event. Enabled is kept in its own
' flag and passed on to the inner timer. The wrapper also records a start time for StartTime,
' EndTime and IntervalPosition. The default constructors make repeating timers.
Imports Microsoft.VisualBasic

Public Class TTimer

    Private WithEvents _Timer As TLoopTimer
    Friend ReadOnly Property BaseTimer() As TLoopTimer
        Get
            Return _Timer
        End Get
    End Property

    ''' <summary>
    ''' StartTime, EndTime and IntervalPosition all depend on this check, so reading them from a
    ''' stopped timer throws.
    ''' </summary>
    Private Sub CheckAktiv()
        If Enabled = False Then
            Throw New Exception("Eigenschaft nicht verfügbar, da der Timer nicht aktiv ist")
        End If
    End Sub

    Private _StartTime As DateTime
    Public ReadOnly Property StartTime() As DateTime
        Get
            CheckAktiv()
            Return _StartTime
        End Get
    End Property

    Public Property Interval() As Double
        Get
            Return _Timer.Interval
        End Get
        Set(ByVal value As Double)
            _Timer.Interval = value
        End Set
    End Property

    Public ReadOnly Property EndTime() As DateTime
        Get
            ' Treats Interval as milliseconds. A start of 12:00:00 with Interval 1500 gives
            ' 12:00:01.5.
            Return StartTime.AddMilliseconds(Interval)
        End Get
    End Property

    Public ReadOnly Property IntervalPosition() As Double
        Get
            CheckAktiv()
            ' Counts whole seconds from now to EndTime, and the value turns negative once EndTime
            ' has passed.
            Return DateDiff(DateInterval.Second, Now, EndTime)
        End Get
    End Property

    Public Sub Start()
        Enabled = True
    End Sub

    Private _Enabled As Boolean = False
    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            If value = _Enabled Then
            Else
                ' A nested set while a change is still in progress is ignored rather than applied.
                If _In_Enabled Then Exit Property
                _In_Enabled = True
                SyncLock Me
                    Try
                        _Enabled = value
                        If value Then _StartTime = Now
                        _Timer.Enabled = value
                    Finally
                        _In_Enabled = False
                    End Try
                End SyncLock
            End If
        End Set
    End Property

    Public Event Elapsed As TTimerElapsedEventHandler
    Public Shared Property GlobalBeforeElapsed As TTimerElapsedEventHandler
    Public Shared Property GlobalAfterElapsed As TTimerElapsedEventHandler
    Public Name As String
    Public Debug As Boolean = False

    Private _In_Enabled As Boolean = False
    Private _InElapsed As Boolean = False
    ''' <summary>
    ''' Overlapping calls are skipped through _InElapsed. For a one-shot timer, setting Enabled to
    ''' False also sets the inner timer's Enabled to False, and that does nothing because the pool
    ''' has already cleared _Enabled.
    ''' </summary>
    Private Sub TTimer_Elapsed(ByVal Sender As Object, ByVal e As TTimerElapsedEventArgs) Handles _Timer.Elapsed
        If _InElapsed Then Exit Sub
        _InElapsed = True
        Try
            If Enabled AndAlso _Timer.AutoReset = False Then Enabled = False
            If Debug Then Dim Tag As String = ""
            ' Resets the start so that EndTime points to the next expected firing.
            _StartTime = Now
            Dim ee As New TTimerElapsedEventArgs(e.SignalTime)

            ' Each hook and the event have their own Try, so one failing handler does not stop the
            ' others. Their exceptions are discarded.
            Try
                If GlobalBeforeElapsed IsNot Nothing Then _
                    GlobalBeforeElapsed.Invoke(Me, ee)
            Catch
            End Try

            Try
                RaiseEvent Elapsed(Me, ee)
            Catch
            End Try

            Try
                If GlobalAfterElapsed IsNot Nothing Then _
                    GlobalAfterElapsed.Invoke(Me, ee)
            Catch
            End Try
        Finally
            _InElapsed = False
        End Try
    End Sub
    Public Sub [Stop]()
        Enabled = False
    End Sub

    Private _Data As Object
    Public ReadOnly Property Data() As Object
        Get
            Return _Data
        End Get
    End Property

    Public Sub New(ByVal Interval As Double)
        _Timer = New TLoopTimer(Interval)
        _Timer.AutoReset = True
    End Sub

    Public Sub New(ByVal Interval As Double, ByVal AutoReset As Boolean)
        _Timer = New TLoopTimer(Interval)
        _Timer.AutoReset = AutoReset
    End Sub

    ''' <summary>
    ''' With Interval 0, the strict comparison in the pool is met on almost every 10 ms pass, so the
    ''' timer fires about that often.
    ''' </summary>
    Public Sub New()
        _Timer = New TLoopTimer(0)
        _Timer.AutoReset = True
    End Sub

End Class
