' Reads a "Form" XML element, adding a CacheForm flag to the fields and child lists inherited from
' cUIControlBase.
Imports System.Xml.Serialization

Namespace Config
<XmlTypeAttribute("Form")> Public Class cForm
    Inherits cUIControlBase

    <XmlAttribute("CacheForm")> Public CacheForm As Boolean

    Public Overrides Function ToControl() As UIControlBase
        Return (Nothing)
    End Function
End Class
End Namespace
