' Holds one layout area read from XML: its Width and Height attributes and the list of UI element
' configurations placed in it. Each child element of the area is turned into the configuration
' class named for it below and added to UIElementList.
Imports System.Collections.Generic
Imports System.Xml.Serialization

Namespace Config
    Public Class cArea

#Region " Properties "

        Private m_uiElementList As List(Of cUIElementBase)

        <XmlAttribute("Width")> _
        Public Width As Integer

        <XmlAttribute("Height")> _
        Public Height As Integer

        ''' <summary>
        ''' Each XmlElement attribute pairs a child element name with the subclass the serializer
        ''' creates, so a name not listed here is not read into the list; a new element type needs
        ''' its own mapping here.
        ''' </summary>
        <XmlElement("SliderElement", GetType(cSliderElement)), _
        XmlElement("SignatureElement", GetType(cSignatureElement)), _
        XmlElement("DataElement", GetType(cDataElement)), _
        XmlElement("CheckBoxElement", GetType(cCheckboxElement)), _
        XmlElement("CalculatedElement", GetType(cCalculatedElement)), _
        XmlElement("ButtonElement", GetType(cButtonElement)), _
        XmlElement("IconElement", GetType(cIconElement)), _
        XmlElement("ListSeekElement", GetType(cListSeekElement)), _
        XmlElement("BitmapDataElement", GetType(cBitmapDataElement)), _
        XmlElement("MultiDataElement", GetType(cMultiDataElement)), _
        XmlElement("ListFilterElement", GetType(cListFilterElement)), _
        XmlElement("ListExpanderElement", GetType(cListExpanderElement)), _
        XmlElement("LabelElement", GetType(cLabelElement))> _
        Public Property UIElementList() As List(Of cUIElementBase)
            Get
                Return m_uiElementList
            End Get
            Set(ByVal value As List(Of cUIElementBase))
                m_uiElementList = value
            End Set
        End Property

#End Region

#Region " Constructors "

        Public Sub New()

            ' Creating the list here gives a newly built area, including one whose XML has no
            ' element children, an empty list rather than Nothing.
            m_uiElementList = New List(Of cUIElementBase)

        End Sub

#End Region

    End Class

End Namespace
