' Runtime data types for elements. ElementDataSource copies its four settings from a
' Config.cElementDataSource. DataGroup records one group of data items: the value they are grouped
' by, whether the group is expanded, and the indexes of the items in it.
Imports System.Collections.Generic

Public Class ElementDataSource

#Region " Properties "

    Public Property Target() As String

    Public Property PropertyName() As String

    Public Property FormatStringRK() As String

    Public Property ValidValueKey() As String

#End Region

#Region " Constructors "

    ''' <summary>
    ''' All four strings start empty, so a data source that never had ApplyConfig called reads as
    ''' blank rather than Nothing.
    ''' </summary>
    Public Sub New()

        Me.Target = String.Empty
        Me.PropertyName = String.Empty
        Me.FormatStringRK = String.Empty
        Me.ValidValueKey = String.Empty

    End Sub

#End Region

#Region " Methods "

    ''' <summary>
    ''' Each value is copied as is, so a Nothing in the config replaces the empty default with
    ''' Nothing.
    ''' </summary>
    Friend Sub ApplyConfig(ByVal config As Config.cElementDataSource)

        Me.Target = config.Target
        Me.PropertyName = config.PropertyName
        Me.ValidValueKey = config.ValidValueKey
        Me.FormatStringRK = config.FormatStringRK

    End Sub

#End Region

End Class

Public Class DataGroup

#Region " Properties"

    Private m_groupingString As String
    Public Property GroupingString() As String
        Get
            Return m_groupingString
        End Get
        Set(ByVal value As String)
            m_groupingString = value
        End Set
    End Property

    Public Property IsGroupExpanded() As Boolean

    Private m_DataIndexes As List(Of Integer)
    ''' <summary>
    ''' Read-only, so callers add indexes to the list the group owns rather than replacing it.
    ''' </summary>
    Public ReadOnly Property DataIndexes() As List(Of Integer)
        Get
            Return m_DataIndexes
        End Get
    End Property

#End Region

#Region " Constructors"

    ''' <summary>
    ''' Every constructor starts with an empty index list. Only the third constructor lets the
    ''' caller choose the expanded state; the other two start expanded.
    ''' </summary>
    Public Sub New()

        m_groupingString = ""
        m_DataIndexes = New List(Of Integer)
        IsGroupExpanded = True

    End Sub

    Public Sub New(ByVal groupingValue As String)

        m_groupingString = groupingValue
        m_DataIndexes = New List(Of Integer)
        IsGroupExpanded = True

    End Sub

    Public Sub New(ByVal groupingValue As String, ByVal isGroupExpanded As Boolean)

        m_groupingString = groupingValue
        m_DataIndexes = New List(Of Integer)
        Me.IsGroupExpanded = isGroupExpanded

    End Sub

#End Region

End Class
