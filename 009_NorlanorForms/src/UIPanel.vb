' A scrollable, touch-driven panel that draws a template of fields bound to one data object and
' lets the user select, click and edit them. Data flows from DataSource through OnDataChanged and
' BuildFieldContainers into a FieldContainer, which OnPaint renders into an off-screen bitmap
' shifted by the negative scroll offsets m_offsetX and m_offsetY. Mouse handlers turn drags into
' direct scrolling and quick flicks or arrow taps into timer-driven inertial scrolling; taps go
' through OnFieldFocused and OnFieldClicked. Inline text editing, pop-up SIP requests and checkbox
' toggles all raise EditStarting, EditCommitting and EditCommitted around the write to the data
' object, and each commit revalidates.
Option Explicit On
Option Strict On

Imports Norlanor.Util
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Threading

Public Class UIPanel
    Inherits UIControlBase
    Implements IDataBoundControl, IAutoSipEnabled, IValidatableControl, IExtendedFocusControl, IShowTruncatedContent

    ''''''''''''''''''''''''''''
    ' Declarations and constants

#Region "Declarations and Constants"

    Private m_txtEdit As UIEditingTextBox
    Private m_cboEdit As UIEditingComboBox
    ''' <summary>
    ''' One-shot timer restarted on every drag step; its tick repaints from the existing buffer
    ''' about 450 ms after movement stops.
    ''' </summary>
    Private m_tmrDrawArrowsWithMouseDown As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot timer, restarted with the one above, that puts the inline editor back at its field
    ''' about 400 ms after dragging stops.
    ''' </summary>
    Private m_tmrReShowEditControl As System.Windows.Forms.Timer
    Private m_tmrInertialScroll As System.Windows.Forms.Timer
    Private m_tmrBlink As System.Windows.Forms.Timer
    Private m_tmrAutoRefresh As System.Windows.Forms.Timer
    Public Const AudioFileSlider As String = "MySliderSound.wav"
    Public Const AudioFileButtonClick As String = "MyClickSound.wav"
    Public Const AudioFileScroll As String = "MyScrollSound.wav"

    ''' <summary>
    ''' Direction flag set by FocusNextControl and FocusPrevControl and exposed as IsMovingNext, so
    ''' the next control's GotFocusEX can tell which way focus is travelling.
    ''' </summary>
    Private m_isMovingNextFocus As Boolean

#End Region

#Region " Class-level declarations "

#Region " Class-level Data Declarations "

    Private m_dataSourcePropertyName As String

    Private m_dataSource As Object
    ''' <summary>
    ''' While True, OnDataChanged does nothing; ResumeDataUpdates clears it and replays the rebuild
    ''' once.
    ''' </summary>
    Private m_suspendDataUpdates As Boolean
    ''' <summary>
    ''' Index into the template's Fields of the highlighted field; -1 means none and is replaced by
    ''' the first available field on the next data change.
    ''' </summary>
    Private m_selectedDataFieldIndex As Integer

    Private m_dataTemplate As FieldContainerTemplate
    ''' <summary>
    ''' Rebuilt from m_dataTemplate by BuildFieldContainers; hit testing, navigation and rendering
    ''' all go through it, so it must exist before any input arrives.
    ''' </summary>
    Private m_dataContainer As FieldContainer

#End Region

#Region " Class-level GUI Declarations "

    ' Buffer
    Private m_bmpBuffer As Bitmap
    ''' <summary>
    ''' Lazily created in OnPaint at the control's size and dropped by DisposeGraphicsBuffers, so a
    ''' resize forces a fresh buffer of the new size.
    ''' </summary>
    Private m_gxBuffer As Graphics

    ' Arrow
    Private m_bmpArrow As Bitmap
    Private m_gxArrow As Graphics

    ' ScrollPositionIndicator
    Private m_bmpScrollPositionIndicator As Bitmap
    Private m_gxScrollPositionIndicator As Graphics

    ''' <summary>
    ''' Created on the first paint that shows the scroll indicator; ApplyTheme recolours them in
    ''' place only if they already exist.
    ''' </summary>
    Private m_scrollBodyBrush As SolidBrush
    Private m_scrollBorderBrush As SolidBrush

#End Region

#Region " Class-level Track Declarations "

    ' Client Rectangle
    Private m_recBody As Rectangle

    ' Scroll Optimizing
    Private m_offsetX As Integer
    ''' <summary>
    ''' Scroll offsets are zero or negative: content is drawn shifted by them, so screen point (x,
    ''' y) maps to template point (x + |m_offsetX|, y + |m_offsetY|). Every clamp keeps m_offsetY
    ''' between m_offsetYMAX and 0.
    ''' </summary>
    Private m_offsetY As Integer
    ''' <summary>
    ''' Offset of the last full buffer draw; OnMouseMove compares against it to decide whether a
    ''' vertical drag actually needs a repaint.
    ''' </summary>
    Private m_offsetYLastDrawn As Integer
    Private m_TopVisibleFieldIndex As Integer
    Private m_BottomVisibleFieldIndex As Integer
    Private m_IsScrollingUpward As Boolean
    ''' <summary>
    ''' Most negative allowed vertical offset, that is minus the amount the content extends below
    ''' the body; 0 when everything fits.
    ''' </summary>
    Private m_offsetYMAX As Integer
    Private m_offsetXMAX As Integer

    ''' <summary>
    ''' Set just before an invalidate to make the next OnPaint take the DrawBufferForScrolling path,
    ''' and cleared by that paint.
    ''' </summary>
    Private m_UseScrollOptimizedDrawing As Boolean
    Private m_drawArrows As Boolean
    ''' <summary>
    ''' When True, the next OnPaint reuses the buffer as is and only redraws the overlay; OnPaint
    ''' and Refresh both clear it.
    ''' </summary>
    Private m_skipBufferRedraw As Boolean

    Private m_recArrowUp As Rectangle
    Private m_recArrowDown As Rectangle
    Private m_ShowingArrowUp As Boolean
    Private m_ShowingArrowDown As Boolean
    Private m_ScrollArrowsCentered As Boolean
    Private m_scrollPositionIndicatorHeight As Integer
    Private m_scrollPositionIndicatorWidth As Integer
    Private _backgroundImageSK As String
    Private m_ShowPagingArrows As Boolean

    ' PageControl arrows
    Private Shared s_bmpPageUp As Bitmap
    Private Shared s_bmpPageDown As Bitmap

    ''' <summary>
    ''' True when focus arrived by a tap or by Focus(fieldName); only then does OnFieldFocused open
    ''' pickers or full-screen SIPs, so keyboard tabbing never pops them.
    ''' </summary>
    Private m_focusedFromClick As Boolean

#End Region

#Region " Class-level Touch Declarations "

    ' Touch Screen Scrolling
    Private m_AcceptMouseUp As Boolean
    ''' <summary>
    ''' Set in OnKeyDown and cleared at the end of OnKeyUp so a key-up whose key-down went to
    ''' another control is ignored.
    ''' </summary>
    Private m_AcceptKeyUp As Boolean
    Private m_LastY As Integer
    Private m_LastX As Integer
    Private m_LastXatMove As Integer
    Private m_LastYatMove As Integer
    ''' <summary>
    ''' Environment.TickCount of the last large pointer move; OnMouseUp only starts a flick when the
    ''' release comes within 400 ms of it.
    ''' </summary>
    Private m_LastSignificantMouseMoveTicks As Integer

    ' Drag Scroll
    Private m_isDragScrolling As Boolean

#End Region

#Region " Class-level Inertial Scrolling Declarations "

    '  Inertial Scroll variables
    Private m_InertialTargetX As Integer
    Private m_InertialTargetY As Integer
    ''' <summary>
    ''' Minimum movement, 20 scaled pixels, that counts as a significant move or flick distance.
    ''' </summary>
    Private m_InertialThreshhold As Integer
    Private m_InertialOffsetX As Integer
    Private m_InertialOffsetY As Integer
    ''' <summary>
    ''' True while an inertial scroll runs or was just grabbed; it keeps the matching OnMouseUp from
    ''' treating the release as a tap.
    ''' </summary>
    Private m_InScrollGrab As Boolean
    ''' <summary>
    ''' When True, flicks move one body height instead of running to the far end of the content.
    ''' </summary>
    Private m_SinglePageScroll As Boolean
    ''' <summary>
    ''' Extent of all fields, never smaller than the body; OnMouseMove and OnMouseUp only scroll
    ''' when it exceeds the body size.
    ''' </summary>
    Private m_BodyMaxBottom As Integer
    Private m_BodyMaxRight As Integer


#End Region

#Region " Class-level Sound Declarations "

    ' Sounds
    Private m_ScrollSoundFX As Boolean

#End Region

#Region " Class-level Edit Control Declarations "

    Private m_currentButtonElement As ButtonElement

    ''' <summary>
    ''' Either m_txtEdit or Nothing in this code; it stays non-null while an inline edit is active
    ''' and OnEditEnd clears it.
    ''' </summary>
    Private m_CurrentEditControl As Control
    Private m_CurrentEditDataElement As DataElement
    Private m_CurrentEditFieldIndex As Integer

    ''' <summary>
    ''' True while an inline signature capture SIP is open; mouse down, navigation, Enter, data
    ''' changes and losing focus all close it through CancelEditSignatureElement.
    ''' </summary>
    Private m_editingSignature As Boolean

#End Region

#Region " Class-Level Validation Declarations "

    ''' <summary>
    ''' Last result of Validate; starts True so the first failing validation raises
    ''' ValidationStateChanged.
    ''' </summary>
    Private m_isValid As Boolean

    Private m_useTapAndHoldValidation As Boolean

    Private m_validationResults As ValidationResultCollection

#End Region

#End Region

#Region "Public Property"


