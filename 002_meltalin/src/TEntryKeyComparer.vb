' Sorts DictionaryEntry items by key through the non-generic IComparer, calling CompareTo on the
' keys late-bound.
Imports System.Collections

Public Class TEntryKeyComparer
    Implements IComparer

    Public Function Compare(x As Object, y As Object) As Integer Implements IComparer.Compare
        Return (CType(x, DictionaryEntry).Key.CompareTo(CType(y, DictionaryEntry).Key))
    End Function
End Class
