Imports System.Runtime.CompilerServices

Namespace db
''' <summary>
''' Exposes the entries of any IDictionary as a record by wrapping them in a TSortedList; lookups by
''' name and by position both go through that list, and Update and Delete are empty Overridable
''' methods.
''' </summary>
Public Class TDataRowRecordDynamic
    Implements IDataRowRecord

    Private List As TSortedList

    Public Shared Function Create(ByVal dic As IDictionary) As IDataRowRecord
        Dim ret As New TDataRowRecordDynamic
        ' The record works on this TSortedList built from dic, so GetColumnIndex and the integer
        ' Item depend on the positions that list gives its keys.
        ret.List = New TSortedList(dic)
        ret.List.ShowExceptionIfKeyNotExists = False
        Return ret
    End Function

    Public Overridable Sub Update() Implements IDataRowRecord.Update

    End Sub

    Public Overridable Sub Delete() Implements IDataRowRecord.Delete

    End Sub

    Public Function GetColumnIndex(ByVal Column As String) As Integer Implements IDataRowRecord.GetColumnIndex
        Return List.IndexOfKey(Column)
    End Function

    Default Property Item(ByVal Index As Integer) As Object Implements IDataRowRecord.Item
        Get
            Return List.ItemByIndex(Index)
        End Get
        Set(ByVal value As Object)
            List.ItemByIndex(Index) = value
        End Set
    End Property

    Default Property Item(ByVal Column As String) As Object Implements IDataRowRecord.Item
        Get
            Return List.Item(Column)
        End Get
        Set(ByVal value As Object)
            List.Item(Column) = value
        End Set
    End Property
End Class


End Namespace