#Region "Properties"

    Public Property IsMovingNext() As Boolean Implements IExtendedFocusControl.IsMovingNext
        Get
            Return m_isMovingNextFocus
        End Get
        Set(ByVal value As Boolean)
            m_isMovingNextFocus = value
        End Set
    End Property

    Public Property DataSourcePropertyName() As String Implements IDataBoundControl.DataSourcePropertyName
        Get
            Return m_dataSourcePropertyName
        End Get
        Set(ByVal Value As String)
            m_dataSourcePropertyName = Value
        End Set
    End Property

    ''' <summary>
    ''' A positive interval creates the timer on first use and enables it; zero or less removes the
    ''' handler and disposes it, and the getter then reports 0.
    ''' </summary>
    Public Property AutoRefreshInterval() As Integer
        Get
            ' OnPaint re-enables the timer when it rebuilds the buffer and DisposeGraphicsBuffers
            ' disables it, so refresh ticks only run while a buffer exists.
            If (Not m_tmrAutoRefresh Is Nothing) Then
                Return m_tmrAutoRefresh.Interval
            Else : Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                ' Initialize/Enable timer
                If m_tmrAutoRefresh Is Nothing Then
                    m_tmrAutoRefresh = New System.Windows.Forms.Timer
                    AddHandler m_tmrAutoRefresh.Tick, AddressOf m_tmrAutoRefresh_Tick
                End If
                m_tmrAutoRefresh.Interval = value
                m_tmrAutoRefresh.Enabled = True
            Else
                ' Disable/Dispose timer
                If m_tmrAutoRefresh Is Nothing Then Return
                m_tmrAutoRefresh.Enabled = False
                RemoveHandler m_tmrAutoRefresh.Tick, AddressOf m_tmrAutoRefresh_Tick
                m_tmrAutoRefresh.Dispose()
                m_tmrAutoRefresh = Nothing
            End If
        End Set
    End Property

    Public Property PagingArrowsCentered() As Boolean
        Get
            Return m_ScrollArrowsCentered
        End Get
        Set(ByVal Value As Boolean)
            m_ScrollArrowsCentered = Value
        End Set
    End Property

    Public Property ShowPagingArrows() As Boolean
        Get
            Return m_ShowPagingArrows
        End Get
        Set(ByVal Value As Boolean)
            m_ShowPagingArrows = Value
        End Set
    End Property

    Public Property BackgroundImageSK() As String
        Get
            Return _backgroundImageSK
        End Get
        Set(ByVal value As String)
            _backgroundImageSK = value
        End Set
    End Property

    ''' <summary>
    ''' Allows access to the fieldcontainertemplate for advanced scenarios.
    ''' </summary>
    Public ReadOnly Property DataTemplate() As FieldContainerTemplate
        Get
            Return m_dataTemplate
        End Get
    End Property

    ' Holds the Data to display in the fields we created
    Public Property DataSource() As Object
        Get
            Return m_dataSource
        End Get
        Set(ByVal Value As Object)
            ' Assigning a new object rebuilds containers, restores selection and revalidates
            ' unless updates are suspended.
            m_dataSource = Value
            OnDataChanged()
        End Set
    End Property

    Public ReadOnly Property IsValid() As Boolean Implements IValidatableControl.IsValid
        Get
            Return m_isValid
        End Get
    End Property

    Public ReadOnly Property ValidationResults() As ValidationResultCollection Implements IValidatableControl.ValidationResults
        Get
            ' Created on first access so callers never see Nothing; Validate clears and refills
            ' this same collection.
            If m_validationResults Is Nothing Then
                m_validationResults = New ValidationResultCollection
            End If
            Return m_validationResults
        End Get
    End Property

#End Region

#Region "Events"

    Public Event FieldClicked As FieldClickedEventHandler

    Public Event EditCommitting As EditCommittingEventHandler
    Public Event EditCommitted As EditCommittedEventHandler
    Public Event EditStarting As EditStartingEventHandler

    Public Event HideSip As HideSipEventHandler Implements IAutoSipEnabled.HideSip
    Public Event ShowSip As ShowSipEventHandler Implements IAutoSipEnabled.ShowSip

    Public Event ValidationStateChanged As ValidationStateChangedEventHandler Implements IValidatableControl.ValidationStateChanged

    Public Event ShowContentBubble As ShowContentBubbleEventHandler Implements IShowTruncatedContent.ShowContentBubble

#End Region
#End Region

    ''''''''''''''''''''''''''''''
    ' Constructor and Destructor

#Region "Constructor"

    ''' <summary>
    ''' Sets defaults only; the template's fields arrive through ApplyConfig, and the body rectangle
    ''' is not known until the first OnResize.
    ''' </summary>
    Public Sub New()

        MyBase.New()

        ' Create our FieldContainer definition
        m_dataTemplate = New FieldContainerTemplate(AreaType.Panel)

        ' Set up private variables
        m_selectedDataFieldIndex = -1
        m_drawArrows = True

        ' Initialize private timers
        m_tmrDrawArrowsWithMouseDown = New System.Windows.Forms.Timer
        m_tmrDrawArrowsWithMouseDown.Interval = 450
        AddHandler m_tmrDrawArrowsWithMouseDown.Tick, AddressOf m_tmrDrawArrowsWithMouseDown_Tick

        m_tmrReShowEditControl = New System.Windows.Forms.Timer
        m_tmrReShowEditControl.Interval = 400
        AddHandler m_tmrReShowEditControl.Tick, AddressOf m_tmrReShowEditControl_Tick

        ' Initialize Inertial variables
        m_tmrInertialScroll = New System.Windows.Forms.Timer
        AddHandler m_tmrInertialScroll.Tick, AddressOf m_tmrInertialScroll_Tick
        ' Scaled so the flick threshold covers the same physical distance on every display
        ' density.
        m_InertialThreshhold = NorlanorDraw.ScaleCoordinate(20)
        m_SinglePageScroll = False

        m_isValid = True

        'Initialize Single Page Scroll Arrows
        m_ScrollArrowsCentered = True
        m_scrollPositionIndicatorHeight = 30
        m_scrollPositionIndicatorWidth = 9

        m_ScrollSoundFX = False
        _backgroundImageSK = ""

        'ColorSK-based theming
        Me.BackColorSK = "screen.body.back"
        Me.ForeColorSK = "screen.body.text"

        m_ShowPagingArrows = True

    End Sub

    ''' <summary>
    ''' Finalization runs Dispose(False), which skips the managed cleanup and only calls the base
    ''' Dispose.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Me.Dispose(False)
        Catch ex As Exception
            Throw New Exception("Error in tFieldPanel.Finalize - See Inner Exception for details.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' With disposing True, timers are stopped and unhooked before disposal so no tick can reach a
    ''' half-disposed panel; edit-control handlers are removed, the template, brushes and graphics
    ''' buffers disposed, and the data source and container only released. The Finally block always
    ''' runs the base Dispose.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Shared cleanup code

        Try
            ' Check to see if Disposed has already been called.
            If disposing Then

                ' Dispose Timers
                If Not m_tmrDrawArrowsWithMouseDown Is Nothing _
                Then
                    m_tmrDrawArrowsWithMouseDown.Enabled = False
                    RemoveHandler m_tmrDrawArrowsWithMouseDown.Tick, AddressOf m_tmrDrawArrowsWithMouseDown_Tick
                    m_tmrDrawArrowsWithMouseDown.Dispose()
                    m_tmrDrawArrowsWithMouseDown = Nothing
                End If

                If Not m_tmrReShowEditControl Is Nothing _
                Then
                    m_tmrReShowEditControl.Enabled = False
                    RemoveHandler m_tmrReShowEditControl.Tick, AddressOf m_tmrReShowEditControl_Tick
                    m_tmrReShowEditControl.Dispose()
                    m_tmrReShowEditControl = Nothing
                End If

                If Not m_tmrInertialScroll Is Nothing _
                Then
                    m_tmrInertialScroll.Enabled = False
                    RemoveHandler m_tmrInertialScroll.Tick, AddressOf m_tmrInertialScroll_Tick
                    m_tmrInertialScroll.Dispose()
                    m_tmrInertialScroll = Nothing
                End If

                If Not m_tmrBlink Is Nothing _
                Then
                    m_tmrBlink.Enabled = False
                    RemoveHandler m_tmrBlink.Tick, AddressOf m_tmrBlink_Tick
                    m_tmrBlink.Dispose()
                    m_tmrBlink = Nothing
                End If

                If Not m_tmrAutoRefresh Is Nothing _
                Then
                    m_tmrAutoRefresh.Enabled = False
                    RemoveHandler m_tmrAutoRefresh.Tick, AddressOf m_tmrAutoRefresh_Tick
                    m_tmrAutoRefresh.Dispose()
                    m_tmrAutoRefresh = Nothing
                End If


                ' Dispose eventhandlers referred to by the edit controls
                If Not m_cboEdit Is Nothing Then
                    RemoveHandler m_cboEdit.LostFocus, AddressOf _EditControl_LostFocus
                    RemoveHandler m_cboEdit.KeyUp, AddressOf _EditControl_KeyUp
                End If

                If Not m_txtEdit Is Nothing Then
                    RemoveHandler m_txtEdit.KeyUp, AddressOf _EditControl_KeyUp
                    RemoveHandler m_txtEdit.LostFocus, AddressOf _EditControl_LostFocus
                    RemoveHandler m_txtEdit.ShowSIP, AddressOf m_txtEdit_ShowSIP
                    RemoveHandler m_txtEdit.HideSIP, AddressOf m_txtEdit_HideSIP
                    RemoveHandler m_txtEdit.Commit, AddressOf _EditControl_Commit
                End If

                If Not (m_dataTemplate Is Nothing) Then
                    m_dataTemplate.Dispose()
                    m_dataTemplate = Nothing
                End If

                ' We don't Dispose these
                m_dataSource = Nothing

                If Not m_dataContainer Is Nothing _
                Then
                    m_dataContainer = Nothing
                End If

                If Not m_scrollBodyBrush Is Nothing Then
                    m_scrollBodyBrush.Dispose()
                    m_scrollBodyBrush = Nothing
                End If

                If Not m_scrollBorderBrush Is Nothing Then
                    m_scrollBorderBrush.Dispose()
                    m_scrollBorderBrush = Nothing
                End If

                DisposeGraphicsBuffers()
            End If
        Catch ex As Exception
            If disposing Then
                Throw New Exception("Error in tFieldPanel.Dispose - See Inner Exception for details.", ex)
            Else
                Throw ex
            End If
            ' Call the base class Dispose
        Finally
            MyBase.Dispose(disposing)
            ' Managed cleanup is complete here, so the finalizer is not needed.
            If disposing Then GC.SuppressFinalize(Me)
        End Try

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Marks the request as click-like, so a picker or full-screen SIP opens for the field just as
    ''' a tap would. Returns False when no selectable field has that name.
    ''' </summary>
    Public Overloads Function Focus(ByVal fieldName As String) As Boolean
        m_focusedFromClick = True
        Dim idx As Integer = FindFieldIndexByName(fieldName)
        If (idx < 0) Then Return False

        OnFieldFocused(idx)
        Return True
    End Function

    ''' <summary>
    ''' When the panel or its editor has focus, the field gets full focusing with scrolling and
    ''' editing; otherwise only the index is stored and shown on the next paint or GotFocusEX.
    ''' </summary>
    Public Function SetSelectedField(ByVal fieldName As String) As Boolean
        Dim idx As Integer = FindFieldIndexByName(fieldName)
        If (idx < 0) Then Return False

        If (Me.Focused Or (Me.m_CurrentEditControl IsNot Nothing AndAlso Me.m_CurrentEditControl.Focused)) Then
            OnFieldFocused(idx)
        Else
            m_selectedDataFieldIndex = idx
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the index of the first field whose name matches case-insensitively under the
    ''' invariant culture. If that first match fails CheckSecondarySelectability against the data
    ''' source, the search stops and -1 is returned without checking later fields of the same name.
    ''' </summary>
    Public Function FindFieldIndexByName(ByVal fieldName As String) As Integer
        Dim i As Integer = 0
        Dim c As Integer = (m_dataContainer.Template.Fields.Count - 1)
        Dim fieldFound As Boolean = False
        While i <= c
            If Not m_dataContainer.Template.Fields(i).Name.Equals(fieldName, StringComparison.InvariantCultureIgnoreCase) Then
                i = (i + 1)
                Continue While
            End If
            If Not m_dataContainer.Template.Fields(i).CheckSecondarySelectability(m_dataSource) Then
                Exit While
            End If
            fieldFound = True
            Exit While
        End While
        If Not fieldFound Then
            Return -1
        End If
        Return i
    End Function


    Public Sub SuspendDataUpdates()
        m_suspendDataUpdates = True
    End Sub

    Public Sub ResumeDataUpdates()
        m_suspendDataUpdates = False
        OnDataChanged()
    End Sub

    ''' <summary>
    ''' Acts only on results this panel produced, because Validate stamps each with Control = Me and
    ''' the field's index; an index outside the template is ignored.
    ''' </summary>
    Public Sub GoToInvalidField(ByVal ve As ValidationResult) Implements IValidatableControl.GoToInvalidField
        If Me.m_dataSource IsNot Nothing AndAlso (ve.Control IsNot Nothing And ve.Control Is Me) Then
            If ve.ElementIndex >= 0 And ve.ElementIndex < Me.m_dataTemplate.Fields.Count Then
                OnFieldFocused(ve.ElementIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A disabled panel counts as valid and keeps its previous results. An enabled one clears the
    ''' results, checks every DataElement and SignatureElement that has validation, and copies each
    ''' failure into ValidationResults tagged with this panel and the field index.
    ''' </summary>
    Public Function Validate() As Boolean Implements IValidatableControl.Validate
        Dim allIsValid As Boolean

        If Me.Enabled Then

            Me.ValidationResults.Clear()

            allIsValid = True

            If Not m_dataSource Is Nothing Then
                ' Validate Data Editing controls
                For i As Integer = 0 To m_dataTemplate.Fields.Count - 1
                    ' We only test DataElement types, not graphic ones
                    If TypeOf m_dataTemplate.Fields(i) Is DataElement Then
                        Dim f As DataElement = CType(m_dataTemplate.Fields(i), DataElement)
                        If f.HasValidation Then
                            If Not f.Validate(m_dataSource) Then
                                allIsValid = False
                                For Each ve As ValidationResult In f.ValidationResults
                                    ve.Control = Me
                                    ve.ElementIndex = i
                                    Me.ValidationResults.Add(ve)
                                Next
                            End If
                        End If
                    ElseIf TypeOf m_dataTemplate.Fields(i) Is SignatureElement Then
                        Dim f As SignatureElement = CType(m_dataTemplate.Fields(i), SignatureElement)
                        If f.HasValidation Then
                            If Not f.Validate(m_dataSource) Then
                                allIsValid = False

                                For Each ve As ValidationResult In f.ValidationResults
                                    ve.Control = Me
                                    ve.ElementIndex = i
                                    Me.ValidationResults.Add(ve)
                                Next
                            End If
                        End If

                    End If
                Next
            End If
            ' A repaint is needed whenever something failed, or when the panel turns valid again,
            ' so validation marks are drawn or removed.
            Dim wasValidSet As Boolean = False
            If ((allIsValid = False) _
                        Or ((m_isValid = False) _
                        And (allIsValid = True))) Then
                wasValidSet = True
            End If
            If wasValidSet Then
                Me.Refresh()
            End If
        Else
            allIsValid = True
        End If

        ' ValidationStateChanged fires only on a transition, not on every call.
        If (m_isValid <> allIsValid) Then
            m_isValid = allIsValid
            RaiseEvent ValidationStateChanged(Me, m_isValid)
        End If

        Return m_isValid
    End Function

#End Region

    ''''''''''''''''''''''''
    ' Private Methods

#Region " Private Methods "

    ''' <summary>
    ''' Example: fields reaching y = 800 in a body ending at 300 give m_offsetYMAX = -500. The
    ''' current offset is then pulled back inside the new range, or reset to 0 when nothing scrolls.
    ''' </summary>
    Private Sub SetOffsetsMax()
        ' *************
        ' Set offset Max variables when offsets are negative
        ' ************

        If m_BodyMaxBottom <= m_recBody.Bottom Then
            m_offsetYMAX = 0
        Else
            ' Get bottom of all buttons
            m_offsetYMAX = m_BodyMaxBottom - m_recBody.Bottom
            m_offsetYMAX = m_offsetYMAX * -1
        End If

        If m_offsetYMAX = 0 Then
            m_offsetY = 0
        ElseIf m_offsetY < m_offsetYMAX Then
            m_offsetY = m_offsetYMAX
        End If
        Invalidate()


    End Sub

    ''' <summary>
    ''' Rebuilds the container from the template and current data, then keeps the previous selection
    ''' if it is still selectable, else picks the first available field. Any open signature capture
    ''' is closed first because it targets the old data.
    ''' </summary>
    Private Sub OnDataChanged()
        ' Set the data source of each datafield so we can get data
        ' Draw the data to the screen

        If Me.m_suspendDataUpdates = False Then

            If m_editingSignature Then CancelEditSignatureElement()

            Dim localSelectedIndex As Integer = Me.m_selectedDataFieldIndex
            ' Cleared before rebuilding so the render inside BuildFieldContainers never highlights
            ' an index that may no longer be valid.
            Me.m_selectedDataFieldIndex = -1
            BuildFieldContainers()

            ' Keep the previous selection if it is still selectable
            If Not ((Me.m_dataContainer.Template.Fields.Count < localSelectedIndex) _
                    OrElse Not Me.m_dataContainer.IsFieldSelectable(localSelectedIndex)) Then
                Me.m_selectedDataFieldIndex = localSelectedIndex
            End If

            ' Make sure we have a selected field.
            If (Me.m_selectedDataFieldIndex = -1) Then Me.m_selectedDataFieldIndex = Me.m_dataContainer.GetFirstAvailableFieldIndex
            ResetScrollPositionIndicator()
            Validate()

        End If
    End Sub


    ''' <summary>
    ''' Indicator height is the body's share of the whole content, scaled to the body: a 300-pixel
    ''' body with m_offsetYMAX -500 gives 300 * 300 / 800 = 112.5, which CInt rounds to 112, with a
    ''' floor of 25 scaled pixels. Disposing the old bitmap makes OnPaint recreate it at the new
    ''' size.
    ''' </summary>
    Private Sub ResetScrollPositionIndicator()
        m_scrollPositionIndicatorHeight = CInt(m_recBody.Height * m_recBody.Height / (Math.Abs(m_offsetYMAX) + m_recBody.Height))
        If m_scrollPositionIndicatorHeight < NorlanorDraw.ScaleCoordinate(25) Then m_scrollPositionIndicatorHeight = NorlanorDraw.ScaleCoordinate(25)
        If Me.m_bmpScrollPositionIndicator Is Nothing Then Exit Sub
        ' Get rid of the old bmp and gx
        Me.m_bmpScrollPositionIndicator.Dispose()
        Me.m_bmpScrollPositionIndicator = Nothing
        Me.m_gxScrollPositionIndicator.Dispose()
        Me.m_gxScrollPositionIndicator = Nothing
    End Sub

    ''' <summary>
    ''' The template grows to at least the control's size, while the scroll extents grow to at least
    ''' the body's size; SetOffsetsMax then derives the scroll range from those extents.
    ''' </summary>
    Private Sub BuildFieldContainers()

        m_dataContainer = FieldContainer.FromTemplate(m_dataTemplate)
        m_dataContainer.DataObject = m_dataSource

        ' Set the container and it's fields to the right size
        m_dataTemplate.Width = m_dataTemplate.Fields.MaxRight
        m_dataTemplate.Height = m_dataTemplate.Fields.MaxBottom

        ' Make sure the FC is at least as big as the FP
        If m_dataTemplate.Width < Me.Width Then
            m_dataTemplate.Width = Width
        End If

        If m_dataTemplate.Height < Me.Height Then
            m_dataTemplate.Height = Height
        End If

        ' Set our Scroll BodyMaxBottom and BodyMaxRight
        m_BodyMaxRight = m_dataTemplate.Fields.MaxRight
        m_BodyMaxBottom = m_dataTemplate.Fields.MaxBottom

        ' The body is at least as wide as the visible area
        If m_BodyMaxRight < m_recBody.Width _
        Then
            m_BodyMaxRight = m_recBody.Width
        End If

        ' The body is at least as high as the visible area
        If m_BodyMaxBottom < m_recBody.Height _
        Then
            m_BodyMaxBottom = m_recBody.Height
        End If

        ' Set our Scroll Max offsets
        SetOffsetsMax()

    End Sub

#End Region

#Region "Override Methods"

    ''' <summary>
    ''' Culture texts live in the template's elements, so they are updated there and the panel is
    ''' repainted.
    ''' </summary>
    Public Overrides Sub ApplyCulture()
        MyBase.ApplyCulture()
        Me.m_dataTemplate.ApplyCulture()
        Me.Invalidate()
    End Sub

    ''' <summary>
    ''' The back colour falls back to the "screen.body.back" key when no BackColorSK is set, and the
    ''' template receives the panel's colour keys before its own ApplyTheme so its fields use the
    ''' same palette.
    ''' </summary>
    Public Overrides Sub ApplyTheme()
        If (Not Me.m_txtEdit Is Nothing) Then
            Me.m_txtEdit.BackColor = ThemeManager.CurrentTheme.GetColor("edit.back")
            Me.m_txtEdit.ForeColor = ThemeManager.CurrentTheme.GetColor("edit.text")
        End If

        If Not String.IsNullOrEmpty(Me.BackColorSK) Then
            Me.BackColor = ThemeManager.CurrentTheme.GetColor(Me.BackColorSK)
        Else
            Me.BackColor = ThemeManager.CurrentTheme.GetColor("screen.body.back")
        End If

        If Not Me.m_scrollBodyBrush Is Nothing Then
            Me.m_scrollBodyBrush.Color = ThemeManager.CurrentTheme.GetColor("scroll")
        End If

        If Not Me.m_scrollBorderBrush Is Nothing Then
            Me.m_scrollBorderBrush.Color = ThemeManager.CurrentTheme.GetColor("border")
        End If

        m_dataTemplate.BackColorSK = Me.BackColorSK
        m_dataTemplate.ForeColorSK = Me.ForeColorSK

        m_dataTemplate.ApplyTheme()

    End Sub

    ''' <summary>
    ''' The first paint after a resize or buffer disposal builds the buffer, draws it and restarts
    ''' the auto-refresh and blink timers that DisposeGraphicsBuffers stopped. Later paints either
    ''' reuse the buffer, take the scroll path or redraw fully, then blit it and overlay the scroll
    ''' indicator.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        If Me.m_bmpBuffer Is Nothing Then
            m_bmpBuffer = New Bitmap(Me.Width, Me.Height)
            m_gxBuffer = Graphics.FromImage(m_bmpBuffer)
            DrawBuffer()

            ' Start auto refresh timer if enabled and it is not already running.
            If (Not m_tmrAutoRefresh Is Nothing) Then
                m_tmrAutoRefresh.Enabled = True
            End If

            ' Start blink timer if it is not already running.
            If (Not m_tmrBlink Is Nothing) Then
                m_tmrBlink.Enabled = True
            End If
        Else
            If m_skipBufferRedraw Then

            ElseIf Me.m_UseScrollOptimizedDrawing Then
                Me.DrawBufferForScrolling()
                Me.m_UseScrollOptimizedDrawing = False
            Else
                Me.DrawBuffer()
            End If

        End If

        e.Graphics.DrawImage(Me.m_bmpBuffer, 0, 0)

        ' Draw Scroll Position Indicator if we are in a scroll
        If (m_offsetY < 0 Or m_offsetY > m_offsetYMAX) _
                    AndAlso Me.m_offsetYMAX <> 0 Then

            ' Build our ScrollPositionIndicator and Graphics Buffer if it does not exist
            If Me.m_bmpScrollPositionIndicator Is Nothing Then
                m_bmpScrollPositionIndicator = New Bitmap(m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight)
                m_gxScrollPositionIndicator = Graphics.FromImage(m_bmpScrollPositionIndicator)
            End If

            ' Setup theme colors for SPI
            If Me.m_scrollBodyBrush Is Nothing Then
                Me.m_scrollBodyBrush = New SolidBrush(ThemeManager.CurrentTheme.GetColor("scroll"))

            End If
            If Me.m_scrollBorderBrush Is Nothing Then
                Me.m_scrollBorderBrush = New SolidBrush(ThemeManager.CurrentTheme.GetColor("border"))

            End If

            ' Draw Scroll Position Indicator if we are in a scroll
            Dim recOnScreen As Rectangle
            ' The indicator top follows the scroll offset scaled to the body height. For a
            ' 300-pixel body, a 112-pixel indicator, m_offsetYMAX of -500 and m_offsetY of
            ' -250: (-250 * (300 - 112)) / -500 + 0 gives 94.
            Dim screenLocationY As Integer = CInt(((Me.m_offsetY * (Me.m_recBody.Height - m_scrollPositionIndicatorHeight)) / Me.m_offsetYMAX) + Me.m_recBody.Top)

            If m_ScrollArrowsCentered = False Then
                recOnScreen = New Rectangle((Me.m_recBody.Width - m_scrollPositionIndicatorWidth), _
                                 screenLocationY, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight)
            Else ' We are in single page mode, exact indicator position is irrelevant
                recOnScreen = New Rectangle((Me.m_recBody.Width - m_scrollPositionIndicatorWidth), _
                                 screenLocationY, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight)
            End If

            ' The part of the buffer under the indicator is copied into its bitmap first, so the
            ' translucent indicator blends with the content beneath it.
            Me.m_gxScrollPositionIndicator.DrawImage(Me.m_bmpBuffer, New Rectangle(0, 0, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight), _
             recOnScreen, GraphicsUnit.Pixel)

            ' A border-coloured rounded rectangle with a body-coloured one inset by one scaled
            ' pixel on each side draws a one-pixel outline.
            NorlanorDraw.FillRoundedRectangle(Me.m_gxScrollPositionIndicator, m_scrollBorderBrush, 0, 0, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight, _
                NorlanorDraw.ScaleCoordinate(3))
            NorlanorDraw.FillRoundedRectangle(Me.m_gxScrollPositionIndicator, m_scrollBodyBrush, NorlanorDraw.ScaleCoordinate(1), NorlanorDraw.ScaleCoordinate(1), _
                                      m_scrollPositionIndicatorWidth - NorlanorDraw.ScaleCoordinate(2), m_scrollPositionIndicatorHeight - NorlanorDraw.ScaleCoordinate(2), NorlanorDraw.ScaleCoordinate(3))


            ' Draw it half transparent
            NorlanorDraw.DrawImageAlpha(e.Graphics, m_bmpScrollPositionIndicator, recOnScreen.X, recOnScreen.Y, 40)

        End If

        ' Always reset to true so that we repaint if not an inertial scroll
        m_drawArrows = True
        m_skipBufferRedraw = False

        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' recScroll is the visible window in template coordinates, for example offsets (0, -120) on a
    ''' 240 x 300 panel give (0, 120, 240, 300), which lets the container skip fields outside it.
    ''' The background image, if any, is stretched to the control size.
    ''' </summary>
    Private Sub DrawBuffer()

        Dim recScroll As New Rectangle(Math.Abs(m_offsetX), Math.Abs(m_offsetY), Me.Width, Me.Height)

        m_gxBuffer.ResetClip()
        m_gxBuffer.Clear(m_dataTemplate.BackBrush.Color)

        If _backgroundImageSK.Length > 0 Then
            Dim image As Bitmap = ThemeManager.CurrentTheme.GetImage(_backgroundImageSK)

            If Not image Is Nothing Then
                m_gxBuffer.DrawImage(image, New Rectangle(0, 0, Width, Height), _
                New Rectangle(0, 0, image.Width, image.Height), GraphicsUnit.Pixel)
            End If
        End If

        ' Draw the fields

        If Not m_dataContainer Is Nothing Then
            ' Fields are drawn as focused when the panel has focus or an inline edit is in
            ' progress, so the selection highlight stays visible while the editor holds focus.
            Me.m_dataContainer.RenderPanelOptimized(Me.m_gxBuffer, Me.m_offsetX, Me.m_offsetY, (Me.Focused Or Not (m_CurrentEditDataElement Is Nothing)), Me.m_selectedDataFieldIndex, recScroll)
        End If

        ' Record the last offset we drew to the buffer
        m_offsetYLastDrawn = m_offsetY

    End Sub

    Private Sub DrawBufferForScrolling()
        DrawBuffer()
    End Sub

    ''' <summary>
    ''' Also stops the auto-refresh and blink timers, since there is no buffer to repaint into until
    ''' OnPaint rebuilds it.
    ''' </summary>
    Protected Friend Overrides Sub DisposeGraphicsBuffers()

        ' Get rid of old stuff
        If Not (m_gxBuffer Is Nothing) Then
            m_gxBuffer.Dispose()
            m_gxBuffer = Nothing
        End If

        If Not (m_bmpBuffer Is Nothing) Then
            m_bmpBuffer.Dispose()
            m_bmpBuffer = Nothing
        End If

        If Not (Me.m_gxArrow Is Nothing) Then
            Me.m_gxArrow.Dispose()
            Me.m_gxArrow = Nothing
        End If

        If Not (Me.m_bmpArrow Is Nothing) Then
            Me.m_bmpArrow.Dispose()
            Me.m_bmpArrow = Nothing
        End If

        If Not (m_gxScrollPositionIndicator Is Nothing) Then
            m_gxScrollPositionIndicator.Dispose()
            m_gxScrollPositionIndicator = Nothing
        End If

        If Not (m_bmpScrollPositionIndicator Is Nothing) Then
            m_bmpScrollPositionIndicator.Dispose()
            m_bmpScrollPositionIndicator = Nothing
        End If

        ' Turn off Auto-refresh timer
        If (Not m_tmrAutoRefresh Is Nothing) Then
            m_tmrAutoRefresh.Enabled = False
        End If

        ' Disable blink timer if it exists.
        If (Not m_tmrBlink Is Nothing) Then
            m_tmrBlink.Enabled = False
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        m_AcceptKeyUp = True
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' Tab and Shift+Tab, and the arrow keys, move the selection; Enter closes a signature capture
    ''' and moves on, or else acts as a click on the selected field. Other keys go to the base
    ''' class.
    ''' </summary>
    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        If Not m_AcceptKeyUp Then
        ElseIf e.KeyCode = Keys.Tab Then
            If (e.Modifiers And Keys.Shift) = Keys.Shift Then
                SelectPrevField()
            Else
                SelectNextField()
            End If
        ElseIf e.KeyCode = Keys.Enter Then
            If m_editingSignature Then
                CancelEditSignatureElement()
                SelectNextField()
            Else
                OnEnterPress()
            End If
        ElseIf e.KeyCode = Keys.Left Or e.KeyCode = Keys.Up Then
            SelectPrevField()
        ElseIf e.KeyCode = Keys.Right Or e.KeyCode = Keys.Down Then
            SelectNextField()
        Else
            MyBase.OnKeyUp(e)
        End If
        m_AcceptKeyUp = False

    End Sub


    ''' <summary>
    ''' Starts a gesture: records the press point for both drag and flick measurement, then either
    ''' grabs a running inertial scroll or acts on the field under the pointer.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' If we are editing signature close the signature capture window.
        If m_editingSignature Then CancelEditSignatureElement()

        m_AcceptMouseUp = True

        ' Will only be set when a Button is clicked in the Area
        m_currentButtonElement = Nothing

        m_LastY = e.Y
        m_LastX = e.X
        m_LastYatMove = e.Y
        m_LastXatMove = e.X
        m_isDragScrolling = False

        ' We are scrolling so we stop scrolling
        If m_tmrInertialScroll.Enabled Then

            ' Grabbing a moving list only stops it; m_InScrollGrab makes the coming OnMouseUp skip
            ' the tap, and the repaint reuses the buffer already drawn at the stopped offset.
            m_InScrollGrab = True
            StopInertialScrolling()

            m_skipBufferRedraw = True
            Invalidate(m_recBody)

        Else
            ' Screen coordinates plus the absolute offsets give template coordinates, for example
            ' a tap at y = 40 with m_offsetY = -120 tests y = 160.
            Dim idx As Integer = Me.m_dataContainer.GetFieldIndexByPoint((e.X + Math.Abs(Me.m_offsetX)), (e.Y + Math.Abs(Me.m_offsetY)))

            If idx >= 0 Then
                If TypeOf Me.m_dataContainer.Template.Fields(idx) Is ButtonElement Then
                    Dim p As ButtonElement = CType(Me.m_dataContainer.Template.Fields(idx), ButtonElement)
                    If p.CheckSecondarySelectability(m_dataSource) Then
                        If (Not Me.Focused) Then
                            m_focusedFromClick = True
                            Me.Focus()
                        End If
                        Me.m_currentButtonElement = p
                        Me.m_currentButtonElement.IsPressed = True
                        Me.m_selectedDataFieldIndex = idx
                        Refresh()
                        ' The short pause keeps the pressed look on screen before the click is
                        ' processed.
                        Thread.Sleep(100)
                    End If
                ElseIf TypeOf Me.m_dataContainer.Template.Fields(idx) Is SliderElement Then
                    CType(Me.m_dataContainer.Template.Fields(idx), SliderElement).ProcessMouse((e.X + Math.Abs(Me.m_offsetX)), (e.Y + Math.Abs(Me.m_offsetY)))
                    Refresh()
                    NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_SLIDE)
                End If
            End If

            m_LastSignificantMouseMoveTicks = Environment.TickCount
        End If

    End Sub

    ''' <summary>
    ''' Only acts while a press from OnMouseDown is active. Sliders under the pointer take the move;
    ''' otherwise a move inside a scrollable body drags the content, with a smaller vertical
    ''' threshold (5 scaled pixels) than horizontal (15 pixels).
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)

        If Not m_AcceptMouseUp Then
            Exit Sub
        End If

        Dim idx As Integer = Me.m_dataContainer.GetFieldIndexByPoint((e.X + Math.Abs(Me.m_offsetX)), _
                                                   (e.Y + Math.Abs(Me.m_offsetY)))
        Dim sliderMoved As Boolean = False

        ' Move a slider under the pointer
        If idx >= 0 AndAlso TypeOf Me.m_dataContainer.Template.Fields(idx) Is SliderElement Then
            CType(Me.m_dataContainer.Template.Fields(idx), SliderElement).ProcessMouse((e.X + Math.Abs(Me.m_offsetX)), (e.Y + Math.Abs(Me.m_offsetY)))
            Refresh()
            sliderMoved = True
            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_SLIDE)
        End If

        ' Drag scroll only inside the body and only if there is something to scroll
        If Not (Not sliderMoved AndAlso m_recBody.Contains(e.X, e.Y) AndAlso (m_BodyMaxBottom > m_recBody.Height Or m_BodyMaxRight > m_recBody.Width)) Then
            Exit Sub
        End If

        Dim yDiffMove As Integer = Math.Abs(e.Y - m_LastYatMove)
        Dim xDiffMove As Integer = Math.Abs(e.X - m_LastXatMove)

        StopInertialScrolling()

        Dim isScrolled As Boolean = False
        If yDiffMove >= NorlanorDraw.ScaleCoordinate(5) Then
            ' A downward finger motion moves content down, that is toward the top of the content,
            ' which is what m_IsScrollingUpward records.
            m_IsScrollingUpward = (e.Y >= m_LastYatMove)
            Me.m_isDragScrolling = True

            ' The delta is measured from the last point that was applied, not from the press, so
            ' small moves accumulate until they pass the threshold.
            m_offsetY += (e.Y - m_LastYatMove)
            m_LastYatMove = e.Y

            ' Keep the offset inside the boundary of the panel
            If m_offsetY > 0 Then
                m_offsetY = 0
            End If
            If m_offsetY < m_offsetYMAX Then
                m_offsetY = m_offsetYMAX
            End If

            If m_offsetY <> m_offsetYLastDrawn Then
                isScrolled = True
            End If

        End If

        If xDiffMove >= 15 Then

            Me.m_isDragScrolling = True

            m_offsetX += (e.X - m_LastXatMove)
            m_LastXatMove = e.X

            ' Keep the offset inside the boundary of the panel
            If m_offsetX > 0 Then
                m_offsetX = 0
            End If

            If m_offsetX < m_offsetXMAX Then
                m_offsetX = m_offsetXMAX
            End If

            isScrolled = True
        End If

        ' The editor is moved off-screen during the drag; restarting both one-shot timers
        ' postpones the editor's return and the overlay repaint until the drag pauses.
        If isScrolled Then
            m_tmrReShowEditControl.Enabled = False
            m_tmrDrawArrowsWithMouseDown.Enabled = False
            HideEditControl()

            If m_offsetX = m_InertialTargetX Then m_UseScrollOptimizedDrawing = True

            m_drawArrows = False

            ' Just update the body without the clip area to force the FieldContainer to recalculate the new clip based on the offset
            Invalidate(Me.m_recBody)

            m_tmrDrawArrowsWithMouseDown.Enabled = True
            m_tmrReShowEditControl.Enabled = True
        End If

        ' Record the last significant move
        If (xDiffMove > m_InertialThreshhold) Or (yDiffMove > m_InertialThreshhold) Then
            m_LastSignificantMouseMoveTicks = Environment.TickCount
        End If
    End Sub

    ''' <summary>
    ''' Ends a gesture: a flick starts inertial scrolling, a tap without dragging either pages with
    ''' an arrow or focuses and clicks the field under it, and any pressed button is released at the
    ''' end.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)

        If m_AcceptMouseUp Then

            m_focusedFromClick = True

            ' A quick flick inside the scrollable body starts an inertial scroll
            If (Environment.TickCount - m_LastSignificantMouseMoveTicks < 400) AndAlso m_recBody.Contains(e.X, e.Y) AndAlso (m_BodyMaxBottom > m_recBody.Height Or m_BodyMaxRight > m_recBody.Width) Then

                Dim yDiff As Integer = Math.Abs(e.Y - m_LastY)
                Dim xDiff As Integer = Math.Abs(e.X - m_LastX)

                ' Set the offsets here so we can readjust on the fly depending on where we are in the scroll
                m_InertialOffsetX = CInt((xDiff * 0.6))
                m_InertialOffsetY = CInt((yDiff * 0.6))

                ' If we did have a significant move
                If (yDiff > m_InertialThreshhold) Or (xDiff > m_InertialThreshhold) Then

                    ' The flick either runs to the far end of the content or, in single-page mode,
                    ' one body width; the result is clamped to the valid range.
                    If xDiff > m_InertialThreshhold Then
                        If Not m_SinglePageScroll Then
                            If e.X >= m_LastX Then
                                m_InertialTargetX = 0
                            Else
                                m_InertialTargetX = m_offsetXMAX
                            End If
                        Else
                            If e.X >= m_LastX Then
                                m_InertialTargetX = (m_offsetX + m_recBody.Width)
                            Else
                                m_InertialTargetX = (m_offsetX - m_recBody.Width)
                            End If
                        End If

                        If m_InertialTargetX > 0 Then
                            m_InertialTargetX = 0
                        End If

                        If m_InertialTargetX < m_offsetXMAX Then
                            m_InertialTargetX = m_offsetXMAX
                        End If

                    Else
                        ' An axis without a significant move keeps its offset as target, so the
                        ' inertial timer leaves it alone.
                        m_InertialTargetX = m_offsetX
                    End If

                    ' If the difference is less than the threshold then don't scroll
                    If yDiff > m_InertialThreshhold Then

                        If m_SinglePageScroll Then
                            If e.Y >= m_LastY Then
                                m_InertialTargetY = m_offsetY + m_recBody.Height
                                m_IsScrollingUpward = True
                            Else
                                m_InertialTargetY = m_offsetY - m_recBody.Height
                                m_IsScrollingUpward = False
                            End If

                        Else
                            If e.Y >= m_LastY Then
                                m_InertialTargetY = 0
                                m_IsScrollingUpward = True
                            Else
                                m_InertialTargetY = m_offsetYMAX
                                m_IsScrollingUpward = False
                            End If

                        End If

                        ' Make sure the new value does not overextend our boundaries
                        If m_InertialTargetY > 0 Then
                            m_InertialTargetY = 0
                        End If

                        If m_InertialTargetY < m_offsetYMAX Then
                            m_InertialTargetY = m_offsetYMAX
                        End If
                    Else

                        m_InertialTargetY = m_offsetY

                    End If

                    ' StartInertialScrolling sets m_InScrollGrab, so the tap block below is
                    ' skipped for this release.
                    StartInertialScrolling()

                End If
            End If

            ' A tap without dragging or scrolling pages with the arrows or clicks the field under it
            If Not m_isDragScrolling And Not m_InScrollGrab Then

                Dim arrowHit As Boolean = False
                If m_ShowingArrowUp AndAlso m_recArrowUp.Contains(e.X, e.Y) Then
                    m_InertialTargetY = m_offsetY + m_recBody.Height
                    m_IsScrollingUpward = True
                    arrowHit = True
                End If

                If m_ShowingArrowDown AndAlso m_recArrowDown.Contains(e.X, e.Y) Then
                    m_InertialTargetY = m_offsetY - m_recBody.Height
                    m_IsScrollingUpward = False
                    arrowHit = True
                End If


                If arrowHit Then
                    ' Paging moves by one body height at a quarter of that per step, for example
                    ' 300 pixels in steps starting at 75 for a 300-pixel body.
                    m_InertialOffsetY = m_recBody.Height \ 4 ' Same as the PageSize in the Grid Controls

                    ' If our inertial values exceed the scroll limits, adjust.
                    If m_InertialTargetY > 0 Then
                        m_InertialTargetY = 0
                    End If

                    If m_InertialTargetY < m_offsetYMAX Then
                        m_InertialTargetY = m_offsetYMAX
                    End If

                    StartInertialScrolling()
                Else
                    ' Select the area tapped/clicked
                    Dim idx As Integer = Me.m_dataContainer.GetFieldIndexByPoint((e.X + Math.Abs(Me.m_offsetX)), _
                                                       (e.Y + Math.Abs(Me.m_offsetY)))
                    If idx >= 0 Then
                        ' The press state is cleared first, but m_currentButtonElement is kept,
                        ' because OnFieldClicked only reports a button that matches it.
                        If m_currentButtonElement IsNot Nothing Then
                            Me.m_currentButtonElement.IsPressed = False
                        End If
                        If (Me.m_dataContainer.IsFieldSelectable(idx)) Then
                            Me.OnFieldFocused(idx)
                            If (Not String.IsNullOrEmpty(Me.m_dataContainer.Template.Fields(idx).State)) Then
                                Me.Refresh()
                            End If
                            Me.OnFieldClicked(Me.m_dataContainer, idx)
                        End If
                    End If

                End If

            End If
            m_isDragScrolling = False

            ' The grab flag outlives the release only while an inertial scroll is still running.
            If m_tmrInertialScroll IsNot Nothing AndAlso Not m_tmrInertialScroll.Enabled Then
                m_InScrollGrab = False
            End If

        End If

        If Not m_currentButtonElement Is Nothing Then
            Me.m_currentButtonElement.IsPressed = False
            Me.m_currentButtonElement = Nothing
            Me.Invalidate()

        End If

        m_AcceptMouseUp = False

    End Sub

    ''' <remarks>Behaves as if the user clicked on the currently selected field.</remarks>
    Private Sub OnEnterPress()
        ' Presses the selected button with the same short visual pause as a tap, then runs the
        ' normal click path.
        If Me.m_selectedDataFieldIndex < 0 Then
            Return
        End If
        If TypeOf Me.m_dataContainer.Template.Fields(Me.m_selectedDataFieldIndex) Is ButtonElement Then
            Me.m_currentButtonElement = CType(Me.m_dataContainer.Template.Fields(Me.m_selectedDataFieldIndex), ButtonElement)
            Me.m_currentButtonElement.IsPressed = True
            Me.Refresh()
            Thread.Sleep(100)

        End If
        Me.OnFieldClicked(Me.m_dataContainer, Me.m_selectedDataFieldIndex)
    End Sub

    ''' <summary>
    ''' Selects the field, scrolls it into view and takes focus, then starts whatever editing the
    ''' field type calls for: a valid-value picker, an inline editor, a full-screen SIP request or a
    ''' signature capture. Pickers and SIPs only open when m_focusedFromClick is set, so keyboard
    ''' navigation just moves the highlight.
    ''' </summary>
    Private Sub OnFieldFocused(ByVal FieldIndex As Integer)

        Me.m_selectedDataFieldIndex = FieldIndex
        Me.ScrollToField(m_selectedDataFieldIndex)

        ' Invalidate to force a redraw
        Me.Invalidate()
        If (Not Me.Focused) Then Me.Focus()

        If m_dataContainer.IsFieldEditable(FieldIndex) Then
            ' Initialize data element from the datatemplate for quick reference
            Dim d As DataElement = CType(Me.m_dataContainer.Template.Fields(FieldIndex), DataElement)

            If d.EditFullScreen = False Then


                If String.IsNullOrEmpty(d.ValidValueKey) = False Then
                    If Not m_focusedFromClick Then
                        Exit Sub
                    End If
                    SelectValidValueDialog.Initialize(d, m_dataContainer)
                    ' The picker is modal and writes through the element and container set up by
                    ' Initialize; the panel only repaints when it was confirmed.
                    Dim svv As New SelectValidValueDialog("Norlanor_SelectValidValueDialog.fbp")
                    Dim svvResult As DialogResult = svv.ShowDialog()
                    If svvResult = DialogResult.OK Then
                        Refresh()
                    End If
                    svv.Dispose()
                Else
                    Me.OnEditStart(m_dataContainer, FieldIndex)
                End If


            Else

                If Not m_focusedFromClick Then
                    Exit Sub
                End If

                Dim sipArgs As Norlanor.Forms.ShowSipEventArgs = New Norlanor.Forms.ShowSipEventArgs

                ' The SIP type follows the edit mask, and date and time masks also pass the
                ' element's format string; any unlisted mask gets the numeric SIP.
                Select Case d.EditMask
                    Case EditMask.None
                        sipArgs.SipType = SipType.ShowStandard
                    Case EditMask.Dates
                        sipArgs.SipType = SipType.ShowDate
                        sipArgs.DateFormatString = d.FormatString
                    Case EditMask.Times
                        sipArgs.SipType = SipType.ShowTime
                        sipArgs.DateFormatString = d.FormatString
                    Case EditMask.DateTimes
                        sipArgs.SipType = SipType.ShowDateTime
                        sipArgs.DateFormatString = d.FormatString
                    Case Else ' Defaults to Numeric
                        sipArgs.SipType = SipType.ShowNumeric
                End Select

                sipArgs.TargetPropertyType = d.PropertyType
                sipArgs.TargetDataSource = m_dataContainer.DataObject
                sipArgs.TargetPropertyName = d.PropertyName
                sipArgs.TextRK = d.FieldDisplayNameRK

                sipArgs.Mask = d.EditMask
                sipArgs.MaxLen = d.EditMaxLength

                sipArgs.PasswordChar = d.PasswordChar

                sipArgs.EditFullScreen = True

                RaiseEvent ShowSip(Me, sipArgs)

            End If

        ElseIf TypeOf Me.m_dataContainer.Template.Fields(FieldIndex) Is SignatureElement Then

            ' Initialize data element for quick reference
            Dim s As SignatureElement = CType(Me.m_dataContainer.Template.Fields(FieldIndex), SignatureElement)


            If s.EditFullScreen Then

                If Not m_focusedFromClick Then
                    Exit Sub
                End If

                Dim sipArgs As Norlanor.Forms.ShowSipEventArgs = New Norlanor.Forms.ShowSipEventArgs


                sipArgs.TargetPropertyName = s.PropertyName
                sipArgs.TargetDataSource = m_dataContainer.DataObject
                sipArgs.TextRK = s.FieldDisplayNameRK

                ' Editable signatures get the capture sip, others a read-only sip
                If s.IsEditable AndAlso s.EditConditions.EvaluateByLogicalOperator(m_dataContainer.DataObject) Then
                    If s.Validate(m_dataContainer.DataObject) = False Then
                        sipArgs.AutoClearSignature = True
                    End If
                    sipArgs.SipType = SipType.ShowSignature
                Else
                    sipArgs.SipType = SipType.ShowSignatureReadOnly
                End If

                sipArgs.TargetPropertyType = GetType(String)

                sipArgs.EditFullScreen = True

                RaiseEvent ShowSip(Me, sipArgs)

            Else
                EditSignatureElement(Me.m_dataContainer, FieldIndex, s)
            End If

        End If

    End Sub

    ''' <summary> Fired when a field has been clicked.</summary>
    ''' <param name="FC">The field container to which the field belongs.</param>
    ''' <param name="FieldIndex">The field index of the field which was clicked.</param>
    Private Sub OnFieldClicked(ByVal FC As FieldContainer, ByVal FieldIndex As Integer)

        ' Dispatches the click by element type, updates the element's state from the data object,
        ' then raises FieldClicked with the element's rectangle in panel coordinates.
        Dim p As UIElementBase = FC.Template.Fields(FieldIndex)


        ' Play a Click sound
        If Not (String.IsNullOrEmpty(p.State) AndAlso Not TypeOf p Is ButtonElement) Then
            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_CLICK)
        End If


        If TypeOf p Is ButtonElement Then

            ' Only the pressed button is released and reported
            If p IsNot m_currentButtonElement Then Return
            CType(p, ButtonElement).IsPressed = False
            Me.Invalidate()

        ElseIf TypeOf p Is CheckBoxElement Then

            EditCheckBoxElement(FC, FieldIndex, CType(p, CheckBoxElement))

        ElseIf TypeOf p Is MultiDataElement Then
            ShowContentOfElement(m_dataContainer, FieldIndex, CType(m_dataContainer.Template.Fields(FieldIndex), MultiDataElement))
        ElseIf TypeOf m_dataContainer.Template.Fields(FieldIndex) Is DataElement Then
            ShowContentOfElement(m_dataContainer, FieldIndex, CType(m_dataContainer.Template.Fields(FieldIndex), DataElement))
        End If

        p.SetCurrentState(FC.DataObject)

        ' Screen rectangle equals container position plus element position plus the scroll
        ' offsets, for example an element at y = 400 in a container at 0 with m_offsetY = -300 is
        ' reported at y = 100.
        Dim fccArgs As New FieldClickedEventArgs(FC.Template.AreaType, FC.DataSourceIndex, FieldIndex, p, New Rectangle((FC.Bounds.X + p.Bounds.X + m_offsetX), (FC.Bounds.Y + p.Bounds.Y + m_offsetY), p.Bounds.Width, p.Bounds.Height))

        RaiseEvent FieldClicked(Me, fccArgs)

    End Sub

    Private Sub SelectNextField()
        If Me.m_editingSignature Then CancelEditSignatureElement()

        ' When no selectable field follows, focus leaves the panel so the next control in the tab
        ' order takes over.
        Dim nextFieldIndex As Integer = Me.m_dataContainer.GetNextSelectableFieldIndex(Me.m_selectedDataFieldIndex)

        If (nextFieldIndex >= 0) Then
            Me.OnFieldFocused(nextFieldIndex)
        Else
            ' Focus on the next Control so that it will redirect to the next UIPanel
            ' In a multi-panel UI area.
            FocusNextControl()
        End If
    End Sub

    Private Sub SelectPrevField()
        If Me.m_editingSignature Then CancelEditSignatureElement()

        Dim prevFieldIndex As Integer = Me.m_dataContainer.GetPrevSelectableFieldIndex(Me.m_selectedDataFieldIndex)

        If (prevFieldIndex >= 0) Then
            Me.OnFieldFocused(prevFieldIndex)
        Else
            ' Focus on the previous Control so that it will redirect to the previous UIPanel
            ' In a multi-panel UI area.
            FocusPrevControl()
        End If
    End Sub

    ''' <summary>
    ''' Scrolls the least distance that makes the field visible: a field above the top is aligned to
    ''' the top edge, one below the bottom is aligned to the bottom edge. Example: a field spanning
    ''' 500 to 540 on a 300-pixel panel at offset 0 gives m_offsetY = -240.
    ''' </summary>
    Private Sub ScrollToField(ByVal FieldIndex As Integer)

        If FieldIndex < 0 OrElse FieldIndex >= m_dataTemplate.Fields.Count Then
            Exit Sub
        End If


        Dim p As UIElementBase = m_dataTemplate.Fields(FieldIndex)

        ' Top of rect
        If (p.Bounds.Y + m_offsetY) < 0 Then
            m_offsetY = p.Bounds.Y * -1
            Me.Invalidate()
            Exit Sub
        End If

        ' Bottom of rect

        If (p.Bounds.Bottom + m_offsetY) > Me.Height Then
            m_offsetY = (p.Bounds.Bottom - Me.Height) * -1
            Me.Invalidate()
            Exit Sub
        End If

        ' We must be fully visible, do nothing

    End Sub
#End Region

#Region "TrackHandlers"

    ''''''''''''''''''''''''''''''''''''''''''''''''
    ' Pan Controls

    Private Sub StartInertialScrolling()
        ' Halts the post-drag timers and hides the editor so they cannot fire mid-animation;
        ' ReShowEditControl runs when the animation ends.
        m_tmrDrawArrowsWithMouseDown.Enabled = False
        m_tmrReShowEditControl.Enabled = False

        Me.ContextMenu = Nothing
        HideEditControl()

        m_InScrollGrab = True
        ' Each run starts fast at 10 ms; m_tmrInertialScroll_Tick slows the interval down as it
        ' goes.
        m_tmrInertialScroll.Interval = 10
        m_tmrInertialScroll.Enabled = True
    End Sub

    Private Sub StopInertialScrolling()
        m_tmrInertialScroll.Enabled = False
    End Sub

    ' EditControl methods

    ' Hide the text box and dropdown list
    Private Sub HideEditControl()
        ' The editor is parked off-screen to the left instead of hidden, so it keeps focus and its
        ' handlers, and ReShowEditControl can restore it by setting Bounds.
        If m_CurrentEditControl IsNot Nothing AndAlso m_CurrentEditControl.Visible Then
            ' Do not set .Visible = False, it messes up KeyUp handler of ComboBox (or TextBox?)
            m_CurrentEditControl.Left = (m_CurrentEditControl.Width * -1)
        End If
    End Sub

    ' Reshow the edit control

    Private Sub ReShowEditControl()
        ' The editor returns one pixel inside the field's bounds, shifted by the current offsets,
        ' and only when that rectangle lies fully inside the body; otherwise it stays parked.
        If m_CurrentEditControl Is Nothing OrElse m_CurrentEditDataElement Is Nothing Then Exit Sub

        Dim rec As New Rectangle(m_offsetX + m_CurrentEditDataElement.Bounds.X + 1, _
                                 m_offsetY + m_CurrentEditDataElement.Bounds.Y + 1, _
                                 m_CurrentEditDataElement.Bounds.Width - 2, _
                                 m_CurrentEditDataElement.Bounds.Height - 2)

        If Not m_recBody.Contains(rec) Then
            Exit Sub
        End If

        ' Show the Control
        m_CurrentEditControl.Bounds = rec
    End Sub

    ''' <summary>
    ''' Builds the shared text box once and wires its key, focus, SIP and commit events; later edits
    ''' reuse it, and Dispose unwires the same handlers.
    ''' </summary>
    Private Sub InitializeEditTextBox()
        If m_txtEdit IsNot Nothing Then Return
        m_txtEdit = New UIEditingTextBox

        ' Draw methods
        With m_txtEdit
            .BackColor = Color.Green
            .Visible = False
            .Parent = Me


            AddHandler .KeyUp, AddressOf _EditControl_KeyUp
            AddHandler .LostFocus, AddressOf _EditControl_LostFocus

            AddHandler .ShowSIP, AddressOf m_txtEdit_ShowSIP
            AddHandler .HideSIP, AddressOf m_txtEdit_HideSIP
            AddHandler .Commit, AddressOf _EditControl_Commit
        End With

        m_txtEdit.BackColor = ThemeManager.CurrentTheme.GetColor("edit.back")
        m_txtEdit.ForeColor = ThemeManager.CurrentTheme.GetColor("edit.text")
    End Sub

    ' Edit CheckBoxElement

    Private Sub EditCheckBoxElement(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal b As CheckBoxElement)
        ' Don't let them edit on non-editable or disabled state.
        If Not b.IsEditable OrElse Not Me.Enabled OrElse Not b.EditConditions.EvaluateByLogicalOperator(FC.DataObject) Then
            Return
        End If

        Dim easArgs As New EditStartingEventArgs(FC.DataSourceIndex, FieldIndex, b)
        RaiseEvent EditStarting(Me, easArgs)

        If easArgs.Cancel = True Then Return


        Dim currentValue As Boolean = CBool(b.GetRawPropertyValue(FC.DataObject))
        Dim newValue As Boolean = Not currentValue

        ' Raise the a cancelable event
        Dim eceArgs As New EditCommittingEventArgs(FC.DataSourceIndex, FieldIndex, b, currentValue, newValue)

        RaiseEvent EditCommitting(Me, eceArgs)

        If eceArgs.Cancel = True Then Return

        b.ReversePropertyValue(FC.DataObject)

        Me.Invalidate()
        Me.Validate()

        'Post commit message

        RaiseEvent EditCommitted(Me, New EditCommittedEventArgs(FC.DataSourceIndex, FieldIndex, b, currentValue, newValue))
    End Sub

    ''' <summary>
    ''' Capture happens inline through the ShowSip event rather than a full-screen SIP, and
    ''' m_editingSignature stays set until CancelEditSignatureElement raises HideSip.
    ''' </summary>
    Private Sub EditSignatureElement(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal s As SignatureElement)
        If Not Me.Enabled Then Exit Sub

        m_editingSignature = True

        Dim sipArgs As Norlanor.Forms.ShowSipEventArgs = New Norlanor.Forms.ShowSipEventArgs

        sipArgs.SignaturePropertyName = s.PropertyName
        sipArgs.SignatureDataSource = FC.DataObject

        ' Editable signatures get the capture sip, others a read-only sip
        If s.IsEditable AndAlso s.EditConditions.EvaluateByLogicalOperator(FC.DataObject) Then
            If s.Validate(FC.DataObject) = False Then
                sipArgs.AutoClearSignature = True
            End If
            sipArgs.SipType = SipType.ShowSignature
        Else
            sipArgs.SipType = SipType.ShowSignatureReadOnly
        End If

        RaiseEvent ShowSip(Me, sipArgs)
    End Sub

    Private Sub CancelEditSignatureElement()
        m_editingSignature = False

        RaiseEvent HideSip(Me)
    End Sub

    ''' <summary>
    ''' Only a read-only element whose text is truncated raises the bubble. The element name is the
    ''' last part of the dotted property path, for example "Customer.Address.City" gives "City".
    ''' </summary>
    Private Sub ShowContentOfElement(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal s As DataElement)

        If Not Me.Enabled OrElse s.IsEditable OrElse Not s.IsTextTruncated(FC.DataObject) Then Exit Sub

        ' Show the full text of a truncated element
        Dim pArg As New ShowTruncatedContentEventArgs
        Dim arrName As String() = Split(s.PropertyName, ".")
        pArg.ElementName = arrName(UBound(arrName))
        pArg.ElementContent = s.GetTextFromData(FC.DataObject)
        pArg.ElementLength = pArg.ElementContent.Length

        RaiseEvent ShowContentBubble(Me, pArg)

    End Sub

    ''' <summary>
    ''' Names of all bound properties are joined with trailing spaces, for example "City Zip ", and
    ''' the content is the element's combined display text.
    ''' </summary>
    Private Sub ShowContentOfElement(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal s As MultiDataElement)

        If Not Me.Enabled OrElse Not s.IsTextTruncated(FC.DataObject) Then Exit Sub

        ' Show the full text of a truncated element
        Dim SP As String = ""
        Dim pArg As New ShowTruncatedContentEventArgs
        For Each mde As ElementDataSource In s.ElementDataList
            Dim arrName As String() = Split(mde.PropertyName, ".")
            SP = SP & arrName(UBound(arrName)) & " "
        Next
        pArg.ElementName = SP
        pArg.ElementContent = s.GetTextFromData(FC.DataObject)
        pArg.ElementLength = pArg.ElementContent.Length

        RaiseEvent ShowContentBubble(Me, pArg)

    End Sub

    Private Sub OnEditStart(ByVal FC As FieldContainer, ByVal FieldIndex As Integer)
        ' Focusing the panel makes a visible editor lose focus, ending its edit through OnEditEnd
        ' before the new element is recorded.
        If Me.m_CurrentEditControl IsNot Nothing AndAlso Me.m_CurrentEditControl.Visible Then Me.Focus()
        m_CurrentEditDataElement = CType(FC.Template.Fields(FieldIndex), DataElement)
        m_CurrentEditFieldIndex = FieldIndex

        Dim easArgs As New EditStartingEventArgs(FC.DataSourceIndex, FieldIndex, m_CurrentEditDataElement)
        RaiseEvent EditStarting(Me, easArgs)

        If easArgs.Cancel = True Then
            m_CurrentEditDataElement = Nothing
            m_CurrentEditFieldIndex = -1
            Exit Sub
        End If

        Dim rOldValue As Object = m_CurrentEditDataElement.GetRawPropertyValue(FC.DataObject)


        ' Valid-value lists and enum or nullable-enum properties are not edited in the text box.
        Dim forceComboMask As Boolean = False
        If m_CurrentEditDataElement.ValidValueKey.Length > 0 Then
            forceComboMask = True
        End If
        If (Not m_CurrentEditDataElement.PropertyType Is Nothing) AndAlso m_CurrentEditDataElement.PropertyType.IsEnum Then
            forceComboMask = True
        End If
        If (Me.m_CurrentEditDataElement.TypeIsNullableGeneric AndAlso Me.m_CurrentEditDataElement.UnderlyingPropertyType.IsEnum) Then
            forceComboMask = True
        End If

        ' Perform display differently depending on edit mask
        If Not forceComboMask Then
            ' Build Edit TextBox
            InitializeEditTextBox()

            m_txtEdit.Multiline = True
            m_txtEdit.WordWrap = m_CurrentEditDataElement.WordWrap
            m_txtEdit.AcceptsReturn = m_CurrentEditDataElement.WordWrap
            m_txtEdit.AcceptsTab = False
            m_txtEdit.TabStop = False
            m_txtEdit.TabIndex = Me.TabIndex

            If m_txtEdit.WordWrap Then
                m_txtEdit.ScrollBars = ScrollBars.Vertical
            Else
                m_txtEdit.ScrollBars = ScrollBars.None
            End If


            ' Set alignment
            Select Case m_CurrentEditDataElement.ContentAlignment
                Case Alignment.TopLeft, Alignment.MidLeft, Alignment.BottomLeft
                    m_txtEdit.TextAlign = HorizontalAlignment.Left
                Case Alignment.TopCenter, Alignment.MidCenter, Alignment.BottomCenter
                    m_txtEdit.TextAlign = HorizontalAlignment.Center
                Case Alignment.TopRight, Alignment.MidRight, Alignment.BottomRight
                    m_txtEdit.TextAlign = HorizontalAlignment.Right
            End Select

            ' Set other options, do this to prevent exceptions from rt lib setting passwordchar and multiline
            ' to contradictory values.
            m_txtEdit.PasswordChar = m_CurrentEditDataElement.PasswordChar

            ' Chr(0) means no password character; a masked field has to be single-line.
            If m_txtEdit.PasswordChar <> Chr(0) Then
                m_txtEdit.Multiline = False
            End If
            m_txtEdit.Mask = m_CurrentEditDataElement.EditMask
            m_txtEdit.MaxLength = m_CurrentEditDataElement.EditMaxLength
            ' Elements with validation commit on every text change, so validation marks update
            ' while typing.
            m_txtEdit.AutoCommitOnTextChanged = m_CurrentEditDataElement.HasValidation
            m_txtEdit.ForceCommitOnEnterKey = m_CurrentEditDataElement.ForceCommitOnEnterKey

            ' Keep the raw value so we can compare it later
            m_txtEdit.Tag = m_CurrentEditDataElement.GetRawPropertyValue(FC.DataObject)

            ' Date and time masks show the formatted value and block typed input, while other
            ' masks show the raw text for editing.
            Select Case m_txtEdit.Mask
                Case EditMask.Dates, EditMask.Times, EditMask.DateTimes
                    m_txtEdit.Text = m_CurrentEditDataElement.GetTextFromData(FC.DataObject)
                    m_txtEdit.KillKeyboardInput = True
                Case Else
                    m_txtEdit.Text = m_CurrentEditDataElement.GetRawText(FC.DataObject)
                    m_txtEdit.KillKeyboardInput = False
            End Select

            ' Selecting everything lets the first keystroke replace the old value.
            m_txtEdit.SelectAll()

            ' Assign which control to use before we call show
            Me.m_CurrentEditControl = Me.m_txtEdit
        ElseIf m_CurrentEditDataElement.ValidValueKey.Length = 0 Then
            ' No inline editor exists for enum types, so nothing opens.
            m_CurrentEditDataElement = Nothing
            m_CurrentEditFieldIndex = -1
            Exit Sub
        End If


        ' Get handle on edit control
        With Me.m_CurrentEditControl
            ' Set the location
            .Bounds = New Rectangle(m_offsetX + FC.Bounds.X + m_CurrentEditDataElement.Bounds.X + 1, _
                                    m_offsetY + FC.Bounds.Y + m_CurrentEditDataElement.Bounds.Y + 1, _
                                    m_CurrentEditDataElement.Bounds.Width - 2, _
                                    m_CurrentEditDataElement.Bounds.Height - 2)

            ' Set the font
            .Font = m_CurrentEditDataElement.Font

            ' Show the Control
            .Visible = True
            .BringToFront()

            ' Set the focus
            .Focus()
        End With
    End Sub

    ''' <summary>
    ''' Reads the value from the editor, converts it to the property's type, and writes it only when
    ''' it differs or the element forces commits on Enter; EditCommitting listeners can still
    ''' cancel.
    ''' </summary>
    Private Sub OnEditCommitting()
        If Me.m_CurrentEditDataElement Is Nothing Then Exit Sub
        Dim uiValue As Object = Nothing

        If (m_CurrentEditControl IsNot m_cboEdit) Then
            ' A DateTime in Tag is committed from Tag rather than Text, and a logical null in it
            ' counts as no value for nullable properties.
            If m_txtEdit.Tag IsNot Nothing AndAlso (TypeOf (m_txtEdit.Tag) Is DateTime Or TypeOf (m_txtEdit.Tag) Is DateTime) Then
                If m_CurrentEditDataElement.TypeIsNullableGeneric AndAlso NullUtil.IsLogicalNull(m_txtEdit.Tag) Then
                    uiValue = Nothing
                Else
                    uiValue = m_txtEdit.Tag
                End If
            Else
                uiValue = m_txtEdit.Text
            End If
            ' Build a list of valid values
        ElseIf m_cboEdit.SelectedIndex >= 0 Then
            If m_CurrentEditDataElement.ValidValueKey.Length > 0 Then
                ' We can allow the user to select a null value in a nullable validvalue list if the dev supplies an optional validvaluerk string
                If (Not m_CurrentEditDataElement.ValidValueNullRK Is Nothing) Then
                    ' With a null entry configured, list position 0 is that entry, so later
                    ' positions shift by one: index 3 maps to valid value 2.
                    If m_cboEdit.SelectedIndex = 0 Then
                        uiValue = Nothing
                    Else
                        uiValue = ValidValueManager.GetValidValues(m_CurrentEditDataElement.ValidValueKey)(m_cboEdit.SelectedIndex - 1).ValueCode
                    End If
                Else
                    uiValue = ValidValueManager.GetValidValues(m_CurrentEditDataElement.ValidValueKey)(m_cboEdit.SelectedIndex).ValueCode
                End If
            Else
                uiValue = m_cboEdit.SelectedValue
            End If
        End If

        'Validating entries

        Dim newValue As Object = uiValue
        Dim oldValue As Object = m_CurrentEditDataElement.GetRawPropertyValue(m_dataSource)

        ' Structure for logic and readability
        If (Not m_CurrentEditDataElement.TypeIsNullableGeneric) Then

            ' Handle conversions to non-nullable enums and attributed valuetypes.
            If ((uiValue IsNot Nothing) AndAlso ((Not TypeOf uiValue Is String) OrElse ((CType(uiValue, String).Length) <> 0))) Then
                If (Not m_CurrentEditDataElement.PropertyType.IsEnum) Then
                    newValue = Convert.ChangeType(uiValue, m_CurrentEditDataElement.PropertyType, System.Globalization.CultureInfo.InvariantCulture)
                Else
                    newValue = [Enum].ToObject(m_CurrentEditDataElement.PropertyType, uiValue)
                End If
            Else
                'If its Not nullable, set the newValue to def(t) instead of a null value
                newValue = NullUtil.GetLogicalNull(m_CurrentEditDataElement.PropertyType)

                ' If we have an unbound nonvalue for a non-nullable enum
                If m_CurrentEditDataElement.PropertyType.IsEnum Then
                    newValue = System.Enum.ToObject(m_CurrentEditDataElement.PropertyType, newValue)
                End If
            End If
        Else
            ' If we have a value or typed string
            If (uiValue IsNot Nothing AndAlso ((Not TypeOf uiValue Is String) OrElse ((CType(uiValue, String).Length) <> 0))) Then
                If Me.m_CurrentEditDataElement.UnderlyingPropertyType.IsEnum Then
                    ' Handle conversion to nullable enums
                    newValue = [Enum].ToObject(Me.m_CurrentEditDataElement.UnderlyingPropertyType, uiValue)
                ElseIf (Me.m_CurrentEditDataElement.UnderlyingPropertyType IsNot uiValue.GetType) Then
                    newValue = Convert.ChangeType(uiValue, m_CurrentEditDataElement.UnderlyingPropertyType, System.Globalization.CultureInfo.InvariantCulture)
                End If
            Else
                ' We are a nullable type, so an empty value is stored as Nothing
                newValue = Nothing
            End If

        End If

        Dim changed As Boolean = False
        ' Enums are compared as Int32, other value types and strings with Equals; any other
        ' reference type never counts as changed here.
        If oldValue Is Nothing AndAlso newValue IsNot Nothing Then
            changed = True
        ElseIf newValue Is Nothing AndAlso oldValue IsNot Nothing Then
            changed = True
        ElseIf (oldValue IsNot Nothing AndAlso newValue IsNot Nothing) Then

            ' Compare enums by converting to int32
            If oldValue.GetType().IsEnum Then
                If CInt(oldValue).Equals(CInt(newValue)) = False Then
                    changed = True
                End If
            ElseIf oldValue.GetType().IsValueType Then
                If CType(oldValue, System.ValueType).Equals(newValue) = False Then
                    changed = True
                End If
            ElseIf TypeOf oldValue Is String Then
                If oldValue.Equals(newValue) = False Then
                    changed = True
                End If
            End If

        End If


        If Not changed AndAlso Not m_CurrentEditDataElement.ForceCommitOnEnterKey Then
            Return
        End If

        ' Commit changes
        ' Raise the a cancelable event
        Dim eceArgs As New EditCommittingEventArgs(0, m_CurrentEditFieldIndex, m_CurrentEditDataElement, oldValue, newValue)

        RaiseEvent EditCommitting(Me, eceArgs)

        If eceArgs.Cancel = True Then
            Return
        End If

        ' Set the value
        m_CurrentEditDataElement.SetPropertyValue(m_dataSource, newValue)

        Me.Invalidate()
        Me.Validate()

        'Post commit message

        RaiseEvent EditCommitted(Me, New EditCommittedEventArgs(0, m_CurrentEditFieldIndex, m_CurrentEditDataElement, oldValue, newValue))

    End Sub

#End Region

#Region "Edit Related Timer Handlers"

    ' EndEdit Handler
    Friend Sub OnEditEnd()
        ' Unlike HideEditControl, this really hides the editor and drops all edit state, so any
        ' later commit or reshow does nothing.
        If m_CurrentEditControl IsNot Nothing Then
            m_CurrentEditControl.Visible = False
        End If
        m_CurrentEditDataElement = Nothing
        m_CurrentEditFieldIndex = -1
        m_CurrentEditControl = Nothing
    End Sub

#End Region

#Region "Runtime Overridden Event Handlers"

    ''' <summary>
    ''' Clears the click flag and repaints so the selection is drawn without the focus highlight.
    ''' </summary>
    Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
        m_focusedFromClick = False
        Me.Invalidate()
        MyBase.OnLostFocus(e)
    End Sub

    ''' <summary>
    ''' The buffer is discarded because it matches the old size; the scroll range, containers and
    ''' indicator are rebuilt, then the selected field is brought back into view and the editor
    ''' repositioned.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)

        If Me.IsDisposed Then
            Exit Sub
        End If


        DisposeGraphicsBuffers()
        m_recBody = New Rectangle(0, 0, Me.Width, Me.Height)

        SetOffsetsMax()

        If m_offsetY < m_offsetYMAX Then
            m_offsetY = m_offsetYMAX
        End If

        ' Rebuild the containers
        BuildFieldContainers()

        ResetScrollPositionIndicator()
        ScrollToField(m_selectedDataFieldIndex)
        ReShowEditControl()

        Invalidate()
    End Sub

    ''' <summary>
    ''' Scales the template, its elements and the indicator by the same factor as the control, then
    ''' rebuilds so the scroll extents match the scaled fields.
    ''' </summary>
    Protected Overrides Sub ScaleControl(ByVal factor As System.Drawing.SizeF, ByVal specified As System.Windows.Forms.BoundsSpecified)
        MyBase.ScaleControl(factor, specified)

        Me.m_dataTemplate.Width = CInt((Me.m_dataTemplate.Width * factor.Width))
        Me.m_dataTemplate.Height = CInt((Me.m_dataTemplate.Height * factor.Height))
        Me.m_dataTemplate.Fields.ScaleElements()

        Me.m_scrollPositionIndicatorHeight = CInt((Me.m_scrollPositionIndicatorHeight * factor.Height))
        Me.m_scrollPositionIndicatorWidth = CInt((Me.m_scrollPositionIndicatorWidth * factor.Width))

        Me.BuildFieldContainers()

        Invalidate()

    End Sub


#End Region

#Region "Private Methods"

    ' Preconditioned helper methods

    Private Function IsContainerFullyVisible(ByVal FC As FieldContainer) As Boolean
        ' Checks only the vertical span against the body, shifted by the current vertical offset.
        Dim i As Boolean = False

        If (FC.Bounds.Y + m_offsetY) < Me.m_recBody.Y Then Return i
        If (FC.Bounds.Bottom + m_offsetY) > Me.m_recBody.Bottom Then Return i

        i = True
        Return i
    End Function

    ' Edit control

    Private Sub _EditControl_Commit(ByVal sender As Object, ByVal text As String)
        OnEditCommitting()
    End Sub

    Private Sub _EditControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
        OnEditEnd()
    End Sub

    ''' <summary>
    ''' Navigation keys pressed in the editor are forwarded to the panel's OnKeyUp with
    ''' m_AcceptKeyUp forced on, since their KeyDown went to the editor.
    ''' </summary>
    Private Sub _EditControl_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        Select Case e.KeyCode
            Case Keys.Tab, Keys.Left, Keys.Up, Keys.Right, Keys.Down
                If (Not (Me.Focused)) Then
                    Me.Focus()
                End If
                Me.m_AcceptKeyUp = True
                Me.OnKeyUp(e)
            Case Keys.Enter ' User hit an Enter key
                ' Select the next appropriate field
                SelectNextField()
        End Select
    End Sub

    ' -- txtEdit SIP events

    Private Sub m_txtEdit_ShowSIP(ByVal sender As Object, ByVal e As ShowSipEventArgs)
        ' Forwards the editor's SIP request with the editor as sender, adding the element's format
        ' string for date and time SIPs.
        If m_CurrentEditDataElement Is Nothing Then
            Return
        End If

        ' Use the element's format string for date and time input
        If (e.SipType = SipType.ShowDate _
            Or e.SipType = SipType.ShowTime _
            Or e.SipType = SipType.ShowDateTime) Then
            e.DateFormatString = m_CurrentEditDataElement.FormatString
        End If


        RaiseEvent ShowSip(sender, e)
    End Sub

    Private Sub m_txtEdit_HideSIP(ByVal sender As Object)
        RaiseEvent HideSip(Me)
    End Sub

#End Region

#Region "Timer Handlers for Display and Blink + ScrollArrows"


    Private Sub m_tmrBlink_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Invalidate()
    End Sub

    Private Sub m_tmrAutoRefresh_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Invalidate()
    End Sub

    Private Sub m_tmrReShowEditControl_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        m_tmrReShowEditControl.Enabled = False
        ReShowEditControl()
    End Sub

    ''' <summary>
    ''' The interval grows by 10 % a tick, and the step shrinks by 10 % while above 10 pixels (floor
    ''' 5), then by 1 a tick (floor 1): 60 becomes 54, then 49. The offsets move toward the targets
    ''' without overshooting.
    ''' </summary>
    Private Sub m_tmrInertialScroll_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Add a increment factor
        m_tmrInertialScroll.Interval += CInt(m_tmrInertialScroll.Interval * 0.1)

        ' Decrement the movement toward the target each cycle
        If m_InertialOffsetX <= 10 Then
            m_InertialOffsetX -= 1
            If m_InertialOffsetX < 1 Then
                m_InertialOffsetX = 1
            End If
        Else
            m_InertialOffsetX -= CInt(m_InertialOffsetX * 0.1)
            If m_InertialOffsetX < 5 Then
                m_InertialOffsetX = 5
            End If
        End If

        If m_InertialOffsetY <= 10 Then
            m_InertialOffsetY -= 1
            If m_InertialOffsetY < 1 Then
                m_InertialOffsetY = 1
            End If
        Else
            m_InertialOffsetY -= CInt(m_InertialOffsetY * 0.1)
            If m_InertialOffsetY < 5 Then
                m_InertialOffsetY = 5
            End If
        End If

        ' Move the offsets toward the inertial target
        If m_offsetX <> m_InertialTargetX Then

            If m_offsetX > m_InertialTargetX Then
                m_offsetX -= m_InertialOffsetX

                ' If we overshot our target then level off to equilibrium
                If m_offsetX < m_InertialTargetX Then
                    m_offsetX = m_InertialTargetX
                End If
            Else
                m_offsetX += m_InertialOffsetX

                ' If we overshot our target then level off to equilibrium
                If m_offsetX > m_InertialTargetX Then
                    m_offsetX = m_InertialTargetX
                End If
            End If

        End If

        If m_offsetY <> m_InertialTargetY Then
            If m_offsetY > m_InertialTargetY Then
                m_offsetY -= m_InertialOffsetY

                ' If we overshot our target then level off to equilibrium
                If m_offsetY < m_InertialTargetY Then
                    m_offsetY = m_InertialTargetY
                End If
            Else
                m_offsetY += m_InertialOffsetY

                ' If we overshot our target then level off to equilibrium
                If m_offsetY > m_InertialTargetY Then
                    m_offsetY = m_InertialTargetY
                End If
            End If
        End If

        ' The scroll ends at the target or when it has slowed down enough
        Dim isEndingScroll As Boolean = False

        If m_offsetX = m_InertialTargetX AndAlso m_offsetY = m_InertialTargetY Then
            isEndingScroll = True
        End If

        ' Starting at 10 ms, the interval passes 70 ms after about twenty ticks, so a long flick
        ' can stop short of its target.
        If m_tmrInertialScroll.Interval > 70 Then
            isEndingScroll = True
        End If

        If m_ScrollSoundFX Then
            NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_SCROLL)
        End If


        If isEndingScroll Then
            ' Turn off timer and draw the final position
            m_tmrInertialScroll.Enabled = False
            ' The final paint uses the scroll path and redraws the indicator and overlay; clearing
            ' the grab lets taps work again, and the editor returns if its field is fully visible.
            m_UseScrollOptimizedDrawing = True
            Me.Refresh()

            m_InScrollGrab = False
            ReShowEditControl()
            GC.Collect()

        Else

            m_drawArrows = False
            ' Draw on the Screen
            If m_offsetX = m_InertialTargetX Then m_UseScrollOptimizedDrawing = True

            Invalidate(Me.m_recBody)

        End If
    End Sub

    Private Sub m_tmrDrawArrowsWithMouseDown_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Stop the timer
        m_tmrDrawArrowsWithMouseDown.Enabled = False

        ' Same visibility rule as the indicator in OnPaint; the repaint reuses the buffer so only
        ' the overlay is redrawn after the drag pauses.
        If (m_offsetY < 0 Or m_offsetY > m_offsetYMAX) _
        Then

            m_skipBufferRedraw = True
            Invalidate(Me.m_recBody)

        End If
        GC.Collect()
    End Sub

#End Region

#Region "Lost/Gained runtime events"


    Private Sub UIPanel_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.LostFocus
        If m_editingSignature Then
            CancelEditSignatureElement()
        End If
    End Sub


#End Region

#Region "FieldFocusing Routines"

    ''' <summary>
    ''' A forced refresh always redraws the buffer, even when a skip was pending.
    ''' </summary>
    Public Overrides Sub Refresh()
        m_skipBufferRedraw = False
        MyBase.Refresh()
    End Sub

    ''' <summary>
    ''' When focus arrives through the tab order rather than a click, the direction of travel picks
    ''' the first or last available field, and without a direction the earlier selection is
    ''' restored. If nothing is available, focus moves on in the same direction.
    ''' </summary>
    Public Sub GotFocusEX(ByVal previousTabIndex As Integer, ByVal previousControlIsMovingNext As Boolean) _
        Implements IExtendedFocusControl.GotFocusEX

        If Not m_focusedFromClick Then

            Dim movingForward As Boolean = False
            Dim movingBackward As Boolean = False

            ' Find out in which direction the focus is moving through the tab order
            If (previousTabIndex < Me.TabIndex) Then
                If previousControlIsMovingNext Then
                    movingForward = True
                Else
                    movingBackward = True
                End If
            ElseIf (previousTabIndex > Me.TabIndex) Then
                If previousControlIsMovingNext Then
                    movingForward = True
                Else
                    movingBackward = True
                End If

            End If

            If movingForward Then

                Dim newFieldIdx As Integer = Me.m_dataContainer.GetFirstAvailableFieldIndex()

                If newFieldIdx <> -1 Then
                    OnFieldFocused(newFieldIdx)

                Else
                    Me.FocusNextControl()

                End If

            ElseIf movingBackward Then

                Dim newFieldIdx As Integer = Me.m_dataContainer.GetLastAvailableFieldIndex()

                If newFieldIdx <> -1 Then
                    OnFieldFocused(newFieldIdx)

                Else
                    Me.FocusPrevControl()

                End If

            Else
                If m_selectedDataFieldIndex >= 0 Then
                    OnFieldFocused(Me.m_selectedDataFieldIndex)

                Else
                    Me.FocusNextControl()
                End If

            End If

        End If

        ' The click flag only lasts for one focus change, so later keyboard focusing does not open
        ' pickers.
        m_focusedFromClick = False
        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Moves forward through tab stops, including nested controls, and wraps at the end.
    ''' </summary>
    Private Sub FocusNextControl()

        m_isMovingNextFocus = True
        Me.TopLevelControl.SelectNextControl(Me, True, True, True, True)

    End Sub

    Private Sub FocusPrevControl()

        m_isMovingNextFocus = False
        Me.TopLevelControl.SelectNextControl(Me, False, True, True, True)
    End Sub

#End Region

    ''' <summary>
    ''' Suspends data updates so the container is rebuilt once in ResumeDataUpdates after every
    ''' setting is in place. Fields are sorted by tab index, so Next and Prev field order follows
    ''' it.
    ''' </summary>
    Friend Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cUIPanel)

        Me.SuspendDataUpdates()
        Me.SuspendLayout()

        MyBase.ApplyConfig(config)

        'apply elements
        Me.m_dataTemplate.ApplyConfig(config.DataArea, config.Width)
        Me.m_dataTemplate.Fields.SortByTabIndex()

        If Not config.DataArea.UIElementList Is Nothing Then
            For Each el As Norlanor.Forms.Config.cUIElementBase In config.DataArea.UIElementList
                ' One blink timer serves all blinking icons; it is created for the first one
                ' found, with an interval of 1000 ms when the configured value is not positive,
                ' which is also written back to the config.
                If TypeOf el Is Norlanor.Forms.Config.cIconElement AndAlso CType(el, Norlanor.Forms.Config.cIconElement).Blink Then
                    If Me.m_tmrBlink Is Nothing Then
                        Me.m_tmrBlink = New System.Windows.Forms.Timer
                        If config.BlinkInterval <= 0 Then config.BlinkInterval = 1000
                        Me.m_tmrBlink.Interval = config.BlinkInterval
                        AddHandler m_tmrBlink.Tick, AddressOf m_tmrBlink_Tick
                        Me.m_tmrBlink.Enabled = True
                    End If
                    Exit For
                End If
            Next
        End If

        With Me.m_dataTemplate
            .Width = config.Width
            .Height = config.Height
        End With

        ' Panel
        Me.AutoRefreshInterval = config.AutoRefreshInterval
        Me.ShowPagingArrows = config.ShowPagingArrows
        Me.DataSourcePropertyName = config.DataSourcePropertyName


        Me.ResumeLayout()

        Me.ResumeDataUpdates()

    End Sub

#Region " Class-level with Events Declarations "

#Region " Events "

    Public Delegate Sub FieldClickedEventHandler(ByVal sender As Object, ByVal e As FieldClickedEventArgs)
    Public Delegate Sub EditCommittingEventHandler(ByVal sender As Object, ByVal e As EditCommittingEventArgs)
    Public Delegate Sub EditCommittedEventHandler(ByVal sender As Object, ByVal e As EditCommittedEventArgs)
    Public Delegate Sub EditStartingEventHandler(ByVal sender As Object, ByVal e As EditStartingEventArgs)

#End Region

#End Region

End Class
