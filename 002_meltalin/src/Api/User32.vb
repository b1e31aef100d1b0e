Namespace Api
    ''' <summary>
    ''' Win32 thread messages (user32.dll, Windows only), used by TMessageQueue and the fast IPC channels.
    ''' </summary>
    Public NotInheritable Class User32
        ''' <summary>
        ''' Every process that registers the same string gets the same message number, so both sides
        ''' of a channel agree on it.
        ''' </summary>
        Public Declare Auto Function RegisterWindowMessage Lib "user32.dll" (ByVal lpString As String) As Integer
        ''' <summary>
        ''' Posts to a thread's queue without a window; wParam and lParam carry the payload.
        ''' </summary>
        Public Declare Auto Function PostThreadMessage Lib "user32.dll" (ByVal idThread As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
        Public Declare Auto Function GetMessage Lib "user32.dll" (ByRef lpMsg As MSG, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer) As Boolean
        ''' <summary>
        ''' Unlike GetMessage, returns at once; wRemoveMsg decides whether the message leaves the
        ''' queue.
        ''' </summary>
        Public Declare Auto Function PeekMessage Lib "user32.dll" (ByRef lpMsg As MSG, ByVal hWnd As IntPtr, ByVal wMsgFilterMin As Integer, ByVal wMsgFilterMax As Integer, ByVal wRemoveMsg As Integer) As Boolean
    End Class
End Namespace
