' Holds a named set of filter conditions whose display text follows the current culture. The
' constructor subscribes to the shared CultureManager.CultureChanged event, and that handler only
' marks the text stale. The Text getter then reloads the text from TextRK on its next read.
' Dispose unsubscribes, since a handler on a shared event keeps the object reachable.
Imports System

Public Class FilterSet
    Implements IDisposable

    Private _text As String
    Private _textRK As String
    Private _filters As ConditionCollection
    Private _isCultureDirty As Boolean

    Public Property Text() As String
        Get
            ' After a culture change, the resource string is fetched once here. If TextRK is
            ' empty, the flag stays set and the text last given to the setter is returned
            ' unchanged.
            If (_isCultureDirty And _textRK.Length > 0) Then
                _text = CultureManager.GetString(_textRK)
                _isCultureDirty = False
            End If
            Return (_text)
        End Get
        Set(ByVal Value As String)
            _text = Value
        End Set
    End Property

    Public Property TextRK() As String
        Get
            Return _textRK
        End Get
        Set(ByVal Value As String)
            _textRK = Value
        End Set
    End Property

    Public ReadOnly Property Filters() As ConditionCollection
        Get
            Return Me._filters
        End Get
    End Property

    Public Sub New()
        Me._text = ""
        Me._textRK = ""
        Me._filters = New ConditionCollection()
        Me._isCultureDirty = True
        ' Starting dirty makes the first Text read load from TextRK, once a key has been set.
        AddHandler CultureManager.CultureChanged, AddressOf Me.CultureChangedHandler
    End Sub

    Private Sub CultureChangedHandler()
        Me._isCultureDirty = True
    End Sub

    Public Sub Dispose() Implements _
    System.IDisposable.Dispose

        ' Unsubscribing first means no culture change can reach this object after it is disposed.
        RemoveHandler CultureManager.CultureChanged, AddressOf Me.CultureChangedHandler

        Me._filters.Clear()
    End Sub
End Class
