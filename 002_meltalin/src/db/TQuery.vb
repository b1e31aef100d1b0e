Imports System.Data
Imports System.Data.Common

Namespace db
    ''' <summary>
    ''' Query zum Arbeiten mit ADO Funktionen (TADOQuery)
    ''' </summary>
    Partial Public Class TQuery
        ''' <summary>
        ''' Parser zum umwandeln der Parameter Syntax
        ''' </summary>
        Private SQLParser As New TSqlParser

        ''' <summary>
        ''' Datenbank die geöffnet wurde.
        ''' </summary>
        Private _DataBase As TDataBase
        ''' <summary>
        ''' Datenbank Connection auf Oberläche Ebene
        ''' </summary>
        Private _Connection As IDbConnection

        ''' <summary>
        ''' Datenbank Kommando Objekt
        ''' </summary>
        Private _Command As IDbCommand

        ''' <summary>
        ''' Die Datenbankabfrage
        ''' </summary>
        Private _Reader As IDataReader

        ''' <summary>
        ''' The statement, one line an item; Open joins the lines.
        ''' </summary>
        Public ReadOnly Property SQL As TStringList

        ''' <summary>
        ''' Konstruktor
        ''' </summary>
        ''' <param name="DataBase">Datenbank die Geöffnet werden soll</param>
        Public Sub New(ByVal DataBase As TDataBase)
            SQL = New TStringList
            _DataBase = DataBase
        End Sub


        ''' <summary>
        ''' Datenbank Instanz
        ''' </summary>
        Public ReadOnly Property DataBase() As TDataBase
            Get
                Return _DataBase
            End Get
        End Property

        ''' <summary>
        ''' Datenbank Connection
        ''' </summary>
        Public ReadOnly Property Connection() As IDbConnection
            Get
                Return _Connection
            End Get
        End Property

        ''' <summary>
        ''' Die Datenbank Abfrage
        ''' </summary>
        Public ReadOnly Property Command() As IDbCommand
            Get
                Return _Command
            End Get
        End Property


        ''' <summary>
        ''' Die Datenbank Abfrage
        ''' </summary>
        Public ReadOnly Property Reader() As IDataReader
            Get
                Return _Reader
            End Get
        End Property

        ''' <summary>
        ''' Zugriff mittels Query.paramByName(...)
        ''' </summary>
        Default Public ReadOnly Property ParamByName(ByVal Param) As meltalin.db.Backward.TOldQuery.TOldQuery_ParamByName
            Get
                ' Each access returns a new accessor over the parser's parameter list.
                Return New meltalin.db.Backward.TOldQuery.TOldQuery_ParamByName(Param, SQLParser.ParamList)
            End Get
        End Property

        Private _CommandBehavior As CommandBehavior = CommandBehavior.Default
        Public Property Behavior() As System.Data.CommandBehavior
            Get
                Return _CommandBehavior
            End Get
            Set(ByVal Value As System.Data.CommandBehavior)
                _CommandBehavior = Value
            End Set
        End Property

        ''' <summary>
        ''' Die Select-Abfrage starten
        ''' </summary>
        ''' <param name="SelectStatement">»Kurze« SQL-Abfrage</param>
        ''' <returns>True, wenn irgendetwas herauskomt</returns>
        Public Function Open(ByVal SelectStatement As String) As Boolean
            ' Every Open creates its own connection and transaction. Both stay open until Close,
            ' which commits and releases them, or until the statement fails.
            If _Connection IsNot Nothing Then Close()
            _Connection = DataBase.CreateConection
            DataBase.WriteLineToLogFile(_Connection, "ExecSQL: " & SelectStatement)
            ' ReadUncommitted lets the select see changes that other transactions have not yet
            ' committed.
            Dim tr As IDbTransaction = _Connection.BeginTransaction(IsolationLevel.ReadUncommitted)
            Try
                _Command = DataBase.CreateCommand(SelectStatement, Connection)
                ' The command must be bound to the pending transaction before it executes. Providers
                ' such as SqlClient reject a command on a connection with a pending transaction
                ' otherwise.
                _Command.Transaction = tr
                ' Behavior must be set before Open, because it is only read here.
                _Reader = _Command.ExecuteReader(Behavior)
            Catch
                tr.Rollback()
                If _Command IsNot Nothing Then _Command.Dispose()
                _Connection.Close()
                _Connection.Dispose()
                _Connection = Nothing
                Throw
            End Try
            DataBase.WriteLineToLogFile(_Connection, "RecordsAffected: " & _Reader.RecordsAffected)

            If TypeOf _Reader Is DbDataReader Then Return DirectCast(_Reader, DbDataReader).HasRows
            Return Not (_Reader.RecordsAffected = 0)
        End Function

        ''' <summary>
        ''' Die Select-Abfrage starten und bei Bedarf den ersten Datensatz anzeigen
        ''' </summary>
        ''' <param name="SelectStatement">»Kurze« SQL-Abfrage</param>
        ''' <param name="MoveFirst">Soll zum ersten Datensatz gesprungen werden, wenn denn einer vorhanden ist</param>
        ''' <returns>True wenn irgendetwas herauskommt</returns>
        Public Function Open(ByVal SelectStatement As String, ByVal MoveFirst As Boolean) As Boolean
            Dim RetVal As Boolean = Open(SelectStatement)
            ' This only advances when Open returned True, so Item is readable right after the
            ' call.
            If MoveFirst AndAlso RetVal Then [Next]()
            Return RetVal
        End Function

        ''' <summary>
        ''' Die Select-Abfrage starten
        ''' </summary>
        ''' <returns>-1, wenn irgendetwas herauskommt, sonst 0</returns>
        Public Function Open() As Integer
            ' CInt(True) is -1 and CInt(False) is 0, which gives the documented return values.
            Return CInt(Open(False))
        End Function
        Public Function Open(ByVal MoveFirst As Boolean) As Integer
            ' The parser converts the parameter syntax of the SQL list before the statement is
            ' executed.
            Return CInt(Open(SQLParser.Parse(SQL.Text("")), MoveFirst))
        End Function

        ''' <summary>
        ''' Zum nächsten Datensatz springen
        ''' </summary>
        ''' <returns>True, wenn es einen nächsten Datensatz gibt</returns>
        Public Function [Next]() As Boolean
            ' RecNo starts at -1, so after the first successful Read it is 0. It is the zero-based
            ' number of the current record.
            Dim RetVal As Boolean = Reader.Read
            If RetVal Then
                _RecNo += 1
            End If
            Return RetVal
        End Function
        Public ReadOnly Property RecordsAffected As Integer
            Get
                Return Reader.RecordsAffected
            End Get
        End Property
        Public ReadOnly Property RecordCount As Integer
            Get
                Return Reader.RecordsAffected
            End Get
        End Property

        ''' <summary>
        ''' Die Datenbank wieder schliessen
        ''' </summary>
        Public Sub Close()
            ' The reader is closed first because the commit runs on the same connection, which an
            ' open reader keeps busy. The commit then ends the read transaction before the
            ' connection is closed.
            If _Connection Is Nothing Then Exit Sub
            _Reader.Close()
            _Command.Transaction.Commit()
            _Command.Dispose()
            _Connection.Close()
            _Connection.Dispose()
            _Connection = Nothing
        End Sub

        Private _RecNo As Integer = -1
        ReadOnly Property RecNo() As Integer
            Get
                Return _RecNo
            End Get
        End Property

        ReadOnly Property Item(ByVal FieldName As String)
            Get
                ' This is valid only while the reader stands on a record, i.e. after Next returned
                ' True.
                Return Reader(FieldName)
            End Get
        End Property

        ReadOnly Property Item(ByVal FieldIndex As System.Int32)
            Get
                Return Reader(FieldIndex)
            End Get
        End Property

        ''' <summary>
        ''' Die Anzahl der Felder
        ''' </summary>
        Public ReadOnly Property FieldCount() As Integer
            Get
                Return CInt(Reader.FieldCount)
            End Get
        End Property

        ''' <summary>
        ''' Repro einer alten Funktion, um die Werte eines Satzes in ein übliches Tablearray zu exportieren
        ''' </summary>
        Public Function ToItemArray() As Object()
            ' Values are copied in field order, from index 0 to FieldCount - 1.
            Dim RV(Reader.FieldCount - 1) As Object
            For n As System.Int32 = 0 To Me.FieldCount - 1
                RV(n) = Item(n)
            Next n
            Return RV
        End Function

        ''' <summary>
        ''' Öffnet oder schliesst die Datenbank
        ''' </summary>
        Property Active() As Boolean
            Get
                Return meltalinFunctions.cb(Not Reader.IsClosed)
            End Get

            Set(ByVal Value As Boolean)
                Dim oldVal As Boolean = meltalinFunctions.cb(Not Reader.IsClosed)
                If oldVal = Value Then Exit Property

                If oldVal Then
                    Close()
                ElseIf Value Then
                    Open()
                Else
                    Close()
                End If

            End Set
        End Property
    End Class
End Namespace
