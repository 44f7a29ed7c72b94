' Describes an icon element in XML: a default icon key, a blink icon key with a Blink flag,
' whether the image is loaded from a file, and two condition lists, one for picking icons and one
' for blinking. ToElement creates an IconElement and passes this config to its ApplyConfig.
Imports System.Xml.Serialization

Namespace Config
Public Class cIconElement
    Inherits cUIElementBase

    <XmlAttribute("DefaultIconSK")> Public DefaultIconSK As String

    <XmlAttribute("BlinkIconSK")> Public BlinkIconSK As String
    <XmlAttribute("Blink")> Public Blink As Boolean

    <XmlAttribute("LoadImageFromFile")> Public LoadImageFromFile As Boolean

    Private m_iconConditions As cConditionCollection
    <XmlElement("IconConditions")> Public Property IconConditions() As cConditionCollection
        Get
            Return (m_iconConditions)
        End Get
        Set(ByVal Value As cConditionCollection)
            m_iconConditions = Value
        End Set
    End Property

    Private m_blinkConditions As cConditionCollection
    <XmlElement("BlinkConditions")> Public Property BlinkConditions() As cConditionCollection
        Get
            Return (m_blinkConditions)
        End Get
        Set(ByVal Value As cConditionCollection)
            m_blinkConditions = Value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance of this class.
    ''' </summary>
    Public Sub New()
        ' Both lists start empty, so they are not Nothing when the XML leaves out IconConditions
        ' or BlinkConditions.
        m_iconConditions = New cConditionCollection()
        m_blinkConditions = New cConditionCollection()
    End Sub
    Public Overrides Function ToElement() As UIElementBase
        Dim iconElement As New IconElement()
        iconElement.ApplyConfig(Me)
        Return (iconElement)
    End Function
End Class
End Namespace
