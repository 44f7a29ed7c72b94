' Print preview config read from a UIPrintPreview XML element; ToControl creates a UIPrintPreview
' and applies this config, including DataSourcePropertyName, to it.
Imports System.Xml.Serialization

Namespace Config
    <XmlType("UIPrintPreview")> _
    Public Class cUIPrintPreview
        Inherits cUIControlBase

        <XmlAttribute("DataSourcePropertyName")> _
        Public DataSourcePropertyName As String

        Public Overrides Function ToControl() As UIControlBase

            Dim ctrl As New UIPrintPreview
            ctrl.ApplyConfig(Me)
            Return ctrl

        End Function
    End Class
End Namespace
