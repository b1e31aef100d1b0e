' Wraps the columns of a TDataSet as field objects, so values and column metadata can be read by
' position or by name. TFields.init rebuilds the list with one TField per DataTable column in
' ordinal order. Name lookups turn a column name into that ordinal, so the list must be rebuilt
' whenever the columns change. Each TField keeps only its ordinal and dataset and reads everything
' live: type, name and auto-increment from the DataTable, provider type and size from QuerySchema,
' and the current row's value through DataSet.Item.
Namespace db.Backward

Public Class TFields
    Inherits TArray

    Public Function GetFieldNames() As TStringList
        Dim RetVal As New TStringList
        For i As Integer = 0 To Count - 1
            RetVal.Add(Me(i).FieldName)
        Next
        Return RetVal
    End Function

    Default Public Overloads Property Item(ByVal Index As Integer) As TField
        Get
            Return DirectCast(MyBase.Item(Index), TField)
        End Get
        Set(ByVal value As TField)
            MyBase.Item(Index) = DirectCast(value, TField)
        End Set
    End Property

    Default Public Overloads Property Item(ByVal FieldName As String) As TField
        Get
            Return FieldByName(FieldName)
        End Get
        Set(ByVal value As TField)
            ' Replaces the entry at the named column's ordinal; like FieldByName, it needs the
            ' name to exist in the DataTable.
            Me(Me.FieldByName(FieldName).Index) = value
        End Set
    End Property

    Public Overloads Function Add(ByRef value As TField) As Integer
        Return MyBase.Add(DirectCast(value, Object))
    End Function

    Public Overloads Sub Insert(ByVal Index As Integer, ByRef value As TField)
        MyBase.Insert(Index, DirectCast(value, Object))
    End Sub

    Public Overloads Function IndexOf(ByRef value As TField) As Integer
        IndexOf = MyBase.IndexOf(DirectCast(value, Object))
    End Function

    Public Function FieldByName(ByVal FieldName As String) As TField
        ' DataTable.Columns(name) returns Nothing for an unknown name, so reading Ordinal then
        ' fails; the list index equals the column ordinal only because init adds fields in column
        ' order.
        Return Me(DataSet.DataTable.Columns(FieldName).Ordinal)
    End Function

    Public Sub init()
        ' Clearing first means a second init after a new table is loaded does not append a second
        ' set of fields.
        Clear()
        Dim F As TField
        For i As Integer = 0 To DataSet.DataTable.Columns.Count - 1
            F = New TField(i, DataSet)
            Me.Add(F)
        Next
    End Sub

    Public ReadOnly Property DataSet() As TDataSet
        Get
            Return _DataSet
        End Get
    End Property

    Public Sub New(ByRef DataSet As TDataSet)
        _DataSet = DataSet
    End Sub

    Public _DataSet As TDataSet
End Class

Public Class TField

    Private _Index As Integer
    Private _DataSet As TDataSet

    Public Sub New(ByVal Index As Integer, ByVal DataSet As TDataSet)
        _Index = Index
        _DataSet = DataSet
    End Sub

    Public ReadOnly Property OleDbType_() As System.Data.OleDb.OleDbType
        Get
            ' Reads the schema row at the field's ordinal, so QuerySchema rows must come in the
            ' same order as the DataTable columns.
            Return DataSet.QuerySchema.Rows(Index).Item("ProviderType")
        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return _Index
        End Get
    End Property

    Public ReadOnly Property DataSet() As TDataSet
        Get
            Return _DataSet
        End Get
    End Property

    Public ReadOnly Property Size() As Integer
        Get
            Return DataSet.QuerySchema.Rows(Index).Item("ColumnSize")
        End Get
    End Property

    Public ReadOnly Property VarType() As Type
        Get
            Return DataSet.DataTable.Columns(Index).DataType
        End Get
    End Property


    Public ReadOnly Property AutoIncrement() As Boolean
        Get
            Return DataSet.DataTable.Columns(Index).AutoIncrement
        End Get
    End Property

    Public ReadOnly Property FieldName() As String
        Get
            Return DataSet.DataTable.Columns(Index).ColumnName
        End Get
    End Property

    Public ReadOnly Property isNull() As Boolean
        Get
            ' Only DBNull counts as an SQL NULL in the current row; a value of Nothing is not
            ' reported as null here.
            If DataSet.Item(Index) Is DBNull.Value Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property isKey() As Boolean
        Get
            Dim i As Integer
            ' Compares by column name against each primary key field, so the result follows
            ' PrimaryKeyCount and PrimaryKey of the dataset at the time of the call.
            For i = 0 To DataSet.PrimaryKeyCount - 1
                If DataSet.PrimaryKey(i).FieldName = FieldName Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Public Property Value() As Object
        Get
            Return DataSet.Item(Index)
        End Get
        Set(ByVal value As Object)
        End Set

    End Property

    Public Property asString() As String
        Get
            ' Converted implicitly; a DBNull value makes the conversion throw, so check isNull
            ' first.
            Return Value
        End Get
        Set(ByVal value As String)
            Me.Value = value
        End Set
    End Property

    Public Property asInteger() As Integer
        Get
            Return Value
        End Get
        Set(ByVal value As Integer)
            Me.Value = value
        End Set
    End Property

    Public Property asDateTime() As DateTime
        Get
            ' Tries the implicit conversion first; if that throws, the value is read as an OLE
            ' Automation date number, whose whole part counts days and whose fraction is the time
            ' of day, e.g. 1.5 is noon of day one.
            Try
                Return Value
            Catch ex As Exception
                Return DateTime.FromOADate(Me.Value)
            End Try
        End Get
        Set(ByVal value As DateTime)
            Me.Value = value
        End Set
    End Property

    Public Property asBinary() As Byte()
        Get
            ' CType throws when the value is not a byte array, DBNull included.
            Return CType(Value, Byte())
        End Get
        Set(ByVal value As Byte())
            Me.Value = value
        End Set
    End Property

End Class

End Namespace
