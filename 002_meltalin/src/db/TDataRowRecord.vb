Namespace db
''' <summary>
''' Keeps one row's values in an Object array sized to a DataTable's columns, together with a
''' name-to-ordinal dictionary, so a value can be read or set by position or by column name; Update
''' and Delete do nothing here and are Overridable.
''' </summary>
Public Class TDataRowRecord
    Implements IDataRowRecord

    Private Values() As Object
    Private KeyHash As New Dictionary(Of String, Integer)

    Public Shared Function Create(ByVal dt As DataTable) As IDataRowRecord
        Dim ret As New TDataRowRecord
        ' The array length equals the column count, so valid integer indexes run from 0 to Count -
        ' 1, and each slot starts as its column's DefaultValue.
        ret.Values = Array.CreateInstance(GetType(Object), dt.Columns.Count)
        For Each dc As DataColumn In dt.Columns
            ret.Values(dc.Ordinal) = dc.DefaultValue
            ret.KeyHash.Add(dc.ColumnName, dc.Ordinal)
        Next
        Return ret
    End Function

    Public Overridable Sub Update() Implements IDataRowRecord.Update

    End Sub

    Public Overridable Sub Delete() Implements IDataRowRecord.Delete

    End Sub

    Public Function GetColumnIndex(ByVal Column As String) As Integer Implements IDataRowRecord.GetColumnIndex
        ' The default Dictionary comparer makes this lookup case-sensitive, and an unknown column
        ' name throws KeyNotFoundException; the name-based Item goes through here.
        Return KeyHash(Column)
    End Function

    Default Property Item(ByVal Index As Integer) As Object Implements IDataRowRecord.Item
        Get
            Return Values(Index)
        End Get
        Set(ByVal value As Object)
            Values(Index) = value
        End Set
    End Property

    Default Property Item(ByVal Column As String) As Object Implements IDataRowRecord.Item
        Get
            Return Item(GetColumnIndex(Column))
        End Get
        Set(ByVal value As Object)
            Item(GetColumnIndex(Column)) = value
        End Set
    End Property


End Class
End Namespace
