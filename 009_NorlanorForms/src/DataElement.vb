' Displays and edits one property of a bound data source. The property named by PropertyName is
' read and turned into display text through password masking, format strings, date patterns chosen
' by the edit mask, valid-value lookups and translation. At draw time, condition collections pick
' the background, text color and font. Validators then run, an invalid marker is painted when they
' fail, and a select bubble marks editable valid-value fields. ApplyConfig fills the element from
' a configuration object, and ApplyCulture must run afterwards for FormatStringRK to reach
' FormatString. The property type is learned lazily on the first read.
Imports System.Drawing
Imports System.Drawing.Text
Imports System.Windows.Forms

Imports Norlanor.Util

Public Class DataElement
    Inherits TextElementBase
    Implements ICultureUser

    ''' <summary>
    ''' Scratch bitmap and graphics for the invalid icon. They are created on the first failed
    ''' validation and then reused by every DataElement, and are cleared to transparent before each
    ''' use.
    ''' </summary>
    Friend Shared s_bmpInvalid As Bitmap
    Friend Shared s_gxInvalid As Graphics

    ''' <summary>
    ''' Scratch bitmap and graphics for the select bubble, shared by all instances in the same way
    ''' as the invalid icon.
    ''' </summary>
    Friend Shared s_bmpSelect As Bitmap
    Friend Shared s_gxSelect As Graphics

    Private _propertyName As String
    Private _formatStringRK As String
    Private _formatString As String

    Private _foreColorConditions As ConditionCollection
    Private _backColorConditions As ConditionCollection
    Private _fontConditions As ConditionCollection
    Private _editConditions As ConditionCollection

    Private _isEditable As Boolean
    Private _editMask As EditMask
    Private _editMaxLength As Integer
    Private _passwordChar As Char

    Private m_editFullScreen As Boolean

    Private m_fieldDisplayNameRK As String

    ''' <summary>
    ''' Stays Nothing until GetRawPropertyValue first reads a value while the element is editable or
    ''' the value is an enum. After that it is not looked up again, except when a default valid
    ''' value overwrites it.
    ''' </summary>
    Private _propertyType As Type

    Private _dataIsRK As Boolean

    Private _validValueKey As String

    Private _validValueNullRK As String

    Private _validValuesDirty As Boolean = True

    Private _validators As List(Of ValidatorBase)
    Private _ValidationResults As ValidationResultCollection

    Private _useInvalidColors As Boolean

    Private _forceCommitOnEnterKey As Boolean

    Private _tag As String

    ''' <summary>
    ''' Set only when the property type is Nullable(Of T). For example, an Integer? property sets
    ''' this to True and the underlying type to Integer.
    ''' </summary>
    Private _typeIsNullableGeneric As Boolean
    Private _underlyingPropertyType As Type

    Private Shared s_brBack As SolidBrush
    Private Shared s_penTriangle As Pen

