''' <summary>
''' Implementers expose a read-write integer tab index through this single property.
''' </summary>
Public Interface ITabIndexUser

    Property TabIndex() As Integer

End Interface
