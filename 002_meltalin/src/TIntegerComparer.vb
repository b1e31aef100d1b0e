''' <summary>
''' Compares two values as Integers for sorting. Default holds a shared ascending comparer and
''' DefaultReverse a shared descending one. Neither comparer holds state, so a single instance of
''' each is shared by all callers.
''' </summary>
Public Class TIntegerComparer
    Implements IComparer
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Return (CType(x, Integer).CompareTo(CType(y, Integer)))
    End Function

    Shared _Default As IComparer = New TIntegerComparer()
    Shared _DefaultReverse As IComparer = New TIntegerComparerReverse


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

    Private Class TIntegerComparerReverse
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            ' Negating the ascending result reverses the order. For x = 3 and y = 5, CompareTo is
            ' negative, so this returns a positive value and 5 sorts before 3.
            Return 0 - (CType(x, Integer).CompareTo(CType(y, Integer)))
        End Function

    End Class ' end class TIntegerComparerReverse
End Class
