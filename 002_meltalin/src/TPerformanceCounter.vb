''' <summary>
''' Times code using Stopwatch timestamps. Shared members read the counter and cache its frequency.
''' They also cache an overhead, taken once as the gap between two back-to-back reads, and subtract
''' it when converting tick counts to seconds or milliseconds. Single-argument forms take an elapsed
''' count, and parameterless ones take the current timestamp. An instance stores a start mark and an
''' end mark, with -1 meaning not yet taken. Start clears the end and takes the start, Stop takes
''' the end, and the elapsed properties throw until both exist. Example: 3,000,010 ticks at
''' 10,000,000 per second with overhead 10 gives 0.3 seconds.
''' </summary>
Public Class TPerformanceCounter
    ''' <summary>
    ''' The system's high-resolution counter, read through Stopwatch so that it runs on every platform.
    ''' </summary>
    Public Shared Function QueryPerformanceCounter(ByRef nPfCt As Long) As Boolean
        nPfCt = Stopwatch.GetTimestamp()
        Return True
    End Function
    Public Shared Function QueryPerformanceFrequency(ByRef nPfFreq As Long) As Boolean
        nPfFreq = Stopwatch.Frequency
        Return True
    End Function

    Private Shared _TicksPerSecound As Long = -1
    Private Shared _OverHead As Long = -1
    Public Sub New()

    End Sub

#Region "Static"
    Public Shared Function GetTicks() As Long
        Dim ticks As Long
        QueryPerformanceCounter(ticks)
        Return ticks
    End Function

    Public Shared ReadOnly Property TicksPerSecound As Long
        Get
            If _TicksPerSecound = -1 Then
                QueryPerformanceFrequency(_TicksPerSecound)
            End If
            Return _TicksPerSecound
        End Get

    End Property

    Public Shared ReadOnly Property OverHead As Long
        Get
            If _OverHead = -1 Then
                Dim ticks1, ticks2 As Long
                QueryPerformanceCounter(ticks1)
                QueryPerformanceCounter(ticks2)
                _OverHead = ticks2 - ticks1
            End If
            Return _OverHead
        End Get

    End Property

#Region "Seconds"
    Public Shared Function GetSeconds(ByVal StartTick As Long, ByVal EndTick As Long) As Double
        Return ((EndTick - StartTick - OverHead) / TicksPerSecound)
    End Function
    Public Shared Function GetSeconds(ByVal Ticks As Long) As Double
        Return ((Ticks - OverHead) / TicksPerSecound)
    End Function
    Public Shared Function GetSeconds() As Double
        Return ((GetTicks() - OverHead) / TicksPerSecound)
    End Function
#End Region

#Region "MiliSeconds"
    Public Shared Function GetMiliSeconds(ByVal StartTick As Long, ByVal EndTick As Long) As Double
        Return ((EndTick - StartTick - OverHead) / TicksPerSecound) * 1000
    End Function
    Public Shared Function GetMiliSeconds(ByVal Ticks As Long) As Double
        Return ((Ticks - OverHead) / TicksPerSecound) * 1000
    End Function
    Public Shared Function GetMiliSeconds() As Double
        Return ((GetTicks() - OverHead) / TicksPerSecound) * 1000
    End Function
#End Region

#End Region

    Private _StartTicks As Long = -1
    Private _EndTicks As Long = -1
    Public ReadOnly Property StartTicks As Long
        Get
            If _StartTicks = -1 Then Throw New Exception("Eigenschaft kann zur Zeit nicht abgefragt werden.")
            Return _StartTicks
        End Get
    End Property

    Public ReadOnly Property EndTicks As Long
        Get
            If _EndTicks = -1 Then Throw New Exception("Eigenschaft kann zur Zeit nicht abgefragt werden.")
            Return _EndTicks
        End Get
    End Property

    Public Sub Start()
        Me._EndTicks = -1
        QueryPerformanceCounter(Me._StartTicks)
    End Sub

    Public Sub [Stop]()
        QueryPerformanceCounter(Me._EndTicks)
    End Sub
    

    Public ReadOnly Property Ticks As Long
        Get
            If (Me._StartTicks = -1) OrElse (Me._EndTicks = -1) Then Throw New Exception("Eigenschaft kann zur Zeit nicht abgefragt werden.")
            Return ((Me._EndTicks - Me._StartTicks) - OverHead)
        End Get
    End Property

    Public ReadOnly Property Seconds As Double
        Get
            If (Me._StartTicks = -1) OrElse (Me._EndTicks = -1) Then Throw New Exception("Eigenschaft kann zur Zeit nicht abgefragt werden.")
            Return (((Me._EndTicks - Me._StartTicks) - OverHead) / TicksPerSecound)
        End Get
    End Property

    Public ReadOnly Property Miliseconds As Double
        Get
            If (Me._StartTicks = -1) OrElse (Me._EndTicks = -1) Then Throw New Exception("Eigenschaft kann zur Zeit nicht abgefragt werden.")
            Return ((((Me._EndTicks - Me._StartTicks) - OverHead) / TicksPerSecound) * 1000)
        End Get
    End Property
End Class
