Namespace db.Backward
Public Class TDataSet
    Public Data
    Private p_PageSize As Integer
    Private p_MoveNextVergessen As Integer
    Private _AbsolutePosition As Integer

    Public Query As TOldQuery

    Public Event BeforeScroll(ByRef RecordSet As TDataSet)
    Public Event AfterScroll(ByRef RecordSet As TDataSet)
    Public Event OnCancel(ByRef RecordSet As TDataSet)

    Public Event DataViewDisposed(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DataViewListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)

    Public Event AfterColumnChange(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Public Event BeforeColumnChange(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
    Public Event DataTableDisposed(ByVal sender As Object, ByVal e As EventArgs)

    Public Event AfterEdit(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
    Public Event BeforeEdit(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)

    Public Event AfterDelete(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
    Public Event BeforeDelete(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)

    Private WithEvents _DataTable As System.Data.DataTable
    Private WithEvents _DataView As System.Data.DataView
    Protected _State As EDataSetState
    Protected _Cancel As Boolean

    Private _Fields As TFields
    Public ReadOnly Property Fields() As TFields
        Get
            Return _Fields
        End Get
    End Property

    Public Sub New()
        _Fields = New TFields(Me)
        _State = EDataSetState.Inactiv
        _Cancel = False
    End Sub

    ''' <summary>
    ''' DataTable, das Quelle dieses Datenssatzes ist. Siehe auch Query.DataTable
    ''' Resultiert in ibda aus TDataSet.Assign
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Protected _QuerySchema As System.Data.DataTable

    ''' <summary>
    ''' <para>Löscht den aktiven Datensatz</para>
    ''' <para>Rase PreException, ist Reentry, PreventList, OnException</para>
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Public Overridable Sub DeleteRecord()
        ' The local branch runs only when State is already Deleting. Any other state hands the
        ' delete to Query. In both branches State ends as Browse only when no exception occurs.
        If Not State = EDataSetState.Deleting Then
            'Normales Löschen bzw. PostException
            Query.DeleteRecord()
        Else
            'Reentry-Vorgang
            _State = EDataSetState.Deleting
            Me.CurrentDataRow.Delete()

            _State = EDataSetState.Browse
        End If
    End Sub

    ''' <summary>
    ''' <para>Fügt den Datensatz ein und gibt den Fehler weiter bzw. Inserting-Event aus TOldQuery</para>
    ''' <para>Rase PreException, PostException, Reentry, PreventList, OnException</para>
    ''' </summary>
    ''' <param name="RowDic"></param>
    ''' <remarks></remarks>
    '''
    Public Overridable Sub InsertRecord(ByVal RowDic As TSortedList)
        If Not State = EDataSetState.Inserting Then
            'Normales Insert bzw. PostException
            Query.InsertRecord(RowDic)
        Else
            'Reentry-Vorgang
            _State = EDataSetState.Inserting

            Dim NewRow As System.Data.DataRow = Me.DataTable.NewRow
            ' Columns are matched by key name. Columns not in RowDic keep their default values.
            ' Rows.Add raises RowChanging and RowChanged, which reach users as BeforeEdit and
            ' AfterEdit.
            For C As Integer = 0 To RowDic.Count - 1
                NewRow.Item(RowDic.KeyByIndex(C)) = RowDic.ItemByIndex(C)
            Next
            Me.DataTable.Rows.Add(NewRow)

            _State = EDataSetState.Browse
        End If
    End Sub

    ''' <summary>
    ''' <para>Aktualisiert den angegebenen Datensatz bzw. Updating-Event TOldQuery</para>
    ''' <para>Rase PreException, PostException, Reentry, PreventList, OnException</para>
    ''' </summary>
    ''' <param name="rowdic"></param>
    ''' <remarks></remarks>
    '''
    Public Overridable Sub UpdateRecord(ByVal rowdic As TSortedList)

        If Not State = EDataSetState.Updating Then
            'Normales Update bzw. PostException
            Query.UpdateRecord(rowdic)
        Else
            'Reentry-Vorgang
            _State = EDataSetState.Updating


            Me.DataView.Item(Me.RecNo).BeginEdit()

            ' Values are written by key name. If a write throws, State stays Updating and the edit
            ' begun above stays open.
            For C As Integer = 0 To rowdic.Count - 1
                Me.DataView.Item(Me.RecNo).Item(rowdic.KeyByIndex(C)) = rowdic.ItemByIndex(C)
            Next

            Me.DataView.Item(Me.RecNo).EndEdit()

            _State = EDataSetState.Browse
        End If
    End Sub

    Public Overridable Sub Refresh()
        If Query Is Nothing Then Throw New Exception("TDataSet.Refresh: Ein Refresh kann nur in Beziehung mit einer TOldQuery gemacht werden")
        Query.Refresh()
    End Sub

    '-----------------------------------------------------
    'Statusellemente

    Public ReadOnly Property State() As meltalin.db.Backward.EDataSetState
        Get
            Return _State
        End Get
    End Property

    ''' <summary>
    ''' Siehe auch State
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Active() As Boolean
        Get
            ' Every state except Inactiv and Opening counts as active, including InsertMode and
            ' UpdateMode.
            Return Not (State = EDataSetState.Inactiv Or State = EDataSetState.Opening)
        End Get
        Set(ByVal value As Boolean) 'Open
            If value = True Then
                If Active Then Exit Property

                If Not (Query Is Nothing) Then
                    Query.Open()
                Else
                    Throw New Exception("TDataSet.Active: DataSet aknn nicht geöffnet werden, wenn es keiner TOldQuery angehört")
                End If
            Else
                If Not (Active) Then Exit Property

                ' Without a Query, closing only resets State. Opening without a Query throws
                ' instead.
                If Not (Query Is Nothing) Then
                    Query.Close()
                Else
                    _State = EDataSetState.Inactiv
                End If
            End If
        End Set
    End Property

    Public Sub Insert() 'Edit Insert Cancel
        If Not Active Then Throw New Exception("TDataSet.Insert: Einfügen bei geschlossener Datenmenge nicht möglich")
        If State = EDataSetState.InsertMode Then Throw New Exception("TDataSet.Insert: Das Dataset befindet sich schon im Einfügemodus")
        ' Only the state changes here. No row is created until InsertRecord is called.
        _State = EDataSetState.InsertMode
    End Sub
    Public Sub Edit()
        If Not Active Then Throw New Exception("TDataSet.Insert: Einfügen bei geschlossener Datenmenge nicht möglich")
        If State = EDataSetState.UpdateMode Then Throw New Exception("TDataSet.Insert: Das Dataset befindet sich schon im Editiermodus")
        ' Switching from InsertMode to UpdateMode is allowed. Only a repeated Edit throws.
        _State = EDataSetState.UpdateMode
    End Sub

    Public ReadOnly Property CurrentDataRow As System.Data.DataRow
        Get
            ' At the EOF position, or on an empty set, this index is out of range.
            Return DataView.Item(RecNo).Row
        End Get
    End Property


    '---------------------------------------------------------------------
    'Datenabfragen
    ''' <summary>
    ''' gibt einen Null-Intervall zurück, wenn Field(0) mit einem/keinem Namen verwendet wird
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Expensive</remarks>
    Default Public ReadOnly Property FieldValues(ByVal Name As String) As Object
        Get
            ' Each read counts toward the loop guard in getItem. Reading many fields of one record
            ' also uses up that allowance.
            Return getItem(Name)
        End Get
    End Property
    Default Public ReadOnly Property FieldValues(ByVal Index As Integer) As Object
        Get
            Return getItem(Index)
        End Get
    End Property
    Public ReadOnly Property Item(ByVal Name As String) As Object
        Get
            Return FieldValues(Name)
        End Get
    End Property
    Public ReadOnly Property Item(ByVal Index As Integer) As Object
        Get
            Return FieldValues(Index)
        End Get
    End Property
    'ScheißNamen
    'Falls DataRow eine Referenz ist, darf sie nicht verändert werden! (Setter)
    Public ReadOnly Property DataTable() As System.Data.DataTable
        Get
            Return _DataTable
        End Get
    End Property
    'ScheißNamen
    Public ReadOnly Property DataView() As System.Data.DataView
        Get
            Return _DataView
        End Get
    End Property

    Public ReadOnly Property PrimaryKeyCount() As Integer
        Get
            Dim AL As New ArrayList()
            ' This count equals DataTable.PrimaryKey.Length. A table without a key gives 0.
            AL.AddRange(DataTable.PrimaryKey)
            PrimaryKeyCount = AL.Count
            AL.Clear()
            AL = Nothing
        End Get
    End Property


    Public ReadOnly Property PrimaryKey(ByVal Index As Integer) As meltalin.db.Backward.TField
        Get
            'Checking
            If PrimaryKeyCount = 0 Then Throw New Exception("TDataSet.PrimaryKey: Es ist Kein PrimaryKey vorhanden. Vermutlich wurde das Schema nicht gelesen")
            'Einzige!
            Return Fields.FieldByName(DataTable.PrimaryKey(Index).ColumnName)
        End Get
    End Property

    ''' <summary>
    ''' Besides raising the flag, this always drops any Insert or Edit mode back to Browse.
    ''' </summary>
    Public Sub Cancel()
        _State = EDataSetState.Browse
        _Cancel = True
    End Sub

    Public ReadOnly Property DataSet() As meltalin.db.Backward.TDataSet
        Get
            'Redundanz!
            Return Me
        End Get
    End Property

    Public ReadOnly Property RecNo() As Integer
        Get
            Return _AbsolutePosition
        End Get
    End Property
    Public ReadOnly Property RecordCount() As Integer
        Get
            Return DataView.Count
        End Get
    End Property

    ''' <summary>
    ''' Guards against read loops. Every field read adds one to p_MoveNextVergessen, and only a
    ''' scroll to a different position resets it. It throws once the count passes both RecordCount
    ''' and 10000. With 50 records, the 10001st read without moving throws. With 20000 records, the
    ''' 20001st read throws. The count also goes up on an empty set before that throws.
    ''' </summary>
    Private Function getItem(ByVal obj) As Object
        p_MoveNextVergessen += 1
        If p_MoveNextVergessen > RecordCount AndAlso p_MoveNextVergessen > 10000 Then
            Throw New Exception("Der aktuelle Datensatz wurde nun " & RecordCount.ToString & "-mal abgefragt, ohne dass sich der Datenzeiger mit z.B. TDataSet.MoveNext veränderte. Schutz vor Endlosschleife.")
        End If
        If RecordCount = 0 Then
            Throw New Exception("TDataSet.getItem: Das DataSet enthält keine Datensätze")
        End If

        Return DataView.Item(_AbsolutePosition).Item(obj)

    End Function

    ''' <summary>
    ''' Pflichtangabe ist Sort, da Daten sortiert zurückkommen müssen
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Filter() As String
        Get
            Return DataView.RowFilter
        End Get
        Set(ByVal value As String)
            ' Changing the filter reorders or removes rows in the view, but _AbsolutePosition is
            ' not adjusted. RecNo may then point to another record or past the end.
            DataView.RowFilter = value
        End Set
    End Property


    ''' <summary>
    ''' Pflichtangabe ist Sort, da Daten sortiert zurückkommen müssen
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property Sort() As String
        Get
            Return DataView.Sort
        End Get
        Set(ByVal value As String)
            ' As with Filter, the position is kept as a number and not moved to follow the same
            ' record.
            DataView.Sort = value
        End Set
    End Property


    ''' <summary>
    ''' Anzahl der Datensätze pro Page
    ''' Spezieller SQL-OLE-Remote-Funktion für Paging
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public Property PageSize() As Integer
        Get
            PageSize = p_PageSize
        End Get
        Set(ByVal Value As Integer)
            p_PageSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Setzt die aktive Page 
    ''' </summary>
    ''' <remarks>Paging1</remarks>
    ''' 
    Public Property AbsolutePage() As Integer
        Get
            ' Example: position 25 with PageSize 10 gives page 2. With PageSize 0 the division
            ' gives NaN or Infinity, and the conversion to Integer throws OverflowException.
            Return Math.Floor(_AbsolutePosition / PageSize)
        End Get
        Set(ByVal Value As Integer)
            'Checkt ob value verkehrt ist (kein Page, zu spät)
            If PageSize = 0 Then Throw New Exception("TDataSet.AbsolutePage kann nicht eher gesetzt werden, bevor TDataSet.PageSize festgelegt wurde")
            ' Value * PageSize may equal RecordCount. With 30 records and PageSize 10, pages 0 to
            ' 3 are accepted, and page 3 moves to the EOF position 30.
            If RecordCount >= Math.Floor(Value * PageSize) AndAlso Value >= 0 Then
                'Normaler Fall
            Else
                Throw New Exception("TDataSet.AbsolutePage liegt außerhalb des gültigen Bereiches (" & Value.ToString & ")")
            End If

            'Setzt AbsolutePosition und startet BeforeScroll
            MoveTo(CInt(Math.Floor(Value * PageSize)))
        End Set
    End Property

    ''' <summary>
    ''' Liefert die Anzahl der Pages, ohne die letzte Page, falls sie unvollständig ist
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    '''
    Public ReadOnly Property PageCount() As Integer
        Get
            ' Example: 25 records with PageSize 10 give 2 pages. PageSize 0 throws in the
            ' conversion.
            Return (Math.Floor(RecordCount / PageSize))
        End Get
    End Property


    Public ReadOnly Property EOF() As Boolean
        Get
            'Checkt ob Zeilen vorhanden sind bzw. das Ende erreicht ist
            If RecordCount > _AbsolutePosition Then Return False
            'Liegen keine Datensätze mehr vor, ist man am Ende
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Raises BeforeScroll first. If a handler calls Cancel there, the position stays unchanged and
    ''' AfterScroll is not raised. A Cancel made during AfterScroll only raises OnCancel, because
    ''' the position has already moved.
    ''' </summary>
    Private Sub setDZeiger(ByVal Index As Integer)
        'BeforeScroll
        RaiseEvent BeforeScroll(Me)
        If CheckCancel() Then
            'Do nothing
        Else
            'Prüft ob Vorgang MoveTo auch die Position verändern wird
            If Index <> _AbsolutePosition Then p_MoveNextVergessen = 0
            'Checkt ob die Zielposition nicht außerhalb liegt
            If Index <= RecordCount AndAlso Index >= 0 Then
                'Nur bei gültigem Index wird der Zeiger verändert
                _AbsolutePosition = Index
            Else
                Throw New Exception("TDataSet.MoveTo: Index liegt außerhalb des gültigen Bereiches (" & Index.ToString & ")")
            End If

            _AbsolutePosition = Index

            'AfterScroll
            RaiseEvent AfterScroll(Me)

            CheckCancel()
        End If
    End Sub


    ''' <summary>
    ''' Setzt RecNo auf 0, starte AfterScroll
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Public Sub MoveFirst()
        setDZeiger(0)
    End Sub

    ''' <summary>
    ''' Setzt RecNo auf RecordCount - 1, starte AfterScroll
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Public Sub MoveLast()
        ' On an empty set this asks for -1, which throws.
        setDZeiger(RecordCount - 1)
    End Sub

    ''' <summary>
    ''' Erhöht RecNo um 1, starte AfterScroll
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Public Sub MoveNext()
        If Not EOF Then
            setDZeiger(_AbsolutePosition + 1)
        Else
            Throw New Exception("TDataSet.MoveNext kann nicht ausgeführt werden, da das Ende der Abfrage erreicht wurde")
        End If
    End Sub

    ''' <summary>
    ''' Setzt RecNo auf Index, starte AfterScroll
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Public Sub MoveTo(ByVal Index As Integer)
        setDZeiger(Index)
    End Sub

    ''' <summary>
    ''' Verkleinert RecNo um 1, starte AfterScroll
    ''' </summary>
    ''' <remarks></remarks>
    '''
    Public Function MovePrevious() As Boolean
        If _AbsolutePosition > 0 Then
            setDZeiger(_AbsolutePosition - 1)
            Return True
        Else
            Throw New Exception("TDataSet.MovePrevious kann nicht ausgeführt werden, da der Anfang der Abfrage erreicht wurde")
        End If
    End Function

    ''' <summary>
    ''' Prüft ob das DataSet bzw. der abhängige DatenSatz in den 'cancel'-Modus gehen soll und ruft das Event
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CheckCancel() As Boolean
        ' The flag is always reset here, so one Cancel affects only the next check.
        CheckCancel = _Cancel
        If _Cancel Then RaiseEvent OnCancel(Me)
        _Cancel = False
    End Function


    '------------------------------------------------------
    'Datensätze erzeugen und pevorbereiten
    'Nur für Code gehaltenes DataSet

    Public Sub Clear()
        _Fields.Clear()
        _QuerySchema = Nothing
        ' Setting the WithEvents fields to Nothing unhooks their handlers. Until the next Assign,
        ' RecordCount, EOF and field reads fail because there is no DataView.
        _DataView = Nothing
        _DataTable = Nothing
        ' -1 marks a cleared set. AbsolutePage would report -1 here.
        _AbsolutePosition = -1

    End Sub

    'Initilasiert die DataView innerhalb des DataSet, ruft RecNo auf 0 auf
    Private Sub initDataSet()
        _DataView = New System.Data.DataView(DataTable)
        _AbsolutePosition = 0

        'Feldarray für gesamtes Dataset vorbereiten
        Fields.init()

        ' Opening is left as it is. Every other state becomes Browse, including InsertMode and
        ' UpdateMode. The read counter is not reset here.
        If Not State = EDataSetState.Opening Then _State = EDataSetState.Browse
    End Sub

    ''' <summary>
    ''' Hängt das DataTable als Source für diesen DatenSatz an
    ''' </summary>
    ''' <param name="DataTable"></param>
    ''' <remarks></remarks>
    Public Sub Assign(ByVal DataTable As System.Data.DataTable)
        _DataTable = DataTable
        initDataSet()
    End Sub
    ''' <summary>
    ''' Hängt eine der Tabellen aus dem DataSet an
    ''' </summary>
    ''' <param name="DataSet"></param>
    ''' <param name="Table"></param>
    ''' <remarks></remarks>
    Public Sub Assign(ByVal DataSet As System.Data.DataSet, ByVal Table As String)
        'Achtung: DataTable, nicht DataView!!
        _DataTable = DataSet.Tables(Table)

        initDataSet()
    End Sub

    Public Sub Assign(ByVal DataSet As meltalin.db.Backward.TDataSet)
        ' The same DataTable object is shared, so row changes show through both data sets. Each
        ' data set gets its own DataView, so Filter, Sort and position stay separate.
        _DataTable = DataSet.DataTable
        _QuerySchema = DataSet.QuerySchema
        initDataSet()
    End Sub
    ''' <summary>
    ''' Gibt das Origianl-DataTable der Querz zurück
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property QuerySchema() As System.Data.DataTable
        Get
            Return _QuerySchema
        End Get
    End Property
    Public ReadOnly Property FieldCount() As Integer
        Get
            Return Fields.Count
        End Get
    End Property

    Public Function FieldByName(ByVal FieldName As String) As meltalin.db.Backward.TField
        Return Fields.FieldByName(FieldName)
    End Function

    Private Sub _DataView_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _DataView.Disposed
        RaiseEvent DataViewDisposed(sender, e)
    End Sub

    Private Sub _DataView_ListChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles _DataView.ListChanged
        RaiseEvent DataViewListChanged(sender, e)
    End Sub

    Private Sub _DataTable_ColumnChanged(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) Handles _DataTable.ColumnChanged
        RaiseEvent AfterColumnChange(sender, e)
    End Sub

    Private Sub _DataTable_ColumnChanging(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) Handles _DataTable.ColumnChanging
        RaiseEvent BeforeColumnChange(sender, e)
    End Sub

    Private Sub _DataTable_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _DataTable.Disposed
        RaiseEvent DataTableDisposed(sender, e)
    End Sub

    Private Sub _DataTable_RowChanged(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles _DataTable.RowChanged
        Try
            ' Exceptions from AfterEdit handlers are swallowed here. Exceptions from the other
            ' forwarded events reach the code that changed the table.
            RaiseEvent AfterEdit(sender, e)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub _DataTable_RowChanging(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles _DataTable.RowChanging
        RaiseEvent BeforeEdit(sender, e)
    End Sub

    Private Sub _DataTable_RowDeleted(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles _DataTable.RowDeleted
        RaiseEvent AfterDelete(sender, e)
    End Sub

    Private Sub _DataTable_RowDeleting(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs) Handles _DataTable.RowDeleting
        RaiseEvent BeforeDelete(sender, e)
    End Sub

End Class
End Namespace
