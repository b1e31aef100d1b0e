''' <summary>
''' Presents a two-column TMemTable as an IDictionary of string keys to string values, reading and
''' writing the table's rows directly. Lookups go through GetRow, which uses Rows.Find on the
''' primary key when the one-argument constructor set it up. When explicit column names were given,
''' GetRow scans the key column instead. Count, Keys, Values, CopyTo and the enumerator all work
''' from Table.Select(), while the IDictionary members convert with CStr and forward to the typed
''' members. The asX properties store every type as text in the value column, converting at each
''' read and write.
''' </summary>
Public Class TMemConfigHashTable
    Implements System.Collections.IDictionary, ICollection


    Private HasPrimaryKey As Boolean = True
    Private _Table As TMemTable
    Public ReadOnly Property Table() As TMemTable
        Get
            Return Me._Table
        End Get
    End Property

    Private _KeyColumn As String
    Public ReadOnly Property KeyColumn() As String
        Get
            Return Me._KeyColumn
        End Get
    End Property

    Private _ValueColumn As String
    Public ReadOnly Property ValueColumn() As String
        Get
            Return Me._ValueColumn
        End Get
    End Property

    ''' <summary>
    ''' Add writes a new row without looking for an existing key, whereas setting Item requires the
    ''' key to exist already.
    ''' </summary>
    Public Sub Add(ByVal Key As String, ByVal Value As String)
        Dim Row As TMemRow = Table.NewRow
        Row.Item(Me.KeyColumn) = Key
        Row.Item(Me.ValueColumn) = Value
        Table.Rows.Add(Row)
    End Sub

    Private Sub Collections_IDictionary_Add(ByVal Key As Object, ByVal value As Object) Implements System.Collections.IDictionary.Add
        Me.Add(CStr(Key), CStr(value))
    End Sub

    Public Sub Clear() Implements System.Collections.IDictionary.Clear
        Me.Table.Clear()
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            ' Counts the rows Table.Select() returns rather than Rows.Count, so it matches what
            ' Keys, Values and enumeration see.
            Return Me.Table.Select().Length
        End Get
    End Property

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IDictionary.IsFixedSize
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IDictionary.IsReadOnly
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me.Table.Rows.SyncRoot
        End Get
    End Property

    Public Sub Remove(ByVal Key As String)
        ' A missing key is ignored here rather than raising, unlike Item.
        Dim row As TMemRow = GetRow(Key, False)
        If row Is Nothing Then Exit Sub
        row.Delete()
    End Sub

    Private Sub Collections_IDictionary_Remove(ByVal key As Object) Implements System.Collections.IDictionary.Remove
        Me.Remove(CStr(key))
    End Sub

    Public Function GetRow(ByVal Key As String, Optional ByVal ShowExceptionIfNotExists As Boolean = True) As TMemRow
        Dim row As TMemRow = Nothing
        ' With a primary key, Find matches Key against the key column. Without one, each row's key
        ' column is compared as a string, and the first match wins, so later duplicates are never
        ' reached.
        If HasPrimaryKey Then
            row = Me.Table.Rows.Find(Key)
        Else
            For Each candidate As TMemRow In Me.Table.Rows
                If CStr(candidate(KeyColumn)) = Key Then
                    row = candidate
                    Exit For
                End If
            Next
        End If
        If row Is Nothing Then
            ' Throwing on a missing key is the default, which Item relies on; Remove and Contains
            ' pass False to get Nothing instead.
            If ShowExceptionIfNotExists Then
                Throw New Exception("TDBConfigHashTabe.GetRow(" & Key & "): " & "Es existiert Zeile in der DataTable, die diesen Key beinhaltet")
            Else
                Return Nothing
            End If
        End If
        Return row
    End Function

    Default Public Property Item(ByVal Key As String) As String
        Get
            Return CStr(Me.GetRow(Key).Item(Me.ValueColumn))
        End Get
        Set(ByVal value As String)
            ' An unknown key throws, so new entries must go through Add. The locks are taken table
            ' first, then Rows.SyncRoot, then row, and other code locking these same objects needs
            ' that same order so the two never wait on each other.
            Dim row As TMemRow = Me.GetRow(Key, True)
            SyncLock row.Table
                SyncLock row.Table.Rows.SyncRoot
                    SyncLock row
                        row.Item(Me.ValueColumn) = value
                    End SyncLock
                End SyncLock
            End SyncLock
        End Set
    End Property

    Private Property Collections_IDictionary_Item(ByVal key As Object) As Object Implements System.Collections.IDictionary.Item
        Get
            Return Me.Item(CStr(key))
        End Get
        Set(ByVal value As Object)
            Me.Item(CStr(key)) = CType(value, String)
        End Set
    End Property

    Public Sub New(ByVal Table As TMemTable)
        Me._Table = Table
        ' The value column is whichever of the two columns is not the key, and Exit Sub stops at
        ' the first one found.
        If Table.Columns.Count <> 2 Then Throw New Exception("TDBConfigHashTable.New(): Die DataTable muss genau zwei Spalten beihalten")
        If Table.PrimaryKey.Length <> 1 Then Throw New Exception("TDBConfigHashTable.New(): Die DataTable muss genau einen PrimaryKey beihalten")
        Me._KeyColumn = Table.PrimaryKey(0).ColumnName
        For Each column As TMemColumn In Table.Columns
            If column.ColumnName <> Me._KeyColumn Then
                Me._ValueColumn = column.ColumnName
                Exit Sub
            End If
        Next
    End Sub

    Public Sub New(ByVal Table As TMemTable, ByVal KeyColumn As String, ByVal ValueColumn As String)
        Me._Table = Table
        ' With explicit names, no column count or key is checked, and GetRow falls back to its
        ' linear scan.
        Me.HasPrimaryKey = False
        Me._KeyColumn = KeyColumn
        Me._ValueColumn = ValueColumn
    End Sub

    Public Function Contains(ByVal Key As String) As Boolean
        Return Me.GetRow(Key, False) IsNot Nothing
    End Function

    Private Function Collections_IDictionary_Contains(ByVal key As Object) As Boolean Implements System.Collections.IDictionary.Contains
        Return Me.Contains(CStr(key))
    End Function

    Public Function ColumnValues(ByVal ColumnName As String) As String()
        ' Returns one string per selected row, in Select() order; an empty table yields a
        ' zero-length array since rows.Length - 1 is -1.
        Dim rows As TMemRow() = Me.Table.Select()
        Dim keys(rows.Length - 1) As String
        For rowIx As Integer = 0 To rows.Length - 1
            keys(rowIx) = CStr(rows(rowIx).Item(ColumnName))
        Next
        Return keys
    End Function

    Public ReadOnly Property Keys() As System.Collections.ICollection Implements System.Collections.IDictionary.Keys
        Get
            Return Me.ColumnValues(Me.KeyColumn)
        End Get
    End Property

    Public ReadOnly Property Values() As System.Collections.ICollection Implements System.Collections.IDictionary.Values
        Get
            Return Me.ColumnValues(Me.ValueColumn)
        End Get
    End Property

    Public Sub CopyTo(ByVal [array] As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Dim rows As TMemRow() = Me.Table.Select()
        For rowIx As Integer = 0 To rows.Length - 1
            Dim row As TMemRow = rows(rowIx)
            ' Each entry goes to index + rowIx, so the target array needs room from index onward
            ' for every selected row.
            [array].SetValue(New System.Collections.DictionaryEntry(row.Item(Me.KeyColumn), row.Item(Me.ValueColumn)), index + rowIx)
        Next
    End Sub

    Private Function Collections_IEnumerable_GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Me.GetEnumerator
    End Function

    Public Overridable Function GetEnumerator() As System.Collections.IDictionaryEnumerator Implements System.Collections.IDictionary.GetEnumerator
        Return New TMemConfigHashTableEnumerator(Me.Table, Me.KeyColumn, Me.ValueColumn)
    End Function

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return Me.Table.Rows.IsSynchronized
        End Get
    End Property

#Region "Datentypen"

    Public Property asString(ByVal Key As String) As String
        Get
            Return Me.Item(Key)
        End Get
        Set(ByVal Value As String)
            Me.Item(Key) = Value
        End Set
    End Property

    ''' <summary>
    ''' Each typed accessor goes through Item, so reading or writing an unknown key throws, except
    ''' for the asBinary getter.
    ''' </summary>
    Public Property asInteger(ByVal Key As String) As Integer
        Get
            Return CInt(Me.Item(Key))
        End Get
        Set(ByVal Value As Integer)
            Me.Item(Key) = CStr(Value)
        End Set
    End Property

    Public Property asBoolean(ByVal Key As String) As Boolean
        Get
            ' Booleans round-trip through an integer stored as text, using CVert on both sides.
            Return CVert.IntToBool(CVert.StrToInt(Me.Item(Key)))
        End Get
        Set(ByVal Value As Boolean)
            Me.Item(Key) = CStr(CVert.BoolToInt(Value))
        End Set
    End Property

    Public Property asBinary(ByVal Key As String) As Byte()
        Get
            ' The bare Catch also swallows the missing-key exception from Item, so this getter
            ' never throws and falls back to CVert.StringToBuffer instead.
            Try
                Return System.Convert.FromBase64String(Me.Item(Key))
            Catch
                Return CVert.StringToBuffer("")
            End Try

        End Get
        Set(ByVal Value() As Byte)
            Me.Item(Key) = System.Convert.ToBase64String(Value)
        End Set
    End Property

    Public Property asDouble(ByVal Key As String) As Double
        Get
            Return Double.Parse(Me.Item(Key), Globalization.CultureInfo.InvariantCulture)
        End Get
        Set(ByVal Value As Double)
            ' CStr uses the current culture, so a decimal comma is swapped for a point to match
            ' the invariant-culture parse in the getter: 1,5 is stored as "1.5".
            Me.Item(Key) = Replace(CStr(Value), ",", ".")
        End Set
    End Property

    Public Property asDate(ByVal Key As String) As Date
        Get
            ' Dates are kept as OLE Automation numbers through asDouble, so they share its text
            ' format.
            Return Date.FromOADate(Me.asDouble(Key))

        End Get
        Set(ByVal Value As Date)
            Me.asDouble(Key) = Value.ToOADate
        End Set
    End Property

#End Region

    Partial Private Class TMemConfigHashTableEnumerator
        Implements System.Collections.IDictionaryEnumerator

        Private Table As TMemTable
        Private en As IEnumerator
        Public KeyColumn As String
        Public ValueColumn As String
        Private _Entry As DictionaryEntry

        Public Sub New(ByVal Table As TMemTable, ByVal KeyColumn As String, ByVal ValueColumn As String)
            Me.Table = Table
            Me.KeyColumn = KeyColumn
            Me.ValueColumn = ValueColumn
            ' The enumerator walks the array Select() returned at creation, so rows added or
            ' removed afterwards do not appear, while Key and Value still read the live row
            ' values.
            Me.en = Table.Select().GetEnumerator
        End Sub

        Private ReadOnly Property CurrentRow() As TMemRow
            Get
                Return DirectCast(Me.en.Current, TMemRow)
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            Return Me.en.MoveNext()
        End Function

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            Me.en.Reset()
        End Sub

        Public ReadOnly Property Entry() As DictionaryEntry Implements System.Collections.IDictionaryEnumerator.Entry
            Get
                ' A fresh DictionaryEntry is built from Key and Value on each call, and Current
                ' returns it, so For Each over the table yields DictionaryEntry items.
                Return New DictionaryEntry(Key, Value)
            End Get
        End Property

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Return Me.Entry
            End Get
        End Property

        Public ReadOnly Property Key() As Object Implements System.Collections.IDictionaryEnumerator.Key
            Get
                Return Me.CurrentRow.Item(Me.KeyColumn)
            End Get
        End Property

        Public ReadOnly Property Value() As Object Implements System.Collections.IDictionaryEnumerator.Value
            Get
                Return Me.CurrentRow.Item(Me.ValueColumn)
            End Get
        End Property

    End Class

End Class
