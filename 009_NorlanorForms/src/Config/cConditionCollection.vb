' Serializable configuration for a list of conditions joined by a logical operator. XmlSerializer
' writes LogicalOperator as an attribute. It writes each entry of ConditionList as a child element
' whose name is chosen by the entry's concrete cCondition subtype, so a cEditCondition becomes an
' element named EditCondition. On reading, the element name decides which subtype is created.
' CheckBoxElement.ApplyConfig turns these entries into runtime Condition objects.
Imports System.Xml.Serialization

''' <summary>
''' 17 December 2009
''' </summary>
''' <remarks>
'''  declaration order on XmlElement defines order on persist; so if you want all ForeColorConditions stored before BackColorConditions
'''  then declare the ForeColorConditions before the BackColorCondition in the XmlElement attribute list.
''' </remarks>
Namespace Config

    Public Class cConditionCollection

        ''' <summary>
        ''' Left as Nothing unless set, in which case XmlSerializer writes no LogicalOperator
        ''' attribute.
        ''' </summary>
        Private m_logicalOperator As String
        Private m_conditionList As New List(Of cCondition)

        <XmlAttribute("LogicalOperator")> _
        Public Property LogicalOperator() As String
            Get
                Return m_logicalOperator
            End Get
            Set(ByVal value As String)
                m_logicalOperator = value
            End Set
        End Property

        ''' <summary>
        ''' Only these subtypes can be serialized; XmlSerializer rejects a list item of any other
        ''' cCondition type.
        ''' </summary>
        <XmlElementAttribute("VisibleCondition", GetType(cVisibleCondition)), _
        XmlElementAttribute("ForeColorCondition", GetType(cForeColorCondition)), _
        XmlElementAttribute("FontCondition", GetType(cFontCondition)), _
        XmlElementAttribute("BackColorCondition", GetType(cBackColorCondition)), _
        XmlElementAttribute("StateCondition", GetType(cStateCondition)), _
        XmlElementAttribute("IconCondition", GetType(cIconCondition)), _
        XmlElementAttribute("SelectableCondition", GetType(cSelectableCondition)), _
        XmlElementAttribute("BlinkCondition", GetType(cBlinkCondition)), _
        XmlElementAttribute("EditCondition", GetType(cEditCondition)), _
        XmlElementAttribute("FilterCondition", GetType(cFilterCondition)), _
        XmlElementAttribute("PerformValidationCondition", GetType(cPerformValidationCondition))> _
        Public Property ConditionList() As List(Of cCondition)
            Get
                Return m_conditionList
            End Get
            Set(ByVal value As List(Of cCondition))
                m_conditionList = value
            End Set
        End Property

    End Class

End Namespace
