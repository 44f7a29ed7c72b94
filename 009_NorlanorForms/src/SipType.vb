''' <summary>
''' No explicit values, so ShowStandard is 0 and is the default.
''' </summary>
Public Enum SipType

    ShowStandard
    ShowNumeric
    ShowDate
    ShowTime
    ShowDateTime
    ShowSignature
    ShowSignatureReadOnly

End Enum