#Region "Public Interface"

    Protected Friend ReadOnly Property UnderlyingPropertyType() As System.Type
        Get
            Return Me._underlyingPropertyType
        End Get
    End Property

    Protected Friend ReadOnly Property TypeIsNullableGeneric() As Boolean
        Get
            Return Me._typeIsNullableGeneric
        End Get
    End Property

    ''' <summary>
    ''' True only when ApplyConfig added at least one validator. The list is never created for a
    ''' configuration that has none.
    ''' </summary>
    Protected Friend ReadOnly Property HasValidation() As Boolean
        Get
            If Not _validators Is Nothing AndAlso _validators.Count > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Created on first read. Validate clears and refills it, and Dispose drops it, so a later read
    ''' starts a new empty collection.
    ''' </summary>
    Public ReadOnly Property ValidationResults() As ValidationResultCollection
        Get
            If Me._ValidationResults Is Nothing Then
                _ValidationResults = New ValidationResultCollection
            End If
            Return Me._ValidationResults
        End Get
    End Property

    Protected Friend Property UseInvalidColors() As Boolean
        Get
            Return Me._useInvalidColors
        End Get
        Set(ByVal Value As Boolean)
            Me._useInvalidColors = Value
        End Set
    End Property

    Public Property ValidValueNullRK() As String
        Get
            Return Me._validValueNullRK
        End Get
        Set(ByVal Value As String)
            Me._validValueNullRK = Value
        End Set
    End Property

    Protected Friend ReadOnly Property PropertyType() As System.Type
        Get
            Return Me._propertyType
        End Get
    End Property

    Public Property IsEditable() As Boolean
        Get
            Return Me._isEditable
        End Get
        Set(ByVal Value As Boolean)
            Me._isEditable = Value
        End Set
    End Property

    Public Property EditMask() As EditMask
        Get
            Return Me._editMask
        End Get
        Set(ByVal Value As EditMask)
            Me._editMask = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative lengths are clamped, so -5 is stored as 0.
    ''' </summary>
    Public Property EditMaxLength() As Integer
        Get
            Return Me._editMaxLength
        End Get
        Set(ByVal Value As Integer)
            If Value < 0 Then
                Me._editMaxLength = 0
            Else
                Me._editMaxLength = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter reads the font condition collection's default tag rather than the base value. The
    ''' setter writes both, so the two stay in step.
    ''' </summary>
    Public Overrides Property FontSK() As String
        Get
            Return _fontConditions.DefaultTag
        End Get
        Set(ByVal Value As String)
            _fontConditions.DefaultTag = Value
            MyBase.FontSK = Value
        End Set
    End Property

    Public Property PropertyName() As String
        Get
            Return Me._propertyName
        End Get
        Set(ByVal Value As String)
            Me._propertyName = Value
        End Set
    End Property

    Public Property FormatStringRK() As String
        Get
            Return Me._formatStringRK
        End Get
        Set(ByVal Value As String)
            Me._formatStringRK = Value
        End Set
    End Property

    Public Property FormatString() As String
        Get
            Return Me._formatString
        End Get
        Set(ByVal Value As String)
            Me._formatString = Value
        End Set
    End Property

    Public ReadOnly Property ForeColorConditions() As ConditionCollection
        Get
            Return Me._foreColorConditions
        End Get
    End Property

    Public ReadOnly Property BackColorConditions() As ConditionCollection
        Get
            Return Me._backColorConditions
        End Get
    End Property

    Public ReadOnly Property FontConditions() As ConditionCollection
        Get
            Return Me._fontConditions
        End Get
    End Property

    Public ReadOnly Property EditConditions() As ConditionCollection
        Get
            Return Me._editConditions
        End Get
    End Property

    Public Property PasswordChar() As Char
        Get
            Return Me._passwordChar
        End Get
        Set(ByVal Value As Char)
            Me._passwordChar = Value
        End Set
    End Property

    'rather than draw the data retrieved from the dataSource, we draw
    'the data translated to the current locale using it as the key
    Public Property DataIsRK() As Boolean
        Get
            Return Me._dataIsRK
        End Get
        Set(ByVal Value As Boolean)
            Me._dataIsRK = Value
        End Set
    End Property

    'key used to lookup this fields ValidValues
    Public Property ValidValueKey() As String
        Get
            Return Me._validValueKey
        End Get
        Set(ByVal Value As String)
            Me._validValueKey = Value
        End Set
    End Property

    Public Property ForceCommitOnEnterKey() As Boolean
        Get
            Return Me._forceCommitOnEnterKey
        End Get
        Set(ByVal Value As Boolean)
            Me._forceCommitOnEnterKey = Value
        End Set
    End Property

    Public Property EditFullScreen() As Boolean
        Get
            Return Me.m_editFullScreen
        End Get
        Set(ByVal Value As Boolean)
            Me.m_editFullScreen = Value
        End Set
    End Property

    Public Property FieldDisplayNameRK() As String
        Get
            Return Me.m_fieldDisplayNameRK
        End Get
        Set(ByVal Value As String)
            Me.m_fieldDisplayNameRK = Value
        End Set
    End Property

#End Region 'Public Interface

#Region "Constructor"

    ''' <summary>
    ''' Text fields start as String.Empty because GetTextFromData and GetRawText call Length on them
    ''' directly. The font conditions' default tag is seeded from the base font.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        _propertyName = String.Empty
        _formatStringRK = String.Empty
        _formatString = String.Empty
        _foreColorConditions = New ConditionCollection
        _backColorConditions = New ConditionCollection
        _fontConditions = New ConditionCollection
        _fontConditions.DefaultTag = MyBase.FontSK
        _editConditions = New ConditionCollection
        _editMask = EditMask.None
        _validValueKey = String.Empty
    End Sub

