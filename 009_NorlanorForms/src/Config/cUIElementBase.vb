' Holds the XML settings shared by element configs: position and size, padding, border and
' alignment codes, selectable and visible flags, a state name and a back color key. It also holds
' three condition lists for visibility, selectability and state. Each concrete subclass supplies
' ToElement to build its runtime element. The constructor sets the defaults that apply when the
' XML leaves an attribute or list out.
Imports System.Xml.Serialization

Namespace Config
Public MustInherit Class cUIElementBase
    <XmlAttribute("Name")> Public Name As String
    <XmlAttribute("NavIndex")> Public NavIndex As Integer
    <XmlAttribute("BorderStyle")> Public BorderStyle As Integer
    <XmlAttribute("ContentAlign")> Public ContentAlign As Integer
    <XmlAttribute("Left")> Public Left As Integer
    <XmlAttribute("Top")> Public Top As Integer
    <XmlAttribute("Width")> Public Width As Integer
    <XmlAttribute("Height")> Public Height As Integer
    <XmlAttribute("PadLeft")> Public PadLeft As Integer
    <XmlAttribute("PadTop")> Public PadTop As Integer
    <XmlAttribute("PadRight")> Public PadRight As Integer
    <XmlAttribute("PadBottom")> Public PadBottom As Integer
    <XmlAttribute("Selectable")> Public Selectable As Boolean
    <XmlAttribute("State")> Public State As String
    <XmlAttribute("StateCausesValidation")> Public StateCausesValidation As Boolean
    <XmlAttribute("Visible")> Public Visible As Boolean
    <XmlAttribute("BackColorSK")> Public BackColorSK As String

    Private m_visibleConditions As cConditionCollection
    <XmlElement("VisibleConditions")> Public Property VisibleConditions() As cConditionCollection
        Get
            Return (m_visibleConditions)
        End Get
        Set(ByVal Value As cConditionCollection)
            m_visibleConditions = Value
        End Set
    End Property

    Private m_selectableConditions As cConditionCollection
    <XmlElement("SelectableConditions")> Public Property SelectableConditions() As cConditionCollection
        Get
            Return (m_selectableConditions)
        End Get
        Set(ByVal Value As cConditionCollection)
            m_selectableConditions = Value
        End Set
    End Property

    Private m_stateConditions As cConditionCollection
    <XmlElement("StateConditions")> Public Property StateConditions() As cConditionCollection
        Get
            Return (m_stateConditions)
        End Get
        Set(ByVal Value As cConditionCollection)
            m_stateConditions = Value
        End Set
    End Property

    ''' <summary>
    ''' Implementations create their matching runtime element and pass themselves to its
    ''' ApplyConfig, as the checkbox, icon and slider configs do.
    ''' </summary>
    Public MustOverride Function ToElement() As UIElementBase

    ''' <summary>
    ''' The serializer calls this constructor before it reads any attributes. Values set here
    ''' therefore survive only when the XML does not supply them.
    ''' </summary>
    Public Sub New()
        m_visibleConditions = New cConditionCollection()
        m_selectableConditions = New cConditionCollection()
        m_stateConditions = New cConditionCollection()
        ' Visible defaults to True, so an element whose XML has no Visible attribute is shown.
        ' Selectable and StateCausesValidation have no such default and stay False unless the XML
        ' sets them.
        Me.Visible = True
    End Sub
End Class
End Namespace
