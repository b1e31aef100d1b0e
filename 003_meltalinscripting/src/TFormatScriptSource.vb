' Re-formats script source by tokenizing it and rebuilding the text token by token. Keywords and
' constants get one leading capital, casts two, and three keywords a fixed mixed case. Spaces are
' set around operators and after commas, other whitespace inside a line is collapsed, and each
' line's leading whitespace becomes two spaces per open brBigBraceBegin.
Imports meltalin.scripting.Tokenizer

Public Class TFormatScriptSource

    Public Function Format(ByVal Source As String) As String
        Dim tok As New TScriptTokenizer(Source, Nothing, Nothing)
        Return Format(tok.GetTokenFile.Tokens)
    End Function


    Public Function Format(ByVal Tokens() As meltalin.scripting.Tokenizer.TCodeToken) As String
        Dim NewLine As Boolean
        Dim strIdent As Integer
        Dim sb As New System.Text.StringBuilder
        NewLine = True

        For Each tok In Tokens
            Dim strOut = tok.Value
            ' The level drops while handling the token just before a brBigBraceEnd, such as the
            ' line break or leading whitespace in front of it, so the closing brace's own line is
            ' indented one step less.
            If tok.NextTokenIs(Tokenizer.ECodeToken.brBigBraceEnd) Then strIdent -= 1


            Select Case tok.Token
                Case ECodeToken.kwAddressOf : strOut = "AddressOf"
                Case ECodeToken.kwElseIf : strOut = "ElseIf"
                Case ECodeToken.kwByRef : strOut = "ByRef"
                Case Else
                    ' Example: 'WHILE' becomes 'While', and a cast such as 'cint' becomes 'CInt'.
                    If tok.IsKeyWord OrElse tok.IsConst Then
                        strOut = Char.ToUpper(strOut(0)) & strOut.Substring(1).ToLower
                    ElseIf tok.IsCast Then
                        strOut = Char.ToUpper(strOut(0)) & Char.ToUpper(strOut(1)) & strOut.Substring(2).ToLower
                    End If
            End Select


            ' With + as an operator, 'a+b,c' becomes 'a + b, c': a space goes before an operator
            ' and after an operator or comma, unless whitespace is already there.
            If CorrectSource_SeperateBefore(tok.NextToken) Then
                If tok.Token <> Tokenizer.ECodeToken.syWhiteSpace Then
                    strOut = strOut & " "
                End If
            End If

            If CorrectSource_SeperateAfter(tok) Then
                If tok.NextTokenIs(Tokenizer.ECodeToken.syWhiteSpace) = False Then
                    strOut = strOut & " "
                End If
            End If
            ' At a line start the indent is two spaces per level and replaces a leading whitespace
            ' token instead of adding to it.
            If newLine Then
                newLine = False
                Dim ident As String = ""
                For i = 0 To strIdent - 1
                    ident &= "  "
                Next
                If tok.Token = Tokenizer.ECodeToken.syWhiteSpace Then
                    strOut = ident
                Else
                    strOut = ident & strOut
                End If
            Else
                ' Inside a line, whitespace is dropped before a comma, before brBraceEnd and after
                ' brBraceBegin; any other whitespace becomes one space.
                If tok.Token = Tokenizer.ECodeToken.syWhiteSpace Then
                    'always replace a tab with two spaces
                    strOut = Replace(strOut, vbTab, "  ", , , CompareMethod.Binary)
                    'remove double spaces
                    If CorrectSource_SeperateAfter(tok.NextToken) AndAlso Not CorrectSource_SeperateBefore(tok.NextToken) Then
                        strOut = ""
                    ElseIf tok.NextTokenIs(Tokenizer.ECodeToken.brBraceEnd) Then
                        strOut = ""
                    ElseIf tok.LastToken IsNot Nothing AndAlso tok.LastToken.Token = Tokenizer.ECodeToken.brBraceBegin Then
                        strOut = ""
                    ElseIf Not newLine Then
                        strOut = " "
                    End If
                    newLine = False
                Else
                    newLine = False
                End If
            End If

            ' A line end makes the next token take the indent; brBigBraceBegin raises the level
            ' only after it is written, so only the lines after it move right.
            If tok.Token = Tokenizer.ECodeToken.SyEndOfLine Then newLine = True
            If tok.Token = Tokenizer.ECodeToken.brBigBraceBegin Then strIdent += 1
            sb.Append(strOut)
        Next
        Return sb.ToString

    End Function

    Private Function CorrectSource_SeperateBefore(ByVal tok As TCodeToken) As Boolean
        If tok Is Nothing Then Return False
        Return tok.IsOperator
    End Function

    Private Function CorrectSource_SeperateAfter(ByVal tok As TCodeToken) As Boolean
        If tok Is Nothing Then Return False
        Return tok.IsOperator OrElse tok.Token = Tokenizer.ECodeToken.syComma
    End Function

End Class
