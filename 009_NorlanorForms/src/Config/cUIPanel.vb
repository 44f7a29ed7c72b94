' Holds a panel's settings as they are read from or written to XML. ToControl builds a live panel
' and hands this object to the panel's ApplyConfig.
Imports System.Xml.Serialization
Namespace Config

    <XmlType("UIPanel")> _
    Public Class cUIPanel
        Inherits cUIControlBase

        <XmlAttribute("DataSourcePropertyName")> Public DataSourcePropertyName As String
        <XmlElement("DataArea")> Public Property DataArea() As cArea
            Get
                Return Me.m_dataArea
            End Get
            Set(ByVal value As cArea)
                Me.m_dataArea = value
            End Set
        End Property
        Private m_dataArea As cArea
        <XmlAttribute("AutoRefreshInterval")> Public AutoRefreshInterval As Int32
        <XmlAttribute("BlinkInterval")> Public BlinkInterval As Int32
        <XmlAttribute("ShowPagingArrows")> Public ShowPagingArrows As Boolean
        Public Sub New()
            MyBase.New()
            ' DataArea starts as an empty area, so a panel whose XML has no DataArea element still
            ' has one. The serializer replaces it when the element is present.
            Me.m_dataArea = New cArea()

        End Sub
        Public Overrides Function ToControl() As Norlanor.Forms.UIControlBase
            Dim c As New Forms.UIPanel()
            c.ApplyConfig(Me)
            Return c
        End Function
    End Class
End Namespace