#End Region 'Constructor

#Region "Protected Methods"

    ''' <summary>
    ''' Runs only the non-disposing path: the collections are left alone and only base cleanup
    ''' happens.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Catch exc As Exception
            Throw New Exception("Error in DataElement.Finalize - See Inner Exception for details.", exc)
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    ''' <summary>
    ''' When disposing, every collection is cleared and its reference dropped. Base Dispose always
    ''' runs from Finally. SuppressFinalize is called only on an explicit dispose, so the finalizer
    ''' does not repeat the work.
    ''' </summary>
    Protected Overrides Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If (disposing) Then
                If _foreColorConditions IsNot Nothing Then
                    _foreColorConditions.Clear()
                    _foreColorConditions = Nothing
                End If

                If _backColorConditions IsNot Nothing Then
                    _backColorConditions.Clear()
                    _backColorConditions = Nothing
                End If

                If _fontConditions IsNot Nothing Then
                    _fontConditions.Clear()
                    _fontConditions = Nothing
                End If

                If _editConditions IsNot Nothing Then
                    _editConditions.Clear()
                    _editConditions = Nothing
                End If

                If _validators IsNot Nothing Then
                    _validators.Clear()
                    _validators = Nothing
                End If

                If _ValidationResults IsNot Nothing Then
                    _ValidationResults.Clear()
                    _ValidationResults = Nothing
                End If
            End If
        Catch exc As Exception
            ' An explicit dispose wraps the error with context. A finalizer-driven call rethrows
            ' the original exception object.
            If (disposing) Then
                Throw New Exception("Error in DataElement.Dispose - See Inner Exception for details.", exc)
            Else
                Throw exc
            End If
        Finally
            MyBase.Dispose(disposing)
            If disposing Then
                GC.SuppressFinalize(Me)
            End If
        End Try
    End Sub

#End Region 'Protected Methods

