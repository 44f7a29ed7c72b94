' Holds a slider's XML config: the bound property name, its MinValue and MaxValue, whether ticks
' show, and a TickIntervalPct setting. ToElement builds a SliderElement and applies this config to
' it.
Imports System.Xml.Serialization

Namespace Config
Public Class cSliderElement
    Inherits cUIElementBase

    <XmlAttribute("PropertyName")> Public PropertyName As String

    <XmlAttribute("ShowTicks")> Public ShowTicks As Boolean
    <XmlAttribute("MinValue")> Public MinValue As Integer
    <XmlAttribute("MaxValue")> Public MaxValue As Integer
    <XmlAttribute("TickIntervalPct")> Public TickIntervalPct As Integer

    Public Overrides Function ToElement() As UIElementBase

        Dim slider As New SliderElement()
        slider.ApplyConfig(Me)

        Return (slider)
    End Function
End Class
End Namespace
