Imports System.Xml.Serialization

Namespace Config
''' <summary>
''' Signature element settings: the bound string property, editing, zoom, edit conditions and
''' validators.
''' </summary>
Public Class cSignatureElement
    Inherits cUIElementBase

    <XmlAttribute("PropertyName")> Public PropertyName As String
    <XmlAttribute("FieldDisplayNameRK")> Public FieldDisplayNameRK As String
    <XmlAttribute("Editable")> Public Editable As Boolean
    <XmlAttribute("EditFullScreen")> Public EditFullScreen As Boolean
    ''' <summary>
    ''' AutoZoom starts as True and ZoomFactor as 1. XmlSerializer sets only the attributes present,
    ''' so an element read without them keeps these values.
    ''' </summary>
    <XmlAttribute("AutoZoom")> Public AutoZoom As Boolean = True
    <XmlAttribute("ZoomFactor")> Public ZoomFactor As Single = 1

    ''' <summary>
    ''' The collection is created with the object, so a config read from XML without an
    ''' EditConditions element still has an empty collection instead of Nothing.
    ''' </summary>
    Private m_editConditions As New cConditionCollection
    <XmlElement("EditConditions")> Public Property EditConditions() As cConditionCollection
        Get
            Return m_editConditions
        End Get
        Set(ByVal value As cConditionCollection)
            m_editConditions = value
        End Set
    End Property

    ''' <summary>
    ''' This collection is also created up front, so a signature element with no Validators element
    ''' in its XML gets an empty set.
    ''' </summary>
    Private m_validators As New cValidators
    <XmlElement("Validators")> Public Property Validators() As cValidators
        Get
            Return m_validators
        End Get
        Set(ByVal value As cValidators)
            m_validators = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new SignatureElement on each call and hands this config to that element's
    ''' ApplyConfig. A setting added to this class reaches the runtime element only if ApplyConfig
    ''' reads it.
    ''' </summary>
    Public Overrides Function ToElement() As UIElementBase
        Dim element As New SignatureElement
        element.ApplyConfig(Me)
        Return element
    End Function
End Class
End Namespace
