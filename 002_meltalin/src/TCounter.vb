' Hands out integer IDs that move forward by a fixed step, starting at the value passed as LastID;
' the stored number and the step can be changed only when the counter was built with CanEdit set.
Option Explicit On
Option Strict On

Public Class TCounter

    Private num As Integer
    Function GetNewID() As Integer
        num += vStep
        Return num
    End Function

    Private vStep As Integer
    Public ReadOnly Property CurrentID As Integer
        Get
            Return num
        End Get
    End Property
    Public ReadOnly Property LastID As Integer
        Get
            Return num - vStep
        End Get
    End Property

    Sub New(Optional LastID As Integer = 0, Optional vStep As Integer = 1, Optional CanEdit As Boolean = False)
        Me.vStep = vStep
        ' Steps back once so that the first GetNewID returns LastID itself: with LastID 10 and
        ' step 5, num holds 5 and the first call returns 10.
        Me.num = LastID - vStep
        _CanEdit = CanEdit
    End Sub

    Private _CanEdit As Boolean
    Public ReadOnly Property CanEdit As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Public Sub SetCurrentID(ByVal ID As Integer)
        If _CanEdit = False Then ThrowReadOnlyException()
        num = ID
    End Sub

    Public Sub SetLastID(ByVal ID As Integer)
        If _CanEdit = False Then ThrowReadOnlyException()
        ' After this call the next GetNewID returns ID exactly, whereas SetCurrentID(ID) makes it
        ' return ID plus the step.
        num = ID - vStep
    End Sub

    Public Sub SetStep(ByVal [Step] As Integer)
        If _CanEdit = False Then ThrowReadOnlyException()
        vStep = [Step]
    End Sub

    Private Sub ThrowReadOnlyException()
        Throw New Data.ReadOnlyException("Diese Eigenschaft ist schreibgeschützt")
    End Sub
End Class
