' Wraps a System.Threading.Thread so that it can be started again. The ThreadStart and priority
' are kept, and a fresh Thread is built once the old one has stopped or been aborted. Most thread
' operations swallow exceptions, but Resume does not. The nested Threads class holds a shared list
' that instances join with RegisterGlobal, and DisposeAll uses it to abort and unregister them
' together.
Imports Microsoft.VisualBasic
Imports System.Threading

Public Class TThread
    Implements IDisposable
    'https://docs.microsoft.com/en-us/dotnet/api/system.threading.thread?redirectedfrom=MSDN&view=netframework-4.8#Anchor_10
    Private _Thread As Thread
    Private _ThreadStart As ThreadStart
    Private _Priority As ThreadPriority = ThreadPriority.Normal
    Public ReadOnly Property Thread As Thread
        Get
            Return _Thread
        End Get
    End Property

    Public ReadOnly Property ThreadState() As ThreadState
        Get
            Return _Thread.ThreadState
        End Get
    End Property

    ''' <summary>
    ''' Only the states tested here lead to an action. For example, calling Start on a thread that
    ''' is already running does nothing.
    ''' </summary>
    Public Overridable Sub Start()
        If meltalinFunctions.StateActive(ThreadState, ThreadState.Unstarted) Then 'Einfach starten
            Thread.Start()
        ElseIf meltalinFunctions.StateActive(ThreadState, ThreadState.Stopped) Then ' Neu erzeugen und starten
            ResetThread()
            Thread.Start()
        ElseIf meltalinFunctions.StateActive(ThreadState, ThreadState.Aborted) Then 'Neu erzeugen und starten
            ResetThread()
            Thread.Start()
        ElseIf meltalinFunctions.StateActive(ThreadState, ThreadState.Suspended) Then 'Wiederherstellen
            [Resume]()
        End If
    End Sub

    Public Overridable Sub Abort()
        Abort(Nothing)
    End Sub

    Public Overridable Sub Abort(ByVal stateInfo As Object)
        Try
            Thread.Abort(stateInfo)
        Catch
        End Try
    End Sub

    Public Overridable Sub ResetAbort()
        Try
            Thread.ResetAbort()
        Catch
        End Try
    End Sub

    Public Overridable Sub Suspend()
        Try
            Thread.Suspend()
        Catch
        End Try
    End Sub

    Public Overridable Sub [Resume]()
        ' Not wrapped in Try, so errors from Thread.Resume reach the caller.
        Thread.Resume()
    End Sub

    ''' <summary>
    ''' Thread.Sleep is shared, so it pauses the calling thread, not the wrapped one.
    ''' </summary>
    Public Overridable Sub Sleep(ByVal milliseconds As Integer)
        Try
            Thread.Sleep(milliseconds)
        Catch
        End Try
    End Sub

    Public Overridable Sub Sleep(ByVal timeout As TimeSpan)
        Try
            Thread.Sleep(timeout)
        Catch
        End Try
    End Sub

    Public ReadOnly Property ThreadStart() As ThreadStart
        Get
            Return _ThreadStart
        End Get
    End Property

    ''' <summary>
    ''' The value is also stored in _Priority so that ResetThread applies it to a recreated thread.
    ''' </summary>
    Public Property Priority As ThreadPriority
        Get
            Return Me.Thread.Priority
        End Get
        Set(value As ThreadPriority)
            Me.Thread.Priority = value
            _Priority = value
        End Set
    End Property
    Public Sub New(ByVal start As ThreadStart)
        Create(start)
    End Sub

    ''' <summary>
    ''' For subclasses, which must call Create. Until then _Thread is Nothing, so ThreadState and
    ''' Start throw NullReferenceException.
    ''' </summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' A non-Nothing _ThreadStart marks that Create has already run, and a second call throws.
    ''' </summary>
    Protected Sub Create(ByVal start As ThreadStart)
        If _ThreadStart IsNot Nothing Then _
            Throw New Exception("Create darf nur einmal aufgerufen werden")
        _ThreadStart = start
        ResetThread()
    End Sub

    Private Sub ResetThread()
        ' A .NET Thread cannot be started twice, so restarting means building a new one from the
        ' saved delegate.
        _Thread = New Thread(_ThreadStart)
        _Thread.Priority = _Priority
    End Sub

    ''' <summary>
    ''' The Contains check runs before the lock is taken. Inside the lock, Add runs without checking
    ''' again.
    ''' </summary>
    Public Sub RegisterGlobal()
        If Threads.List.Contains(Me) Then Exit Sub
        SyncLock Threads.List.SyncRoot
            Threads.List.Add(Me)
        End SyncLock
    End Sub

    Public Sub UnregisterGlobal()
        Try
            SyncLock Threads.List.SyncRoot
                Threads.List.Remove(Me)
            End SyncLock
        Catch
        End Try
    End Sub

    Public NotInheritable Class Threads
        Private Shared _List As New ArrayList
        Public Shared ReadOnly Property List As ArrayList
            Get
                Return _List
            End Get
        End Property

        Public Shared ReadOnly Property Thread(ByVal Index As Integer) As TThread
            Get
                Return _List(Index)
            End Get
        End Property

        Public Shared Sub AbortAll()
            For Each Thread As TThread In List
                Thread.Abort()
            Next
        End Sub

        ''' <summary>
        ''' Walks backwards because Dispose calls UnregisterGlobal, which removes the entry from
        ''' List during the loop.
        ''' </summary>
        Public Shared Sub DisposeAll()
            For i As Integer = List.Count - 1 To 0 Step -1
                Thread(i).Dispose()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Aborts first, then leaves the global list.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose

        Me.Abort()
        Me.UnregisterGlobal()
    End Sub
End Class
