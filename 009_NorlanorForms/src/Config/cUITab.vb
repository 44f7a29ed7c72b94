' XML-deserialized settings for a tab control. Each page comes from a repeated UITabPage child
' element and is collected into TabPageList. ToControl builds the runtime UITab from this whole
' configuration.
Option Strict On
Option Explicit On

Imports System.Xml.Serialization

Namespace Config
Public Class cUITab
    Inherits cUIControlBase


    ''' <summary>
    ''' The list starts empty, so a tab without UITabPage elements yields an empty list rather than
    ''' Nothing.
    ''' </summary>
    Private m_tabPageList As New List(Of cUITabPage)

    <XmlElement("UITabPage", GetType(cUITabPage))> _
    Public Property TabPageList() As List(Of cUITabPage)

        Get
            Return m_tabPageList
        End Get

        Set(ByVal value As List(Of cUITabPage))
            m_tabPageList = value
        End Set

    End Property

    <XmlAttribute("AutoWidth")> _
    Public AutoWidth As Boolean

    <XmlAttribute("TabsOnTop")> _
    Public TabsOnTop As Boolean

    <XmlAttribute("TabAreaHeight")> _
    Public TabAreaHeight As Integer

    <XmlAttribute("IconAlign")> _
    Public IconAlign As Integer

    <XmlAttribute("TextAlign")> _
    Public TextAlign As Integer

    Public Overrides Function ToControl() As UIControlBase

        ' A fresh control is made on every call and configured from this object.
        Dim o As New UITab
        o.ApplyConfig(Me)
        Return o

    End Function


End Class
End Namespace
