''' <summary>
''' Controls filtered by a ConditionCollection, with filtering able to be suspended and resumed.
''' </summary>
Public Interface IFilterableControl
    ReadOnly Property Filters() As ConditionCollection
    Sub SuspendFiltering()
    Sub ResumeFiltering()
End Interface
