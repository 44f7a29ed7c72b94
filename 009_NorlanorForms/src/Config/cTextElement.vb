' Holds configuration for text elements and validators that is read from XML, each field mapped to
' a short XML attribute. Each concrete class builds its runtime counterpart in ToElement or
' ToValidator and passes itself to that object's ApplyConfig, which copies the settings. The base
' text configuration builds nothing.
Imports System.Xml
Imports System.Xml.Serialization

Imports Norlanor.Util
Imports System.Windows.Forms


Namespace Config

    ''' <summary>
    ''' Settings shared by text-based elements. ToElement here returns Nothing, so callers must
    ''' handle a null element if a bare base instance is deserialized.
    ''' </summary>
    Public Class cTextElementBase
        Inherits cUIElementBase

        <XmlAttribute("WordWrap")> Public WordWrap As Boolean
        <XmlAttribute("FontSK")> Public FontSK As String
        <XmlAttribute("ForeColorSK")> Public ForeColorSK As String
        <XmlAttribute("IsBarcode")> Public IsBarcode As Boolean
        <XmlAttribute("BarcodeSymbology")> Public BarcodeSymbology As String

        Public Overrides Function ToElement() As Norlanor.Forms.UIElementBase
            Return Nothing
        End Function
    End Class

    Public Class cLabelElement
        Inherits cTextElementBase

        <XmlAttribute("TextRK")> Public TextRK As String

        ''' <summary>
        ''' Creates a new LabelElement on each call and lets it copy this configuration, including
        ''' TextRK.
        ''' </summary>
        Public Overrides Function ToElement() As Norlanor.Forms.UIElementBase
            Dim res As New Norlanor.Forms.LabelElement
            res.ApplyConfig(Me)
            Return res
        End Function

    End Class

    ''' <summary>
    ''' Subclasses decide which runtime validator is built. ErrorLevel and ErrorMessageRK are common
    ''' to all of them.
    ''' </summary>
    Public MustInherit Class cValidatorBase
        Private m_performValidationConditions As cConditionCollection
        <XmlAttribute("ErrorLevel")> Public ErrorLevel As Int32
        <XmlAttribute("ErrorMessageRK")> Public ErrorMessageRK As String

        Public MustOverride Function ToValidator() As Norlanor.Forms.ValidatorBase


        <XmlElementAttribute("PerformValidationConditions")> Public Property PerformValidationConditions() As cConditionCollection
            Get
                Return Me.m_performValidationConditions
            End Get
            Set(ByVal Value As cConditionCollection)
                Me.m_performValidationConditions = Value
            End Set
        End Property

        ''' <summary>
        ''' Starts with an empty condition collection, so a freshly built instance never returns
        ''' Nothing. Deserialization may still replace it through the setter.
        ''' </summary>
        Public Sub New()
            m_performValidationConditions = New cConditionCollection
        End Sub

    End Class

    Public Class cCompareValidator
        Inherits cValidatorBase

        <XmlAttribute("Operator")> Public [Operator] As Integer
        <XmlAttribute("PropertyToCompare")> Public PropertyToCompare As String
        <XmlAttribute("ValueToCompare")> Public ValueToCompare As String

        ''' <summary>
        ''' Builds a CompareValidator and hands it this configuration with Operator,
        ''' PropertyToCompare and ValueToCompare.
        ''' </summary>
        Public Overrides Function ToValidator() As Norlanor.Forms.ValidatorBase
            Dim res As New CompareValidator
            res.ApplyConfig(Me)
            Return res
        End Function

    End Class

    Public Class cCalculatedElement
        Inherits cTextElementBase

        <XmlAttribute("Expression")> Public Expression As String
        <XmlAttribute("FormatStringRK")> Public FormatStringRK As String

        ''' <summary>
        ''' Builds a CalculatedElement that receives Expression and FormatStringRK along with the
        ''' inherited text settings.
        ''' </summary>
        Public Overrides Function ToElement() As Norlanor.Forms.UIElementBase
            Dim res As New CalculatedElement
            res.ApplyConfig(Me)
            Return res
        End Function

    End Class

End Namespace
