' XML root of a valid-value file, in which each Category element becomes an entry in CategoryList.
' The constructor starts that list empty, so a file with no categories gives zero entries rather
' than Nothing.
Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization

''' <summary>
''' 	Defines a Valid Value XML
''' </summary>
Public Class ValidValues
    Private m_categoryList As List(Of ValidValueCategory)

#Region " Properties "

    <XmlElement("Category")> _
    Public Property CategoryList() As List(Of ValidValueCategory)
        Get
            Return m_categoryList
        End Get
        Set(ByVal value As List(Of ValidValueCategory))
            m_categoryList = value
        End Set
    End Property

#End Region

#Region " Constructors "

    Public Sub New()
        m_categoryList = New List(Of ValidValueCategory)
    End Sub

#End Region
End Class
