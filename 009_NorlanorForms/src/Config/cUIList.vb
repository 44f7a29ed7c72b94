' XML configuration for a list control, in which the five areas are child elements and the
' remaining settings are attributes. ToControl turns it into a UIList, which reads these values
' through ApplyConfig.
Imports System.Xml.Serialization

Namespace Config
  Public Class cUIList
    Inherits cUIControlBase

#Region " Public Properties "
#Region " HeaderArea "
    ''' <summary>
    ''' Each area starts as an empty cArea, so an XML document without that element still yields an
    ''' area rather than Nothing.
    ''' </summary>
    Private m_headerArea As New cArea
    <XmlElement("HeaderArea")> _
    Public Property HeaderArea() As cArea
      Get
        Return m_headerArea
      End Get
      Set(ByVal value As cArea)
        m_headerArea = value
      End Set
    End Property
#End Region

#Region " GroupHeaderArea "
    Private m_groupHeaderArea As New cArea
    <XmlElement("GroupHeaderArea")> _
    Public Property GroupHeaderArea() As cArea
      Get
        Return m_groupHeaderArea
      End Get
      Set(ByVal Value As cArea)
        m_groupHeaderArea = Value
      End Set
    End Property
#End Region

#Region " DataArea "
    Private m_dataArea As New cArea
    <XmlElement("DataArea")> _
    Public Property DataArea() As cArea
      Get
        Return m_dataArea
      End Get
      Set(ByVal Value As cArea)
        m_dataArea = Value
      End Set
    End Property
#End Region

#Region " GroupFooterArea "
    Private m_groupFooterArea As New cArea
    <XmlElement("GroupFooterArea")> _
    Public Property GroupFooterArea() As cArea
      Get
        Return m_groupFooterArea
      End Get
      Set(ByVal Value As cArea)
        m_groupFooterArea = Value
      End Set
    End Property
#End Region

#Region " FooterArea "
    Private m_footerArea As New cArea
    <XmlElement("FooterArea")> _
    Public Property FooterArea() As cArea
      Get
        Return m_footerArea
      End Get
      Set(ByVal Value As cArea)
        m_footerArea = Value
      End Set
    End Property
#End Region

#Region " DataSourcePropertyName "
    <XmlAttribute("DataSourcePropertyName")> _
    Public DataSourcePropertyName As String
#End Region

#Region " GroupPropertyName "
    <XmlAttribute("GroupPropertyName")> _
    Public GroupPropertyName As String
#End Region

#Region " GroupPropertyFormatStringRK "
    <XmlAttribute("GroupPropertyFormatStringRK")> _
    Public GroupPropertyFormatStringRK As String
#End Region

#Region " Style "
    ''' <summary>
    ''' Integer and Boolean attributes missing from the XML keep their defaults of 0 and False.
    ''' </summary>
    <XmlAttribute("Style")> _
    Public Style As Int32
#End Region

#Region " ShowPagingArrows "
    <XmlAttribute("ShowPagingArrows")> _
    Public ShowPagingArrows As Boolean
#End Region

#Region " State "
    <XmlAttribute("State")> _
    Public State As String
#End Region

#Region " StateCausesValidation "
    <XmlAttribute("StateCausesValidation")> _
    Public StateCausesValidation As Boolean
#End Region
#End Region

#Region " Public Methods "
#Region " New "
    ''' <summary>
    ''' XmlSerializer needs a public parameterless constructor to create instances.
    ''' </summary>
    Public Sub New()
      'Empty constructor to make XmlSerialization easier
    End Sub
#End Region
#Region " ToControl "
    ''' <summary>
    ''' Each call returns a new UIList configured from this object.
    ''' </summary>
    Public Overrides Function ToControl() As UIControlBase
      Dim UIList As New UIList
      UIList.ApplyConfig(Me)

      Return UIList
    End Function
#End Region
#End Region

  End Class

End Namespace
