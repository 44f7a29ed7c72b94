' A filter set read from XML, made of a text resource key and a collection of conditions under the
' FilterConditions element.
Imports System.Xml.Serialization

Namespace Config
    Public Class cFilterSet

#Region " Properties "

        Private m_filterConditions As cConditionCollection

        <XmlAttribute("TextRK")> _
        Public TextRK As String

        <XmlElement("FilterConditions")> _
        Public Property FilterConditions() As cConditionCollection
            Get
                Return m_filterConditions
            End Get
            Set(ByVal value As cConditionCollection)
                m_filterConditions = value
            End Set
        End Property

#End Region

#Region " Constructors "

        Public Sub New()

            ' Creating the collection up front gives a filter set with no FilterConditions element
            ' an empty collection instead of Nothing.
            Me.m_filterConditions = New cConditionCollection

        End Sub

#End Region

    End Class
End Namespace
