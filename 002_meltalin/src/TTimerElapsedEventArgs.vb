' Carries the time when a timer tick was signalled. Only code in this assembly can create it, and
' it is passed to Elapsed handlers.
Imports Microsoft.VisualBasic

Public Class TTimerElapsedEventArgs
    Inherits EventArgs

    Private _SignalTime As DateTime
    Public ReadOnly Property SignalTime() As DateTime
        Get
            Return _SignalTime
        End Get
    End Property

    Friend Sub New(ByVal SignalTime As DateTime)
        _SignalTime = SignalTime
    End Sub

End Class
