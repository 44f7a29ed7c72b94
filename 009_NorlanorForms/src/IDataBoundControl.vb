''' <summary>
''' Implementers expose a read-write string holding a data source property name.
''' </summary>
Public Interface IDataBoundControl

    Property DataSourcePropertyName() As String

End Interface
