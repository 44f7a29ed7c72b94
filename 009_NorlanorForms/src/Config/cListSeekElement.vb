' XML-deserialized settings for a list seek element. ToElement turns them into a runtime
' ListSeekElement by passing this object to the new element's ApplyConfig.
Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace Config
Public Class cListSeekElement
    Inherits cTextElementBase

    <XmlAttribute("PropertyName")> _
    Public PropertyName As String

    <XmlAttribute("IconSK")> _
    Public IconSK As String

    <XmlAttribute("EditMask")> _
    Public EditMask As Integer

    <XmlAttribute("AutoWildCardStart")> _
    Public AutoWildCardStart As Boolean

    <XmlAttribute("AutoWildCardEnd")> _
    Public AutoWildCardEnd As Boolean

    Public Overrides Function ToElement() As UIElementBase

        ' Each call builds a new element, so every caller gets its own instance configured from
        ' the same settings.
        Dim o As New ListSeekElement
        o.ApplyConfig(Me)

        Return o

    End Function

    Public Sub New()
        MyBase.New()
    End Sub
End Class
End Namespace
