Imports System
Imports System.Collections.Generic
Imports System.Xml.Serialization

Namespace Config
Public Class cFilterSets
    ' This is the list all lists will iterate through to select a FilterSet.
    ' All FilterSet references in the master file are resolvable against this list.
    ' cFilterSets class allows for the collection to be serialized within a class, as opposed to an array.
    Private m_filterSetList As List(Of cFilterSet)
    ''' <summary>
    ''' Each FilterSet element becomes one cFilterSet, kept in document order.
    ''' </summary>
    <XmlElement("FilterSet", GetType(cFilterSet))> Public Property FilterSetList() As List(Of cFilterSet)
        Get
            Return (m_filterSetList)
        End Get
        Set(ByVal Value As List(Of cFilterSet))
            m_filterSetList = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty so a FilterSets element with no children gives an empty list, not Nothing.
    ''' </summary>
    Public Sub New()
        m_filterSetList = New List(Of cFilterSet)
    End Sub
End Class
End Namespace
