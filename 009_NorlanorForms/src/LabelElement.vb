' A text element that shows fixed text, which can be replaced by a localized string looked up by
' resource key. ApplyConfig copies the key in, and ApplyCulture resolves it through CultureManager
' into Text. GetTextFromData returns that text whatever the bound data is.
Option Strict On
Option Explicit On

Imports Norlanor.Forms.Config

Public Class LabelElement
    Inherits TextElementBase
    Implements ICultureUser

    Private _text As String = String.Empty
    Private _textRK As String = String.Empty

    Public Overloads Property Text() As String
        Get
            Return _text
        End Get
        Set(ByVal value As String)
            _text = value
        End Set
    End Property

    Public Property TextRK() As String
        Get
            Return _textRK
        End Get
        Set(ByVal value As String)
            _textRK = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Catch ex As Exception
            Throw New Exception("Error in TextElement.Finalize - See Inner Exception for details.", ex)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Only an explicit dispose clears the text; the finalizer path goes straight to the
            ' base cleanup in Finally.
            If Not disposing Then Exit Sub

            _text = Nothing
        Catch ex As Exception
            If disposing Then
                Throw New Exception("Error in TextElement.Dispose - See Inner Exception for details.", ex)
            Else
                Throw ex
            End If
        Finally
            MyBase.Dispose(disposing)
            ' The finalizer is suppressed only after an explicit dispose, so Dispose is not run a
            ' second time from it.
            If disposing Then GC.SuppressFinalize(Me)
        End Try
    End Sub
    ''' <summary>
    ''' dataSource is ignored, so every data object shows the same label text.
    ''' </summary>
    Friend Overrides Function GetTextFromData(ByVal dataSource As Object) As String

        Return _text

    End Function

    Public Sub ApplyCulture() Implements ICultureUser.ApplyCulture

        ' With no resource key, Text keeps whatever was set directly.
        If _textRK.Length <= 0 Then Exit Sub

        Text = CultureManager.GetString(_textRK)

    End Sub

    Friend Overloads Sub ApplyConfig(ByVal config As cLabelElement)

        MyBase.ApplyConfig(config)

        ' An empty or missing key leaves the existing TextRK in place rather than clearing it.
        If String.IsNullOrEmpty(config.TextRK) Then Exit Sub

        TextRK = config.TextRK

    End Sub

End Class
