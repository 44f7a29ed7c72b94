' XML configuration record that holds only the FileName attribute of an include entry.
Imports System.Xml.Serialization

Namespace Config
  Public Class cInclude

#Region " Public Properties "
#Region " FileName "
    <XmlAttribute("FileName")> _
      Public FileName As String
#End Region
#End Region

  End Class
End Namespace