#Region "Friend Methods"

    ''' <summary>
    ''' With no data source, the text is empty unless PropertyName starts with "[", in which case
    ''' the value is still requested with a null source. Branch order matters: password masking
    ''' wins, then a format string (only without a valid-value key), then date patterns, then a
    ''' plain string cast. Valid-value mapping and translation are applied to whichever result comes
    ''' out.
    ''' </summary>
    Friend Overrides Function GetTextFromData(ByVal dataSource As Object) As String
        Dim dataSourceStr As String = String.Empty
        Dim propValue As Object
        Dim errText As String

        If dataSource Is Nothing AndAlso Not _propertyName.StartsWith("[") Then
            dataSourceStr = String.Empty
        Else
            propValue = GetPropertyValue(dataSource)
            ' Only the '*' character triggers masking. It is repeated once per character of the
            ' raw text, so raw "abc" shows "***" and a null raw text shows nothing.
            If _passwordChar = "*"c Then
                Dim i As Integer
                Dim rawText As String
                errText = String.Empty
                rawText = GetRawText(dataSource)
                If Not rawText Is Nothing Then
                    For i = 0 To rawText.Length - 1
                        errText = errText + _passwordChar
                    Next
                End If
                dataSourceStr = errText
            ElseIf (_formatString.Length > 0 AndAlso _validValueKey.Length = 0) Then
                If (Not (propValue Is Nothing)) Then
                    dataSourceStr = CultureManager.FormatObject(propValue, _formatString)
                End If
            ElseIf Not propValue Is Nothing AndAlso TypeOf propValue Is Date Then
                ' The date pattern follows the edit mask: "d" for Dates, "t" for Times, and "g"
                ' for every other mask.
                Select Case Me._editMask
                    Case EditMask.Dates
                        dataSourceStr = CultureManager.FormatObject(propValue, "d")

                    Case EditMask.Times
                        dataSourceStr = CultureManager.FormatObject(propValue, "t")

                    Case Else
                        dataSourceStr = CultureManager.FormatObject(propValue, "g")

                End Select
            Else
                dataSourceStr = CType(GetPropertyValue(dataSource), String)
            End If
        End If

        ' A non-empty value is replaced by its valid value's formatted display text, or by its
        ' ValueCode when there is no FormatString. If no match is found, the text is kept. If the
        ' text is still empty and ValidValueNullRK is set, the translated null text is shown
        ' instead.
        If Me._validValueKey.Length > 0 Then
            If Not String.IsNullOrEmpty(dataSourceStr) Then
                Dim vv As ValidValue = ValidValueManager.GetValidValue(Me._validValueKey, dataSourceStr)
                If Not vv Is Nothing Then
                    dataSourceStr = If(Not String.IsNullOrEmpty(Me.FormatString), vv.GetFormattedDisplayText(Me.FormatString), vv.ValueCode)
                End If
            End If
            If String.IsNullOrEmpty(dataSourceStr) AndAlso Not String.IsNullOrEmpty(Me._validValueNullRK) Then
                dataSourceStr = CultureManager.GetString(Me._validValueNullRK)
            End If
        End If

        ' The text itself is used as the translation key. This is skipped when valid values
        ' already produced the text.
        If _dataIsRK AndAlso Me._validValueKey.Length = 0 Then
            dataSourceStr = CultureManager.GetString(dataSourceStr)
        End If

        Return dataSourceStr
    End Function

    ''' <summary>
    ''' Mirrors the valid-value and translation steps of GetTextFromData but skips masking, format
    ''' strings and date patterns. It is also what the password mask measures.
    ''' </summary>
    Public Function GetRawText(ByVal dataSource As Object) As String
        Dim dataSourceStr As String = String.Empty
        dataSourceStr = If(dataSource Is Nothing, String.Empty, CType(GetPropertyValue(dataSource), String))

        If Me._validValueKey.Length > 0 Then
            If Not String.IsNullOrEmpty(dataSourceStr) Then
                Dim vv As ValidValue = ValidValueManager.GetValidValue(Me._validValueKey, dataSourceStr)
                If Not vv Is Nothing Then
                    dataSourceStr = If(Not String.IsNullOrEmpty(Me.FormatString), vv.GetFormattedDisplayText(Me.FormatString), vv.ValueCode)
                End If
            End If
            If String.IsNullOrEmpty(dataSourceStr) AndAlso Not String.IsNullOrEmpty(Me._validValueNullRK) Then
                dataSourceStr = CultureManager.GetString(Me._validValueNullRK)
            End If
        End If

        If _dataIsRK AndAlso Me._validValueKey.Length = 0 Then
            dataSourceStr = CultureManager.GetString(dataSourceStr)
        End If

        ' Integer masks drop everything from the first dot. For example, "42.50" becomes "42". A
        ' text starting with "." (IndexOf = 0) is left untouched.
        If ((Me._editMask = EditMask.PositiveInteger Or Me._editMask = EditMask.SignedInteger) AndAlso Not dataSourceStr Is Nothing) AndAlso dataSourceStr.IndexOf(".") > 0 Then
            dataSourceStr = dataSourceStr.Substring(0, dataSourceStr.IndexOf("."))
        End If
        Return dataSourceStr
    End Function

    ''' <summary>
    ''' Normalizes the raw value. Logical-null values become an empty string, and enum values become
    ''' their name through ToString. The enum branch only applies once the property type has been
    ''' learned.
    ''' </summary>
    Protected Friend Function GetPropertyValue(ByVal dataSource As Object) As Object
        Dim propValue As Object = GetRawPropertyValue(dataSource)
        If propValue IsNot Nothing Then
            If NullUtil.IsLogicalNull(propValue) Then
                propValue = String.Empty
            End If
            If _propertyType IsNot Nothing AndAlso _propertyType.IsEnum Then
                If Not (NullUtil.IsLogicalNull(CInt(propValue))) Then
                    propValue = propValue.ToString()
                Else
                    propValue = String.Empty
                End If
            End If
        End If
        Return propValue
    End Function

    ''' <summary>
    ''' Returns the property's value based on the property name, ie. the
    ''' data source's value for the given property on this field's PropertyName,
    ''' does _not_ return the TranslatedText
    ''' </summary>
    ''' <returns>The value of the particular property on the data source.</returns>
    Protected Friend Function GetRawPropertyValue(ByVal dataSource As Object) As Object
        Dim val As Object
        val = Util.PropertyUtil.GetPropertyValue(dataSource, Me._propertyName)
        ' The type lookup happens at most once, and only for editable fields or enum values,
        ' because reflection on every read would be wasted. Nullable(Of T) types also record their
        ' underlying type.
        If _propertyType Is Nothing AndAlso (IsEditable OrElse (val IsNot Nothing AndAlso val.GetType().IsEnum)) Then
            _propertyType = Util.PropertyUtil.GetPropertyType(dataSource, _propertyName)
            If _propertyType IsNot Nothing AndAlso _propertyType.IsValueType AndAlso _
                    _propertyType.IsGenericType AndAlso _
                    _propertyType.GetGenericTypeDefinition Is System.Type.GetType("System.Nullable`1") Then
                _underlyingPropertyType = System.Nullable.GetUnderlyingType(_propertyType)
                _typeIsNullableGeneric = True
            End If
        End If

        ' Reading has a side effect: an editable field with a valid-value key and no value gets
        ' the default valid value's code, which is written back to the data source. The stored
        ' type then becomes the type of that code.
        If val Is Nothing AndAlso _isEditable AndAlso Not String.IsNullOrEmpty(Me._validValueKey) Then
            Dim vv As ValidValue = ValidValueManager.GetDefaultValidValue(Me._validValueKey)
            If Not vv Is Nothing Then
                val = vv.ValueCode
                _propertyType = val.GetType
                SetPropertyValue(dataSource, vv.ValueCode)
            End If
        End If

        Return val
    End Function

    ''' <summary>
    ''' Writes through PropertyUtil by PropertyName. The returned Boolean is always False, whatever
    ''' the write did.
    ''' </summary>
    Protected Friend Function SetPropertyValue(ByVal dataSource As Object, ByVal newValue As Object) As Boolean
        Util.PropertyUtil.SetPropertyValue(dataSource, Me._propertyName, newValue)
        Return False
    End Function

