' Two condition types that add no members beyond those inherited from cCondition.
Namespace Config
  Public Class cPerformValidationCondition
    Inherits cCondition

  End Class

  Public Class cBlinkCondition
    Inherits cCondition

  End Class

End Namespace
