''' <summary>
''' Element that validates a data object, returning a Boolean, and exposes IsValid.
''' </summary>
Public Interface IValidatableElement

    ReadOnly Property IsValid() As Boolean

    Function Validate(ByVal dataSource As Object) As Boolean

End Interface
