' XML configuration for a bitmap data element that carries the bound PropertyName. ToElement
' builds a BitmapDataElement, which copies these settings through ApplyConfig.
Imports System.Xml.Serialization

Namespace Config

  Public Class cBitmapDataElement
    Inherits cUIElementBase

    <XmlAttribute("PropertyName")> _
    Public PropertyName As String

#Region " Constructors "
    Public Sub New()
      'Empty constructor to assist with xml serialization
    End Sub

#End Region

#Region " ToElement "
    Public Overrides Function ToElement() As UIElementBase
      Dim uiElement As New BitmapDataElement
      uiElement.ApplyConfig(Me)

      Return uiElement
    End Function
#End Region

  End Class
End Namespace
