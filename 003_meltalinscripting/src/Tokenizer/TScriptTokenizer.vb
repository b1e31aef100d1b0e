Namespace Tokenizer
''' <summary>
''' Returns the tokens of the file named by Name, or Nothing when it cannot be had. TokenFile is the
''' including file, so its State reaches the host.
''' </summary>
Public Delegate Function DScriptTokenizerGetIncludeSource(ByVal Name As String, ByVal TokenFile As TCodeTokenFile) As TCodeToken()

''' <summary>
''' Cuts a source into tokens. White space and line ends are tokens too, so joining all token
''' values gives the source back. Words go through ScriptLib.GetTokenConst, so ScriptLib.Init must
''' have run. "#include name;" asks Include for the tokens of that file.
''' </summary>
Public Class TScriptTokenizer
    Private _Source As String
    Private _State As Object
    Private _Include As DScriptTokenizerGetIncludeSource
    Private _HasError As Boolean = False
    Public FileName As String = ""

    Public Sub New(ByVal Source As String, ByVal State As Object, ByVal Include As DScriptTokenizerGetIncludeSource)
        _Source = Source
        _State = State
        _Include = Include
    End Sub

    ''' <summary>
    ''' Set by GetTokenFile for an unknown character or a string without its closing quote.
    ''' </summary>
    Public ReadOnly Property HasError() As Boolean
        Get
            Return _HasError
        End Get
    End Property

    Public Function GetTokenFile() As TCodeTokenFile
        Dim file As New TCodeTokenFile
        file.Name = FileName
        file.State = _State
        Dim s As String = If(_Source, "")
        Dim lst As New List(Of TCodeToken)
        Dim pos, line, col As Integer
        While pos < s.Length
            Dim c As Char = s(pos)
            Dim len As Integer = 1
            Dim tok As ECodeToken
            If c = vbCr OrElse c = vbLf Then
                tok = ECodeToken.SyEndOfLine
                If c = vbCr AndAlso pos + 1 < s.Length AndAlso s(pos + 1) = vbLf Then len = 2
            ElseIf Char.IsWhiteSpace(c) Then
                tok = ECodeToken.syWhiteSpace
                While pos + len < s.Length AndAlso Char.IsWhiteSpace(s(pos + len)) AndAlso s(pos + len) <> vbCr AndAlso s(pos + len) <> vbLf
                    len += 1
                End While
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                While pos + len < s.Length AndAlso (Char.IsLetterOrDigit(s(pos + len)) OrElse s(pos + len) = "_"c)
                    len += 1
                End While
                tok = SymbolToken(s.Substring(pos, len))
                If tok = ECodeToken.Unkown Then tok = ECodeToken.ltString
            ElseIf Char.IsDigit(c) Then
                While pos + len < s.Length AndAlso Char.IsDigit(s(pos + len))
                    len += 1
                End While
                If pos + len + 1 < s.Length AndAlso s(pos + len) = "."c AndAlso Char.IsDigit(s(pos + len + 1)) Then
                    len += 1
                    While pos + len < s.Length AndAlso Char.IsDigit(s(pos + len))
                        len += 1
                    End While
                End If
                tok = ECodeToken.ltNumber
            ElseIf c = "'"c OrElse c = """"c Then
                ' A doubled quote stands for the quote itself; the string must end on its line.
                tok = ECodeToken.ltQuotedString
                Dim closed As Boolean = False
                While pos + len < s.Length AndAlso s(pos + len) <> vbCr AndAlso s(pos + len) <> vbLf
                    len += 1
                    If s(pos + len - 1) = c Then
                        If pos + len < s.Length AndAlso s(pos + len) = c Then
                            len += 1
                        Else
                            closed = True
                            Exit While
                        End If
                    End If
                End While
                If Not closed Then _HasError = True
            Else
                tok = ECodeToken.Unkown
                If pos + 1 < s.Length Then tok = SymbolToken(s.Substring(pos, 2))
                If tok <> ECodeToken.Unkown Then len = 2 Else tok = SymbolToken(c)
                If tok = ECodeToken.Unkown Then _HasError = True
            End If
            lst.Add(New TCodeToken(tok, s.Substring(pos, len), line, col, pos, file))
            pos += len
            If tok = ECodeToken.SyEndOfLine Then
                line += 1
                col = 0
            Else
                col += len
            End If
        End While
        For i As Integer = 1 To lst.Count - 1
            lst(i - 1).NextToken = lst(i)
            lst(i).LastToken = lst(i - 1)
        Next
        file.Tokens = lst.ToArray
        file.IncludeTokens = GetIncludeTokens(file)
        Return file
    End Function

    ''' <summary>
    ''' The tokens of every "#include name" in order, then the file's own tokens.
    ''' </summary>
    Private Function GetIncludeTokens(ByVal file As TCodeTokenFile) As TCodeToken()
        Dim res As New List(Of TCodeToken)
        If _Include IsNot Nothing Then
            Dim words As TCodeToken() = file.Tokens.Where(Function(t) t.Token <> ECodeToken.syWhiteSpace AndAlso t.Token <> ECodeToken.SyEndOfLine).ToArray
            For i As Integer = 0 To words.Length - 3
                If words(i).Token = ECodeToken.syPreProcessor AndAlso words(i + 1).Value.ToLower = "include" Then
                    Dim inc As TCodeToken() = _Include(words(i + 2).ValueUnquoted, file)
                    If inc IsNot Nothing Then res.AddRange(inc)
                End If
            Next
        End If
        res.AddRange(file.Tokens)
        Return res.ToArray
    End Function

    ''' <summary>
    ''' Words and symbols from ScriptLib's table, then the ones only the tokenizer knows.
    ''' </summary>
    Private Function SymbolToken(ByVal Text As String) As ECodeToken
        Dim tok As ECodeToken = ScriptLib.GetTokenConst(Text)
        If tok = ECodeToken.Unkown Then tok = OwnToken(Text)
        Return tok
    End Function

    ''' <summary>
    ''' Operators and symbols that TCodeExpressionOperator and the parser accept but ScriptLib's
    ''' table does not list.
    ''' </summary>
    Private Function OwnToken(ByVal Text As String) As ECodeToken
        Select Case Text.ToUpper
            Case "=" : Return ECodeToken.blEquals
            Case "<>" : Return ECodeToken.blUnEquals
            Case "++" : Return ECodeToken.syAddAdd
            Case "--" : Return ECodeToken.sySubSub
            Case "\" : Return ECodeToken.mtDivInt
            Case ":" : Return ECodeToken.mtDiv
            Case "^" : Return ECodeToken.mtExp
            Case "MOD" : Return ECodeToken.mtMod
            Case "XOR" : Return ECodeToken.btXor
            Case Else : Return ECodeToken.Unkown
        End Select
    End Function
End Class
End Namespace
