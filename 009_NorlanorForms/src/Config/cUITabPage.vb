Imports System.Xml.Serialization

Namespace Config
''' <summary>
''' A tab page of a UITab read from XML: the control settings, its child controls and the icon.
''' </summary>
Public Class cUITabPage
    Inherits cUIControlBase

    <XmlAttribute("IconSK")> Public IconSK As String

    ''' <summary>
    ''' A tab page is not a UIControlBase: GenerateUIControls builds it as a UITabPage.
    ''' </summary>
    Public Overrides Function ToControl() As UIControlBase
        Throw New NotSupportedException("A UITabPage is built by its UITab.")
    End Function
End Class
End Namespace
