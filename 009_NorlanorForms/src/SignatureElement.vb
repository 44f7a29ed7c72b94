Imports Norlanor.Forms.Config
Imports Norlanor.Util


Public Class SignatureElement
    Inherits UIElementBase

#Region "Declarations"


    ''' <summary>
    ''' Gets or sets the property name used to retrieve data from a data source object when the 
    ''' screen is used in data mode.
    ''' </summary>
    Public Property PropertyName As String = String.Empty

#Region "ZoomFactor And AutoZoom"
    Private _zoomFactor As Single = 1.0F
    ''' <summary>
    ''' Gets or sets the value that determines the magnification of the signature.
    ''' </summary>
    Public Property ZoomFactor() As Single
        Get
            Return _zoomFactor
        End Get
        Set(ByVal value As Single)
            _zoomFactor = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the property that determines whether or not the signature is resized to 
    ''' fill its configured bounds.
    ''' </summary>
    Public Property AutoZoom() As Boolean = True

#End Region


#Region "EditConditions"

    ''' <summary>
    ''' Gets a collection of edit condition.  These conditions are 
    ''' ANDed together to determine whether or not the signature 
    ''' element may be made editable through the framework.  If this collection
    ''' is null, then the control is always editable.
    ''' </summary>
    Private _editConditions As New ConditionCollection

    Public ReadOnly Property EditConditions() As ConditionCollection
        Get
            Return _editConditions
        End Get
    End Property
#End Region

    Private _isEditable As Boolean

    ''' <summary>
    ''' Gets or sets the property that determines whether or not the element is 
    ''' editable through the framework.  Note that the IsSelectable property 
    ''' must be true, the EditConditions must be met, and the program must be in 
    ''' Data Mode for a this element to be editable.
    ''' </summary>
    Public Property IsEditable() As Boolean
        Get
            Return _isEditable
        End Get
        Set(ByVal value As Boolean)
            _isEditable = value
        End Set
    End Property

#Region "Validation"
    Private _validators As List(Of ValidatorBase)

    Protected Friend ReadOnly Property HasValidation() As Boolean
        Get
            Return ((_validators IsNot Nothing) AndAlso (_validators.Count > 0))
        End Get
    End Property

    Private _ValidationResults As ValidationResultCollection

    Public ReadOnly Property ValidationResults() As ValidationResultCollection
        Get
            ' This is created on first access, so reading it after Dispose creates a fresh empty
            ' collection.
            If (_ValidationResults Is Nothing) Then
                _ValidationResults = New ValidationResultCollection
            End If
            Return _ValidationResults
        End Get
    End Property

#End Region


    Private m_editFullScreen As Boolean

    ''' <summary>
    ''' Determines if the element should popup to full screen when its content 
    ''' is edited.
    ''' </summary>
    ''' <value>True if the element should moves to full screen for edit.</value>
    Public Property EditFullScreen() As Boolean
        Get
            Return m_editFullScreen
        End Get
        Set(ByVal value As Boolean)
            m_editFullScreen = value
        End Set
    End Property

    Private m_fieldDisplayNameRK As String = Nothing

    ''' <summary>
    ''' Gets or sets the field display name resource key.
    ''' </summary>
    Public Property FieldDisplayNameRK() As String
        Get
            Return m_fieldDisplayNameRK
        End Get
        Set(ByVal value As String)
            m_fieldDisplayNameRK = value
        End Set
    End Property
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a new SignatureElement element.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

#End Region


#Region "Dispose"

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If (disposing = True) Then
                If (Me._editConditions Is Nothing = False) Then
                    Me._editConditions.Clear()
                    Me._editConditions = Nothing
                End If
                If (Me._validators Is Nothing = False) Then
                    Me._validators.Clear()
                    Me._validators = Nothing
                End If
                If (Me._ValidationResults Is Nothing = False) Then
                    ' Clear it and make it null
                    Me._ValidationResults.Clear()
                    Me._ValidationResults = Nothing
                End If
            End If
        Catch ex As Exception
            If (disposing = True) Then
                Throw New Exception("Error in SignatureElement.Dispose - See Inner Exception for details.", ex)
            End If
            Throw ex
        Finally
            ' The base Dispose runs even if clearing the collections throws.
            MyBase.Dispose(disposing)
            If (disposing = True) Then
                GC.SuppressFinalize(Me)
            End If
        End Try
    End Sub

#End Region

#Region "Rendering"
    ''' <summary>
    ''' One pen is shared by every SignatureElement. A colour set in OnPreDraw carries over to
    ''' elements drawn after it.
    ''' </summary>
    Private Shared s_sigPen As Pen = New Pen(Color.Black, NorlanorDraw.ScaleCoordinate(1))

    ''' <summary>
    ''' Takes care of any pre-draw preparation that may 
    ''' be needed for specialized UIElments like the signature element 
    ''' </summary>
    ''' <param name="gx">The graphics object on which to draw.</param>
    ''' <param name="offsetX">The horizontal offset from which to start drawing.</param>
    ''' <param name="offsetY">The vertical offset from which to start drawing.</param>
    ''' <param name="dataSource">An object that may be used as a data source for element properties.</param>
    Protected Overrides Sub OnPreDraw(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        'We want to check the EditConditions immediately before the draw because the draw operation
        'can cause updates to dataSource that will change the Edit Conditions.  It is probably only
        'important to do this while in DataMode but we will just do it all the time.
        If ((dataSource IsNot Nothing) AndAlso _isEditable _
            AndAlso Me.IsSelectable AndAlso Me.EditConditions.EvaluateByLogicalOperator(dataSource)) Then

            'Remember to always use the ThemeManager to work with Color objects because they are expensive to create.
            s_backBrush.Color = ThemeManager.CurrentTheme.GetColor("edit.back")
            s_sigPen.Color = ThemeManager.CurrentTheme.GetColor("edit.text")
        End If
    End Sub

    Protected Overrides Sub OnDrawBackground(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        MyBase.OnDrawBackground(gx, offsetX, offsetY, dataSource)
    End Sub

    Protected Overrides Sub OnDrawContent(ByVal gx As System.Drawing.Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        Dim ssf As Integer = CInt(NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor)

        Dim value As String = CStr(GetRawPropertyValue(dataSource))
        ' Five characters or fewer is only a header with no points, so nothing is rendered.
        If (value IsNot Nothing AndAlso value.Length > 5) Then
            ApplyAutoZoom(value, ssf)

            'Render the value (still scaled)
            SignatureUtil.Render(gx, Bounds.Left + offsetX, Bounds.Top + offsetY, _zoomFactor, ssf, 1, s_sigPen.Color, value)
        End If
        ' Validation runs on every draw, so ValidationResults reflects the latest paint.
        If (Validate(dataSource) = False) Then
            'draw invalid bitmap in the top right or left corner of the underlying element
            gx.ResetClip()
            ' This bitmap and its Graphics are shared with DataElement and created once. Both must
            ' exist together, because the code below uses both.
            If DataElement.s_bmpInvalid Is Nothing Then
                DataElement.s_bmpInvalid = New Bitmap(NorlanorDraw.ScaleCoordinate(16), NorlanorDraw.ScaleCoordinate(16))
                DataElement.s_gxInvalid = Graphics.FromImage(DataElement.s_bmpInvalid)
            End If
            Dim invalidRect As Rectangle
            ' The icon goes in the corner opposite the content alignment. Right-aligned content
            ' puts it top-left; anything else puts it top-right, 18 units in, which is 16 for the
            ' icon plus a 2 margin.
            If ContentAlignment = Alignment.BottomRight OrElse ContentAlignment = Alignment.MidRight OrElse ContentAlignment = Alignment.TopRight Then
                invalidRect = New Rectangle(offsetX + Bounds.Left + NorlanorDraw.ScaleCoordinate(2), offsetY + Bounds.Top + NorlanorDraw.ScaleCoordinate(2) _
                                           , DataElement.s_bmpInvalid.Width, DataElement.s_bmpInvalid.Height)
            Else
                invalidRect = New Rectangle(offsetX + Bounds.Right - NorlanorDraw.ScaleCoordinate(18), offsetY + Bounds.Top + NorlanorDraw.ScaleCoordinate(2) _
              , DataElement.s_bmpInvalid.Width, DataElement.s_bmpInvalid.Height)
            End If

            ' The scratch bitmap starts transparent and the icon is drawn into it. The result is
            ' then alpha-blended, so the icon appears over the existing content.
            DataElement.s_gxInvalid.Clear(Color.Transparent)

            ' The icon resource is read as a 32x32 source and scaled into the 16x16 scaled scratch
            ' bitmap.
            DataElement.s_gxInvalid.DrawImage(My.Resources.invalid, New Rectangle(0, 0, DataElement.s_bmpInvalid.Width, DataElement.s_bmpInvalid.Height), 0, 0, 32, 32, GraphicsUnit.Pixel, ThemeManager.CurrentTheme.TransImageAttributes)
            NorlanorDraw.DrawImageAlpha(gx, DataElement.s_bmpInvalid, invalidRect.X, invalidRect.Y, 60)
        End If
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Gets the raw, unformatted value for the property to which this 
    ''' UIElement is bound.
    ''' </summary>
    Protected Friend Function GetRawPropertyValue(ByVal dataSource As Object) As Object
        Return Norlanor.Util.PropertyUtil.GetPropertyValue(dataSource, PropertyName)
    End Function

    ''' <summary>
    ''' With AutoZoom, the bounds height is first divided back to unscaled units, so the
    ''' signature's recorded height fills the element. For example, a height of 200 with ssf 2 and
    ''' a recorded height of 50 gives a zoom of 2.0. A signature with no recorded height has
    ''' nothing to fill and keeps a zoom of 1.
    ''' </summary>
    Private Sub ApplyAutoZoom(ByVal value As String, ByVal ssf As Integer)
        If (_autoZoom = True) Then
            Dim md = New SignatureMetaData(value)
            _zoomFactor = If(md.Height > 0, (CType(Bounds.Height, Single) / ssf) / md.Height, 1.0F)
        End If
    End Sub

#Region "Validation"

    Public Function Validate(ByVal dataSource As Object) As Boolean
        Dim valid As Boolean = True

        ' This runs before the early exit, so it happens on every call even when no validation
        ' applies.
        CheckSecondarySelectability(dataSource)
        ' We only have to check validation for SelectValidate elements ( Normal elements ) 
        ' that is selectable AND editable
        If Not (_validators IsNot Nothing AndAlso _validators.Count > 0) OrElse Not (IsSelectable AndAlso IsEditable) Then
            Return valid
        End If

        Dim value As Object = GetRawPropertyValue(dataSource)
        Dim signatureMaxSize As Integer
        If (value Is Nothing OrElse value.ToString.Length <= 5) Then
            ' When there is no point data, Integer.MinValue is passed to the validators instead of
            ' 0.
            signatureMaxSize = Integer.MinValue
        Else
            ' This counts the four-character point records after the five-character header. For
            ' example, a length of 45 gives (45 - 5) \ 4 = 10 points.
            signatureMaxSize = (value.ToString.Length - 5) \ 4
        End If

        ValidationResults.Clear()
        For i As Integer = 0 To _validators.Count - 1
            Dim validator As ValidatorBase = _validators(i)
            If (validator.Validate(signatureMaxSize, dataSource) = False) Then
                valid = False
                With ValidationResults
                    .Add(New ValidationResult _
                        With {.ErrorMessage = validator.ErrorMessage, .ErrorLevel = validator.ErrorLevel,
                                .FieldDisplayName = CultureManager.GetString(FieldDisplayNameRK),
                                .IsValid = False})
                End With
            End If
        Next
        Return valid
    End Function
#End Region

    Protected Overrides Sub AppendPrintContentXml(ByVal sb As System.Text.StringBuilder, ByRef currentFont As Font, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        ' The offsets are moved to the element's own origin before any line coordinates are
        ' computed.
        offsetX += m_bounds.X
        offsetY += m_bounds.Y

        Dim value As String = CStr(GetRawPropertyValue(dataSource))
        ' A value with no point records produces no print output.
        If (value Is Nothing OrElse value.Length <= 5) Then
            Return
        End If

        Dim isAbsolute As Boolean = False
        Dim currX As Integer = 0
        Dim currY As Integer = 0
        If (value.Length > 5) Then
            ' The header is the first five characters. Character 1 is "1" for absolute mode, and
            ' characters 2-3 and 4-5 are the hex X and Y of the origin. Mid is 1-based, so point
            ' records start at character 6.
            isAbsolute = Val(Mid(value, 1, 1)) = 1
            currX = CInt(Val("&H" & Mid(value, 2, 2)))
            currY = CInt(Val("&H" & Mid(value, 4, 2)))
        End If
        Dim lastX As Integer = 0
        Dim lastY As Integer = 0
        ' The factor is worked out for this record, as drawing it does.
        ApplyAutoZoom(value, CInt(NorlanorCore.Instance.EnvironmentManager.ScreenScaleFactor))
        For index As Integer = 6 To value.Length - 1 Step 4
            ' Each point record is four hex characters, two for X and two for Y, so each
            ' coordinate is 0-255.
            Dim xPos As Integer = CInt(Val("&H" & Mid(value, index, 2)))
            Dim yPos As Integer = CInt(Val("&H" & Mid(value, index + 2, 2)))
            ' A Y byte above 127 starts a new stroke: the point is a pen-down position with 128
            ' added to Y, and no line is drawn to it. For example, "0A85" moves to (10, 5).
            If (yPos > 127) Then
                'New Line
                lastX = xPos
                lastY = yPos - 128
            Else
                'Relative point
                If (isAbsolute = True) Then
                    ' In absolute mode each point is an offset measured back from the header
                    ' origin, so both ends are subtracted from (currX, currY).
                    AppendDrawLineXml(sb, CInt(offsetX + (currX - lastX) * _zoomFactor), _
                                      CInt(offsetY + (currY - lastY) * _zoomFactor), _
                                      CInt(offsetX + (currX - xPos) * _zoomFactor), _
                                      CInt(offsetY + (currY - yPos) * _zoomFactor))
                Else
                    AppendDrawLineXml(sb, CInt(offsetX + lastX * _zoomFactor), _
                                      CInt(offsetY + lastY * _zoomFactor), _
                                      CInt(offsetX + xPos * _zoomFactor), _
                                      CInt(offsetY + yPos * _zoomFactor))
                End If
                lastX = xPos
                lastY = yPos
            End If
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Edit conditions and validators are appended, not replaced. Applying a config twice
    ''' duplicates them.
    ''' </summary>
    Friend Overloads Sub ApplyConfig(ByVal config As cSignatureElement)
        MyBase.ApplyConfig(config)
        Me.PropertyName = config.PropertyName
        Me.ZoomFactor = config.ZoomFactor
        Me.AutoZoom = config.AutoZoom
        Me.IsEditable = config.Editable
        Me.EditFullScreen = config.EditFullScreen
        ' An empty key keeps the current value rather than clearing it.
        If Not String.IsNullOrEmpty(config.FieldDisplayNameRK) Then
            Me.FieldDisplayNameRK = config.FieldDisplayNameRK
        End If
        If (config.EditConditions Is Nothing = False) Then
            If (Not String.IsNullOrEmpty(config.EditConditions.LogicalOperator)) Then
                Me.EditConditions.LogicalOperator = config.EditConditions.LogicalOperator
            End If
            For index As Integer = 0 To config.EditConditions.ConditionList.Count - 1
                Dim newCondition As New Condition
                newCondition.ApplyConfig(config.EditConditions.ConditionList(index))
                Me.EditConditions.Add(newCondition)
            Next
        End If
        ' Check for validators
        If Not (config.Validators Is Nothing) Then
            For i As Integer = 0 To config.Validators.ValidatorList.Count - 1
                ' The list is created only when at least one validator exists, so HasValidation
                ' stays false for an empty config.
                If Me._validators Is Nothing Then
                    Me._validators = New List(Of ValidatorBase)
                End If
                Me._validators.Add(config.Validators.ValidatorList(i).ToValidator)
            Next
        End If
    End Sub
End Class
