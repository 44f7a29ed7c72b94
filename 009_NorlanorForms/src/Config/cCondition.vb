Imports System.Xml.Serialization

Namespace Config
''' <summary>
''' Tag is ignored by the serializer. Subclasses expose it under their own XML attribute, so the XML
''' name depends on the condition kind.
''' </summary>
Public Class cCondition
    <XmlAttribute("PropertyName")> Public PropertyName As String
    <XmlAttribute("Operator")> Public [Operator] As Integer
    <XmlAttribute("PropertyToCompare")> Public PropertyToCompare As String
    <XmlAttribute("ValueToCompare")> Public ValueToCompare As String
    ' this is a generic property; 
    ' - for visible/selectable conditions or anything that sets a simple property, 'tag' is the property name
    ' - for states, tag is the state name
    ' - for color, tag is the color theme key
    ' - for iconconditions, tag is the Icon theme key
    Protected m_tag As String
    <XmlIgnore()> Public Property Tag() As String
        Get
            Return (m_tag)
        End Get
        Set(ByVal Value As String)
            m_tag = Value
        End Set
    End Property

    Public Sub New()
    End Sub
End Class

Public Class cVisibleCondition
    Inherits cCondition

    Public Sub New()
        MyBase.New()
    End Sub
End Class
End Namespace
