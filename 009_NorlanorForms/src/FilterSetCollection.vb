Imports System.Collections.ObjectModel

''' <summary>
''' The filter sets of a list filter element; bound as a list's data source by the filter dialog.
''' </summary>
Public Class FilterSetCollection
    Inherits Collection(Of FilterSet)
End Class
