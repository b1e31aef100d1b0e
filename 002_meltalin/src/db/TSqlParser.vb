Namespace db
''' <summary>
''' Replaces ":Name" placeholders in SQL text with database literals from ParamList: Parse takes the
''' parameters one by one, and for each one scans the text case-insensitively, skipping hits that
''' lie inside quotes or are followed by anything other than whitespace, ")", "," or ";".
''' </summary>
Public Class TSqlParser
    Private SQLString As String
    Private _ParamList As New TDBParamList

    Sub New()

    End Sub

    Public ReadOnly Property ParamList() As TDBParamList
        Get
            Return Me._ParamList
        End Get
    End Property

    Public ReadOnly Property SQL() As New TStringList

    Public ReadOnly Property OriginalSQL() As String
        Get
            Return Me._OriginalSQL
        End Get
    End Property
    Private _OriginalSQL As String

    Public ReadOnly Property ParsedSQL() As String
        Get
            Return Me._ParsedSQL
        End Get
    End Property
    Private _ParsedSQL As String

    Default Public ReadOnly Property ParamByName(ByVal Param As String) As Backward.TOldQuery.TOldQuery_ParamByName
        Get
            Return New Backward.TOldQuery.TOldQuery_ParamByName(Param, Me.ParamList)
        End Get
    End Property

    Public Function Parse() As String
        ' SQL lines are joined with no separator, so each line must bring its own spacing.
        Return Parse(SQL.Text(""))
    End Function

    Public Function Parse(ByVal sql As String) As String
        Dim i As String
        ' Every Parse starts again from the given text; OriginalSQL and ParsedSQL hold the input
        ' and output of the latest call.
        SQLString = sql
        _OriginalSQL = sql
        ' Each parameter works on text already changed by earlier ones, so a value containing
        ' another parameter's ":Name" can be replaced again later.
        For Each i In Me.ParamList.Keys
            ReplaceParamByName(ParamList.Item(i))
        Next
        Me._ParsedSQL = Me.SQLString
        Return SQLString
    End Function

    Private Sub ReplaceParamByName(ByVal Param As TDBParamListItem)
        Dim KeyPos As Integer
        Dim NMore As Boolean
        Dim ParamGefunden As Boolean
        Dim Tmp As String = SQLString
        Dim LastKeyPos As Integer = 1
        Dim ReplaceCnt As Integer

        Do Until NMore
            ParamGefunden = False
            ' Matching ignores case, so ":ID" also matches key "id"; a hit that is a prefix, as
            ' ":id" inside ":idx", is rejected by CheckLastChar.
            KeyPos = InStr(LastKeyPos, Tmp, ":" & Param.Key, vbTextCompare)
            LastKeyPos = KeyPos
            If Not (CheckLastChar(Tmp, Param.Key, KeyPos) OrElse ParamGefunden) Then
                ParamGefunden = True
                LastKeyPos += Len(Param.Key)
            End If
            If Not (CheckIfNotInString(Tmp, KeyPos) OrElse ParamGefunden) Then
                ParamGefunden = True
                LastKeyPos += Len(Param.Key)
            End If
            If KeyPos <> 0 Then
                If Not ParamGefunden Then
                    ' The value is turned into a literal by CVert.ToDBValue using the parameter's
                    ' VarType; here LastKeyPos still equals KeyPos, so the replacement goes at the
                    ' hit and the next search resumes from there.
                    Tmp = ReplaceKey(Tmp, Param.Key, CVert.ToDBValue(Param.Value, Param.VarType), LastKeyPos)
                End If
            Else
                NMore = True
            End If
            ReplaceCnt = ReplaceCnt + 1
            ' Every pass counts, including skipped hits and the final pass that finds nothing, so
            ' a parameter appearing 100 or more times makes this throw.
            If ReplaceCnt > 100 Then Throw New Exception("TSqlParser.ReplaceParamByName: Schutz vor Endlosschleife")
        Loop
        SQLString = Tmp
    End Sub

    Function CheckLastChar(ByVal Str As String, ByVal Key As String, ByVal KeyPosition As Integer) As Boolean
        ' A key that ends the text is always accepted; otherwise the character right after ":"
        ' plus the key decides.
        If KeyPosition + Len(Key) + 1 > Len(Str) Then Return True
        Dim LastChar As Char = Mid(Str, KeyPosition + Len(Key) + 1, 1)
        If KeyPosition <> 0 AndAlso Not Char.IsWhiteSpace(LastChar) Then
            If Not (LastChar = ")" OrElse LastChar = "," OrElse LastChar = ";") Then Return False
        End If
        Return True
    End Function

    Function CheckIfNotInString(ByVal sql As String, ByVal KeyPosition As Integer) As Boolean
        ' An even count of single quotes before the hit means it lies outside a string literal,
        ' e.g. in "Name = ':id' AND Id = :id" only the second hit counts.
        If isEvenNumber(InStrCount(Left(sql, KeyPosition), "'")) Then Return True Else Return False
    End Function

    Function ReplaceKey(ByVal sql As String, ByVal Key As String, ByVal Replacement As String, ByVal Start As Integer)
        ' Replace with a start position returns the text from Start on with only the first match
        ' replaced, so adding the untouched prefix back rebuilds the whole string.
        Return Left(sql, Start - 1) & Replace(sql, ":" & Key, Replacement, Start, 1, CompareMethod.Text)
    End Function

End Class
End Namespace
