Imports Norlanor.Forms.Printing

''' <summary>
''' A screen with sample data for the blueprints to bind to.
''' </summary>
Public Class ExampleScreen
    Inherits NorlanorScreen

    Public Sub New(ByVal configFilePath As String)
        MyBase.New(configFilePath)
        Report.PrintCommands =
            "<Report name='Example' width='400' height='300' printerDPI='203'>" &
            "<F n='Tahoma' s='10' b='true' i='false' u='false'/>" &
            "<DT x='10' y='10' w='380' h='30' ww='false' a='0' t='Site report'/>" &
            "<DL x1='10' y1='45' x2='390' y2='45'/>" &
            "<F n='Tahoma' s='8' b='false' i='false' u='false'/>" &
            "<DT x='10' y='55' w='380' h='200' ww='true' a='0' t='" & Notes & "'/></Report>"
    End Sub

    Public Property CustomerName As String = "Ada Lovelace"
    Public Property Quantity As Integer = 12
    Public Property Price As Double = 2.5
    Public Property Visited As DateTime = New DateTime(2026, 12, 1, 9, 30, 0)
    Public Property Approved As Boolean = True
    Public Property Level As Integer = 40
    Public Property Colour As String = "G"
    Public Property Signature As String = ""
    Public Property Notes As String = "A long note that does not fit into its field on a small screen, so its full text is shown on request."
    Public Property Report As New PrintReportHeader()
    Public Property Items As New List(Of ExampleItem) From {
        New ExampleItem("North cell", "Landfill A", 12.5, True),
        New ExampleItem("South cell", "Landfill A", 3.25, False),
        New ExampleItem("Gas well 7", "Landfill B", 40.0, False),
        New ExampleItem("Leachate sump", "Landfill B", 0.5, True),
        New ExampleItem("Perimeter", "Landfill C", 7.75, False)}
End Class

''' <summary>
''' One row of the example list.
''' </summary>
Public Class ExampleItem
    Public Sub New(ByVal name As String, ByVal category As String, ByVal amount As Double, ByVal done As Boolean)
        Me.Name = name
        Me.Category = category
        Me.Amount = amount
        Me.Done = done
    End Sub

    Public Property Name As String
    Public Property Category As String
    Public Property Amount As Double
    Public Property Done As Boolean
End Class
