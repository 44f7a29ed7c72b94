' Defines an abstract base for elements painted straight onto a shared Graphics surface, holding
' bounds, colours, border flags, padding, tab order and three condition collections that decide
' visibility, selectability and a state tag for each data source. DrawElement is the painting
' entry point: it re-evaluates selectability and visibility against the data source, clips to the
' element's offset bounds, then runs OnPreDraw, OnDrawBackground, OnDrawBorder and the subclass's
' OnDrawContent in that order. OnPreDraw loads this element's colours into shared brushes and
' pens, which the later steps read, so each element must reload them before drawing.
' AppendPrintXml follows a similar border-then-content path but emits XML fragments instead of
' pixels. ApplyConfig fills an element from a configuration object, and ApplyTheme replaces
' colours from the current theme wherever a colour key is set.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports Microsoft.WindowsCE.Forms
Imports System.Text
Imports Norlanor.Forms.Config


''' <summary>
''' Subclasses must supply OnDrawContent; every other drawing and printing step has an overridable
''' default here.
''' </summary>
Public MustInherit Class UIElementBase
    Implements IDisposable
    Implements ITabIndexUser
    Implements IThemeUser

    ''' <summary>
    ''' Theme colour keys for back, border and focus colours; an empty key makes ApplyTheme leave
    ''' the matching colour as it was set directly.
    ''' </summary>
    Private m_backColorSK As String = String.Empty
    Private m_borderColorSK As String = String.Empty
    Private m_focusColorSK As String = String.Empty

    ''' <summary>
    ''' Bounds are relative to the offset passed into drawing and printing, and every coordinate
    ''' computed below adds offsetX and offsetY to them.
    ''' </summary>
    Protected m_bounds As Rectangle = New Rectangle(0, 0, 0, 0)
    ''' <summary>
    ''' Transparent makes OnDrawBackground skip the fill, so whatever was drawn underneath stays
    ''' visible.
    ''' </summary>
    Private m_backcolor As Color = Color.Transparent
    Public Overridable Property BackColor() As Color
        Get
            Return m_backcolor
        End Get
        Set(ByVal value As Color)
            m_backcolor = value
        End Set
    End Property

    Private m_focusColor As Color = Color.Transparent
    Private m_borderColor As Color = Color.Aquamarine
    Protected m_borderStyle As Norlanor.Forms.Border = Norlanor.Forms.Border.None
    Private m_borderWidth As Integer = 1
    Private m_contentAlignment As Norlanor.Forms.Alignment = Norlanor.Forms.Alignment.MidLeft
    Private m_isSelectable As Boolean
    Private m_isSelected As Boolean
    Protected m_tabIndex As Integer
    Public Property TabIndex() As Integer Implements ITabIndexUser.TabIndex
        Get
            Return m_tabIndex
        End Get
        Set(ByVal value As Integer)
            m_tabIndex = value
        End Set
    End Property

    Private m_name As String

    Protected s_penLine As Pen
    ''' <summary>
    ''' These shared objects are reused by every element; OnPreDraw overwrites their colours before
    ''' each draw, so between draws they hold the colours of whichever element drew last.
    ''' </summary>
    Protected Shared s_backBrush As SolidBrush = New SolidBrush(Color.White)
    Protected Shared s_borderPen As Pen = New Pen(Color.Black)
    Protected Shared s_focusPen As Pen = New Pen(Color.Gold)

    'Fields for handling selectable logic when the data source is a grid and therefore NULL
    Private m_IsSelectableWithNullData As Boolean
    ''' <summary>
    ''' These flags are ANDed with m_isSelectable in IsSelectable; they start True and the condition
    ''' and visibility flags are recomputed by CheckSecondarySelectability, so an element marked
    ''' selectable can still report False.
    ''' </summary>
    Private m_SelectableFlag_NullData As Boolean
    Private m_SelectableFlag_SelectableConditions As Boolean
    Private m_SelectableFlag_Visible As Boolean

    Private m_isInGrid As Boolean

    ''' <summary>
    ''' Starts selectable and visible with empty name and state, so IsSelectable reads True until
    ''' the first CheckSecondarySelectability call.
    ''' </summary>
    Public Sub New()

        If (s_penLine Is Nothing) Then
            s_penLine = New Pen(Color.Black)
        End If

        m_isSelectable = True
        m_IsSelectableWithNullData = True
        m_SelectableFlag_NullData = True
        Me.m_SelectableFlag_SelectableConditions = True
        Me.m_SelectableFlag_Visible = True

        m_IsVisible = True
        m_name = String.Empty
        m_State = String.Empty

    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose(False)
        Catch ex As Exception
            Throw New Exception("Error in ElementBase.Finalize - See Inner Exception for details.", ex)
        End Try
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    ''' <summary>
    ''' Condition collections are cleared and dropped only on the explicit Dispose path; the
    ''' finalizer path touches no other objects. SuppressFinalize sits in Finally so it still runs
    ''' after a failed clear.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try

            If disposing Then
                If Not m_StateConditions Is Nothing Then
                    m_StateConditions.Clear()
                    m_StateConditions = Nothing
                End If

                If Not m_SelectableConditions Is Nothing Then
                    m_SelectableConditions.Clear()
                    m_SelectableConditions = Nothing
                End If

                If Not m_VisibleConditions Is Nothing Then
                    m_VisibleConditions.Clear()
                    m_VisibleConditions = Nothing
                End If

            End If

        Catch ex As Exception
            If disposing Then
                Throw New Exception("Error in ElementBase.Dispose - See Inner Exception for details.", ex)
            Else
                Throw ex
            End If
        Finally
            If disposing Then
                GC.SuppressFinalize(Me)
            End If
        End Try
    End Sub

    Friend Property IsInGrid() As Boolean
        Get
            Return m_isInGrid
        End Get
        Set(ByVal value As Boolean)
            m_isInGrid = value
        End Set
    End Property

    ''' <summary>
    ''' Lets code in the assembly set the null-data part of selectability;
    ''' CheckSecondarySelectability never changes this flag, so it keeps the last value set here.
    ''' </summary>
    Friend Property SelectableFlag_NullData() As Boolean
        Get
            Return m_SelectableFlag_NullData
        End Get
        Set(ByVal value As Boolean)
            m_SelectableFlag_NullData = value
        End Set
    End Property

    Friend Property SelectableFlag_SelectableConditions() As Boolean
        Get
            Return m_SelectableFlag_SelectableConditions
        End Get
        Set(ByVal value As Boolean)
            m_SelectableFlag_SelectableConditions = value
        End Set
    End Property

    Public Property IsSelectableWithNullData() As Boolean
        Get
            Return m_IsSelectableWithNullData
        End Get
        Set(ByVal value As Boolean)
            m_IsSelectableWithNullData = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter combines four flags while the setter writes only the base one. Example: set True,
    ''' then selectable conditions evaluate False, and the getter returns False.
    ''' </summary>
    Public Property IsSelectable() As Boolean
        Get
            Return m_isSelectable AndAlso m_SelectableFlag_SelectableConditions AndAlso (m_SelectableFlag_NullData AndAlso m_SelectableFlag_Visible)
        End Get
        Set(ByVal value As Boolean)
            m_isSelectable = value
        End Set
    End Property

    Public Property IsSelected() As Boolean
        Get
            Return m_isSelected
        End Get
        Set(ByVal value As Boolean)
            m_isSelected = value
        End Set
    End Property

    Private m_IsVisible As Boolean
    Public Property Visible() As Boolean
        Get
            Return m_IsVisible
        End Get
        Set(ByVal value As Boolean)
            m_IsVisible = value
        End Set
    End Property

    Private m_VisibleConditions As ConditionCollection

    ''' <summary>
    ''' Created on first access; Dispose drops it, so a later access yields a new empty collection.
    ''' </summary>
    Public ReadOnly Property VisbleConditions() As ConditionCollection
        Get
            If m_VisibleConditions Is Nothing Then
                m_VisibleConditions = New ConditionCollection
            End If
            Return m_VisibleConditions
        End Get
    End Property

    Private m_State As String

    ''' <summary>
    ''' Holds the tag chosen by SetCurrentState, or the value given to DefaultState until that runs.
    ''' </summary>
    Public ReadOnly Property State() As String
        Get
            Return m_State
        End Get
    End Property

    Private m_StateConditions As ConditionCollection

    ''' <summary>
    ''' Created with an empty DefaultTag so SetCurrentState has a tag to return when no conditions
    ''' exist.
    ''' </summary>
    Public ReadOnly Property StateConditions() As ConditionCollection
        Get
            If m_StateConditions Is Nothing Then
                m_StateConditions = New ConditionCollection
                m_StateConditions.DefaultTag = String.Empty
            End If
            Return m_StateConditions
        End Get
    End Property

    ''' <summary>
    ''' The getter reads DefaultTag while the setter writes both fields. Example: assigning Nothing
    ''' stores Nothing in m_State but an empty DefaultTag, so this getter returns an empty string
    ''' while State returns Nothing.
    ''' </summary>
    Public Property DefaultState() As String
        Get
            If StateConditions.DefaultTag Is Nothing Then
                Return String.Empty
            Else
                Return StateConditions.DefaultTag
            End If
        End Get
        Set(ByVal Value As String)
            m_State = Value
            If Not String.IsNullOrEmpty(Value) Then
                StateConditions.DefaultTag = Value
            Else
                StateConditions.DefaultTag = String.Empty
            End If
        End Set
    End Property

    Private m_StateCausesValidation As Boolean
    Public Property StateCausesValidation() As Boolean
        Get
            Return m_StateCausesValidation
        End Get
        Set(ByVal value As Boolean)
            m_StateCausesValidation = value
        End Set
    End Property

    Private m_SelectableConditions As ConditionCollection

    Public ReadOnly Property SelectableConditions() As ConditionCollection
        Get
            If (m_SelectableConditions Is Nothing) Then
                m_SelectableConditions = New ConditionCollection
            End If
            Return m_SelectableConditions
        End Get
    End Property


    ''' <summary>
    ''' Recomputes the condition and visibility flags from the data source and returns the combined
    ''' IsSelectable. The visibility flag is reset to False first, so an element with Visible False
    ''' is left unselectable and is skipped by DrawElement.
    ''' </summary>
    Public Function CheckSecondarySelectability(ByVal dataSource As Object) As Boolean

        m_SelectableFlag_SelectableConditions = True
        m_SelectableFlag_Visible = False

        ' The first test is True after the reset above; a missing or empty collection leaves the
        ' flag True, so an element without selectable conditions is not blocked here.
        If Me.m_SelectableFlag_SelectableConditions AndAlso
            Me.m_SelectableConditions IsNot Nothing AndAlso
                Me.m_SelectableConditions.Count > 0 Then

            'Evaluate the conditions against the primary data source
            Me.m_SelectableFlag_SelectableConditions = Me.m_SelectableConditions.EvaluateByLogicalOperator(dataSource)
        End If

        ' With no visible conditions the flag is True. Example: Visible True and conditions whose
        ' evaluation returns False give a False flag, so IsSelectable is False and DrawElement
        ' returns early.
        If (m_IsVisible) Then
            Me.m_SelectableFlag_Visible = ((Me.m_VisibleConditions Is Nothing) OrElse (Me.m_VisibleConditions.Count <= 0)) OrElse Me.m_VisibleConditions.EvaluateByLogicalOperator(dataSource)
        End If

        Return Me.IsSelectable

    End Function

    ''' <summary>
    ''' With state conditions the tag comes from EvaluateForTag; without any, it falls back to
    ''' DefaultTag. Reading StateConditions creates the collection if absent, and DefaultState never
    ''' stores Nothing there.
    ''' </summary>
    Public Sub SetCurrentState(ByVal dataSource As Object)
        'Make sure a default state is set
        If StateConditions.Count > 0 Then
            m_State = StateConditions.EvaluateForTag(dataSource)
        Else
            m_State = StateConditions.DefaultTag.ToString
        End If
    End Sub

    ' COMPARISON WITH 3.0 - Skip ValidationManager
    Friend Overridable Sub DrawElement(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)

        ' Runs on every draw, so visibility and selectability always reflect the data source being
        ' drawn; a hidden element returns before the clip is touched.
        CheckSecondarySelectability(dataSource)

        If Not m_SelectableFlag_Visible Then
            Return
        End If

        ' Saves the caller's clip and narrows a clone to the offset bounds. Example: offset
        ' (10,20) and bounds (5,5,30,12) give the rectangle (15,25,30,12) intersected with the
        ' existing clip.
        Dim clipReg As Region = gx.Clip
        Dim newReg As Region = clipReg.Clone

        newReg.Intersect(New Rectangle(offsetX + m_bounds.Left + 0,
                                       offsetY + m_bounds.Top + 0,
                                       m_bounds.Width,
                                       m_bounds.Height))
        gx.Clip = newReg

        ' NOT INCLUDED IN 3.0 VERSION
        OnPreDraw(gx, offsetX, offsetY, dataSource)
        ' OnPreDraw, called just above, has loaded this element's colours into the shared brush
        ' and pens; background and border read those shared objects, so this order must be kept.
        OnDrawBackground(gx, offsetX, offsetY, dataSource)

        OnDrawBorder(gx, offsetX, offsetY)

        Me.OnDrawContent(gx, offsetX, offsetY, dataSource)

        ' Restores the caller's clip so the next element drawn is not limited to this element's
        ' bounds.
        gx.ResetClip()
        gx.Clip = clipReg
        newReg.Dispose()
        clipReg.Dispose()

    End Sub

    ''' <summary>
    ''' An override that skips this base call leaves the shared brush and pens holding the previous
    ''' element's colours.
    ''' </summary>
    Protected Overridable Sub OnPreDraw(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        s_backBrush.Color = m_backcolor
        s_borderPen.Color = m_borderColor
        s_focusPen.Color = m_focusColor
    End Sub

    ''' <summary>
    ''' Compares ARGB values rather than Color objects, so any colour with the same ARGB as
    ''' Transparent is treated as transparent. Otherwise clears with the back colour under the clip
    ''' DrawElement set up.
    ''' </summary>
    Protected Overridable Sub OnDrawBackground(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        If (s_backBrush.Color.ToArgb = Color.Transparent.ToArgb) Then
            Return
        End If

        gx.Clear(s_backBrush.Color)
    End Sub


    ''' <summary>
    ''' Right and bottom edges sit at Width-1 and Height-1 so lines stay inside the bounds. Example:
    ''' offset 0, left 10, width 30 gives lftX 10 and rgtX 39. Selection draws all four edges with
    ''' the focus pen whatever BorderStyle is.
    ''' </summary>
    Protected Overridable Sub OnDrawBorder(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer)
        Dim lftX As Integer = (offsetX + m_bounds.Left)
        Dim rgtX As Integer = (lftX + m_bounds.Width - 1)
        Dim topY As Integer = (offsetY + m_bounds.Top)
        Dim btmY As Integer = (topY + m_bounds.Height - 1)

        If (IsSelected) Then

            gx.DrawLine(s_focusPen, rgtX, topY, rgtX, btmY)
            gx.DrawLine(s_focusPen, lftX, topY, lftX, btmY)
            gx.DrawLine(s_focusPen, lftX, btmY, rgtX, btmY)
            gx.DrawLine(s_focusPen, lftX, topY, rgtX, topY)
        Else
            ' BorderStyle is tested as a set of side flags, so a value combining Left and Top
            ' draws just those two sides.
            If ((m_borderStyle And Border.Right) = Border.Right) Then
                gx.DrawLine(s_borderPen, rgtX, topY, rgtX, btmY)
            End If
            If ((m_borderStyle And Border.Left) = Border.Left) Then
                gx.DrawLine(s_borderPen, lftX, topY, lftX, btmY)
            End If
            If ((m_borderStyle And Border.Bottom) = Border.Bottom) Then
                gx.DrawLine(s_borderPen, lftX, btmY, rgtX, btmY)
            End If
            If ((m_borderStyle And Border.Top) = Border.Top) Then
                gx.DrawLine(s_borderPen, lftX, topY, rgtX, topY)
            End If
        End If

    End Sub

    Protected MustOverride Sub OnDrawContent(ByVal gx As Graphics, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)

    Friend Overridable Function GetTextFromData(ByVal dataSource As Object) As String
        Return String.Empty
    End Function

    ''' <summary>
    ''' Printing runs border then content, with no visibility check, clip or background step, and
    ''' the default content step writes nothing.
    ''' </summary>
    Protected Friend Overridable Sub AppendPrintXml(ByVal sb As StringBuilder, ByRef currentFont As Font, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
        AppendPrintBorderXml(sb, offsetX, offsetY)
        AppendPrintContentXml(sb, currentFont, offsetX, offsetY, dataSource)
    End Sub

    ''' <summary>
    ''' Uses the same edge coordinates as OnDrawBorder but ignores IsSelected, so printed output
    ''' never contains the focus outline.
    ''' </summary>
    Protected Overridable Sub AppendPrintBorderXml(ByVal sb As StringBuilder, ByVal offsetX As Integer, ByVal offsetY As Integer)
        If ((m_borderStyle And Border.Right) <> Border.None) Then
            AppendDrawLineXml(sb,
                              offsetX + m_bounds.Left + m_bounds.Width - 1,
                              offsetY + m_bounds.Top,
                              offsetX + m_bounds.Left + m_bounds.Width - 1,
                              offsetY + m_bounds.Top + m_bounds.Height - 1
                             )
        End If
        If ((m_borderStyle And Border.Left) <> Border.None) Then
            AppendDrawLineXml(sb,
                              offsetX + m_bounds.Left,
                              offsetY + m_bounds.Top,
                              offsetX + m_bounds.Left,
                              offsetY + m_bounds.Top + m_bounds.Height - 1
                             )
        End If
        If ((m_borderStyle And Border.Bottom) <> Border.None) Then
            AppendDrawLineXml(sb,
                              offsetX + m_bounds.Left,
                              offsetY + m_bounds.Top + m_bounds.Height - 1,
                              offsetX + m_bounds.Left + m_bounds.Width - 1,
                              offsetY + m_bounds.Top + m_bounds.Height - 1
                             )
        End If
        If ((m_borderStyle And Border.Top) <> Border.None) Then
            AppendDrawLineXml(sb,
                              offsetX + m_bounds.Left,
                              offsetY + m_bounds.Top,
                              offsetX + m_bounds.Left + m_bounds.Width - 1,
                              offsetY + m_bounds.Top
                             )
        End If
    End Sub

    ''' <summary>
    ''' Empty by default; currentFont is passed by reference so a subclass can replace it and later
    ''' elements see the new font.
    ''' </summary>
    Protected Overridable Sub AppendPrintContentXml(ByVal sb As StringBuilder, ByRef currentFont As Font, ByVal offsetX As Integer, ByVal offsetY As Integer, ByVal dataSource As Object)
    End Sub

    ''' <summary>
    ''' Writes one self-closing DL element followed by CRLF, for example DL with x1="10" y1="5"
    ''' x2="39" y2="5", with a space before the closing slash.
    ''' </summary>
    Protected Shared Sub AppendDrawLineXml(ByVal sb As StringBuilder, ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer)

        sb.Append("<DL ")
        sb.Append("x1=""")
        sb.Append(x1)
        sb.Append(""" ")
        sb.Append("y1=""")
        sb.Append(y1)
        sb.Append(""" ")
        sb.Append("x2=""")
        sb.Append(x2)
        sb.Append(""" ")
        sb.Append("y2=""")
        sb.Append(y2)
        sb.Append(""" ")
        sb.Append("/>")
        sb.Append(vbCrLf)

    End Sub

    ''' <summary>
    ''' Rectangle is a structure, so changing the returned value does not move the element; assign a
    ''' new rectangle instead.
    ''' </summary>
    Public Property Bounds() As Rectangle
        Get
            Return m_bounds
        End Get
        Set(ByVal Value As Rectangle)
            m_bounds = Value
        End Set
    End Property

    Public Property BorderColor() As Color
        Get
            Return m_borderColor
        End Get
        Set(ByVal Value As Color)
            m_borderColor = Value
        End Set
    End Property

    Public Property FocusColor() As Color
        Get
            Return m_focusColor
        End Get
        Set(ByVal Value As Color)
            m_focusColor = Value
        End Set
    End Property

    Public Property BorderStyle() As Border
        Get
            Return m_borderStyle
        End Get
        Set(ByVal Value As Border)
            m_borderStyle = Value
        End Set
    End Property
    Public Property BorderWidth() As Integer
        Get
            Return m_borderWidth
        End Get
        Set(ByVal Value As Integer)
            m_borderWidth = Value
        End Set
    End Property
    Public Property ContentAlignment() As Alignment
        Get
            Return m_contentAlignment
        End Get
        Set(ByVal Value As Alignment)
            m_contentAlignment = Value
        End Set
    End Property


    Protected m_padding As New Padding(0)
    ''' <summary>
    ''' Gets or sets the padding between this element's bounds and the client area.
    ''' </summary>
    ''' <value>The padding</value>
    Public Property Padding() As Padding
        Get
            Return m_padding
        End Get
        Set(ByVal Value As Padding)
            m_padding = Value
        End Set
    End Property
    ''' <summary>
    ''' Only non-empty keys are looked up; the new colours reach the shared brush and pens at the
    ''' next OnPreDraw, and this must run after the keys are set, for example after ApplyConfig.
    ''' </summary>
    Public Overridable Sub ApplyTheme() Implements IThemeUser.ApplyTheme
        If (Not String.IsNullOrEmpty(m_backColorSK)) Then
            m_backcolor = ThemeManager.CurrentTheme.GetColor(m_backColorSK)
        End If
        If (Not String.IsNullOrEmpty(m_borderColorSK)) Then
            m_borderColor = ThemeManager.CurrentTheme.GetColor(m_borderColorSK)
        End If
        If (Not String.IsNullOrEmpty(m_focusColorSK)) Then
            m_focusColor = ThemeManager.CurrentTheme.GetColor(m_focusColorSK)
        End If
    End Sub
    Public Property BackColorSK() As String
        Get
            Return m_backColorSK
        End Get
        Set(ByVal Value As String)
            m_backColorSK = Value
        End Set
    End Property

    Public Property BorderColorSK() As String
        Get
            Return m_borderColorSK
        End Get
        Set(ByVal Value As String)
            m_borderColorSK = Value
        End Set
    End Property

    Public Property FocusColorSK() As String
        Get
            Return m_focusColorSK
        End Get
        Set(ByVal Value As String)
            m_focusColorSK = Value
        End Set
    End Property
    ''' <summary>
    ''' Bounds come from Left, Top, Width and Height, and padding from left, top, right, bottom.
    ''' IsSelectable sets only the base flag, and DefaultState sets both the state and the default
    ''' tag.
    ''' </summary>
    Friend Sub ApplyConfig(ByVal config As cUIElementBase)
        Me.Name = config.Name
        Me.TabIndex = config.NavIndex
        Me.BorderStyle = config.BorderStyle

        Me.ContentAlignment = config.ContentAlign
        Me.Bounds = New Rectangle(config.Left, config.Top, config.Width, config.Height)

        ' Added in 2.0r1b
        Me.Padding = New Padding(config.PadLeft, config.PadTop, config.PadRight, config.PadBottom)

        Me.IsSelectable = config.Selectable

        Me.DefaultState = config.State
        Me.StateCausesValidation = config.StateCausesValidation

        Me.Visible = config.Visible
        ' An empty key in the configuration leaves any existing BackColorSK; border and focus keys
        ' are not read from the configuration.
        If Not String.IsNullOrEmpty(config.BackColorSK) Then
            Me.BackColorSK = config.BackColorSK
        End If
        ' The operator is copied only when non-empty, otherwise the collection keeps its own.
        ' Conditions are appended, so applying a configuration twice doubles them.
        If config.VisibleConditions IsNot Nothing Then

            If String.IsNullOrEmpty(config.VisibleConditions.LogicalOperator) = False Then
                Me.VisbleConditions.LogicalOperator = config.VisibleConditions.LogicalOperator
            End If

            For i As Integer = 0 To config.VisibleConditions.ConditionList.Count - 1
                Dim newCondition As New Condition
                newCondition.ApplyConfig(config.VisibleConditions.ConditionList(i))
                Me.VisbleConditions.Add(newCondition)
            Next
        End If
        If Not config.SelectableConditions Is Nothing Then

            If String.IsNullOrEmpty(config.SelectableConditions.LogicalOperator) = False Then
                Me.SelectableConditions.LogicalOperator = config.SelectableConditions.LogicalOperator
            End If

            For i As Integer = 0 To config.SelectableConditions.ConditionList.Count - 1
                Dim cond = New Condition
                cond.ApplyConfig(config.SelectableConditions.ConditionList(i))
                Me.SelectableConditions.Add(cond)
            Next
        End If
        ' No logical operator is copied for state conditions; each configured entry becomes a new
        ' Condition added after any already present.
        If Not config.StateConditions Is Nothing Then
            For i As Integer = 0 To config.StateConditions.ConditionList.Count - 1
                Dim cond = New Condition
                cond.ApplyConfig(config.StateConditions.ConditionList(i))
                Me.StateConditions.Add(cond)
            Next
        End If

    End Sub


End Class
