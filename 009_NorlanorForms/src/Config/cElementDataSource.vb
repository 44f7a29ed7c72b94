' XML-serialized settings that bind an element to a data source; each public field maps to a
' same-named attribute, and Target defaults to "Text".
Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace Config
Public Class cElementDataSource

    <XmlAttribute("Target")> _
       Public Target As String

    <XmlAttribute("PropertyName")> _
       Public PropertyName As String

    <XmlAttribute("FormatStringRK")> _
       Public FormatStringRK As String

    <XmlAttribute("ValidValueKey")> _
      Public ValidValueKey As String

    Sub New()
        Target = "Text"
    End Sub
End Class
End Namespace
