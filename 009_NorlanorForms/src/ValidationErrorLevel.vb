''' <summary>
''' No explicit values, so ValidationIgnore is 0 and is the default ErrorLevel of a new
''' ValidationResult.
''' </summary>
Public Enum ValidationErrorLevel
    ValidationIgnore
    ValidationWarning
    ValidationError
End Enum
