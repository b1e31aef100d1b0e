Namespace db
''' <summary>
''' Presents a TDataNodeList as an IDataRowRecord: reads and writes go straight to the list, every
''' written value is turned into a string, and Update and Delete do nothing.
''' </summary>
Public Class TDataRowRecordDataNode
    Implements IDataRowRecord

    Private list As TDataNodeList

    Public Sub New(ByVal list As TDataNodeList)
        Me.list = list
    End Sub

    Public Sub Delete() Implements IDataRowRecord.Delete

    End Sub

    Public Function GetColumnIndex(ByVal Column As String) As Integer Implements IDataRowRecord.GetColumnIndex
        ' An unknown column gives -1 instead of an error; for a known one, the node is fetched by
        ' name and its position found with IndexOfValue.
        Return If(list.ContainsKey(Column), list.IndexOfValue(list(Column)), -1)
    End Function

    Default Public Property Item(ByVal Index As Integer) As Object Implements IDataRowRecord.Item
        Get
            Return list.ItemByIndex(Index).Value
        End Get
        Set(ByVal value As Object)
            ' CStr converts with the current culture and turns Nothing into an empty string, so
            ' the node never receives a non-string value.
            list.ItemByIndex(Index).Value = CStr(value)
        End Set
    End Property

    Default Public Property Item(ByVal Column As String) As Object Implements IDataRowRecord.Item
        Get
            If list.ContainsKey(Column) Then
                Return list(Column).Value
            Else
                ' Reading a column that is not in the list gives Nothing rather than an error.
                Return Nothing
            End If
        End Get
        Set(ByVal value As Object)
            list.SetValue(Column, CStr(value), "", True)
        End Set
    End Property

    Public Sub Update() Implements IDataRowRecord.Update

    End Sub
End Class
End Namespace
