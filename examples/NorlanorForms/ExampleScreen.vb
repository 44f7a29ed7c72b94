''' <summary>
''' A screen with sample data for the blueprints to bind to.
''' </summary>
Public Class ExampleScreen
    Inherits NorlanorScreen

    Public Sub New(ByVal configFilePath As String)
        MyBase.New(configFilePath)
    End Sub

    Public Property CustomerName As String = "Ada Lovelace"
    Public Property Quantity As Integer = 12
    Public Property Price As Double = 2.5
    Public Property Visited As DateTime = New DateTime(2026, 12, 1, 9, 30, 0)
    Public Property Approved As Boolean = True
    Public Property Level As Integer = 40
    Public Property Notes As String = "A long note that does not fit into its field on a small screen, so its full text is shown on request."
End Class
