''' <summary>
''' Delegate signatures for a message-queue callback that takes an Api.MSG, and for column-change,
''' row-change and timer-elapsed event handlers.
''' </summary>
Public Delegate Sub OnMessageQueueMessageReceived(ByVal msg As Api.MSG)

Public Delegate Sub TMemColumnChangeEventHandler(ByVal sender As Object, ByVal e As TMemColumnChangeEventArgs)

Public Delegate Sub TMemRowChangeEventHandler(ByVal sender As Object, ByVal e As TMemRowChangeEventArgs)

Public Delegate Sub TTimerElapsedEventHandler(ByVal Sender As Object, ByVal e As TTimerElapsedEventArgs)
