' A condition that carries a font key, read from and written to the FontSK XML attribute.
Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace Config
Public Class cFontCondition
    Inherits cCondition

    Public Sub New()
        MyBase.New()
    End Sub
    <XmlAttribute("FontSK")> _
     Public Property FontSK() As String
        Get
            ' The key is kept in the inherited m_tag, so CStr turns it back into a string.
            Return CStr(m_tag)
        End Get
        Set(ByVal value As String)
            m_tag = value
        End Set
    End Property

End Class
End Namespace
