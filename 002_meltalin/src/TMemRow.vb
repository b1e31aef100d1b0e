''' <summary>
''' Holds one in-memory table row as three value arrays: original, the values as of the last
''' AcceptChanges; current, the committed values; and proposed, a pending edit or a detached row's
''' values. Each column assignment goes through SetColumnValue to check and convert the value. It
''' raises the owning table's column-changing and column-changed events and, unless an edit is
''' already open, wraps itself in BeginEdit and EndEdit. EndEdit raises the row-changing event,
''' makes proposed the new current array and marks the row Modified. AttachRow, AcceptChanges,
''' Delete and RejectChanges move the row between the DataRowState values, and HasVersion decides
''' which arrays may be read in each state.
''' </summary>
<Serializable()>
Public Class TMemRow
	Implements meltalin.db.IDataRowRecord, DataExpression.IFilterRow

	''' <summary>
	''' Owning table: its column count sizes every value array, and every row and column event is
	''' raised through it.
	''' </summary>
	Private _table As TMemTable

	''' <summary>
	''' Set by SetColumnValue whenever DBNull is stored in a column that disallows it, so that null
	''' checks can wait until CheckNullConstraints scans the row.
	''' </summary>
	Friend _nullConstraintViolation As Boolean

	''' <summary>
	''' Nothing until the first AcceptChanges; RejectChanges restores current from it.
	''' </summary>
	Private original() As Object
	''' <summary>
	''' Nothing when no edit is pending; while the row is detached it holds all of the row's values.
	''' </summary>
	Private proposed() As Object
	''' <summary>
	''' Nothing until AttachRow hands the proposed array over.
	''' </summary>
	Private current() As Object

	Private _rowState As DataRowState
	''' <summary>
	''' Only while this is true does SetColumnValue reject changed values for read-only columns;
	''' DetachRow clears it and CopyValuesToRow turns it off for a while.
	''' </summary>
	Friend _hasParentCollection As Boolean
	''' <summary>
	''' True between BeginEdit and EndEdit or CancelEdit; it makes Default-version reads return
	''' proposed values.
	''' </summary>
	Private editing As Boolean = False
	''' <summary>
	''' Set while the row-changing event runs so that EndEdit cannot be re-entered from a handler.
	''' </summary>
	Private _inChangingEvent As Boolean

	''' <summary>
	''' A new row starts Detached with every column DBNull; auto-increment columns are then filled
	''' through the indexer, so table column events fire and the detached EndEdit just closes the
	''' edit.
	''' </summary>
	Protected Friend Sub New(ByVal builder As TMemRowBuilder)
		_table = builder.Table
		proposed = New Object(_table.Columns.Count - 1) {}
		For i As Integer = 0 To _table.Columns.Count - 1
			proposed(i) = DBNull.Value
		Next
		RowError = String.Empty
		'detached state
		_rowState = DataRowState.Detached
		'init auto increment columns
		For Each column As TMemColumn In _table.Columns
			If column.AutoIncrement Then
				Me(column) = column.AutoIncrementValue()
			End If
		Next
	End Sub

	Public ReadOnly Property HasErrors() As Boolean
		Get
		End Get
	End Property

	Default Public Overloads Property Item(ByVal columnName As String) As Object Implements meltalin.db.IDataRowRecord.Item, DataExpression.IFilterRow.Item
		Get
			Return Me(columnName, DataRowVersion.Default)
		End Get
		Set(ByVal Value As Object)
			' An unknown name gives -1, which becomes IndexOutOfRangeException; storing is left to
			' the index setter.
			Dim idx As Integer = _table.Columns.IndexOf(columnName)
			If idx = -1 Then Throw New IndexOutOfRangeException
			Me(idx) = Value
		End Set
	End Property
	Default Public Overloads Property Item(ByVal column As TMemColumn) As Object
		Get
			Return Me(column, DataRowVersion.Default)
		End Get
		Set(ByVal value As Object)
			Dim idx As Integer = column.Ordinal
			' An ordinal of -1 is read as the column not being in this table.
			If idx = -1 Then Throw New ArgumentException("The column does not belong to this table.")
			Me(idx) = value
		End Set
	End Property

	Default Public Overloads Property Item(ByVal columnIndex As Integer) As Object Implements meltalin.db.IDataRowRecord.Item
		Get
			Return Me(columnIndex, DataRowVersion.Default)
		End Get
		Set(ByVal Value As Object)
			If columnIndex < 0 Or columnIndex > _table.Columns.Count Then
				Throw New IndexOutOfRangeException
			End If
			If Me.RowState = Data.DataRowState.Deleted Then
				Throw New DeletedRowInaccessibleException
			End If

			' Compares against the Default version with no conversion: setting Long 5 on an Int32
			' column holding 5 is not equal, so it goes on, while an equal value raises no event
			' and opens no edit.
			If Object.Equals(Value, Me(columnIndex)) Then Exit Property

			Dim column As TMemColumn = _table.Columns(columnIndex)

			_table.ChangingDataColumn(Me, column, Value)

			' Conversion runs after ChangingDataColumn, so handlers see the raw value while
			' ChangedDataColumn gets the converted one. It runs before BeginEdit, so a failed
			' conversion leaves no edit open.
			Dim ret As Object = SetColumnValue(Value, columnIndex)

			' Records whether the caller already has an edit open; if not, this one assignment
			' gets its own BeginEdit and EndEdit and commits at once.
			Dim beginEditMode As Boolean = editing

			If Not beginEditMode Then
				Me.BeginEdit()
			End If

			proposed(columnIndex) = ret

			' Handlers see the value only after it is stored in proposed.
			_table.ChangedDataColumn(Me, column, ret)

			If Not beginEditMode Then
				Me.EndEdit()
			End If
		End Set
	End Property

	Default Public Overloads ReadOnly Property Item(ByVal columnName As String, ByVal version As DataRowVersion) As Object
		Get
			Dim idx As Integer = _table.Columns.IndexOf(columnName)
			If idx = -1 Then Throw New IndexOutOfRangeException
			Return Me(idx, version)
		End Get
	End Property
	Default Public Overloads ReadOnly Property Item(ByVal column As TMemColumn, ByVal version As DataRowVersion) As Object
		Get
			Dim idx As Integer = column.Ordinal
			If idx = -1 Then Throw New ArgumentException("The column does not belong to this table.")
			Return Me(idx, version)
		End Get
	End Property
	Default Public Overloads ReadOnly Property Item(ByVal columnIndex As Integer, ByVal version As DataRowVersion) As Object
		Get
			If columnIndex < 0 Or columnIndex > _table.Columns.Count Then
				Throw New IndexOutOfRangeException
			End If
			' A deleted row keeps its values readable only through the Original version.
			If Me.RowState = Data.DataRowState.Deleted And version <> DataRowVersion.Original Then
				Throw New DeletedRowInaccessibleException("Deleted row information cannot be accessed through the row.")
			End If
			If Not Me.HasVersion(version) Then
				Throw New VersionNotFoundException("There is no " & version.ToString & " data to access.")
			End If

			' Default means proposed while an edit is open or the row is detached, else current:
			' after BeginEdit and an assignment, reads return the new value until EndEdit or
			' CancelEdit.
			Select Case version
				Case DataRowVersion.Default
					If editing Or RowState = DataRowState.Detached Then
						Return proposed(columnIndex)
					Else
						Return current(columnIndex)
					End If
				Case DataRowVersion.Proposed
					Return proposed(columnIndex)
				Case DataRowVersion.Current
					Return current(columnIndex)
				Case DataRowVersion.Original
					Return original(columnIndex)
				Case Else
					Throw New ArgumentException
			End Select
		End Get
	End Property

	Public Property ItemArray() As Object()
		Get
			If RowState = DataRowState.Detached Then Throw New RowNotInTableException("This row has been removed from a table and does not have any data.  BeginEdit() will allow creation of new data in this row.")
			If RowState = DataRowState.Deleted Then Throw New DeletedRowInaccessibleException("Deleted row information cannot be accessed through the row.")
			' Returns the current array itself, so writing into the returned array changes the row
			' with no events.
			Return current
		End Get
		Set(ByVal value As Object())
			' Shorter arrays are padded: with three columns and a one-item array, columns 1 and 2
			' get Nothing, which SetColumnValue turns into a default value, the kept
			' auto-increment value or DBNull.
			If value.Length > _table.Columns.Count Then Throw New ArgumentException
			If RowState = DataRowState.Deleted Then Throw New DeletedRowInaccessibleException

			Dim v As Object()
			v = New Object(_table.Columns.Count - 1) {}
			Dim curVal As Object = Nothing
			For i As Integer = 0 To _table.Columns.Count - 1
				If i < value.Length Then
					curVal = value(i)
				Else
					curVal = Nothing
				End If
				' Every value is converted before the edit opens, so a failing conversion leaves
				' the row's values unchanged.
				v(i) = SetColumnValue(curVal, i)
			Next
			Dim wasEditing As Boolean = editing
			If Not wasEditing Then Me.BeginEdit()
			' The whole proposed array is replaced at once, and no column events are raised for
			' it.
			proposed = v
			If Not wasEditing Then Me.EndEdit()
		End Set
	End Property

	''' <summary>
	''' Works out the value to store for a column without storing it. Nothing falls back to the
	''' column default, then to the current auto-increment value, then to DBNull. Other values are
	''' converted to the column's type.
	''' </summary>
	Private Function SetColumnValue(ByVal v As Object, ByVal index As Integer) As Object
		Dim value As Object = Nothing
		Dim column As TMemColumn = _table.Columns(index)
		' Read-only columns accept a value equal to the Default version, so rewriting the same
		' value does not throw.
		If _hasParentCollection AndAlso column.ReadOnly AndAlso Not Object.Equals(v, Me(index)) Then
			Throw New ReadOnlyException
		End If

		If v Is Nothing Then

			' Reference comparison: a column whose default is DBNull.Value moves on to the
			' auto-increment and null cases.
			If column.DefaultValue IsNot DBNull.Value Then
				value = column.DefaultValue
			ElseIf column.AutoIncrement Then
				' An auto-increment column keeps the value the row already has rather than
				' becoming DBNull.
				value = Me(index)
			Else
				If column.AllowDBNull = False Then
					_nullConstraintViolation = True
				End If
				value = DBNull.Value
			End If
		ElseIf v Is DBNull.Value Then
			If column.AllowDBNull = False Then
				_nullConstraintViolation = True
			End If
			value = DBNull.Value
		Else
			Dim [vType] As Type = v.GetType()
			Dim columnDataType As Type = column.DataType
			' Types are compared by identity; a value already of the column's type is stored as
			' is.
			If columnDataType IsNot [vType] Then
				' We need to convert value to column's dataType
				Select Case (Type.GetTypeCode(columnDataType))
					Case TypeCode.Boolean
						v = CBool(v)
					Case TypeCode.Char
						v = CChar(v)
					Case TypeCode.SByte
						v = Convert.ToSByte(v)
					Case TypeCode.Byte
						v = CByte(v)
					Case TypeCode.Int16
						v = CShort(v)
					Case TypeCode.UInt16
						v = Convert.ToUInt16(v)
					Case TypeCode.Int32
						v = CInt(v)
					Case TypeCode.UInt32
						v = Convert.ToUInt32(v)
					Case TypeCode.Int64
						v = CLng(v)
					Case TypeCode.UInt64
						v = Convert.ToUInt64(v)
					Case TypeCode.Single
						v = Convert.ToSingle(v)
					Case TypeCode.Double
						v = CDbl(v)
					Case TypeCode.Decimal
						v = CDec(v)
					Case TypeCode.DateTime
						v = CDate(v)
					Case TypeCode.String
						v = CStr(v)
					Case Else
						' Other types are matched by full name: Object and array-typed columns
						' take the value unconverted, and any other type throws.
						Dim typeName As String = columnDataType.ToString()
						If typeName = "System.TimeSpan" Then
							v = CType(v, TimeSpan)
						ElseIf typeName = "System.Type" Then
							v = CType(v, System.Type)
						ElseIf typeName = "System.Object" Then
							' Do nothing in this case
						ElseIf Not columnDataType.IsArray Then
							Throw New InvalidCastException("Type not supported.")
						End If
				End Select
				[vType] = v.GetType()
			End If
			value = v
			If (column.AutoIncrement = True) Then
				' An explicit value for an auto-increment column must convert to Int64, or
				' Convert.ToInt64 throws before anything is stored.
				Dim newValue As Int64 = Convert.ToInt64(v)
				column.UpdateAutoIncrementValue(newValue)
			End If
		End If
		' Set on every path that does not throw, including the null and DBNull ones.
		column.DataHasBeenSet = True
		Return value
	End Function

	Public Property RowError() As String
		Get
		End Get
		Set(ByVal value As String)
		End Set
	End Property

	Public ReadOnly Property RowState() As System.Data.DataRowState
		Get
			Return _rowState
		End Get
	End Property

	''' <summary>
	''' The proposed array becomes current as the same array, and original stays Nothing until
	''' AcceptChanges.
	''' </summary>
	Friend Sub AttachRow()
		current = proposed
		proposed = Nothing
		_rowState = DataRowState.Added
	End Sub

	Friend Sub DetachRow()
		' Current and original are kept, but a detached row with no proposed array has no Default
		' version, so indexer reads throw VersionNotFoundException.
		proposed = Nothing
		_hasParentCollection = False
		_rowState = DataRowState.Detached
	End Sub

	Private ReadOnly Property FilterCaseSensitive() As Boolean Implements DataExpression.IFilterRow.CaseSensitive
		Get
			Return _table.CaseSensitive
		End Get
	End Property

	''' <summary>
	''' The rows an aggregate in a filter runs over: the table's current rows.
	''' </summary>
	Private ReadOnly Property FilterRows() As IList Implements DataExpression.IFilterRow.Rows
		Get
			' Calls the table's Select with no arguments.
			Return _table.Select()
		End Get
	End Property

	Public ReadOnly Property Table() As TMemTable
		Get
			Return _table
		End Get
	End Property

	Friend Property XmlRowID() As Integer
		Get
		End Get
		Set(ByVal Value As Integer)
		End Set
	End Property

	Public Sub AcceptChanges()
		' Commits any open edit first, raising the row events, so original gets the committed
		' values.
		EndEdit()
		Dim r As DataRowState = Me.RowState
		Select Case r
			Case Data.DataRowState.Added
				_rowState = DataRowState.Unchanged
			Case DataRowState.Modified
				_rowState = DataRowState.Unchanged
			Case Data.DataRowState.Deleted
				' An accepted delete takes the row out of the collection and leaves it Detached.
				_table.Rows.RemoveInternal(Me)
				DetachRow()
			Case Data.DataRowState.Detached
				Throw New RowNotInTableException("Cannot perform this operation on a row not in the table.")
			Case DataRowState.Unchanged
				Exit Select
		End Select
		If original Is Nothing Then
			original = New Object(_table.Columns.Count - 1) {}
		End If
		' Copies rather than shares the array, so original keeps its values when current is
		' replaced or written.
		Array.Copy(current, original, _table.Columns.Count)
	End Sub

	Public Sub BeginEdit()
		If Me.RowState = Data.DataRowState.Deleted Then Throw New DeletedRowInaccessibleException
		' A nested BeginEdit or a detached row keeps its proposed array; otherwise current is
		' copied, and current must exist.
		If Not Me.HasVersion(DataRowVersion.Proposed) Then
			proposed = New Object(_table.Columns.Count - 1) {}
			Array.Copy(current, proposed, current.Length)
		End If
		editing = True
	End Sub

	Public Sub CancelEdit()
		' Current is untouched; for a detached row this throws away its only values.
		editing = False

		If Me.HasVersion(DataRowVersion.Proposed) Then
			proposed = Nothing
		End If
	End Sub

	Public Sub ClearErrors()
		Me.RowError = String.Empty
	End Sub

	Public Sub Delete() Implements meltalin.db.IDataRowRecord.Delete
		' The deleting event fires before any state change, so a handler that throws stops the
		' delete.
		_table.DeletingDataRow(Me, DataRowAction.Delete)

		Dim rowstat As DataRowState = Me.RowState

		Select Case rowstat
			Case Data.DataRowState.Added
				' A row that was only Added is removed from the collection, not marked Deleted.
				Me.Table.Rows.RemoveInternal(Me)
			Case Data.DataRowState.Deleted
			Case Else
				' Unchanged and Modified rows become Deleted and keep their values for
				' Original-version reads.
				_rowState = DataRowState.Deleted
		End Select

		_table.DeletedDataRow(Me, DataRowAction.Delete)
	End Sub

	Public Sub EndEdit()
		If _inChangingEvent Then Throw New InRowChangingEventException("Cannot call EndEdit inside an OnRowChanging event.")

		' A detached row only closes the edit: its values stay in proposed and no row events fire.
		If Me.RowState = DataRowState.Detached Then
			editing = False
			Return
		End If
		If Me.HasVersion(DataRowVersion.Proposed) Then

			' If a handler throws, the exception propagates with the edit still open and the flag
			' reset by Finally.
			_inChangingEvent = True
			Try
				_table.ChangingDataRow(Me, DataRowAction.Change)
			Finally
				_inChangingEvent = False
			End Try

			' Added rows stay Added; only Unchanged rows become Modified.
			If Me.RowState = Data.DataRowState.Unchanged Then
				_rowState = DataRowState.Modified
			End If

			'switch data arrays
			Dim hold As Object() = current
			current = proposed
			proposed = Nothing
			editing = False

			_table.ChangedDataRow(Me, DataRowAction.Change, hold)
		End If
	End Sub

	Public Function GetColumnError(ByVal column As TMemColumn) As String
		Return GetColumnError(column.Ordinal)
	End Function
	Public Function GetColumnError(ByVal columnIndex As Integer) As String
	End Function
	Public Function GetColumnError(ByVal columnName As String) As String
		Return GetColumnError(_table.Columns.IndexOf(columnName))
	End Function
	Public Function GetColumnsInError() As DataColumn()
	End Function

	''' <summary>
	''' Says which arrays a read may use in each state: Deleted rows offer only Original, Detached
	''' rows only Proposed and Default, and both need their array to be present.
	''' </summary>
	Public Function HasVersion(ByVal version As DataRowVersion) As Boolean
		Select Case version
			Case DataRowVersion.Default
				If Me.RowState = Data.DataRowState.Deleted Then
					Return False
				ElseIf Me.RowState = Data.DataRowState.Detached Then
					Return (proposed IsNot Nothing)
				Else
					Return True
				End If
			Case DataRowVersion.Proposed
				If Me.RowState = Data.DataRowState.Deleted Then
					Return False
				Else
					Return (proposed IsNot Nothing)
				End If
			Case DataRowVersion.Current
				If Me.RowState = Data.DataRowState.Deleted Or Me.RowState = Data.DataRowState.Detached Then
					Return False
				Else
					Return (current IsNot Nothing)
				End If
			Case DataRowVersion.Original
				If Me.RowState = Data.DataRowState.Detached Then
					Return False
				Else
					Return (original IsNot Nothing)
				End If
			Case Else
				Return False
		End Select
	End Function

	''' <summary>
	''' Goes through the Default-version indexer, so it throws for a deleted row and counts Nothing
	''' and DBNull as null.
	''' </summary>
	Public Function IsNull(ByVal column As TMemColumn) As Boolean
		Dim o As Object = Me(column)
		Return o Is Nothing Or o Is DBNull.Value
	End Function
	Public Function IsNull(ByVal columnIndex As Integer) As Boolean
		Dim o As Object = Me(columnIndex)
		Return o Is Nothing Or o Is DBNull.Value
	End Function
	Public Function IsNull(ByVal columnName As String) As Boolean
		Dim o As Object = Me(columnName)
		Return o Is Nothing Or o Is DBNull.Value
	End Function
	Public Function IsNull(ByVal column As TMemColumn, ByVal version As Data.DataRowVersion) As Boolean
		Dim o As Object = Me(column, version)
		Return o Is Nothing Or o Is DBNull.Value
	End Function

	Public Sub RejectChanges()
		If Me.RowState = Data.DataRowState.Detached Then Throw New RowNotInTableException("This row has been removed from a table and does not have any data.  BeginEdit() will allow creation of new data in this row.")
		If original IsNot Nothing Then
			Dim hold As Object() = New Object(_table.Columns.Count - 1) {}
			' Keeps a copy of the discarded values for the Rollback event before current is
			' overwritten in place.
			Array.Copy(current, hold, _table.Columns.Count)

			Array.Copy(original, current, _table.Columns.Count)
			_table.ChangedDataRow(Me, DataRowAction.Rollback, hold)
			' An open edit is dropped as well as the committed changes.
			Me.CancelEdit()
			Select Case RowState
				Case Data.DataRowState.Added
					_table.Rows.RemoveInternal(Me)
				Case Data.DataRowState.Deleted
					_rowState = DataRowState.Unchanged
				Case Data.DataRowState.Modified
					_rowState = DataRowState.Unchanged
			End Select
		Else
			' With no original, the row was never accepted, so rejecting an Added row takes it out
			' of the collection.
			If (RowState And DataRowState.Added) > 0 Then
				_table.Rows.RemoveInternal(Me)
			End If
		End If
	End Sub

	Public Sub SetColumnError(ByVal column As TMemColumn, ByVal [error] As String)
		Me.SetColumnError(column.Ordinal, [error])
	End Sub
	Public Sub SetColumnError(ByVal columnIndex As Integer, ByVal [error] As String)
	End Sub
	Public Sub SetColumnError(ByVal columnName As String, ByVal [error] As String)
		Me.SetColumnError(_table.Columns.IndexOf(columnName), [error])
	End Sub

	Protected Sub SetNull(ByVal column As TMemColumn)
		Me(column) = DBNull.Value
	End Sub

	''' <summary>
	''' Copies values by column name into another row, converting through the target's
	''' SetColumnValue and skipping columns the target lacks. Each version the source has is copied,
	''' and the target then takes the source's state.
	''' </summary>
	Friend Sub CopyValuesToRow(ByVal row As TMemRow)
		If row Is Nothing Then Throw New ArgumentNullException("row")
		If row Is Me Then Throw New ArgumentException("'row' is the same as this object")

		' Copying is no edit of the target row, so its read-only columns take the values as well.
		Dim hasParentCollection As Boolean = row._hasParentCollection
		row._hasParentCollection = False
		Dim columnsPrototype As TMemColumnCollection = Table.Columns
		Dim i As Integer
		For i = 0 To columnsPrototype.Count - 1
			Dim columnName As String = columnsPrototype(i).ColumnName

			Dim findIndex As Integer = row.Table.Columns.IndexOf(columnName)
			If findIndex <> -1 Then
				' Original version
				If HasVersion(DataRowVersion.Original) Then
					If row.original Is Nothing Then
						row.original = New Object(row.Table.Columns.Count - 1) {}
					End If
					row.original(findIndex) = row.SetColumnValue(original(i), findIndex)
				End If

				' Current version
				If HasVersion(DataRowVersion.Current) Then
					If row.current Is Nothing Then
						row.current = New Object(row.Table.Columns.Count - 1) {}
					End If
					row.current(findIndex) = row.SetColumnValue(current(i), findIndex)
				End If

				' Proposed version
				If HasVersion(DataRowVersion.Proposed) Then
					If row.proposed Is Nothing Then
						row.proposed = New Object(row.Table.Columns.Count - 1) {}
					End If
					row.proposed(findIndex) = row.SetColumnValue(proposed(i), findIndex)
				End If

				' Default version, when there are current values to take it from (a deleted or detached
				' source leaves a new row without them)
				If row.current IsNot Nothing Then row(findIndex) = row.current(findIndex)
			End If
		Next
		' Restored once every column has been copied.
		row._hasParentCollection = hasParentCollection
		row._rowState = RowState
	End Sub

	Friend Function IsRowChanged(ByVal state As DataRowState) As Boolean
		' Bit test against a mask: passing Added Or Modified returns True for a row in either
		' state.
		If ((Me.RowState And state) <> 0) Then
			Return True
		End If
		Return False
	End Function

	Friend Sub CheckNullConstraints()
		' Scans only when a null was stored since the last check; it throws at the first
		' disallowed DBNull and leaves the flag set so the next check scans again.
		If (_nullConstraintViolation = True) Then
			For i As Integer = 0 To _table.Columns.Count - 1
				If (Me.Item(i) Is DBNull.Value And Not _table.Columns(i).AllowDBNull) Then
					Throw New NoNullAllowedException()
				End If
			Next
			_nullConstraintViolation = False
		End If
	End Sub

	Public Function GetColumnIndex(ByVal Column As String) As Integer Implements meltalin.db.IDataRowRecord.GetColumnIndex
		' The column is looked up by name through the collection indexer.
		Return Table.Columns(Column).Ordinal
	End Function

	Public Sub Update() Implements meltalin.db.IDataRowRecord.Update

	End Sub
End Class