#End Region 'Friend Methods

#Region "Public Methods"

    ''' <summary>
    ''' Selectability is refreshed first because the validation gate depends on IsSelectable.
    ''' Validators run only when they exist and the field is selectable and editable; otherwise the
    ''' method returns True and leaves ValidationResults untouched. Every validator runs, with no
    ''' early exit, and each failure adds one result.
    ''' </summary>
    Public Function Validate(ByVal dataSource As Object) As Boolean
        Dim res = True

        CheckSecondarySelectability(dataSource)

        If Not _validators Is Nothing AndAlso _validators.Count > 0 AndAlso Me.IsSelectable AndAlso Me.IsEditable Then
            ' Validators receive the raw value, not the normalized one from GetPropertyValue.
            Dim propertyValue As Object = GetRawPropertyValue(dataSource)
            Dim i As Integer
            Dim validator As ValidatorBase
            Dim result As ValidationResult
            ValidationResults.Clear()
            For i = 0 To _validators.Count - 1
                validator = CType(_validators(i), ValidatorBase)
                If Not validator.Validate(propertyValue, dataSource) Then
                    res = False
                    result = New ValidationResult
                    result.ErrorMessage = validator.ErrorMessage
                    result.ErrorLevel = validator.ErrorLevel
                    result.FieldDisplayName = CultureManager.GetString(Me.FieldDisplayNameRK)
                    result.IsValid = False
                    ValidationResults.Add(result)
                End If
            Next
        End If

        Return res
    End Function

