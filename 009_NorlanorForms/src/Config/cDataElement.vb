#Region " Imports "

Imports System.Xml.Serialization
Imports System
#End Region

Namespace Config
    ''' <summary>
    ''' 	Bound Data Form Element.  Supports data bound tags that
    ''' 	are evaluated dynamically at render time.
    ''' </summary>
    Public Class cDataElement
        Inherits cTextElementBase

#Region " Member Variables "

        Private m_editConditions As cConditionCollection
        Private m_backcolorConditions As cConditionCollection
        Private m_forecolorConditions As cConditionCollection
        Private m_fontConditions As cConditionCollection
        Private m_fieldDisplayNameRK As String
        Private m_editFullScreenTextRK As String
        Private m_validators As cValidators

#End Region

#Region " Properties "

        ''' <summary>Data Source Binding Property (Includes Sub Element as * delimited list)</summary>
		<XmlAttribute("PropertyName")> Public PropertyName As String

		''' <summary>Format string applied to value for display</summary>
		<XmlAttribute("FormatStringRK")> Public FormatStringRK As String

		''' <summary>Valid Value Category Key used for string translation using ValidValueManager</summary>
		<XmlAttribute("ValidValueKey")> Public ValidValueKey As String

		''' <summary>Valid Value Key Null</summary>
		<XmlAttribute("ValidValueNullRK")> Public ValidValueNullRK As String

		''' <summary>Data Is Resource Key and is Localizable</summary>
		<XmlAttribute("DataIsRK")> Public DataIsRK As Boolean

		''' <summary>Edit Mask to be used in edit control</summary>
		<XmlAttribute("EditMask")> Public EditMask As Integer

		''' <summary>Maximum number of characters to be entered into the edit control</summary>
		<XmlAttribute("EditMaxLen")> Public EditMaxLen As Integer

		''' <summary>Data is editable</summary>
		<XmlAttribute("Editable")> Public Editable As Boolean

		''' <summary>If datas is editable this property defines whether the edit screen is full screen or a popup edit box</summary>
		<XmlAttribute("EditFullScreen")> Public EditFullScreen As Boolean

		''' <summary>Password char to show for each of the characters typed</summary>
		<XmlAttribute("PasswordChar")> Public PasswordChar As String

		''' <summary>Edit conditions</summary>
		<XmlElement("EditConditions")> Public Property EditConditions() As cConditionCollection
			Get
				Return m_editConditions
			End Get
			Set(ByVal value As cConditionCollection)
				m_editConditions = value
			End Set
        End Property

        ''' <summary>Background color conditions</summary>
		<XmlElement("BackColorConditions")> Public Property BackColorConditions() As cConditionCollection
			Get
				Return m_backcolorConditions
			End Get
			Set(ByVal value As cConditionCollection)
				m_backcolorConditions = value
			End Set
		End Property

		''' <summary>Foreground color conditions</summary>
		<XmlElement("ForeColorConditions")> Public Property ForeColorConditions() As cConditionCollection
			Get
				Return m_forecolorConditions
			End Get
			Set(ByVal value As cConditionCollection)
				m_forecolorConditions = value
			End Set
		End Property

		''' <summary>Font color conditions</summary>
		<XmlElement("FontConditions")> Public Property FontConditions() As cConditionCollection
			Get
				Return m_fontConditions
			End Get
			Set(ByVal value As cConditionCollection)
				m_fontConditions = value
			End Set
		End Property

		''' <summary>Validators</summary>
		<XmlElement("Validators")> Public Property Validators() As cValidators
			Get
				Return m_validators
			End Get
			Set(ByVal value As cValidators)
				m_validators = value
			End Set
		End Property

		''' <summary>Template tag for enclosing square brackets therein will be evaluated to data in 
		'''		Norlanor data binding expression syntax, which implies the form Class.FieldPropertyName.
		'''		[tag1][tag2] and so son are successively appended to the tag text
		'''     Existing Data Tabs - Call Class Name
		'''     each Data Tab has their own GUI Tab associated with it and will have a Name 
		'''     (i.e {$Descriptor.Name[\;Description}
		'''     [tag1][tag2] - Adds a , seperator between the tag values
		'''     [[tag1][tag2]] - Concatenates the tag values
		'''     [tag1]\n[tag2] - Sets the Separator character to a carriage return line feed
		'''     [tag1]\t[tag2] - Sets the Separator character to a Tab</summary>
		<XmlAttribute("FieldDisplayNameRK")> Public Property FieldDisplayNameRK() As String
			Get
				Return m_fieldDisplayNameRK
			End Get
			Set(ByVal value As String)
				m_fieldDisplayNameRK = value
			End Set
		End Property

		''' <summary>Edit Full Screen Text (Allows Template tag for enclosing square 
		'''	brackets therein will be evaluated to data in 
		'''	Norlanor data binding expression syntax, which implies the form Class.FieldPropertyName.
		'''	[tag1][tag2] and so son are successively appended to the tag text
		'''     Existing Data Tabs - Call Class Name
		'''     each Data Tab has their own GUI Tab associated with it and will have a Name 
		'''     (i.e {$Descriptor.Name[\;Description}
		'''     [tag1][tag2] - Adds a , seperator between the tag values
		'''     [[tag1][tag2]] - Concatenates the tag values
		'''     [tag1]\n[tag2] - Sets the Separator character to a carriage return line feed
		'''     [tag1]\t[tag2] - Sets the Separator character to a Tab</summary>
		<XmlAttribute("EditFullScreenTextRK")> Public Property EditFullScreenTextRK() As String
			Get
				Return m_editFullScreenTextRK
			End Get
			Set(ByVal value As String)
				m_editFullScreenTextRK = value
			End Set
		End Property

#End Region

#Region " Constructors "

		''' <summary>Creates an instance of the class</summary>
		Public Sub New()
			' Every condition collection and the validator set start out empty, not Nothing. An
			' element with none of these child elements can be iterated without a null check. A
			' caller or the XML setter can still assign Nothing.
			m_editConditions = New cConditionCollection
			m_backcolorConditions = New cConditionCollection
			m_forecolorConditions = New cConditionCollection
			m_fontConditions = New cConditionCollection
			m_validators = New cValidators
		End Sub

#End Region

#Region " Methods "

		''' <summary>
		''' Builds the runtime DataElement and copies this configuration into it, including every
		''' condition collection and validator.
		''' </summary>
		Public Overrides Function ToElement() As UIElementBase
			Dim BoundFormElement As New DataElement

			BoundFormElement.ApplyConfig(Me)

			Return BoundFormElement
		End Function

#End Region

	End Class
End Namespace
