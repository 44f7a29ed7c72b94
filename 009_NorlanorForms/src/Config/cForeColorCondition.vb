' A condition whose ForeColorSK XML attribute is stored in the shared tag field, so Tag and
' ForeColorSK always read the same value.
Imports System.Xml.Serialization

Namespace Config
Public Class cForeColorCondition
    Inherits cCondition

    <XmlAttributeAttribute("ForeColorSK")> Public Property ForeColorSK() As String
        Get
            Return m_tag
        End Get
        Set(ByVal value As String)
            m_tag = value
        End Set
    End Property
End Class
End Namespace
