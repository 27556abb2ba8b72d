' Enumerations that classify formula tokens by kind and subkind, plus a choice among four
' translator identifiers.
Namespace Differencing.Fml
Friend Enum TokenType
    Noop
    Operand
    [Function]
    Subexpression
    Argument
    OperatorPrefix
    OperatorInfix
    OperatorPostfix
    Whitespace
    Unknown
End Enum

Friend Enum TokenSubType
    [Default]
    Start
    [End]
    Text
    Number
    Logical
    [Error]
    RangeError
    [Range]
    Math
    Concatenation
    Intersection
    Union
End Enum

Friend Enum TranslatorID
    enA1
    enRC
    lcA1
    lcRC
End Enum
End Namespace
