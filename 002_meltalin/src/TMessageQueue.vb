' Runs a background thread that owns a Win32 message queue and raises OnMessageReceived on that
' thread for each message GetMessage returns. Start blocks until the thread has stored its ID and
' created the queue, or for at most three seconds. Once Start returns, messages can be posted to
' ThreadID.
Imports System.Runtime.InteropServices
Imports System.Runtime
Imports System.Threading



Public Class TMessageQueue
    Private _ThreadID As Integer = -1
    Private _Thread As Thread
    Private _Started As Boolean = False
    Private Waiter As New AutoResetEvent(False)

    Public ReadOnly Property ThreadID As Integer
        Get
            Return Me._ThreadID
        End Get
    End Property

    Public ReadOnly Property Thread As Thread
        Get
            Return Me._Thread
        End Get
    End Property

    Public Sub New()
        Me._Thread = New Thread(AddressOf Me.Main)
        Me._Thread.IsBackground = True
    End Sub

#Region "Start"
    Public Sub Start()
        Me.Thread.Start()
        Me.WaitForReady()
    End Sub
#End Region

#Region "Close"
    Public Sub Abort()
        Me.Thread.Abort()
    End Sub
    Public Sub Close()
        Me.Abort()
    End Sub
#End Region

#Region "Ready"
    Public ReadOnly Property Started As Boolean
        Get
            Return Me._Started
        End Get
    End Property

    Private Sub WaitForReady()
        If Me._Started Then Return
        ' The wait times out after 3000 ms without error, in which case ThreadID may still be -1.
        Me.Waiter.WaitOne(3000, False)
    End Sub
#End Region

    Private Sub Main()
        Dim msg As Api.MSG
        Dim Handle As IntPtr

        Me._ThreadID = AppDomain.GetCurrentThreadId

        ' Peeking once creates the thread's queue before Started is signalled.
        Api.User32.PeekMessage(msg, Handle, 0, 0, 0)

        Me._Started = True
        Me.Waiter.Set()

        While Api.User32.GetMessage(msg, Handle, 0, 0)
            RaiseEvent OnMessageReceived(msg)
        End While
    End Sub

#Region "OnMessageReceived"
    Public Event OnMessageReceived As OnMessageQueueMessageReceived
#End Region
End Class
