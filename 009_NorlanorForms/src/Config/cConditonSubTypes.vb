' Two condition subtypes, each storing its single setting in the m_tag field inherited from
' cCondition. One exposes that setting as an icon key and the other as a back color key, each
' under its own XML attribute name.
Imports System.Xml.Serialization

Namespace Config

    Public Class cIconCondition
        Inherits cCondition

#Region " Properties "

        <XmlAttribute("IconSK")> _
        Public Property IconSK() As String
            Get
                Return m_tag
            End Get
            Set(ByVal value As String)
                m_tag = value
            End Set
        End Property

#End Region

    End Class

    Public Class cBackColorCondition
        Inherits cCondition

#Region " Properties "

        <XmlAttribute("BackColorSK")> _
        Public Property BackColorSK() As String
            Get
                Return m_tag
            End Get
            Set(ByVal value As String)
                m_tag = value
            End Set
        End Property

#End Region

    End Class
End Namespace
