' Holds the validator settings read from or written to XML, where each child element's name
' decides which validator settings class it becomes.
Imports System
Imports System.Collections.Generic
Imports System.Xml
Imports System.Xml.Serialization

Namespace Config
    Public Class cValidators
        Private m_validatorList As List(Of cValidatorBase)

        Public Sub New()
            m_validatorList = New List(Of cValidatorBase)
        End Sub

        ''' <summary>
        ''' Three element names map to three subclasses, so XmlSerializer can read and write one
        ''' mixed list; other element names are not mapped here.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute("CompareValidator", GetType(cCompareValidator)), _
         System.Xml.Serialization.XmlElementAttribute("RangeValidator", GetType(cRangeValidator)), _
         System.Xml.Serialization.XmlElementAttribute("RequiredFieldValidator", GetType(cRequiredFieldValidator))> _
        Public Property ValidatorList() As List(Of cValidatorBase)
            Get
                Return Me.m_validatorList
            End Get
            Set(ByVal value As List(Of cValidatorBase))
                Me.m_validatorList = value
            End Set
        End Property
    End Class
End Namespace
