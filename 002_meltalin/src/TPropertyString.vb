''' <summary>
''' Holds one String behind IProperty. Assigned objects are converted to String when stored, and the
''' empty constructor leaves the value Nothing.
''' </summary>
Public Class TPropertyString
    Implements IProperty

    Public Sub New()

    End Sub

    Public Sub New(ByVal Value As String)
        Me._Value = Value
    End Sub

    Private _Value As String

    Public Property [Property] As Object Implements IProperty.Property
        Get
            Return Me._Value
        End Get
        Set(value As Object)
            Me._Value = value
        End Set
    End Property
End Class
