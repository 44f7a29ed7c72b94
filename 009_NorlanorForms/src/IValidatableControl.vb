''' <summary>
''' Contract for self-validating controls: they keep ValidationResults and expose IsValid. They
''' raise ValidationStateChanged with the new state and can move to the field a ValidationResult
''' names.
''' </summary>
Public Delegate Sub ValidationStateChangedEventHandler(ByVal sender As Object, ByVal isValid As Boolean)

Public Interface IValidatableControl

    ReadOnly Property ValidationResults() As ValidationResultCollection

    ReadOnly Property IsValid() As Boolean

    Event ValidationStateChanged As ValidationStateChangedEventHandler

    Function Validate() As Boolean

    Sub GoToInvalidField(ByVal ve As ValidationResult)

End Interface
