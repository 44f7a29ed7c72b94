' Holds a checkbox's XML config on top of the shared element fields: theme keys for its true and
' false icons, the bound property name, an editable flag and a list of edit conditions. ToElement
' creates a CheckBoxElement and hands this config to its ApplyConfig, which copies the settings
' across.
Imports System.Xml.Serialization

Namespace Config
Public Class cCheckboxElement
    Inherits cUIElementBase

    <XmlAttribute("TrueIconSK")> Public TrueIconSK As String
    <XmlAttribute("FalseIconSK")> Public FalseIconSK As String
    <XmlAttribute("PropertyName")> Public PropertyName As String
    <XmlAttribute("Editable")> Public IsEditable As Boolean

    <XmlElement("EditConditions")> _
    Public Property EditConditions() As cConditionCollection
        Get
            Return (m_editConditions)
        End Get
        Set(ByVal Value As cConditionCollection)
            m_editConditions = Value
        End Set
    End Property

    Private m_editConditions As cConditionCollection

    ''' <summary>
    ''' Starting with an empty collection keeps EditConditions from being Nothing when the XML has
    ''' no EditConditions element.
    ''' </summary>
    Public Sub New()
        m_editConditions = New cConditionCollection()
    End Sub

    Public Overrides Function ToElement() As UIElementBase
        Dim CheckBoxElement As New CheckBoxElement()
        CheckBoxElement.ApplyConfig(Me)
        Return (CheckBoxElement)
    End Function
End Class
End Namespace
