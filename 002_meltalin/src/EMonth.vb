''' <summary>
''' German month names numbered 1 to 12, so each value equals its month number.
''' </summary>
Public Enum EMonth
    Januar = 1
    Februar
    März
    April
    Mai
    Juni
    Juli
    August
    September
    Oktober
    November
    Dezember
End Enum
