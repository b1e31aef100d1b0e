' Compares two values as Integers through CInt, so inputs CInt cannot convert throw. Default sorts
' ascending and DefaultReverse descending by negating the result; both are shared single
' instances.
Namespace Types

<ScriptType()>
Public Class CIntegerComparer
    Implements IComparer


    Private Class CIntegerComparerReverse
        Implements IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Return -CInt(x).CompareTo(CInt(y))
        End Function
    End Class

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Return CInt(x).CompareTo(CInt(y))
    End Function

    Private Shared _Default As IComparer = New CIntegerComparer()
    Private Shared _DefaultReverse As IComparer = New CIntegerComparerReverse()

    Public Shared ReadOnly Property [Default]() As IComparer
        Get
            Return _Default
        End Get
    End Property

    Public Shared ReadOnly Property DefaultReverse() As IComparer
        Get
            Return _DefaultReverse
        End Get
    End Property
End Class

End Namespace
