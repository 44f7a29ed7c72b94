Imports System
Imports System.ComponentModel
Imports System.Collections

''' <summary>
''' Error and warning counts follow the list through the CollectionBase hooks, so every add, insert,
''' replace, remove or clear updates them. Only results that are not valid are counted.
''' </summary>
Public Class ValidationResultCollection
  Inherits CollectionBase

#Region "Members"

  Private _errorCount As Integer
  Private _warningCount As Integer

#End Region

#Region "Properties"
  ''' <summary>
  ''' Gets if the collection has validation errors.
  ''' </summary>
  Public ReadOnly Property HasErrors() As Boolean
    Get
      Return (Me._errorCount > 0)
    End Get
  End Property

  ''' <summary>
  ''' Gets if the collection has validation warnings.
  ''' </summary>
  Public ReadOnly Property HasWarnings() As Boolean
    Get
      Return (Me._warningCount > 0)
    End Get
  End Property

  ''' <summary>
  ''' Gets the number of validation errors in the collection.
  ''' </summary>
  Public ReadOnly Property ErrorCount() As Integer
    Get
      Return Me._errorCount
    End Get
  End Property

  ''' <summary>
  ''' Gets the number of warnings in the collection.
  ''' </summary>
  Public ReadOnly Property WarningCount() As Integer
    Get
      Return Me._warningCount
    End Get
  End Property

#End Region

#Region "Methods"

  ''' <summary>
  ''' Gets or sets the ValidationResult at the specified index.
  ''' </summary>
  Default Public Property Item(ByVal index As Integer) As ValidationResult
    Get
      Return CType(Me.List(index), ValidationResult)
    End Get
    Set(ByVal value As ValidationResult)
      Me.List(index) = value
    End Set
  End Property

  ''' <summary>
  ''' Append the given collection to this collection.
  ''' </summary>
  ''' <param name="col"></param>
  Public Sub AppendCollection(ByVal col As ValidationResultCollection)
    ' Appending Nothing does nothing. Each appended item is counted through Add.
    If col Is Nothing Then Exit Sub
    For Each result As ValidationResult In col
      Me.Add(result)
    Next
  End Sub

  ''' <summary>
  ''' Adds the given validation result to the collection.
  ''' </summary>
  ''' <param name="value"></param>
  ''' <returns>Returns the index in the internal list of the added item.</returns>
  Public Function Add(ByVal value As ValidationResult) As Integer
    Return Me.List.Add(value)
  End Function

  ''' <summary>
  ''' Gets the index of the given ValidationResult.
  ''' </summary>
  ''' <param name="value"></param>
  ''' <returns></returns>
  Public Function IndexOf(ByVal value As ValidationResult) As Integer
    Return Me.List.IndexOf(value)
  End Function

  ''' <summary>
  ''' Inserts the given value result to the list at the given index.
  ''' </summary>
  ''' <param name="index"></param>
  ''' <param name="value"></param>
  Public Sub Insert(ByVal index As Integer, ByVal value As ValidationResult)
    Me.List.Insert(index, value)
  End Sub

  ''' <summary>
  ''' Removes the given ValidationResult from the list.
  ''' </summary>
  ''' <param name="value"></param>
  Public Sub Remove(ByVal value As ValidationResult)
    ' Removes only the first equal entry. A result added twice is counted twice and needs two
    ' removals.
    Me.List.Remove(value)
  End Sub

  ''' <summary>
  ''' Returns true if the given ValidationResult exists in the collection.
  ''' </summary>
  ''' <param name="value"></param>
  ''' <returns></returns>
  Public Function Contains(ByVal value As ValidationResult) As Boolean
    Return Me.List.Contains(value)
  End Function

  Protected Overrides Sub OnClearComplete()
    ' Clear does not raise the per-item remove hooks, so the counts are reset here.
    Me._errorCount = 0
    Me._warningCount = 0
    MyBase.OnClearComplete()
  End Sub

  Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal value As Object)
    ' CollectionBase rejects Nothing before these hooks run, so the cast always yields a result.
    Dim result As ValidationResult = CType(value, ValidationResult)

    ' Counts use IsValid and ErrorLevel at the time of adding, and later changes to a stored
    ' result do not update them. Other error levels are stored but not counted.
    If Not result.IsValid Then
      If result.ErrorLevel = ValidationErrorLevel.ValidationError Then Me._errorCount += 1
      If result.ErrorLevel = ValidationErrorLevel.ValidationWarning Then Me._warningCount += 1
    End If

    MyBase.OnInsertComplete(index, value)
  End Sub

  Protected Overrides Sub OnRemoveComplete(ByVal index As Integer, ByVal value As Object)
    Dim result As ValidationResult = CType(value, ValidationResult)

    If Not result.IsValid Then
      If result.ErrorLevel = ValidationErrorLevel.ValidationError Then Me._errorCount -= 1
      If result.ErrorLevel = ValidationErrorLevel.ValidationWarning Then Me._warningCount -= 1
    End If

    MyBase.OnRemoveComplete(index, value)
  End Sub

  Protected Overrides Sub OnSetComplete(ByVal index As Integer, ByVal oldValue As Object, ByVal newValue As Object)
    Dim oldResult As ValidationResult = CType(oldValue, ValidationResult)
    Dim newResult As ValidationResult = CType(newValue, ValidationResult)

    If Not oldResult.IsValid Then
      If oldResult.ErrorLevel = ValidationErrorLevel.ValidationError Then Me._errorCount -= 1
      If oldResult.ErrorLevel = ValidationErrorLevel.ValidationWarning Then Me._warningCount -= 1
    End If

    If Not newResult.IsValid Then
      If newResult.ErrorLevel = ValidationErrorLevel.ValidationError Then Me._errorCount += 1
      If newResult.ErrorLevel = ValidationErrorLevel.ValidationWarning Then Me._warningCount += 1
    End If

    MyBase.OnSetComplete(index, oldValue, newValue)
  End Sub

#End Region

End Class
