Imports System.ComponentModel
Imports System.Text

Public Class TDataNodeParser
    ''' <summary>
    ''' These delimiters are used both when parsing and when writing, so changing one on an instance
    ''' changes both directions for that instance.
    ''' </summary>
    Public ChildBeginChar As Char = "{"
    Public ChildEndChar As Char = "}"
    ''' <summary>
    ''' This is a constant rather than a field so that the shared StringToValue, ValueToString and
    ''' AddStringValue can use it; inside a quoted value it is escaped by doubling it.
    ''' </summary>
    Public Const StringChar As Char = "'"

    Public VarTypeChar As Char = "#"
    Public KeyValueConnectorChar As Char = "="
    Public ValueEndChar As Char = ";"
    ''' <summary>
    ''' Passed straight to TDataNodeList.Add for every node the parser creates.
    ''' </summary>
    Public OverrideDublicatedKeys As Boolean = False

    ''' <summary>
    ''' Cursor state shared by every recursive ParseString call on this instance; FromString resets
    ''' it, so one instance parses one text at a time.
    ''' </summary>
    Private ParsePos As Integer
    Private ParseLength As Integer
    Private ParseStr As String
    Private ParseState As EParseStates

    ''' <summary>
    ''' The values are distinct bits so several states can be active together, e.g. after '=' both
    ''' psVarType and psValue are set until a '#' drops psVarType.
    ''' </summary>
    Private Enum EParseStates As Byte
        psNone = 0
        psKey = 1
        psVarType = 2
        psValue = 4
        psStrValue = 8
    End Enum

    Private Sub IncludeState(ByVal Value As EParseStates)
        ParseState = ParseState Or Value
    End Sub

    Private Sub ExcludeState(ByVal Value As EParseStates)
        ParseState = ParseState And (Not Value)
    End Sub

    ''' <summary>
    ''' Returns True if any bit of SearchState is set, so passing a combination tests for any one of
    ''' them.
    ''' </summary>
    Private Function StateActive(ByVal SearchState As EParseStates) As Boolean
        Return (ParseState And SearchState) <> EParseStates.psNone
    End Function

    ''' <summary>
    ''' Accepts either a numeric enum value, checked by CheckEnumException, or the names string or
    ''' integer in any letter case; anything else throws. The parser stores the type as text between
    ''' steps and calls this again, so an already numeric result passes straight through.
    ''' </summary>
    Private Function VarTypeStrToSQLVarType(ByVal VarTypeString As String) As db.ESQLVarType
        Dim VarTypeByte As db.ESQLVarType
        Dim VarTypeStr As String

        If IsNumeric(VarTypeString) Then
            VarTypeByte = CType(VarTypeString, db.ESQLVarType)
            CheckEnumException(VarTypeByte)
            Return CType(VarTypeString, db.ESQLVarType)
        End If

        VarTypeStr = LCase(VarTypeString)
        If VarTypeStr = "string" Then
            Return db.ESQLVarType.vtString
        ElseIf VarTypeStr = "integer" Then
            Return db.ESQLVarType.vtInteger
        Else
            Throw New Exception("Unbekannter Datentyp '" & VarTypeString & "'")
        End If
    End Function

    ''' <summary>
    ''' Converts raw value text to a typed object. String values lose their first and last character
    ''' and have doubled quotes collapsed, numeric types go through Val, dates are read as OLE
    ''' Automation numbers, and an unknown type is handed to CheckEnumException.
    ''' </summary>
    Public Function _StringToValue(ByVal Expression As String, ByVal VarType As db.ESQLVarType) As Object
        Select Case VarType
            Case db.ESQLVarType.vtString
                Expression = Mid(Expression, 2, Expression.Length - 2)
                Return Replace(Expression, StringChar & StringChar, StringChar)
            Case db.ESQLVarType.vtInteger
                Return Val(Expression)
            Case db.ESQLVarType.vtBoolean
                Return CVert.IntToBool(CInt(Val(Expression)))
            Case db.ESQLVarType.vtDouble
                Return Val(Expression)
            Case db.ESQLVarType.vtDateTime
                Return DateTime.FromOADate(Val(Expression))
            Case db.ESQLVarType.vtVariant
                Return Expression
            Case db.ESQLVarType.vtAlphaNumeric
                Return CVert.FromAlphaNumeric(Expression)
            Case Else
                CheckEnumException(VarType)
        End Select
    End Function

    ''' <summary>
    ''' Removes quoting only if the text contains a quote character anywhere. It then drops the
    ''' first and last characters and collapses doubled quotes, so 'it''s' becomes it's while abc is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function StringToValue(ByVal Expression As String) As String
        If Expression.IndexOf(StringChar) = -1 Then
            Return Expression
        End If
        Expression = Mid(Expression, 2, Expression.Length - 2)
        Return Replace(Expression, StringChar & StringChar, StringChar)
    End Function

    ''' <summary>
    ''' Character accumulator for the token being read. The first ten characters are kept in str;
    ''' from then on a StringBuilder seeded with str takes over, str is no longer updated, and
    ''' Length and ToString read the builder.
    ''' </summary>
    Private Class TCandidateString
        Private sb As System.Text.StringBuilder
        Public str As String = ""

        Public Sub Add(ByVal c As String)
            If str.Length < 10 Then
                str &= c
            Else
                If sb Is Nothing Then
                    sb = New System.Text.StringBuilder(str)
                End If
                sb.Append(c)
            End If
        End Sub

        ''' <summary>
        ''' Dropping the builder returns the object to plain-string mode for the next token.
        ''' </summary>
        Public Sub Clear()
            str = ""
            sb = Nothing
        End Sub

        Public ReadOnly Property Length() As Integer
            Get
                If sb Is Nothing Then
                    Return str.Length
                Else
                    Return sb.Length
                End If
            End Get
        End Property

        Public Overrides Function ToString() As String
            If sb Is Nothing Then
                Return str
            Else
                Return sb.ToString
            End If
        End Function
    End Class

    ''' <summary>
    ''' Parses entries into ParentList from ParsePos until a closing brace (consumed, then return)
    ''' or the end of the text. Key, type text, value and pending comments stay in locals until a
    ''' ';', '{' or '}' finishes the entry; then the node is added and the locals are reset. Level
    ''' only feeds the depth limit.
    ''' </summary>
    Private Sub ParseString(ByRef ParentList As TDataNodeList, ByVal Level As Integer)
        ' LastCommentTop and LastCommentRight hold comments read before the node they belong to
        ' exists; LastNode is the most recent node, which may still receive a right comment or
        ' children.
        Dim LastCommentRight As String, LastCommentTop As String, LastNode As TDataNode
        Dim CandidateKey As String, CandidateStr As New TCandidateString

        ' The type is kept as text and converted with VarTypeStrToSQLVarType when an entry is
        ' finished, so entries without '#' end up as vtVariant.
        Dim CurrValue As String, CurrVarType As String = Str(db.ESQLVarType.vtVariant)
        Dim CommentAllowRight As Boolean
        Dim ParseChar As Char, tmpString As String
        CheckMaxDeep(Level)
        Dim CommentLevel As Integer

        Do
            ParseChar = ParseStr.Chars(ParsePos)
            ' Copies a quoted literal into the candidate, including its quotes and any doubled
            ' quotes, and leaves the unescaping to StringToValue. For 'a''b' the candidate becomes
            ' 'a''b'. The loop stops after a quote not followed by another quote, so delimiters
            ' inside quotes are never acted on.
            If ParseChar = StringChar Then
                CandidateStr.Add(StringChar)
                ParsePos += 1
                Do
                    If ParseStr.Chars(ParsePos) = StringChar Then
                        CandidateStr.Add(StringChar)
                        ParsePos += 1
                        If ParsePos >= ParseLength OrElse ParseStr.Chars(ParsePos) <> StringChar Then Exit Do
                        CandidateStr.Add(StringChar)
                    Else
                        CandidateStr.Add(ParseStr.Chars(ParsePos))
                    End If
                    ParsePos += 1
                Loop While ParsePos < ParseLength
            ElseIf ParseChar = "/"c Then
                If ParsePos < ParseLength Then
                    CommentAllowRight = False
                    ' A line comment counts as a right comment only if text precedes it on the
                    ' same line and no right comment is already waiting.
                    If ParseStr.Chars(ParsePos + 1) = "/" Then
                        If CommentIsRight(ParsePos - 1) AndAlso LastCommentRight Is Nothing Then
                            CommentAllowRight = True
                        End If

                        ' Skips both slashes, then collects text up to but not including the next
                        ' CR or LF; the following increment steps over that line break.
                        ParsePos += 2

                        tmpString = ""
                        Do
                            tmpString &= ParseStr.Chars(ParsePos)
                            ParsePos += 1
                        Loop While ParsePos < ParseStr.Length AndAlso ParseStr.Chars(ParsePos) <> vbCr AndAlso ParseStr.Chars(ParsePos) <> vbLf
                        ParsePos += 1
                        ' A right comment goes onto the last node if that node is a leaf without
                        ' one; otherwise it waits for the next node. All other comments accumulate
                        ' as top comment lines joined by CR.
                        If CommentAllowRight AndAlso InStr(tmpString, vbCr) = 0 Then
                            If LastNode IsNot Nothing AndAlso LastNode.HasChildren = False AndAlso LastNode.CommentRight Is Nothing Then
                                LastNode.CommentRight = tmpString
                                tmpString = Nothing
                            Else
                                LastCommentRight &= tmpString
                            End If
                        Else
                            If LastCommentTop Is Nothing Then
                                LastCommentTop &= tmpString
                            Else
                                LastCommentTop &= vbCr & tmpString
                            End If
                        End If
                        tmpString = Nothing
                    ElseIf ParseStr.Chars(ParsePos + 1) = "*" Then
                        If CommentIsRight(ParsePos - 1) AndAlso LastCommentRight Is Nothing Then
                            CommentAllowRight = True
                        End If

                        tmpString = ""
                        Do
                            If ParsePos < ParseLength Then
                                If ParseStr.Chars(ParsePos) = "/" AndAlso ParseStr.Chars(ParsePos + 1) = "*" Then
                                    If CommentLevel > 0 Then
                                        tmpString &= "/*"
                                    End If
                                    ParsePos += 1
                                    CommentLevel += 1
                                ElseIf ParseStr.Chars(ParsePos) = "*" AndAlso ParseStr.Chars(ParsePos + 1) = "/" Then
                                    ParsePos += 1
                                    CommentLevel -= 1
                                    If CommentLevel > 0 Then
                                        tmpString &= "*/"
                                    End If
                                Else
                                    tmpString &= ParseStr.Chars(ParsePos)
                                End If
                            End If
                            ParsePos += 1
                        Loop While CommentLevel <> 0 AndAlso ParsePos <= ParseStr.Length
                        ' A block comment containing a CR cannot be a right comment and is stored
                        ' as a top comment instead.
                        If CommentAllowRight AndAlso InStr(tmpString, vbCr) = 0 Then
                            If LastNode IsNot Nothing AndAlso LastNode.HasChildren = False AndAlso LastNode.CommentRight Is Nothing Then
                                LastNode.CommentRight = tmpString
                                tmpString = Nothing
                            Else
                                LastCommentRight &= tmpString
                            End If
                        Else
                            If LastCommentTop Is Nothing Then
                                LastCommentTop &= tmpString
                            Else
                                LastCommentTop &= vbCr & tmpString
                            End If
                        End If
                        tmpString = Nothing
                    Else
                        ' A lone slash is skipped.
                        ParsePos += 1
                    End If
                End If
            ElseIf ParseChar = ChildBeginChar Then
                ' At an opening brace, any pending entry is finished as a node and the children
                ' are parsed into its Items. If no entry is pending, e.g. right after a ';', the
                ' children go to the node added last, so LastNode must already be set.
                If StateActive(EParseStates.psKey) Then
                    CandidateKey = CandidateStr.ToString
                    CurrVarType = VarTypeStrToSQLVarType(db.ESQLVarType.vtVariant)
                ElseIf StateActive(EParseStates.psValue) Then
                    CurrVarType = VarTypeStrToSQLVarType(CurrVarType)
                    CurrValue = StringToValue(CandidateStr.ToString)
                End If
                CandidateStr.Clear()
                ParsePos += 1

                If ParseState <> EParseStates.psNone Then
                    ParseState = EParseStates.psNone
                    LastNode = ParentList.Add(CandidateKey, CurrValue, CByte(CurrVarType), OverrideDublicatedKeys)
                    AddComment(LastNode, LastCommentTop, LastCommentRight)
                    LastCommentTop = Nothing
                    LastCommentRight = Nothing

                    ' Resetting here makes each entry start untyped as vtVariant, with an empty
                    ' key and value.
                    CurrVarType = db.ESQLVarType.vtVariant
                    CandidateKey = ""
                    CurrValue = ""
                End If

                ' The recursion advances the shared ParsePos past the matching closing brace
                ' before this loop continues.
                ParseString(LastNode.Items, Level + 1)
            ElseIf ParseChar = ChildEndChar Then
                If StateActive(EParseStates.psKey) Then
                    CandidateKey = CandidateStr.ToString
                ElseIf StateActive(EParseStates.psValue) Then
                    CurrValue = StringToValue(CandidateStr.ToString)
                End If

                If ParseState <> EParseStates.psNone Then
                    CandidateStr.Clear()
                    LastNode = ParentList.Add(CandidateKey, CurrValue, CByte(CurrVarType), OverrideDublicatedKeys)

                    AddComment(LastNode, LastCommentTop, LastCommentRight)
                    LastCommentTop = Nothing
                    LastCommentRight = Nothing
                    CurrVarType = db.ESQLVarType.vtVariant
                    CandidateKey = ""
                    CurrValue = ""

                    ParseState = EParseStates.psNone
                End If

                ParsePos += 1
                Exit Sub
            ElseIf ParseChar = KeyValueConnectorChar Then
                CandidateKey = CandidateStr.ToString
                CandidateStr.Clear()
                ParseState = EParseStates.psVarType Or EParseStates.psValue
                ParsePos += 1
            ElseIf ParseChar = VarTypeChar Then
                CurrVarType = VarTypeStrToSQLVarType(CandidateStr.ToString)
                CandidateStr.Clear()
                ExcludeState(EParseStates.psVarType)
                IncludeState(EParseStates.psValue)
                ParsePos += 1
            ElseIf ParseChar = ValueEndChar Then
                If StateActive(EParseStates.psKey Or EParseStates.psValue Or EParseStates.psStrValue) Then
                    CurrVarType = VarTypeStrToSQLVarType(CurrVarType)
                    If StateActive(EParseStates.psKey) = False Then
                        CurrValue = StringToValue(CandidateStr.ToString)
                    Else
                        CandidateKey = CandidateStr.ToString
                    End If
                    CandidateStr.Clear()
                    ParseState = EParseStates.psNone
                    LastNode = ParentList.Add(CandidateKey, CurrValue, CByte(CurrVarType), OverrideDublicatedKeys)
                    AddComment(LastNode, LastCommentTop, LastCommentRight)
                    LastCommentTop = Nothing
                    LastCommentRight = Nothing

                    Debug.Assert(Not (CurrValue Is Nothing AndAlso CurrVarType <> db.ESQLVarType.vtString))

                    CurrVarType = db.ESQLVarType.vtVariant
                    CandidateKey = ""
                    CurrValue = ""
                End If
                ParsePos += 1
            ElseIf Char.IsLetterOrDigit(ParseStr, ParsePos) OrElse ParseStr.Chars(ParsePos) = "_" OrElse ParseStr.Chars(ParsePos) = "." OrElse ParseStr.Chars(ParsePos) = "-" Then
                If CandidateKey = "" Then
                    IncludeState(EParseStates.psKey)
                End If
                Do
                    CandidateStr.Add(ParseStr.Chars(ParsePos))
                    ParsePos += 1
                    If ParsePos < ParseLength AndAlso (Char.IsLetterOrDigit(ParseStr, ParsePos) OrElse ParseStr.Chars(ParsePos) = "_" OrElse ParseStr.Chars(ParsePos) = "." OrElse ParseStr.Chars(ParsePos) = "-") Then
                        'OK
                    Else
                        Exit Do
                    End If
                Loop
            Else
                'ignore...
                If ParseState <> EParseStates.psNone Then
                End If
                ParsePos += 1
            End If
        Loop While ParsePos < ParseLength

        ' At the end of the text an unterminated entry is still added: a lone word becomes a key,
        ' and text after '=' becomes its value, so a=1 without ';' yields one node.
        If StateActive(EParseStates.psKey) AndAlso CandidateKey = "" AndAlso CandidateStr.Length > 0 Then
            CandidateKey = CandidateStr.ToString
            CandidateStr.Clear()
        End If

        If CandidateKey <> "" Then
            CurrVarType = VarTypeStrToSQLVarType(CurrVarType)
            CurrValue = StringToValue(CandidateStr.ToString)
            LastNode = ParentList.Add(CandidateKey, CurrValue, CByte(CurrVarType), OverrideDublicatedKeys)
            AddComment(LastNode, LastCommentTop, LastCommentRight)
            LastCommentTop = Nothing
            LastCommentRight = Nothing
            Debug.Assert(Not (CurrValue Is Nothing AndAlso CurrVarType <> db.ESQLVarType.vtString))
        End If
    End Sub

    ''' <summary>
    ''' Pos is the character just before a comment. Scans backwards over spaces and tabs on the same
    ''' line and returns True only if another character appears before a line break or the start of
    ''' the text. For example, 'a=1; // x' is a right comment, while an indented '// x' line is not.
    ''' </summary>
    Public Function CommentIsRight(ByVal Pos As Integer) As Boolean
        If Pos = -1 Then Return False
        If ParseStr.Chars(Pos) = vbCr OrElse ParseStr.Chars(Pos) = vbLf Then Return False

        Dim c As Char
        Do While Pos >= 0
            c = ParseStr.Chars(Pos)
            If c = vbCr OrElse c = vbLf Then Return False
            If c <> " " AndAlso c <> vbTab Then Return True
            Pos -= 1
        Loop
        Return False
    End Function

    ''' <summary>
    ''' Overwrites both comments, so passing Nothing clears any comment the node already had.
    ''' </summary>
    Private Sub AddComment(ByVal Node As TDataNode, ByVal CommentTop As String, ByVal CommentRight As String)
        Node.CommentTop = CommentTop
        Node.CommentRight = CommentRight
    End Sub

    ''' <summary>
    ''' Resets the shared cursor and keeps calling ParseString at level 0 until all text is
    ''' consumed, because a stray closing brace at top level returns from ParseString early. Empty
    ''' text gives an empty list.
    ''' </summary>
    Public Function FromString(ByVal Expression As String) As TDataNodeList
        Dim RV As New TDataNodeList
        ParseStr = Expression
        ParseLength = ParseStr.Length
        ParseState = EParseStates.psNone
        ParsePos = 0

        If ParseLength > 0 Then
            Do
                ParseString(RV, 0)
            Loop While ParsePos < ParseLength
        End If

        Return RV
    End Function

    ''' <summary>
    ''' Format True gives indented output with comments; False gives compact single-line output
    ''' without comments.
    ''' </summary>
    Public Function ToStringObject(ByVal List As TDataNodeList, ByVal Format As Boolean) As TStringObject
        Dim RV As New TStringObject
        If Format Then
            ToStringRecursiveWellFormat(List, RV, 0)
        Else
            ToStringRecursive(List, RV, 0)
        End If
        Return RV
    End Function

    ''' <summary>
    ''' Both the parser and the writers call this at each recursion, so nesting is limited to levels
    ''' 0 through 99.
    ''' </summary>
    Friend Shared Sub CheckMaxDeep(ByVal Level As Integer)
        If Level >= 100 Then
            Throw New Exception("Zu viele verschachtelte Keys")
        End If
    End Sub

    ''' <summary>
    ''' The compact writer emits the key, then '=', an optional numeric type with '#', and the value
    ''' if the node has an attribute. It then writes either the children in braces or a ';'. The ';'
    ''' is left out after the last item of a list, because the parser also ends an entry at '}' or
    ''' the end of the text, e.g. a=1;b{c=2}.
    ''' </summary>
    Private Sub ToStringRecursive(ByVal List As TDataNodeList, ByVal sb As TStringObject, ByVal Level As Integer)
        CheckMaxDeep(Level)
        For Each Item As TDataNode In List.Values
            sb.Add(Item.Key)
            If Item.HasAttribute Then
                sb.Add(KeyValueConnectorChar)
                If Item.VarType <> db.ESQLVarType.vtVariant Then
                    sb.Add(CStr(CByte(Item.VarType)) & VarTypeChar)
                End If
                ValueToString(sb, Item.Value, False)
            End If
            If Item.HasChildren Then
                sb.Add(ChildBeginChar)
                ToStringRecursive(Item.Items, sb, Level + 1)
                sb.Add(ChildEndChar)
            Else
                ' IndexOfValue finds the item's position to tell whether it is the last one in the
                ' list.
                If List.IndexOfValue(Item) <> List.Count - 1 Then
                    sb.Add(ValueEndChar)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The indented writer gives each node its top comment lines, Level tabs, the entry and its
    ''' right comment, with children between braces on their own lines. Every item ends with a line
    ''' break.
    ''' </summary>
    Private Sub ToStringRecursiveWellFormat(ByVal List As TDataNodeList, ByVal sb As TStringObject, ByVal Level As Integer)
        CheckMaxDeep(Level)
        Dim Index As Integer = -1
        For Each Item As TDataNode In List.Values
            Index += 1
            ' A node with children below the root level is preceded by a blank line, unless the
            ' previous sibling also had children and so already wrote one.
            If Item.Parent IsNot Nothing AndAlso Item.HasChildren Then
                If Index = 0 Then
                    sb.Add(vbCrLf)
                ElseIf Not List.ItemByIndex(Index - 1).HasChildren Then
                    sb.Add(vbCrLf)
                End If
            End If

            ToStringRecursiveWellFormat_CommentTop(sb, Item, Level)
            ToStringRecursiveWellFormat_AddTab(sb, Level)
            sb.Add(Item.Key)
            If Item.HasAttribute Then
                sb.Add(KeyValueConnectorChar)
                If Item.VarType <> db.ESQLVarType.vtVariant Then
                    sb.Add(CStr(CByte(Item.VarType)) & VarTypeChar)
                End If
                ValueToString(sb, Item.Value, True)
            End If
            If Item.HasChildren Then
                ' For a parent, the right comment follows the key, before the opening brace on the
                ' next line.
                ToStringRecursiveWellFormat_CommentRight(sb, Item)
                sb.Add(vbCrLf)
                ToStringRecursiveWellFormat_AddTab(sb, Level)
                sb.Add(ChildBeginChar)
                sb.Add(vbCrLf)
                ToStringRecursiveWellFormat(Item.Items, sb, Level + 1)
                ToStringRecursiveWellFormat_AddTab(sb, Level)
                sb.Add(ChildEndChar)
            Else
                sb.Add(ValueEndChar)
                ToStringRecursiveWellFormat_CommentRight(sb, Item)
            End If
            ' A blank line follows each parent node, except the last one at root level.
            If Item.HasChildren Then
                If Not (Item.Parent Is Nothing AndAlso Index = List.Count - 1) Then
                    sb.Add(vbCrLf)
                End If
            End If
            sb.Add(vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' Normalizes CRLF to CR, splits on CR and writes each part as its own indented // line, which
    ''' matches the parser joining consecutive top comment lines with CR.
    ''' </summary>
    Private Sub ToStringRecursiveWellFormat_CommentTop(ByVal sb As TStringObject, ByVal Node As TDataNode, ByVal Level As Integer)
        If Node.CommentTop IsNot Nothing Then
            Dim Splitted() As String = SplitString(Replace(Node.CommentTop, vbCrLf, vbCr), vbCr, True)
            Dim i As Integer
            For i = 0 To Splitted.Length - 1
                ToStringRecursiveWellFormat_AddTab(sb, Level)
                sb.Add("//" & Splitted(i) & vbCrLf)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Line breaks become spaces because a // comment ends at the line break. The comment is
    ''' written on the entry's own line, which lets CommentIsRight classify it as a right comment
    ''' when parsed.
    ''' </summary>
    Private Sub ToStringRecursiveWellFormat_CommentRight(ByVal sb As TStringObject, ByVal Node As TDataNode)
        Dim tmp As String
        If Not Node.CommentRight Is Nothing Then
            tmp = Node.CommentRight
            If InStr(tmp, vbCr) <> 0 OrElse InStr(tmp, vbLf) <> 0 Then
                tmp = Replace(tmp, vbCrLf, " ")
                tmp = Replace(tmp, vbCr, " ")
                tmp = Replace(tmp, vbLf, " ")
            End If
            sb.Add(" //" & tmp)
        End If
    End Sub

    Private Sub ToStringRecursiveWellFormat_AddTab(ByVal sb As TStringObject, ByVal Level As Integer)
        Dim Pos As Integer
        For Pos = 0 To Level - 1
            sb.Add(vbTab)
        Next
    End Sub

    ''' <summary>
    ''' Writes Value bare when the parser would read it back as one token, and otherwise quoted via
    ''' AddStringValue. In formatted output only digits, '.' and a leading '-' stay bare, so -1.5 is
    ''' bare but abc is quoted. Compact output also leaves letters, '_' and '-' anywhere bare,
    ''' matching the parser's word characters. Nothing and the empty string both write no text.
    ''' </summary>
    Public Shared Sub ValueToString(ByVal sb As TStringObject, ByVal Value As String, ByVal Format As Boolean)
        Dim CharPos As Integer, MaxLen As Integer
        Dim PosChar As Char
        If Value Is Nothing Then
            Exit Sub
        End If
        MaxLen = Value.Length

        For CharPos = 0 To MaxLen - 1
            PosChar = Value.Chars(CharPos)
            If Format Then
                If Char.IsNumber(PosChar) = False AndAlso PosChar <> "." AndAlso _
                        Not (PosChar = "-" AndAlso CharPos = 0) Then
                    AddStringValue(sb, Value)
                    Exit Sub
                End If
            Else
                If Char.IsLetterOrDigit(PosChar) = False AndAlso PosChar <> "." AndAlso PosChar <> "-" AndAlso PosChar <> "_" Then
                    AddStringValue(sb, Value)
                    Exit Sub
                End If
            End If
        Next
        sb.Add(Value)
    End Sub

    ''' <summary>
    ''' Wraps the value in quote characters and doubles each embedded one, so it's becomes 'it''s'.
    ''' Values over 40000 characters are escaped with TStringObject.Replace instead of the VB
    ''' Replace function.
    ''' </summary>
    Public Shared Sub AddStringValue(ByVal sb As TStringObject, ByVal Value As String)
        sb.Add(StringChar)
        If Value.Length > 40000 Then
            Dim tmp As New TStringObject(Value)
            tmp.Replace(StringChar, StringChar & StringChar, False)
            sb.Add(tmp)
        Else
            sb.Add(Replace(Value, StringChar, StringChar & StringChar))
        End If
        sb.Add(StringChar)
    End Sub

    ''' <summary>
    ''' Reads the whole file into a byte array, converts it with CVert.BufferToString and parses the
    ''' result with FromString.
    ''' </summary>
    Public Function LoadFromFile(ByVal FileName As String) As TDataNodeList
        Dim fs As IO.FileStream = IO.File.OpenRead(FileName)
        Dim b(fs.Length - 1) As Byte
        fs.Read(b, 0, fs.Length)
        fs.Close()
        Return FromString(CVert.BufferToString(b))
    End Function

    Public Sub SaveToFile(ByVal FileName)

    End Sub
End Class
