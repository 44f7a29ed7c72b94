' Subclasses cCondition and exposes the inherited m_tag field as the XML attribute State.
Namespace Config
	''' <summary>
	'''	State condition
	''' </summary>
	Public Class cStateCondition
		Inherits Config.cCondition

#Region " Properties "

        ''' <summary>
        ''' The XML name State differs from the property name IconSK, so configuration files must
        ''' use State.
        ''' </summary>
        <Xml.Serialization.XmlAttribute("State")> _
        Public Property IconSK() As String
            Get
                Return m_tag
            End Get
            Set(ByVal value As String)
                m_tag = value
            End Set
        End Property

#End Region

#Region " Constructor "

        Public Sub New()

        End Sub

#End Region

	End Class
End Namespace
