Namespace Tokenizer
''' <summary>
''' One piece of the source text: its kind, its text, and where it stands (Line and Column count
''' from 0, Index is the character offset). LastToken and NextToken chain the tokens of a file.
''' </summary>
Public Class TCodeToken
    Private _Token As ECodeToken
    Private _Value As String
    Private _Line As Integer
    Private _Column As Integer
    Private _Index As Integer
    Private _Length As Integer
    Private _File As TCodeTokenFile
    Friend _Script As TScriptCode
    Public LastToken As TCodeToken
    Public NextToken As TCodeToken

    Public Sub New(ByVal Token As ECodeToken, ByVal Value As String, ByVal Line As Integer, ByVal Column As Integer, ByVal Index As Integer, ByVal File As TCodeTokenFile)
        _Token = Token
        _Value = Value
        _Line = Line
        _Column = Column
        _Index = Index
        _Length = Value.Length
        _File = File
    End Sub

    Public ReadOnly Property Token() As ECodeToken
        Get
            Return _Token
        End Get
    End Property

    Public ReadOnly Property Value() As String
        Get
            Return _Value
        End Get
    End Property

    ''' <summary>
    ''' Replaces the text, e.g. to write a name in the casing it was declared with.
    ''' </summary>
    Public Sub SetValue(ByVal Value As String)
        _Value = Value
    End Sub

    ''' <summary>
    ''' A quoted string without its quotes and with doubled quotes made single: 'it''s' gives it's.
    ''' Other tokens give their text.
    ''' </summary>
    Public ReadOnly Property ValueUnquoted() As String
        Get
            If _Token <> ECodeToken.ltQuotedString OrElse _Value.Length < 2 Then Return _Value
            Dim q As String = _Value.Substring(0, 1)
            Return _Value.Substring(1, _Value.Length - 2).Replace(q & q, q)
        End Get
    End Property

    Public ReadOnly Property Line() As Integer
        Get
            Return _Line
        End Get
    End Property

    Public ReadOnly Property Column() As Integer
        Get
            Return _Column
        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return _Index
        End Get
    End Property

    Public ReadOnly Property File() As TCodeTokenFile
        Get
            Return _File
        End Get
    End Property

    ''' <summary>
    ''' Set by the parser; Nothing before the tokens are parsed.
    ''' </summary>
    Public ReadOnly Property Script() As TScriptCode
        Get
            Return _Script
        End Get
    End Property

    Public Function NextTokenIs(ByVal Token As ECodeToken) As Boolean
        Return NextToken IsNot Nothing AndAlso NextToken.Token = Token
    End Function

    Public Function NextTokenIsOperator() As Boolean
        Return NextToken IsNot Nothing AndAlso NextToken.IsOperator
    End Function

    Public ReadOnly Property IsCast() As Boolean
        Get
            Return _Token >= ECodeToken.caType AndAlso _Token <= ECodeToken.caStr
        End Get
    End Property

    Public ReadOnly Property IsLiteral() As Boolean
        Get
            Return _Token = ECodeToken.ltString OrElse _Token = ECodeToken.ltNumber OrElse _Token = ECodeToken.ltQuotedString
        End Get
    End Property

    Public ReadOnly Property IsKeyWord() As Boolean
        Get
            Return _Token >= ECodeToken.kwDim AndAlso _Token <= ECodeToken.kwGlobal
        End Get
    End Property

    Public ReadOnly Property IsConst() As Boolean
        Get
            Return _Token >= ECodeToken.ctTrue AndAlso _Token <= ECodeToken.ctNothing
        End Get
    End Property

    ''' <summary>
    ''' Binary operators only; not, ++ and -- are not operators here.
    ''' </summary>
    Public ReadOnly Property IsOperator() As Boolean
        Get
            Return OperatorRang <> EOperatorRang.None
        End Get
    End Property

    Public ReadOnly Property OperatorRang() As EOperatorRang
        Get
            Select Case _Token
                Case ECodeToken.mtMul, ECodeToken.mtDiv, ECodeToken.mtDivInt, ECodeToken.mtMod, ECodeToken.mtExp
                    Return EOperatorRang.Mult
                Case ECodeToken.mtAdd, ECodeToken.mtSub, ECodeToken.mtAddString
                    Return EOperatorRang.Add
                Case ECodeToken.blEquals To ECodeToken.blIs
                    Return EOperatorRang.Liste
                Case ECodeToken.btAnd, ECodeToken.btOr, ECodeToken.btXor
                    Return EOperatorRang.Bool
                Case Else
                    Return EOperatorRang.None
            End Select
        End Get
    End Property

    ''' <summary>
    ''' True when Offset lies on the token or right after its last character.
    ''' </summary>
    Public Function MatchOffset(ByVal Offset As Integer) As Boolean
        Return Offset >= _Index AndAlso Offset <= _Index + _Length
    End Function
End Class

''' <summary>
''' The tokens of one source. IncludeTokens holds the tokens of the included files followed by
''' Tokens; it is what gets compiled. Code caches the compiled script for a host.
''' </summary>
Public Class TCodeTokenFile
    Public Name As String
    Public State As Object
    Public Tokens() As TCodeToken
    Public IncludeTokens() As TCodeToken
    Public Code As TScriptCode
End Class
End Namespace
