Namespace Tokenizer
''' <summary>
''' Kinds of tokens. The groups stay together, because IsKeyWord, IsConst and IsCast test ranges.
''' Second names for the same kind stand at the end, so they do not shift the numbering.
''' </summary>
Public Enum ECodeToken
    Unkown
    ltString
    ltNumber
    ltQuotedString
    syWhiteSpace
    SyEndOfLine
    syEndOfCommand
    syComma
    syPoint
    syAddAdd
    sySubSub
    syPreProcessor
    brBraceBegin
    brBraceEnd
    brBigBraceBegin
    brBigBraceEnd
    brSmallBraceBegin
    brSmallBraceEnd
    mtAdd
    mtSub
    mtMul
    mtDiv
    mtDivInt
    mtMod
    mtExp
    mtAddString
    blEquals
    blUnEquals
    blLessThan
    blLessThanOrEquals
    blGreaterThan
    blGreaterThanOrEquals
    blIs
    btAnd
    btOr
    btXor
    btNot
    kwDim
    kwWhile
    kwDo
    kwFor
    kwEach
    kwIn
    kwIf
    kwTo
    kwStep
    kwElse
    kwElseIf
    kwTry
    kwCatch
    kwFinally
    kwClass
    kwAs
    kwNew
    kwCall
    kwPublic
    kwAddressOf
    kwReturn
    kwByRef
    kwExit
    kwThis
    kwGlobal
    ctTrue
    ctFalse
    ctNothing
    caType
    caLng
    caInt
    caShort
    caByte
    caBool
    caDbl
    caSng
    caDate
    caStr
    ' Second names used by the parser and the expressions.
    syRoute = syPreProcessor
    syADDR = kwAddressOf
    ctThis = kwThis
    ctGlobal = kwGlobal
    CType_ = caType
    CLng_ = caLng
    CInt_ = caInt
    CShort_ = caShort
    CByte_ = caByte
    CBool_ = caBool
    CDbl_ = caDbl
    CSng_ = caSng
    CDate_ = caDate
    CStr_ = caStr
End Enum

''' <summary>
''' Binding rank of a binary operator; the parser folds Mult first and Bool last.
''' </summary>
Public Enum EOperatorRang
    None
    Mult
    Add
    Liste
    Bool
End Enum
End Namespace
