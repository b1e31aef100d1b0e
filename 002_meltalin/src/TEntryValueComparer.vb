' Sorts DictionaryEntry items by value through the non-generic IComparer, calling CompareTo on the
' values late-bound.
Imports System.Collections

Public Class TEntryValueComparer
    Implements IComparer

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Return (CType(x, DictionaryEntry).Value.CompareTo(CType(y, DictionaryEntry).Value))
    End Function
End Class
