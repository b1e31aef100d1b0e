' Opens the table from the database and releases the records of detached rows. The four open
' methods differ only in the statement they run and in whether rows are loaded; the FillSchema
' variants read only columns and keys. FreeRecord and GetTempRecord reach non-public DataTable and
' DataRow members through the reflected handles.
Namespace db
Partial Public Class TDataTable
    Public Function OpenTable(ByVal Table As String) As Integer
        TableName = Table
        Return Open("SELECT * FROM " & Table, False)
    End Function

    Public Function OpenQuery(ByVal Command As String) As Integer
        Return Open(Command, False)
    End Function

    Public Sub FillSchemaFromTable(ByVal Table As String)
        TableName = Table
        Open("SELECT * FROM " & Table, True)
    End Sub

    Public Sub FillSchemaFromQuery(ByVal Command As String)
        Open(Command, True)
    End Sub

    Public ReadOnly Property Updater() As TDBUpdater
        Get
            If _Updater Is Nothing Then
                _Updater = New TDBUpdater
            End If
            Return _Updater
        End Get
    End Property

    ''' <summary>
    ''' Only detached rows are touched; their temporary record is handed back to the table.
    ''' </summary>
    Friend Sub DestroyDetachedRow(ByVal row As System.Data.DataRow)
        If row.RowState <> DataRowState.Detached Then
            Exit Sub
        End If
        Dim tempRecord As Integer = GetTempRecord(row)
        FreeRecord(tempRecord)
    End Sub

    Public Sub RemoveIndexes()
    End Sub

    Friend Sub FreeRecord(ByVal RecNo As Integer)
        AcquireWriterLock()
        Try
            Method_FreeRecord.Invoke(Me, New Object() {RecNo})
        Finally
            ReleaseWriterLock()
        End Try
    End Sub

    Friend Function GetTempRecord(ByVal Row As System.Data.DataRow) As Integer
        Return Field_tempRecord.GetValue(Row)
    End Function
End Class
End Namespace
