''' <summary>
''' Input masks: signed or positive integers, decimals and currency, dates, times or both.
''' </summary>
Public Enum EditMask
    None = 0
    PositiveInteger = 1
    PositiveCurrency = 2
    PositiveDecimal = 3
    SignedInteger = 4
    SignedCurrency = 5
    SignedDecimal = 6
    Dates = 7
    Times = 8
    DateTimes = 9
End Enum
