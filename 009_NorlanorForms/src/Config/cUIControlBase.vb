' Maps a control's XML attributes onto plain fields: name, navigation order, bounds, a text
' resource key and theme keys for colors and font. Child control configs and Include entries are
' read into two lists, so configs nest to match the control tree.
Imports System.Xml.Serialization

Namespace Config
''' <summary>
''' Base of all control configs read from XML. ToControl turns a config into its runtime control;
''' a plain "Control" element gives a plain UIControlBase.
''' </summary>
Public Class cUIControlBase
    <XmlAttribute("Name")> Public Name As String
    <XmlAttribute("TextRK")> Public TextRK As String
    <XmlAttribute("NavIndex")> Public NavIndex As Integer
    <XmlAttribute("Left")> Public Left As Integer
    <XmlAttribute("Top")> Public Top As Integer
    <XmlAttribute("Width")> Public Width As Integer
    <XmlAttribute("Height")> Public Height As Integer

    <XmlAttribute("ForeColorSK")> Public ForeColorSK As String
    <XmlAttribute("BackColorSK")> Public BackColorSK As String
    <XmlAttribute("FontSK")> Public FontSK As String

    ''' <summary>
    ''' Initialized at declaration, so the list exists even when the XML has no child elements; the
    ''' same holds for the include list below.
    ''' </summary>
    Private m_controlList As List(Of cUIControlBase) = New List(Of cUIControlBase)
    ''' <summary>
    ''' The element name decides which class the serializer creates, so a UIList element becomes a
    ''' cUIList in this list. A new child config type needs its own XmlElement entry here, or its
    ''' elements are not read into the list.
    ''' </summary>
    <XmlElement("UIList", GetType(cUIList)), _
     XmlElement("UITab", GetType(cUITab)), _
     XmlElement("UIPrintPreview", GetType(cUIPrintPreview)), _
     XmlElement("Control", GetType(cUIControlBase)), _
     XmlElement("UIPanel", GetType(cUIPanel))> Public Property ControlList() As List(Of cUIControlBase)
        Get
            Return (m_controlList)
        End Get
        Set(ByVal Value As List(Of cUIControlBase))
            m_controlList = Value
        End Set
    End Property

    Private m_includeList As List(Of cInclude) = New List(Of cInclude)
    <XmlElement("Include")> Public Property IncludeList() As List(Of cInclude)
        Get
            Return (m_includeList)
        End Get
        Set(ByVal Value As List(Of cInclude))
            m_includeList = Value
        End Set
    End Property

    ''' <summary>
    ''' Subclasses override this to build their own control type. The base version fills a
    ''' UIControlBase through ApplyConfig, which copies name, tab index, bounds and any non-empty
    ''' theme keys.
    ''' </summary>
    Public Overridable Function ToControl() As UIControlBase
        Dim c As New UIControlBase
        c.ApplyConfig(Me)
        Return c
    End Function

End Class
End Namespace