#End Region 'Public Methods

#Region "Friend Overrides Methods"

    ''' <summary>
    ''' The base call sets the default colors, then later steps override earlier ones. Edit colors
    ''' apply first, a matching back-color or fore-color tag replaces them, and a font tag replaces
    ''' the font. The brushes are shared statics, so the colors chosen here are whatever the next
    ''' drawing step sees.
    ''' </summary>
    Protected Overrides Sub OnPreDraw(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        MyBase.OnPreDraw(gx, offsetX, offsetY, dataSource)

        If dataSource Is Nothing Then
            Return
        End If

        'if we are drawing the edit layer, then we override the default colors for this component
        If Me._isEditable AndAlso Me.IsSelectable AndAlso Me.EditConditions.EvaluateByLogicalOperator(dataSource) Then
            UIElementBase.s_backBrush.Color = ThemeManager.CurrentTheme.GetColor("edit.back")
            TextElementBase.s_foreBrush.Color = ThemeManager.CurrentTheme.GetColor("edit.text")

        End If

        'back color conditions
        If _backColorConditions.Count <= 0 Then
            GoTo fore
        End If
        Dim backColorSK As String = _backColorConditions.EvaluateForTag(dataSource)
        If String.IsNullOrEmpty(backColorSK) Then
            GoTo fore
        Else
            Dim newColor As Color = ThemeManager.CurrentTheme.GetColor(backColorSK)
            UIElementBase.s_backBrush.Color = newColor
        End If

fore:
        If _foreColorConditions.Count <= 0 Then
            GoTo f2
        End If
        ' The back-color variable is reused here to hold the fore-color tag.
        backColorSK = _foreColorConditions.EvaluateForTag(dataSource)
        If String.IsNullOrEmpty(backColorSK) Then
            GoTo f2
        Else
            Dim newColor As Color = ThemeManager.CurrentTheme.GetColor(backColorSK)
            TextElementBase.s_foreBrush.Color = newColor
        End If

f2:

        If _fontConditions.Count <= 0 Then
            Return
        End If
        Dim fontKey As String = _fontConditions.EvaluateForTag(dataSource)
        If String.IsNullOrEmpty(fontKey) Then
            Return
        Else
            ' The chosen font is stored on the element itself. Nothing in this method restores the
            ' previous font when a later evaluation yields no tag.
            Me.Font = ThemeManager.CurrentTheme.GetFont(fontKey)
        End If
    End Sub

    Protected Overrides Sub OnDrawBackground(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        MyBase.OnDrawBackground(gx, offsetX, offsetY, dataSource)
    End Sub

    ''' <summary>
    ''' Validation runs on every draw, so the invalid marker follows the current data. The select
    ''' bubble sits 18 scaled units in from the right edge, and the invalid icon 2 scaled units in
    ''' from the left. Both are drawn at alpha 60.
    ''' </summary>
    Protected Overrides Sub OnDrawContent(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        MyBase.OnDrawContent(gx, offsetX, offsetY, dataSource)

        If _isEditable AndAlso (_validValueKey.Length > 0) Then
            Dim triangleRect As Rectangle
            If DataElement.s_bmpSelect Is Nothing Then
                ' The bubble bitmap is 16 scaled units square. Its 32x32 source image is shrunk
                ' into it through the theme's transparency attributes.
                DataElement.s_bmpSelect = New Bitmap(NorlanorDraw.ScaleCoordinate(16), NorlanorDraw.ScaleCoordinate(16))
                DataElement.s_gxSelect = Graphics.FromImage(DataElement.s_bmpSelect)
            End If
            triangleRect = New Rectangle(offsetX + Me.Bounds.Right - NorlanorDraw.ScaleCoordinate(18), offsetY + Me.Bounds.Top + NorlanorDraw.ScaleCoordinate(2), DataElement.s_bmpSelect.Width, DataElement.s_bmpSelect.Height)
            ' The bitmap starts transparent, so the blended image keeps the background behind
            ' its transparent parts.
            s_gxSelect.Clear(Color.Transparent)
            s_gxSelect.DrawImage(My.Resources.select_bubble, New Rectangle(0, 0, DataElement.s_bmpSelect.Width, DataElement.s_bmpSelect.Height), 0, 0, 32, 32, GraphicsUnit.Pixel, ThemeManager.CurrentTheme.TransImageAttributes)
            NorlanorDraw.DrawImageAlpha(gx, DataElement.s_bmpSelect, triangleRect.X, triangleRect.Y, 60)
        End If

        If Not Validate(dataSource) Then
            ' Clipping is removed so the invalid icon is not cut off by any clip region left from
            ' drawing the content.
            gx.ResetClip()
            If DataElement.s_bmpInvalid Is Nothing Then
                DataElement.s_bmpInvalid = New Bitmap(NorlanorDraw.ScaleCoordinate(16), NorlanorDraw.ScaleCoordinate(16))
                DataElement.s_gxInvalid = Graphics.FromImage(DataElement.s_bmpInvalid)
            End If

            Dim invalidRect As New Rectangle(offsetX + Me.Bounds.Left + NorlanorDraw.ScaleCoordinate(2), offsetY + Me.Bounds.Top + NorlanorDraw.ScaleCoordinate(2), DataElement.s_bmpInvalid.Width, DataElement.s_bmpInvalid.Height)
            s_gxInvalid.Clear(Color.Transparent)
            s_gxInvalid.DrawImage(My.Resources.invalid, New Rectangle(0, 0, DataElement.s_bmpInvalid.Width, DataElement.s_bmpInvalid.Height), 0, 0, 32, 32, GraphicsUnit.Pixel, ThemeManager.CurrentTheme.TransImageAttributes)
            NorlanorDraw.DrawImageAlpha(gx, s_bmpInvalid, invalidRect.X, invalidRect.Y, 60)
        End If

    End Sub

    ''' <summary>
    ''' The font condition is applied before the base writes print XML, so printed text uses the
    ''' same conditional font as on screen.
    ''' </summary>
    Protected Overrides Sub AppendPrintContentXml(ByVal sb As System.Text.StringBuilder, ByRef currentFont As Font, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        'font conditions
        If _fontConditions.Count <= 0 Then
            GoTo skipfont
        End If
        Dim fontKey As String = _fontConditions.EvaluateForTag(dataSource)
        If fontKey.Length <= 0 Then
            GoTo skipfont
        Else
            Me.Font = ThemeManager.CurrentTheme.GetFont(fontKey)
        End If

skipfont:

        MyBase.AppendPrintContentXml(sb, currentFont, offsetX, offsetY, dataSource)

    End Sub

#End Region 'Friend Overrides Methods

#Region "ICultureUser Members"

    ''' <summary>
    ''' Refreshes FormatString from its resource key. An empty key leaves any directly assigned
    ''' FormatString in place.
    ''' </summary>
    Public Sub ApplyCulture() Implements ICultureUser.ApplyCulture
        If String.IsNullOrEmpty(Me._formatStringRK) Then
            Return
        End If

        FormatString = CultureManager.GetString(Me._formatStringRK)
    End Sub

#End Region 'ICultureUser Members

#Region " Friend Methods "

    ''' <summary>
    ''' Optional strings are copied only when non-empty, so the String.Empty defaults that later
    ''' Length checks rely on survive. Conditions and validators are appended rather than replaced,
    ''' so applying a configuration twice duplicates them.
    ''' </summary>
    Friend Overloads Sub ApplyConfig(ByVal config As Config.cDataElement)
        MyBase.ApplyConfig(config)

        DataIsRK = config.DataIsRK
        IsEditable = config.Editable
        EditFullScreen = config.EditFullScreen
        EditMask = CType(config.EditMask, EditMask)
        EditMaxLength = config.EditMaxLen
        PropertyName = config.PropertyName
        If Not String.IsNullOrEmpty(config.FieldDisplayNameRK) Then
            FieldDisplayNameRK = config.FieldDisplayNameRK
        End If
        If Not String.IsNullOrEmpty(config.FormatStringRK) Then
            FormatStringRK = config.FormatStringRK
        End If
        If Not String.IsNullOrEmpty(config.PasswordChar) Then
            ' Converting the string takes its first character, so "*" gives '*', the only
            ' character that enables masking.
            PasswordChar = CType(config.PasswordChar, Char)
        End If
        If Not String.IsNullOrEmpty(config.ValidValueKey) Then
            ValidValueKey = config.ValidValueKey
        End If
        If Not String.IsNullOrEmpty(config.ValidValueNullRK) Then
            Me.ValidValueNullRK = config.ValidValueNullRK
        End If

        If config.EditConditions IsNot Nothing Then
            If Not String.IsNullOrEmpty(config.EditConditions.LogicalOperator) Then
                EditConditions.LogicalOperator = config.EditConditions.LogicalOperator
            End If
            For i As Integer = 0 To config.EditConditions.ConditionList.Count - 1
                Dim cond As New Condition
                cond.ApplyConfig(config.EditConditions.ConditionList(i))
                EditConditions.Add(cond)
            Next
        End If

        If config.BackColorConditions IsNot Nothing Then
            For i As Integer = 0 To config.BackColorConditions.ConditionList.Count - 1
                Dim cond As New Condition
                cond.ApplyConfig(config.BackColorConditions.ConditionList(i))
                BackColorConditions.Add(cond)
            Next
        End If

        If config.ForeColorConditions IsNot Nothing Then
            For i As Integer = 0 To config.ForeColorConditions.ConditionList.Count - 1
                Dim cond As New Condition
                cond.ApplyConfig(config.ForeColorConditions.ConditionList(i))
                ForeColorConditions.Add(cond)
            Next
        End If

        If config.FontConditions IsNot Nothing Then
            For i As Integer = 0 To config.FontConditions.ConditionList.Count - 1
                Dim cond As New Condition
                cond.ApplyConfig(config.FontConditions.ConditionList(i))
                FontConditions.Add(cond)
            Next
        End If

        ' The validator list is created lazily inside the loop, so it stays Nothing when the
        ' configuration lists none. This early return must stay the last step of the method.
        If config.Validators Is Nothing Then
            Return
        End If
        For i As Integer = 0 To config.Validators.ValidatorList.Count - 1
            If (_validators Is Nothing) Then
                _validators = New List(Of ValidatorBase)
            End If
            Me._validators.Add(config.Validators.ValidatorList(i).ToValidator())
        Next
    End Sub

#End Region ' Friend Methods

End Class
