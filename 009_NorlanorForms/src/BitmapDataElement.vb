' Draws a bitmap taken from a named property of the bound data source, scaled and aligned inside
' the element's content area. The drawing routine first shrinks the element bounds by each enabled
' border side and then by the padding, and only then passes the image to the drawing helper.
' ApplyConfig copies the property name from a configuration object after the base settings are
' applied. The element is made non-selectable when it is constructed.
Imports Norlanor
Imports Norlanor.Util

Public Class BitmapDataElement
    Inherits UIElementBase

    ''' <summary>
    ''' Name of the data-source property whose value is drawn. It is looked up again on every call
    ''' to OnDrawContent and is never cached.
    ''' </summary>
    Private m_propertyName As String


    Public Property PropertyName() As String
        Get
            Return m_propertyName
        End Get
        Set(ByVal value As String)
            m_propertyName = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
        Me.IsSelectable = False
    End Sub


    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                'Not much unmanaged code.
            End If

        Catch ex As Exception
            If disposing Then
                Throw New Exception("Error in BitmapElement.Dispose - See Inner Exception for details.", ex)
            Else
                Throw
            End If
        Finally
            ' The base Dispose runs in the Finally block, so base cleanup happens even when the
            ' Try body throws.
            MyBase.Dispose(disposing)
            If disposing Then
                GC.SuppressFinalize(Me)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Finalizer just calls Dispose.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Catch ex As Exception
            Throw New Exception("Error in BitmapElement.Finalize - See Inner Exception for details.", ex)
        End Try
    End Sub


    Protected Overrides Sub OnDrawContent(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        'Derived class overrides for drawing the content of the control.

        'Calculate Content Rectangle
        Dim left As Int32 = offsetX + m_bounds.Left
        Dim width As Int32 = m_bounds.Width
        Dim top As Int32 = offsetY + m_bounds.Top
        Dim height As Int32 = m_bounds.Height

        ' Each border flag is tested on its own. Top and left borders move the origin and shrink
        ' the size, while bottom and right borders only shrink it. Example: bounds 100 high with
        ' top and bottom borders of width 2 give top+2 and height 96.
        If (Me.BorderStyle And Border.Top) = Border.Top Then
            top = top + Me.BorderWidth
            height = height - Me.BorderWidth
        End If
        If (Me.BorderStyle And Border.Bottom) = Border.Bottom Then
            height = height - Me.BorderWidth
        End If
        If (Me.BorderStyle And Border.Left) = Border.Left Then
            left = left + Me.BorderWidth
            width = width - Me.BorderWidth
        End If
        If (Me.BorderStyle And Border.Right) = Border.Right Then
            width = width - Me.BorderWidth
        End If

        ' Padding is applied after the borders, so it sits inside them. Its Horizontal and
        ' Vertical totals are taken off the width and height.
        If m_padding Is Nothing = False Then
            left = left + m_padding.Left
            top = top + m_padding.Top
            width = width - m_padding.Horizontal
            height = height - m_padding.Vertical
        End If

        Dim obj As Object = PropertyUtil.GetPropertyValue(dataSource, m_propertyName)
        ' A missing value or a value that is not a Bitmap draws no image, so an unbound or wrongly
        ' typed property shows nothing here.
        If obj Is Nothing OrElse TypeOf (obj) Is Bitmap = False Then Exit Sub

        NorlanorDraw.DrawImageScaledAligned(DirectCast(obj, Bitmap), Me.ContentAlignment, New Rectangle(left, top, width, height), gx)

    End Sub

    Friend Sub ApplyConfig(ByVal config As Config.cBitmapDataElement)
        ' The base configuration is applied first, then the property name.
        MyBase.ApplyConfig(config)
        With Me
            .PropertyName = config.PropertyName
        End With

    End Sub

End Class
