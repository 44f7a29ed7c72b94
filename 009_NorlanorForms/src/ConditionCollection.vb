Imports System.Collections.ObjectModel

''' <summary>
''' The conditions of an element, list or filter set, combined by LogicalOperator ("AND", the
''' default, or "OR"). Adding, removing or replacing a condition raises ConditionsChanged.
''' </summary>
Public Class ConditionCollection
    Inherits Collection(Of Condition)

    Private m_logicalOperator As String = "AND"
    Private m_defaultTag As String

    Public Event ConditionsChanged(ByVal sender As Object)

    Public Property LogicalOperator() As String
        Get
            Return m_logicalOperator
        End Get
        Set(ByVal value As String)
            m_logicalOperator = value
        End Set
    End Property

    ''' <summary>
    ''' The tag EvaluateForTag gives when no condition holds.
    ''' </summary>
    Public Property DefaultTag() As String
        Get
            Return m_defaultTag
        End Get
        Set(ByVal value As String)
            m_defaultTag = value
        End Set
    End Property

    ''' <summary>
    ''' True when every condition holds (AND) or any does (OR); True for an empty collection.
    ''' </summary>
    Public Function EvaluateByLogicalOperator(ByVal dataSource As Object) As Boolean
        If Count = 0 Then Return True
        Dim anyHolds As Boolean = String.Equals(m_logicalOperator, "OR", StringComparison.OrdinalIgnoreCase)
        For Each c As Condition In Me
            If c.Evaluate(dataSource) = anyHolds Then Return anyHolds
        Next
        Return Not anyHolds
    End Function

    ''' <summary>
    ''' The tag of the first condition that holds, otherwise DefaultTag.
    ''' </summary>
    Public Function EvaluateForTag(ByVal dataSource As Object) As String
        For Each c As Condition In Me
            If c.Evaluate(dataSource) Then Return c.Tag
        Next
        Return m_defaultTag
    End Function

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As Condition)
        MyBase.InsertItem(index, item)
        RaiseEvent ConditionsChanged(Me)
    End Sub

    Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As Condition)
        MyBase.SetItem(index, item)
        RaiseEvent ConditionsChanged(Me)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        MyBase.RemoveItem(index)
        RaiseEvent ConditionsChanged(Me)
    End Sub

    Protected Overrides Sub ClearItems()
        MyBase.ClearItems()
        RaiseEvent ConditionsChanged(Me)
    End Sub
End Class
