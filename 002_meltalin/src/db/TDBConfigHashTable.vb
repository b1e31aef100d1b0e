' Exposes a two-column TDataTable as a string-to-string dictionary through IDictionary, with each
' key held in one row of the key column and its text in the value column. The table-only
' constructor finds rows by primary key with Table.Find, while the constructor taking column names
' scans Rows for the first non-deleted row with a matching key. Every keyed read and write goes
' through GetRow, so Item and the typed as... accessors only change rows that already exist, and
' new keys need Add. Count, Keys, Values, CopyTo and the enumerator all work on a Table.Select()
' snapshot, which leaves deleted rows out.
Imports System.Data

Namespace db
    Partial Public Class TDBConfigHashTable
        Implements System.Collections.IDictionary
        Implements System.Collections.ICollection

        ''' <summary>
        ''' TDataTable in der die Einstellungen gespeichert sind
        ''' </summary>
        Public ReadOnly Property Table As TDataTable
        ''' <summary>
        ''' DataColumn in der die »Keys« der Einstellungen gespeichert sind
        ''' </summary>
        Public ReadOnly Property KeyColumn As DataColumn
        ''' <summary>
        ''' DataColumn in der die einzelnen Einstellungen gespeichert sind
        ''' </summary>
        Public ReadOnly Property ValueColumn As DataColumn

        ''' <summary>
        ''' In primary-key mode, a key that is already present makes Rows.Add throw a constraint
        ''' exception. In column-name mode duplicates are accepted, and GetRow then returns the
        ''' first non-deleted one in Rows order.
        ''' </summary>
        Public Sub Add(ByVal Key As String, ByVal Value As String)
            Dim r As DataRow = Table.NewRow
            r(KeyColumn) = Key
            r(ValueColumn) = Value
            Table.rows.Add(r)
        End Sub
        Private Sub Add(ByVal Key As Object, ByVal value As Object) Implements System.Collections.IDictionary.Add
            Add(CStr(Key), CStr(value))
        End Sub
        ''' <summary>
        ''' Removes all rows outright instead of marking them Deleted as Remove does.
        ''' </summary>
        Public Sub Clear() Implements System.Collections.IDictionary.Clear
            Table.Clear()
        End Sub
        ''' <summary>
        ''' Table.Select() with no filter returns only current rows, so rows marked Deleted by
        ''' Remove are not counted even though they stay in Table.Rows.
        ''' </summary>
        Public ReadOnly Property Count As Integer Implements System.Collections.ICollection.Count
            Get
                Return Table.Select().Length
            End Get
        End Property
        Public ReadOnly Property IsFixedSize As Boolean Implements System.Collections.IDictionary.IsFixedSize
            Get
                Return True
            End Get
        End Property
        Public ReadOnly Property IsReadOnly As Boolean Implements System.Collections.IDictionary.IsReadOnly
            Get
                Return Table.Rows.IsReadOnly
            End Get
        End Property
        Public ReadOnly Property SyncRoot As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return Table.Rows.SyncRoot
            End Get
        End Property

        ''' <summary>
        ''' A missing key is a silent no-op. Otherwise the row is marked Deleted, and a row added
        ''' since the last AcceptChanges is dropped from the table at once.
        ''' </summary>
        Public Sub Remove(ByVal Key As String)
            Dim r As DataRow = GetRow(Key, False)
            If r Is Nothing Then Exit Sub
            r.Delete()
        End Sub
        Private Sub Remove(ByVal Key As Object) Implements System.Collections.IDictionary.Remove
            Remove(CType(Key, String))
        End Sub

        ''' <summary>
        ''' Set to False only by the constructor that takes column names; it chooses between
        ''' Table.Find and a linear scan in GetRow.
        ''' </summary>
        Private HasPrimaryKey As Boolean = True
        ''' <summary>
        ''' Gibt die Row zum Key zurück
        ''' </summary>
        ''' <param name="Key">Key</param>
        ''' <param name="ShowExceptionIfNotExists">Wenn True (=Default): Wenn es keine Row gibt, die diesen Key verwendet, wird eine Exception erzeugt. Wenn False: Es wird Nothing geliefert.</param>
        Public Function GetRow(ByVal Key As String, Optional ByVal ShowExceptionIfNotExists As Boolean = True) As IDataRow
            ' GetRow returns this DataRow as IDataRow, so the table's rows must implement IDataRow
            ' (as DataRowWrapper does), or the conversion fails at run time.
            Dim r As DataRow
            If HasPrimaryKey Then
                r = Table.Find(Key)
            Else
                ' Deleted rows are skipped because reading their current value throws. The key
                ' comparison is late-bound between the stored Object and the String.
                For Each nr As DataRow In Table.Rows
                    If nr.RowState <> DataRowState.Deleted AndAlso nr(KeyColumn) = Key Then
                        r = nr
                        Exit For
                    End If
                Next
            End If
            If r Is Nothing Then
                If ShowExceptionIfNotExists Then
                    Throw New Exception("TDBConfigHashTabe.GetRow(" & Key & "): Es existiert keine Zeile in der DataTable, die diesen Key beinhaltet")
                Else
                    Return Nothing
                End If
            Else
                Return r
            End If
        End Function

        Public Property [asString](ByVal Key As String) As String
            Get
                Return Item(Key)
            End Get
            Set(ByVal Value As String)
                Item(Key) = Value
            End Set
        End Property
        ''' <summary>
        ''' Both accessors call GetRow with ShowExceptionIfNotExists True, so reading or writing an
        ''' unknown key throws. The getter converts the stored value with CStr.
        ''' </summary>
        Default Public Property Item(ByVal Key As String) As System.String
            Get
                Return CStr(GetRow(Key, True)(ValueColumn))
            End Get
            Set(ByVal value As String)
                ' Writing through the IDataRow indexer: with DataRowWrapper rows, this skips
                ' unchanged values and otherwise takes the table's writer lock.
                Dim dr As IDataRow = GetRow(Key, True)
                dr(ValueColumn) = value
            End Set
        End Property
        Private Property IDictionary_Item(ByVal Key As Object) As Object Implements System.Collections.IDictionary.Item
            Get
                Return Item(CStr(Key))
            End Get
            Set(ByVal value As Object)
                Item(CStr(Key)) = CStr(value)
            End Set
        End Property

        ''' <summary>
        ''' Requires exactly two columns and a single-column primary key; the primary key becomes
        ''' KeyColumn and the other column becomes ValueColumn.
        ''' </summary>
        Public Sub New(ByVal Table As TDataTable)
            _Table = Table
            If Not Table.Columns.Count = 2 Then Throw New Exception("TDBConfigHashTable.New(): Die DataTable muss genau zwei Spalten beihalten")
            If Not Table.PrimaryKey.Length = 1 Then Throw New Exception("TDBConfigHashTable.New(): Die DataTable muss genau einen PrimaryKey beihalten")
            _KeyColumn = Table.PrimaryKey(0)
            For Each c As DataColumn In Table.Columns
                If Not c Is _KeyColumn Then
                    _ValueColumn = c
                    Exit For
                End If
            Next
        End Sub
        ''' <summary>
        ''' Performs no checks. Unknown names leave KeyColumn or ValueColumn as Nothing, which fails
        ''' later on first use, and a primary key on the table is ignored in favour of the scan.
        ''' </summary>
        Public Sub New(ByVal Table As TDataTable, ByVal KeyColumn As String, ByVal ValueColumn As String)
            _Table = Table
            Me.HasPrimaryKey = False
            _KeyColumn = Table.Columns(KeyColumn)
            _ValueColumn = Table.Columns(ValueColumn)
        End Sub

        Public Function Contains(ByVal Key As String) As Boolean
            Return Not GetRow(Key, False) Is Nothing
        End Function

        Private Function Contains1(ByVal key As Object) As Boolean Implements System.Collections.IDictionary.Contains
            Return Contains(CType(key, String))
        End Function
        ''' <summary>
        ''' Produces a String array with one entry per current row in Table.Select() order, each
        ''' value converted to String on assignment. The array is a copy that does not follow later
        ''' changes; for an empty table its upper bound is -1, giving an empty array.
        ''' </summary>
        Public Function ColumnValues(ByVal Column As DataColumn) As Object()
            Dim Rows() As DataRow = Table.Select()
            Dim RList(Rows.Length - 1) As String
            For n As Integer = 0 To Rows.Length - 1
                RList(n) = Rows(n)(Column)
            Next n
            Return RList
        End Function

        Public ReadOnly Property Keys As System.Collections.ICollection Implements System.Collections.IDictionary.Keys
            Get
                Return ColumnValues(KeyColumn)
            End Get
        End Property
        Public ReadOnly Property Values As System.Collections.ICollection Implements System.Collections.IDictionary.Values
            Get
                Return ColumnValues(ValueColumn)
            End Get
        End Property

        ''' <summary>
        ''' Entry n goes to array(index + n), so the array needs at least index + Count slots, or
        ''' SetValue throws.
        ''' </summary>
        Public Sub CopyTo(ByVal array As System.Array, ByVal index As System.Int32) Implements System.Collections.ICollection.CopyTo
            Dim Rows() As DataRow = Table.Select()
            For n As Integer = 0 To Rows.Length - 1
                Dim r As DataRow = Rows(n)
                array.SetValue(New System.Collections.DictionaryEntry(r(KeyColumn), r(ValueColumn)), index + n)
            Next
        End Sub

        Partial Private Class TDBConfigHashTableEnumerator
            Implements System.Collections.IDictionaryEnumerator

            Private Table As DataTable
            Private en As System.Collections.IEnumerator
            Public KeyColumn As DataColumn
            Public ValueColumn As DataColumn
            Private _Entry As System.Collections.DictionaryEntry

            ''' <summary>
            ''' Casting en.Current fails before the first MoveNext or after the last one, as with
            ''' any array enumerator.
            ''' </summary>
            Private ReadOnly Property CurrentRow As DataRow
                Get
                    Return CType(en.Current, DataRow)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
                Return en.MoveNext
            End Function
            Public Sub Reset() Implements System.Collections.IEnumerator.Reset
                en.Reset()
            End Sub
            ''' <summary>
            ''' Builds a fresh DictionaryEntry from the current row's key and value on every call;
            ''' Current returns it boxed.
            ''' </summary>
            Public ReadOnly Property Entry As System.Collections.DictionaryEntry Implements System.Collections.IDictionaryEnumerator.Entry
                Get
                    Return New System.Collections.DictionaryEntry(Key, Value)
                End Get
            End Property
            Public ReadOnly Property Current As Object Implements System.Collections.IEnumerator.Current
                Get
                    Return Entry
                End Get
            End Property

            Public ReadOnly Property Key As Object Implements System.Collections.IDictionaryEnumerator.Key
                Get
                    Return CurrentRow(KeyColumn)
                End Get
            End Property
            Public ReadOnly Property Value As Object Implements System.Collections.IDictionaryEnumerator.value
                Get
                    Return CurrentRow(ValueColumn)
                End Get
            End Property

            ''' <summary>
            ''' Takes its Table.Select() snapshot here, so rows added or removed afterwards do not
            ''' show up during the enumeration, and Reset returns to the start of the same snapshot.
            ''' </summary>
            Public Sub New(ByVal Table As DataTable, ByVal KeyColumn As DataColumn, ByVal ValueColumn As DataColumn)
                Me.Table = Table
                Me.KeyColumn = KeyColumn
                Me.ValueColumn = ValueColumn
                en = Table.Select().GetEnumerator
            End Sub
        End Class

        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
        Public Overridable Function GetEnumerator() As System.Collections.IDictionaryEnumerator Implements System.Collections.IDictionary.GetEnumerator
            Return New TDBConfigHashTableEnumerator(Table, KeyColumn, ValueColumn)
        End Function

        Public ReadOnly Property IsSynchronized As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return Table.Rows.IsSynchronized
            End Get
        End Property

        Public Property [asInteger](ByVal Key As String) As Integer
            Get
                ' CInt converts the stored text; text that is not numeric throws.
                Return CInt(Item(Key))
            End Get
            Set(ByVal Value As Integer)
                Item(Key) = CStr(Value)
            End Set
        End Property
        Public Property [asBoolean](ByVal Key As String) As Boolean
            Get
                ' The flag is stored as the integer text produced by CVert.BoolToInt and read back
                ' through CVert.StrToInt and CVert.IntToBool.
                Return CVert.IntToBool(CVert.StrToInt(Item(Key)))
            End Get
            Set(ByVal Value As Boolean)
                Item(Key) = CStr(CVert.BoolToInt(Value))
            End Set
        End Property
        ''' <summary>
        ''' Bytes are kept as Base64 text in the value column.
        ''' </summary>
        Public Property [asBinary](ByVal Key As String) As Byte()
            Get
                Try
                    Return Convert.FromBase64String(Item(Key))
                Catch
                    Return CVert.StringToBuffer("")
                End Try
            End Get
            Set(ByVal Value As Byte())
                Item(Key) = Convert.ToBase64String(Value)
            End Set
        End Property
        Public Property [asDouble](ByVal Key As String) As Double
            Get
                ' The stored text always has "." as decimal separator, whatever the culture.
                Return Double.Parse(Item(Key), Globalization.CultureInfo.InvariantCulture)
            End Get
            Set(ByVal Value As Double)
                ' CStr formats with the current culture, so under a culture with a decimal comma
                ' 1234.5 becomes "1234,5", and the Replace turns it into "1234.5" for the
                ' invariant parse in the getter.
                Item(Key) = Replace(CStr(Value), ",", ".")
            End Set
        End Property
        ''' <summary>
        ''' Stored as an OLE Automation date in the double format above, with the time of day as the
        ''' fractional part, so noon adds 0.5 to the day's whole number.
        ''' </summary>
        Public Property [asDate](ByVal Key As String) As Date
            Get
                Return Date.FromOADate(asDouble(Key))
            End Get
            Set(ByVal Value As Date)
                asDouble(Key) = Value.ToOADate
            End Set
        End Property

    End Class
End Namespace
