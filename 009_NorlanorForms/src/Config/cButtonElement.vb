' Configuration for a button read from XML: resource keys for two texts, an icon key, the
' alignment of each, fonts and fore colors for both texts, and its data sources. ToElement turns
' this configuration into a runtime ButtonElement by passing itself to that element's ApplyConfig.
Imports System.Xml.Serialization

Namespace Config

    Public Class cButtonElement
        Inherits cUIElementBase

#Region " Properties "

        <XmlAttribute("TextRK")> _
        Public TextRK As String

        <XmlAttribute("Text2RK")> _
        Public Text2RK As String

        <XmlAttribute("IconSK")> _
        Public IconSK As String

        <XmlAttribute("TextAlign")> _
        Public TextAlign As Integer

        <XmlAttribute("Text2Align")> _
        Public Text2Align As Integer

        <XmlAttribute("IconAlign")> _
        Public IconAlign As Integer

        <XmlAttribute("FontSK")> _
        Public FontSK As String

        <XmlAttribute("Font2SK")> _
        Public Font2SK As String

        <XmlAttribute("ForeColorSK")> _
        Public ForeColorSK As String

        <XmlAttribute("ForeColor2SK")> _
        Public ForeColor2SK As String

        <XmlElement("ElementDataSources")> _
        Public Property ElementDataSources() As cElementDataSources

#End Region

#Region " Methods "

        Public Sub New()

            ' Created here so a button whose XML has no ElementDataSources child still has an
            ' object to read rather than Nothing.
            Me.ElementDataSources = New cElementDataSources()

        End Sub

        ''' <summary>
        ''' A new ButtonElement is built on each call, so every call returns a separate instance
        ''' configured from the same settings.
        ''' </summary>
        Public Overrides Function ToElement() As UIElementBase

            Dim element As New ButtonElement
            element.ApplyConfig(Me)
            Return element

        End Function

#End Region

    End Class

End Namespace
