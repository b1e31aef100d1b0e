''' <summary>
''' Token kinds for a lexer: literal kinds, an equals sign, three bracket pairs, punctuation, line
''' ends, whitespace and comments, with Unkown as the zero default.
''' </summary>
Public Enum ENodeToken
    Unkown
    ltString
    ltNumber
    ltQuotedString
    blEquals
    brBraceBegin
    brBraceEnd
    brBigBraceBegin
    brBigBraceEnd
    brSmallBraceBegin
    brSmallBraceEnd
    syPoint
    syComma
    syEndOfCommand
    SyEndOfLine
    syWhiteSpace
    syComment
End Enum
