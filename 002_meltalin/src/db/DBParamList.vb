' Keeps SQL parameters in a keyed list built on TSortedList, and passes every key through
' ConvertKey according to KeyCase before it is stored or looked up. Items are created or updated
' by Add and read by key or by index. The list can be filled from a DataRow, an IDataRow or a
' TMemRow, turned into strings via ToDBValue, or cloned. KeyCase should be set before adding,
' because keys already stored are not re-cased when it changes.
Option Explicit On
Option Strict On

Namespace db
	''' <summary>
	''' Hash/List von Paramter die per SQL übertragen werden
	''' </summary>
	Public Class TDBParamList
		Inherits TSortedList
		''' <summary>
		''' Gibt an, wie mit Keys verfahren wird
		''' </summary>
		Public Enum EKeyCase
			ToUpper ' immer TO_UPPER
			ToLower ' immer lcase
			Normal ' So belassen wie bekommen
		End Enum

		''' <summary>
		''' Gibt an, wie mit Keys verfahren wird
		''' </summary>
		Public KeyCase As EKeyCase = TDBParamList.EKeyCase.Normal

		''' <summary>
		''' Works as an upsert. If the normalized key exists, Value and VarType of the existing item
		''' are overwritten in place, so its IsParam keeps the value it got at construction. For
		''' example, with ToUpper, adding "id" and then "ID" leaves one entry "ID".
		''' </summary>
		Public Shadows Sub Add(ByVal ParamKey As String, ByVal Value As Object, ByVal SQLVarType As ESQLVarType)
			Dim Ky As String = ConvertKey(ParamKey)
			If MyBase.ContainsKey(Ky) = True Then
				With Item(Ky)
					.Value = Value
					.VarType = SQLVarType
				End With
			Else
				MyBase.Add(Ky, New TDBParamListItem(Ky, Value, SQLVarType))
			End If
		End Sub

		''' <summary>
		''' Used by Clone. It rewrites the item's own Key to the normalized form and replaces any
		''' item already under that key instead of updating it.
		''' </summary>
		Private Shadows Sub Add(ByVal Itm As TDBParamListItem)
			Itm.Key = ConvertKey(Itm.Key)
			If MyBase.ContainsKey(Itm.Key) = True Then
				MyBase.Item(Itm.Key) = Itm
			Else
				MyBase.Add(Itm.Key, Itm)
			End If
		End Sub


		''' <summary>
		''' Case Else is reached only when KeyCase holds an integer outside the enum.
		''' </summary>
		Private Function ConvertKey(ByVal ParamKey As String) As String
			Select Case KeyCase
				Case TDBParamList.EKeyCase.Normal
					Return ParamKey
				Case TDBParamList.EKeyCase.ToUpper
					Return UCase(ParamKey)
				Case TDBParamList.EKeyCase.ToLower
					Return LCase(ParamKey)
				Case Else
					Throw New Exception("Ungültige EKeyCase")
			End Select
		End Function


		''' <summary>
		''' Lookup normalizes the key too, so with ToLower, Item("NAME") finds the entry stored as
		''' "name".
		''' </summary>
		Default Public Shadows ReadOnly Property Item(ByVal ParamKey As String) As TDBParamListItem
			Get
				Return CType(MyBase.Item(ConvertKey(ParamKey)), TDBParamListItem)
			End Get
		End Property


		Public Shadows Function ItemByIndex(ByVal Index As Integer) As TDBParamListItem
			Return CType(MyBase.ItemByIndex(Index), TDBParamListItem)
		End Function

		''' <summary>
		''' Fügt eine unveränderliche Datenzeile hinzu.
		''' Löschmarker werden ignoriert
		''' </summary>
		Public Sub FillFromDataRow(ByVal Row As DataRow, Optional ByVal ExcludePrimaryKeys As Boolean = True, Optional ByVal CopyDBNull As Boolean = False)
			' Clearing first means the list afterwards holds only this row's columns.
			Clear()
			Dim Tbl As DataTable = Row.Table
			For Each Clm As DataColumn In Tbl.Columns
				' Unless CopyDBNull is True, a column whose value is Nothing or DBNull is left out
				' entirely rather than added as null.
				If CopyDBNull = True OrElse (IsNothing(Row.Item(Clm.ColumnName)) = False AndAlso IsDBNull(Row.Item(Clm.ColumnName)) = False) Then
					Add(Clm.ColumnName, Row.Item(Clm.ColumnName), DataTypeToSQLVarType(Clm.DataType))
				End If
			Next
			' Primary key columns are removed after filling, and their names go through ConvertKey
			' so they match the stored keys.
			If ExcludePrimaryKeys = True Then
				For Each Col As DataColumn In Tbl.PrimaryKey
					Remove(ConvertKey(Col.ColumnName))
				Next
			End If
		End Sub

		Public Sub FillFromDataRow(ByVal Row As IDataRow, Optional ByVal ExcludePrimaryKeys As Boolean = True, Optional ByVal CopyDBNull As Boolean = False)
			Clear()
			Dim Tbl As DataTable = Row.Table
			Dim r As IDataRowRecord = Row
			For Each Clm As DataColumn In Tbl.Columns
				If CopyDBNull = True OrElse (IsNothing(r.Item(Clm.ColumnName)) = False AndAlso IsDBNull(r.Item(Clm.ColumnName)) = False) Then
					Add(Clm.ColumnName, r.Item(Clm.ColumnName), DataTypeToSQLVarType(Clm.DataType))
				End If
			Next
			If ExcludePrimaryKeys = True Then
				For Each Col As DataColumn In Tbl.PrimaryKey
					MyBase.Remove(ConvertKey(Col.ColumnName))
				Next
			End If
		End Sub

		''' <summary>
		''' Fügt eine unveränderliche Datenzeile hinzu.
		''' Löschmarker werden ignoriert
		''' </summary>
		Public Sub FillFromDataRow(ByVal Row As TMemRow, Optional ByVal ExcludePrimaryKeys As Boolean = True, Optional ByVal CopyDBNull As Boolean = False)
			Clear()
			' Columns and primary keys come from the row's TMemTable, with the same null and key
			' exclusion rules as the DataRow overload.
			Dim Tbl As TMemTable = Row.Table
			For Each Clm As TMemColumn In Tbl.Columns
				If CopyDBNull = True OrElse (IsNothing(Row.Item(Clm.ColumnName)) = False AndAlso IsDBNull(Row.Item(Clm.ColumnName)) = False) Then
					Add(Clm.ColumnName, Row.Item(Clm.ColumnName), DataTypeToSQLVarType(Clm.DataType))
				End If
			Next
			If ExcludePrimaryKeys = True Then
				For Each Col As TMemColumn In Tbl.PrimaryKey
					MyBase.Remove(ConvertKey(Col.ColumnName))
				Next
			End If
		End Sub

		''' <summary>
		''' Builds the string list in index order, rendering each value with ToDBValue from its
		''' VarType and passing PrepareForUnicode through.
		''' </summary>
		Public Function ConvertToSortedStringList(Optional ByVal PrepareForUnicode As Boolean = True) As TSortedStringList
			Dim Lst As New TSortedStringList
			With Me
				For I As Integer = 0 To .Count - 1
					With .ItemByIndex(I)
						Lst.Add(.Key, ToDBValue(.Value, .VarType, PrepareForUnicode))
					End With
				Next
			End With
			Return Lst
		End Function

		''' <summary>
		''' Each item is copied through its own Clone, so the two lists share no item objects,
		''' though the Value objects are reused.
		''' </summary>
		Public Function Clone() As TDBParamList
			Dim Lst As New TDBParamList
			With Me
				For I As Integer = 0 To .Count - 1
					Lst.Add(.ItemByIndex(I).Clone)
				Next
				' KeyCase is set only after the copies are added, so copied keys keep the case they
				' already had in this list.
				Lst.KeyCase = Me.KeyCase
			End With
			Return Lst
		End Function

	End Class

	Public Class TDBParamListItem
		Public Property Value As Object
		Public Property Key As String
		Public Property VarType As ESQLVarType
		''' <summary>
		''' Starts False, and the constructor sets it to True only for vtBinary.
		''' </summary>
		Public Property IsParam As Boolean = False
		Public PrimaryKey As Boolean = False
		Public AutoIncrement As Boolean = False

		Public Sub New(ByVal Key As String, ByVal Value As Object, ByVal VarType As ESQLVarType)
			Me.VarType = VarType
			Me.Key = Key
			Me.Value = Value
			If VarType = ESQLVarType.vtBinary Then
				IsParam = True
			End If
		End Sub

		Public Function Clone() As TDBParamListItem
			' Going through the constructor recomputes IsParam from VarType, while PrimaryKey and
			' AutoIncrement fall back to False.
			Dim Itm As New TDBParamListItem(Me._Key, Me._Value, Me._VarType)
			Return Itm
		End Function

		''' <summary>
		''' Copies only Key, Value and VarType via the backing fields, so the target's IsParam,
		''' PrimaryKey and AutoIncrement stay unchanged.
		''' </summary>
		Public Sub CopyTo(ByVal Item As TDBParamListItem)
			Item._Key = _Key
			Item._Value = _Value
			Item._VarType = _VarType
		End Sub
	End Class
End Namespace
