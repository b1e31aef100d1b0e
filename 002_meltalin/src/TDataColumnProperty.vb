''' <summary>
''' Exposes one cell of a data row as an IProperty. The getter and setter cast the stored row to
''' meltalin.db.IDataRowRecord and index it by a column position fixed at construction. The String
''' constructor resolves the column name to that position once through GetColumnIndex, so later
''' reads and writes go by position only.
''' </summary>
Public Class TDataColumnProperty
    Implements IProperty

    Private _DataRow As meltalin.db.IDataRow
    Public ReadOnly Property DataRow As meltalin.db.IDataRow
        Get
            Return Me._DataRow
        End Get
    End Property

    Private _ColumnIndex As Integer
    Public ReadOnly Property ColumnIndex As Integer
        Get
            Return Me._ColumnIndex
        End Get
    End Property

    Public Property [Property] As Object Implements IProperty.Property
        Get
            Return CType(Me._DataRow, meltalin.db.IDataRowRecord)(Me._ColumnIndex)
        End Get

        Set(value As Object)
            CType(Me._DataRow, meltalin.db.IDataRowRecord)(Me._ColumnIndex) = value
        End Set
    End Property

    Public Sub New(ByVal Row As meltalin.db.IDataRowRecord, ByVal ColumnIndex As Integer)
        Me._DataRow = Row
        Me._ColumnIndex = ColumnIndex
    End Sub

    Public Sub New(ByVal Row As meltalin.db.IDataRowRecord, ByVal Column As String)
        Me._DataRow = Row
        Me._ColumnIndex = Row.GetColumnIndex(Column)
    End Sub
End Class
