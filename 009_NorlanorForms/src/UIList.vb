' Implements a scrollable, owner-drawn list control that turns a bound IList into a flat list of
' FieldContainer rows built from five templates and paints them into an off-screen bitmap. Data
' flows from DataSource through OnDataChanged, which filters the items and sorts them into
' DataGroups, then through BuildFieldContainers, which lays out header, group, row and footer
' containers with cumulative Top values. OnPaint then draws the visible slice at the current
' negative scroll offset. Selection lives in several shared indexes (container, data source item,
' body container, and one field index per area type) that the keyboard, mouse and Focus methods
' update together. Drags and an inertial timer change m_offsetY, while one reused UIEditingTextBox
' is placed over the focused element for inline editing and written back through OnEditCommitting.
Imports Norlanor
Imports Norlanor.Util.PropertyUtil

'''<summary>
''' A self-contained, data bound list control. It draws header, group header, data row,
''' group footer and footer areas from templates, and handles scrolling, editing,
''' seeking, filtering and validation of the bound items.
'''</summary>
Public Class UIList
	Inherits UIControlBase
	Implements IDataBoundControl, IAutoSipEnabled, IValidatableControl, IExtendedFocusControl, IShowTruncatedContent

	'For editing the text of UITextBox: Will be instantiated at runtime and are never visible
	Private m_txtEdit As Norlanor.Forms.UIEditingTextBox
	''' <summary>
	''' Restarted on each drag step. Its tick fires after 450 ms without movement and repaints with
	''' the paging arrows, which are suppressed while dragging.
	''' </summary>
	Private m_tmrDrawArrowsWithMouseDown As Timer
	''' <summary>
	''' Also restarted on each drag step. After 400 ms idle it moves the editor back over its
	''' element, because HideEditControl pushes it off-screen during scrolling.
	''' </summary>
	Private m_tmrReShowEditControl As Timer
	''' <summary>
	''' Drives inertial and animated scrolling. Each tick moves m_offsetX and m_offsetY toward the
	''' inertial targets with a shrinking step and a growing interval.
	''' </summary>
	Private m_tmrInertialScroll As Timer

	Private m_dataSourcePropertyName As String

	''' <summary>
	''' The bound list. When it implements IBindingList, its ListChanged event is hooked to
	''' DataSourceChanged; the handler is moved whenever DataSource is replaced and removed in
	''' Dispose.
	''' </summary>
	Private m_dataSource As IList
	Private m_filters As ConditionCollection
	''' <summary>
	''' Number of data source items that passed the filters on the last rebuild, counted across all
	''' groups including collapsed ones. FilteredCountChanged fires only when this differs from the
	''' previous rebuild.
	''' </summary>
	Private m_filteredCount As Integer
	''' <summary>
	''' Groups in first-seen order. Each holds the data source indexes of its items and its expanded
	''' state, which lasts only until the next OnDataChanged clears the list.
	''' </summary>
	Private m_dataGroups As List(Of DataGroup)
	Private m_groupingPropertyName As String
	Private m_groupingFormatString As String
	Private m_groupingFormatStringRK As String
	Private m_suspendDataUpdates As Boolean
	''' <summary>
	''' Flat, ordered list of everything that is drawn: the optional header at index 0, then each
	''' group's header, rows and footer, then the optional footer last. Every container index held
	''' in the selection fields points into this list and becomes stale after a rebuild.
	''' </summary>
	Private m_fieldContainers As List(Of FieldContainer)
	''' <summary>
	''' -1 when the area is not shown; otherwise 0 for the header and the last list index for the
	''' footer.
	''' </summary>
	Private m_headerContainerIndex As Integer
	Private m_footerContainerIndex As Integer
	''' <summary>
	''' Range of body containers (group headers, rows and group footers). Both are -1 when there is
	''' no data, so every loop over body containers checks them first.
	''' </summary>
	Private m_firstScrollableContainerIndex As Integer
	Private m_lastScrollableContainerIndex As Integer
	''' <summary>
	''' Index of the container that holds keyboard focus, which may be the header or footer.
	''' m_CurrentBodyContainerIndex instead remembers the body container to return to when tabbing
	''' out of those areas.
	''' </summary>
	Private m_selectedContainerIndex As Integer
	Private m_selectedDataSourceIndex As Integer
	Private m_CurrentBodyContainerIndex As Integer
	''' <summary>
	''' Each area type keeps its own focused field index, so moving between header, body and footer
	''' restores the field last used there. CurrentFieldIndex picks the one that matches the focused
	''' container.
	''' </summary>
	Private m_selectedHeaderFieldIndex As Integer
	Private m_selectedGroupHeaderFieldIndex As Integer
	Private m_selectedDataFieldIndex As Integer
	Private m_selectedGroupFooterFieldIndex As Integer
	Private m_selectedFooterFieldIndex As Integer
	''' <summary>
	''' True only for the first rebuild after DataSource or ListStyle is set with
	''' GroupStartCollapsed. OnDataChanged clears it, so later rebuilds (filter changes, resumes)
	''' create expanded groups.
	''' </summary>
	Private m_CreateGroupsContracted As Boolean
	Private m_headerTemplate As FieldContainerTemplate
	Private m_groupHeaderTemplate As FieldContainerTemplate
	Private m_dataTemplate As FieldContainerTemplate
	Private m_groupFooterTemplate As FieldContainerTemplate
	Private m_footerTemplate As FieldContainerTemplate
	Private m_styleFlags As ListStyle

	''' <summary>
	''' Off-screen bitmap holding the whole control image. OnPaint creates it lazily at the
	''' control's size, and OnResize releases it through DisposeGraphicsBuffers so it is recreated
	''' at the new size.
	''' </summary>
	Private m_bmpBuffer As Bitmap
	Private m_gxBuffer As Graphics
	Private m_bmpArrow As Bitmap
	Private m_gxArrow As Graphics
	Private m_bmpScrollPositionIndicator As Bitmap
	Private m_gxScrollPositionIndicator As Graphics
	Private m_scrollBodyBrush As SolidBrush
	Private m_scrollBorderBrush As SolidBrush
	''' <summary>
	''' Scrollable body area in control coordinates: the full client rectangle minus the header
	''' height at the top and the footer height at the bottom, computed in OnResize.
	''' </summary>
	Private m_recBody As Rectangle
	Private m_offsetX As Integer
	''' <summary>
	''' Vertical scroll offset. It is zero at the top, grows more negative as content moves up, and
	''' is kept within m_offsetYMAX..0. A body container at content Y appears at Y + m_offsetY on
	''' screen.
	''' </summary>
	Private m_offsetY As Integer
	Private m_offsetYLastDrawn As Integer
	''' <summary>
	''' Cached first and last body containers found visible by the last draw. DrawBuffer starts its
	''' search from one of them and resets it, and scrolling by code sets both to -1 so the search
	''' starts from an end of the list.
	''' </summary>
	Private m_TopVisibleBodyRegionIndex As Integer
	Private m_BottomVisibleBodyRegionIndex As Integer
	Private m_IsScrollingUpward As Boolean
	''' <summary>
	''' Most negative allowed m_offsetY, computed in SetOffsetsMax. Zero means the body fits, so no
	''' scroll indicator is drawn.
	''' </summary>
	Private m_offsetYMAX As Integer
	Private m_offsetXMAX As Integer
	Private m_UseScrollOptimizedDrawing As Boolean
	Private m_drawArrows As Boolean
	''' <summary>
	''' When True, the next OnPaint repaints only the containers in m_RefreshContainerIndexes over
	''' the existing buffer instead of redrawing everything. OnPaint resets it to False afterwards.
	''' </summary>
	Private m_skipBufferRedraw As Boolean
	Private m_recArrowUp As Rectangle
	Private m_recArrowDown As Rectangle
	Private m_ShowingArrowUp As Boolean
	Private m_ShowingArrowDown As Boolean
	''' <summary>
	''' Containers to repaint in a partial redraw. SetSelectedContainerIndex fills it, and the end
	''' of each OnPaint clears it.
	''' </summary>
	Private m_RefreshContainerIndexes As List(Of Integer)
	Private m_ScrollArrowsCentered As Boolean
	Private m_scrollPositionIndicatorHeight As Integer
	Private m_scrollPositionIndicatorWidth As Integer
	Private m_penControlBorder As Pen

	''' <summary>
	''' Set when focus comes from a click or from code. It stops GotFocusEX from repositioning to
	''' the first or last field and allows the valid-value dialog to open. It is cleared on losing
	''' focus and at the end of GotFocusEX.
	''' </summary>
	Private m_focusedFromClick As Boolean
	''' <summary>
	''' True only between a mouse down on this control and the following mouse up, so moves and ups
	''' that started elsewhere are ignored.
	''' </summary>
	Private m_AcceptMouseUp As Boolean
	Private m_LastY As Integer
	Private m_LastX As Integer
	Private m_LastXatMove As Integer
	Private m_LastYatMove As Integer
	''' <summary>
	''' TickCount of the last move larger than m_InertialThreshhold, or of the mouse down. A mouse
	''' up within 400 ms of it can start an inertial fling.
	''' </summary>
	Private m_LastSignificantMouseMoveTicks As Integer
	Private m_isDragScrolling As Boolean
	Private m_InertialTargetX As Integer
	Private m_InertialTargetY As Integer
	Private m_InertialThreshhold As Integer
	Private m_InertialOffsetX As Integer
	Private m_InertialOffsetY As Integer
	''' <summary>
	''' True while an inertial scroll runs and for the tap that stopped it, so that tap's mouse up
	''' neither pages nor selects.
	''' </summary>
	Private m_InScrollGrab As Boolean
	Private m_SinglePageScroll As Boolean
	Private m_BodyMaxBottom As Integer
	Private m_BodyMaxRight As Integer
	Private m_ScrollSoundFX As Boolean
	Private m_currentButtonElement As ButtonElement
	Private m_CurrentEditControl As System.Windows.Forms.Control
	Private m_CurrentEditSeekElement As ListSeekElement
	Private m_CurrentEditFilterElement As ListFilterElement
	Private m_CurrentEditDataElement As DataElement
	Private m_CurrentEditContainer As FieldContainer
	Private m_CurrentEditFieldIndex As Integer
	Private m_isValid As Boolean
	Private m_validationResults As ValidationResultCollection
	Private m_isMovingNextFocus As Boolean
	''' <summary>
	''' Data source index waiting to be applied after the first paint creates the buffer.
	''' Integer.MinValue or -1 means nothing is pending.
	''' </summary>
	Private m_tempSetSelectedDataSourceIndex As Integer = Integer.MinValue
	''' <summary>
	''' Selection saved across a rebuild by OnDataChanged and restored through the
	''' SelectedDataSourceIndex setter.
	''' </summary>
	Private m_prevSelectedDataSourceIndex As Integer = Integer.MinValue
	Private m_FirstFocusFlag As Boolean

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
		Set(ByVal value As String)
			m_dataSourcePropertyName = value
		End Set
	End Property

	Public Property PagingArrowsCentered() As Boolean
		Get
			Return m_ScrollArrowsCentered
		End Get
		Set(ByVal value As Boolean)
			m_ScrollArrowsCentered = value
		End Set
	End Property

	Public ReadOnly Property HeaderTemplate() As FieldContainerTemplate
		Get
			Return m_headerTemplate
		End Get
	End Property

	Public ReadOnly Property GroupHeaderTemplate() As FieldContainerTemplate
		Get
			Return m_groupHeaderTemplate
		End Get
	End Property

	Public ReadOnly Property DataTemplate() As FieldContainerTemplate
		Get
			Return m_dataTemplate
		End Get
	End Property

	Public ReadOnly Property GroupFooterTemplate() As FieldContainerTemplate
		Get
			Return m_groupFooterTemplate
		End Get
	End Property

	Public ReadOnly Property FooterTemplate() As FieldContainerTemplate
		Get
			Return m_footerTemplate
		End Get
	End Property

	Public ReadOnly Property FilteredCount() As Integer
		Get
			Return m_filteredCount
		End Get
	End Property

	Public Property SelectedDataSourceIndex() As Integer
		Get
			Return m_selectedDataSourceIndex
		End Get
		Set(ByVal value As Integer)
			' Setting the current value does nothing, so no event is raised and no scroll happens.
			If value = m_selectedDataSourceIndex Then Return

			Dim fieldIndex As Integer
			Dim changed As Boolean = False

			' Any negative value clears the selection and raises the change event, without
			' scrolling or repainting.
			If value < 0 Then
				m_selectedDataSourceIndex = -1
				m_CurrentBodyContainerIndex = -1
				changed = True
			Else
				' Before the first paint there is no buffer, so a positive index is parked and
				' applied at the end of OnPaint. Index 0 is not deferred and is processed
				' immediately.
				If Me.m_bmpBuffer Is Nothing AndAlso value > 0 Then
					Me.m_tempSetSelectedDataSourceIndex = value
					Return
				End If

				' Out-of-range indexes are ignored silently. So are items with no row container
				' (filtered out or in a collapsed group), checked just below.
				If (m_dataSource Is Nothing) OrElse (value >= m_dataSource.Count) Then
					Return
				End If

				' Maps the item to its DataRow container. For example, with a header and one group
				' header, item 0 is container 2.
				fieldIndex = FindContainerIndexByDataSourceIndex(value)
				If fieldIndex < 0 Then Return
				m_selectedDataSourceIndex = value
				' Also stored here, so the paint that follows this selection runs one more full
				' repaint from OnPaint.
				Me.m_tempSetSelectedDataSourceIndex = value
				SetSelectedContainerIndex(fieldIndex)
				m_CurrentBodyContainerIndex = fieldIndex
				changed = True
				ScrollContainerToVisibleArea(m_selectedContainerIndex, False)
				Invalidate()
			End If

			If changed Then
				RaiseEvent SelectedDataSourceIndexChanged(Me, New System.EventArgs)
			End If
		End Set
	End Property

	Public ReadOnly Property SelectedDataObject() As Object
		Get
			Dim o As Object = Nothing
			' Returns Nothing for a missing data source or an out-of-range selection instead of
			' throwing.
			If (m_dataSource Is Nothing) OrElse (m_selectedDataSourceIndex < 0) OrElse _
				(m_selectedDataSourceIndex >= m_dataSource.Count) Then Return o

			Return m_dataSource.Item(m_selectedDataSourceIndex)
		End Get
	End Property

	Public Property DataSource() As IList
		Get
			Return m_dataSource
		End Get
		Set(ByVal value As IList)
			' Detaches from the old list before replacing it, so the old list's ListChanged no
			' longer rebuilds this control.
			If m_dataSource IsNot Nothing AndAlso TypeOf (m_dataSource) Is System.ComponentModel.IBindingList Then
				RemoveHandler CType(m_dataSource, System.ComponentModel.IBindingList).ListChanged, AddressOf DataSourceChanged
			End If
			m_dataSource = value
			' Re-arms collapsed creation so the first rebuild for the new list honours
			' GroupStartCollapsed.
			m_CreateGroupsContracted = ((m_styleFlags And Norlanor.Forms.ListStyle.GroupStartCollapsed) = Norlanor.Forms.ListStyle.GroupStartCollapsed)

			If TypeOf (m_dataSource) Is System.ComponentModel.IBindingList Then
				AddHandler CType(m_dataSource, System.ComponentModel.IBindingList).ListChanged, AddressOf DataSourceChanged
			End If

			' Rebuilds groups and containers unless SuspendDataUpdates is in effect.
			OnDataChanged()
		End Set
	End Property

	Public ReadOnly Property Filters() As ConditionCollection
		Get
			Return m_filters
		End Get
	End Property

	Public Property GroupingPropertyName() As String
		Get
			Return m_groupingPropertyName
		End Get
		Set(ByVal value As String)
			m_groupingPropertyName = value
			OnDataChanged()
		End Set
	End Property

	Public Property GroupingFormatStringRK() As String
		Get
			Return m_groupingFormatStringRK
		End Get
		Set(ByVal value As String)
			m_groupingFormatStringRK = value
			' The key is resolved through CultureManager here. OnDataChanged then passes the
			' resolved string to Format for each group value.
			m_groupingFormatString = CultureManager.GetString(m_groupingFormatStringRK)
			OnDataChanged()
		End Set
	End Property

	Public Property ListStyle() As ListStyle
		Get
			Return m_styleFlags
		End Get
		Set(ByVal value As ListStyle)
			m_styleFlags = value
			m_CreateGroupsContracted = ((m_styleFlags And Norlanor.Forms.ListStyle.GroupStartCollapsed) = Norlanor.Forms.ListStyle.GroupStartCollapsed)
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
			' Created on first access, so callers never see Nothing.
			If m_validationResults Is Nothing Then m_validationResults = New ValidationResultCollection
			Return m_validationResults
		End Get
	End Property

	Private ReadOnly Property CurrentFieldContainer() As FieldContainer
		Get
			If m_selectedContainerIndex < 0 Then Return Nothing
			Return m_fieldContainers(m_selectedContainerIndex)
		End Get
	End Property

	Private Property CurrentFieldIndex() As Integer
		Get
			' Returns -1 when no container is focused; otherwise the stored field index for that
			' container's area type.
			Dim fieldIndex As Integer = -1
			Dim fc As FieldContainer = CurrentFieldContainer
			If fc Is Nothing Then Return fieldIndex

			Select Case fc.Template.AreaType
				Case AreaType.Header
					fieldIndex = m_selectedHeaderFieldIndex
				Case AreaType.GroupHeader
					fieldIndex = m_selectedGroupHeaderFieldIndex
				Case AreaType.DataRow
					fieldIndex = m_selectedDataFieldIndex
				Case AreaType.GroupFooter
					fieldIndex = m_selectedGroupFooterFieldIndex
				Case AreaType.Footer
					fieldIndex = m_selectedFooterFieldIndex
			End Select

			Return fieldIndex
		End Get
		Set(ByVal value As Integer)
			Dim fc As FieldContainer = CurrentFieldContainer
			If fc Is Nothing Then Return

			Select Case fc.Template.AreaType
				Case AreaType.Header
					m_selectedHeaderFieldIndex = value
				Case AreaType.GroupHeader
					' Collapsible group headers keep no focused field, because a click on them
					' toggles the group instead (see OnFieldClicked).
					If (m_styleFlags And ListStyle.GroupCanCollapse) = ListStyle.GroupCanCollapse Then
						m_selectedGroupHeaderFieldIndex = -1
					Else
						m_selectedGroupHeaderFieldIndex = value
					End If
				Case AreaType.DataRow
					' Without SelectElements a data row is selected as a whole, so its field index
					' is forced to -1.
					If (m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Then
						m_selectedDataFieldIndex = value
					Else
						m_selectedDataFieldIndex = -1
					End If
				Case AreaType.GroupFooter
					m_selectedGroupFooterFieldIndex = value
				Case AreaType.Footer
					m_selectedFooterFieldIndex = value
			End Select
		End Set
	End Property

#Region " Events....and Event Declarations "
	Public Event SelectedDataSourceIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
	Public Event RowClicked(ByVal sender As Object, ByVal e As RowClickedEventArgs)
	Public Event FieldClicked(ByVal sender As Object, ByVal e As FieldClickedEventArgs)
	Public Event EditCommitting(ByVal sender As Object, ByVal e As EditCommittingEventArgs)
	Public Event EditStarting(ByVal sender As Object, ByVal e As EditStartingEventArgs)
	Public Event EditCommitted(ByVal sender As Object, ByVal e As EditCommittedEventArgs)
	Public Event HideSip As HideSipEventHandler Implements IAutoSipEnabled.HideSip
	Public Event ShowSip As ShowSipEventHandler Implements IAutoSipEnabled.ShowSip
	Public Event ValidationStateChanged As ValidationStateChangedEventHandler Implements IValidatableControl.ValidationStateChanged
	Public Event FilteredCountChanged(ByVal sender As Object, ByVal filteredCount As Integer)
	Public Event SeekFailed(ByVal sender As Object, ByVal seekCondition As Condition)
	Public Event ShowContentBubble As ShowContentBubbleEventHandler Implements IShowTruncatedContent.ShowContentBubble
	Private Delegate Sub DataSourceChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)

#End Region

	Public Sub New()

		'Used to jump to a different DataIndex on OnPaint after building the group headers
		Me.m_tempSetSelectedDataSourceIndex = Integer.MinValue
		Me.m_prevSelectedDataSourceIndex = Integer.MinValue
		Me.m_tempSetSelectedDataSourceIndex = Integer.MinValue

		m_penControlBorder = New Pen(Color.Black)
		m_dataGroups = New List(Of DataGroup)
		m_filters = New ConditionCollection
		AddHandler m_filters.ConditionsChanged, AddressOf m_filters_ConditionsChanged
		m_headerTemplate = New FieldContainerTemplate(AreaType.Header)
		m_groupHeaderTemplate = New FieldContainerTemplate(AreaType.GroupHeader)
		m_dataTemplate = New FieldContainerTemplate(AreaType.DataRow)
		m_groupFooterTemplate = New FieldContainerTemplate(AreaType.GroupFooter)
		m_footerTemplate = New FieldContainerTemplate(AreaType.Footer)
		m_fieldContainers = New List(Of Norlanor.Forms.FieldContainer)
		' Selection and layout indexes start at -1, meaning nothing is selected and there is no
		' header or footer container, until OnDataChanged builds containers.
		m_selectedDataSourceIndex = -1
		m_CurrentBodyContainerIndex = -1
		m_selectedContainerIndex = -1
		m_TopVisibleBodyRegionIndex = -1
		m_BottomVisibleBodyRegionIndex = -1
		m_firstScrollableContainerIndex = -1
		m_lastScrollableContainerIndex = -1
		m_selectedDataFieldIndex = -1
		m_selectedHeaderFieldIndex = -1
		m_selectedFooterFieldIndex = -1
		m_selectedGroupHeaderFieldIndex = -1
		m_selectedGroupFooterFieldIndex = -1
		m_headerContainerIndex = -1
		m_footerContainerIndex = -1
		m_drawArrows = True
		m_tmrDrawArrowsWithMouseDown = New Timer
		m_tmrDrawArrowsWithMouseDown.Interval = 450
		AddHandler m_tmrDrawArrowsWithMouseDown.Tick, AddressOf m_tmrDrawArrowsWithMouseDown_Tick
		m_tmrReShowEditControl = New Timer
		m_tmrReShowEditControl.Interval = 400
		AddHandler m_tmrReShowEditControl.Tick, AddressOf m_tmrReShowEditControl_Tick
		m_tmrInertialScroll = New Timer
		AddHandler m_tmrInertialScroll.Tick, AddressOf m_tmrInertialScroll_Tick
		' A movement larger than this scaled 20-pixel threshold counts as significant for flicks
		' and decides which axes keep rolling on release.
		m_InertialThreshhold = NorlanorDraw.ScaleCoordinate(20)
		m_isValid = True
		m_RefreshContainerIndexes = New List(Of Integer)
		m_ScrollArrowsCentered = True
		' Default indicator size before scaling. ResetScrollPositionIndicator recomputes the
		' height from the content length.
		m_scrollPositionIndicatorHeight = 30
		m_scrollPositionIndicatorWidth = 9
	End Sub

	Protected Overrides Sub Finalize()
		' Finalization goes through Dispose(False), which skips the managed teardown block and
		' only runs the base dispose.
		Try
			Me.Dispose(False)
		Catch ex As System.Exception
			Throw New System.Exception("Error in UIList.Finalize - See Inner Exception for details.", ex)
		End Try
	End Sub

	Friend Sub ApplyConfig(ByVal config As Norlanor.Forms.Config.cUIList)
		' Suspends rebuilding while style, grouping and templates change; ResumeDataUpdates then
		' runs a single OnDataChanged at the end. m_styleFlags and m_groupingPropertyName are
		' assigned through the fields, which avoids one rebuild per property.
		SuspendDataUpdates()
		MyBase.SuspendLayout()

		With Me
			If Not String.IsNullOrEmpty(config.DataSourcePropertyName) Then
				.DataSourcePropertyName = config.DataSourcePropertyName
			End If
			.m_styleFlags = CType(config.Style, Norlanor.Forms.ListStyle)

			If Not String.IsNullOrEmpty(config.GroupPropertyName) Then .m_groupingPropertyName = config.GroupPropertyName
			If Not String.IsNullOrEmpty(config.GroupPropertyFormatStringRK) Then .GroupingFormatStringRK = config.GroupPropertyFormatStringRK

			If Not String.IsNullOrEmpty(config.State) Then .State = config.State
			.StateCausesValidation = config.StateCausesValidation

			m_headerTemplate.ApplyConfig(config.HeaderArea, config.Width)
			' Sorting each template's fields by tab index makes field index order follow tab
			' order, so stepping by field index walks the fields in that order.
			m_headerTemplate.Fields.SortByTabIndex()
			m_groupHeaderTemplate.ApplyConfig(config.GroupHeaderArea, config.Width)
			m_groupHeaderTemplate.Fields.SortByTabIndex()
			m_dataTemplate.ApplyConfig(config.DataArea, config.Width)
			m_dataTemplate.Fields.SortByTabIndex()
			m_groupFooterTemplate.ApplyConfig(config.GroupFooterArea, config.Width)
			m_groupFooterTemplate.Fields.SortByTabIndex()
			m_footerTemplate.ApplyConfig(config.FooterArea, config.Width)
			m_footerTemplate.Fields.SortByTabIndex()
		End With
		MyBase.ApplyConfig(config)

		MyBase.ResumeLayout()
		ResumeDataUpdates()
	End Sub

	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			' Managed teardown: stops the timers, unhooks every handler this control added,
			' disposes templates and graphics, and drops references.
			If disposing Then
				'Safely kill the list timers
				If Not m_tmrDrawArrowsWithMouseDown Is Nothing Then
					m_tmrDrawArrowsWithMouseDown.Enabled = False
					RemoveHandler m_tmrDrawArrowsWithMouseDown.Tick, AddressOf m_tmrDrawArrowsWithMouseDown_Tick
					m_tmrDrawArrowsWithMouseDown.Dispose()
					m_tmrDrawArrowsWithMouseDown = Nothing
				End If
				If Not m_tmrReShowEditControl Is Nothing Then
					m_tmrReShowEditControl.Enabled = False
					RemoveHandler m_tmrReShowEditControl.Tick, AddressOf m_tmrReShowEditControl_Tick
					m_tmrReShowEditControl.Dispose()
					m_tmrReShowEditControl = Nothing
				End If
				If Not m_tmrInertialScroll Is Nothing Then
					m_tmrInertialScroll.Enabled = False
					RemoveHandler m_tmrInertialScroll.Tick, AddressOf m_tmrInertialScroll_Tick
					m_tmrInertialScroll.Dispose()
					m_tmrInertialScroll = Nothing
				End If

				If m_txtEdit IsNot Nothing Then
					RemoveHandler m_txtEdit.KeyUp, AddressOf _EditControl_KeyUp
					RemoveHandler m_txtEdit.LostFocus, AddressOf _EditControl_LostFocus
					RemoveHandler m_txtEdit.ShowSIP, AddressOf m_txtEdit_ShowSIP
					RemoveHandler m_txtEdit.HideSIP, AddressOf m_txtEdit_HideSIP
					RemoveHandler m_txtEdit.Commit, AddressOf _EditControl_Commit
				End If

				If Not m_filters Is Nothing Then RemoveHandler m_filters.ConditionsChanged, AddressOf m_filters_ConditionsChanged

				If m_headerTemplate IsNot Nothing Then m_headerTemplate.Dispose()
				m_headerTemplate = Nothing
				If m_groupHeaderTemplate IsNot Nothing Then m_groupHeaderTemplate.Dispose()
				m_groupHeaderTemplate = Nothing
				If m_dataTemplate IsNot Nothing Then m_dataTemplate.Dispose()
				m_dataTemplate = Nothing
				If m_groupFooterTemplate IsNot Nothing Then m_groupFooterTemplate.Dispose()
				m_groupFooterTemplate = Nothing
				If m_footerTemplate IsNot Nothing Then m_footerTemplate.Dispose()
				m_footerTemplate = Nothing

				If Not m_dataSource Is Nothing AndAlso TypeOf (m_dataSource) Is System.ComponentModel.IBindingList Then RemoveHandler CType(m_dataSource, System.ComponentModel.IBindingList).ListChanged, AddressOf DataSourceChanged
				m_dataSource = Nothing

				If Not m_fieldContainers Is Nothing Then m_fieldContainers.Clear()
				m_fieldContainers = Nothing
				If Not m_dataGroups Is Nothing Then m_dataGroups.Clear()
				m_dataGroups = Nothing
				If Not m_filters Is Nothing Then m_filters.Clear()
				m_filters = Nothing

				DisposeGraphicsBuffers()

				If Not m_penControlBorder Is Nothing Then
					m_penControlBorder.Dispose()
					m_penControlBorder = Nothing
				End If
			End If
		Catch ex As System.Exception
			If disposing Then Throw New System.Exception("Error in UIList.Dispose - See Inner Exception for details.", ex)
			Throw ex
		Finally
			' The base Dispose runs in every case, and finalization is suppressed after an
			' explicit dispose.
			MyBase.Dispose(disposing)
			If disposing Then GC.SuppressFinalize(Me)
		End Try
	End Sub

	Private Sub DataSourceChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ListChangedEventArgs)
		If IsDisposed Then Exit Sub
		' ListChanged may arrive on another thread, so the handler re-queues itself onto the UI
		' thread with BeginInvoke. If the control was disposed in the meantime, BeginInvoke throws
		' ObjectDisposedException, which is ignored.
		If InvokeRequired Then
			' Use a "safe-invoke" so that a control disposed in the meantime doesn't throw
			Try
				BeginInvoke(New Norlanor.Forms.UIList.DataSourceChangedHandler(AddressOf Me.DataSourceChanged), sender, e)
			Catch ex As System.ObjectDisposedException
				'supress the exception
			End Try
		Else

			' An added item without grouping only triggers a full repaint of the existing
			' containers. Any other change, or any change while a grouping property is set,
			' rebuilds groups and containers.
			If Not (e.ListChangedType = System.ComponentModel.ListChangedType.ItemAdded AndAlso String.IsNullOrEmpty(m_groupingPropertyName)) Then
				OnDataChanged()
			Else
				m_skipBufferRedraw = False
				Invalidate()
			End If
		End If
	End Sub

	Private Sub SetSelectedContainerIndex(ByVal index As Integer)
		If index = m_selectedContainerIndex Then Exit Sub

		Dim oldSelectedContainerIndex As Integer = m_selectedContainerIndex
		m_selectedContainerIndex = index

		' A partial redraw is possible only when both the old and the new container are on screen.
		' The header and footer count as always visible.
		If oldSelectedContainerIndex >= 0 AndAlso m_selectedContainerIndex >= 0 Then
			Dim oldRegionIsVisible As Boolean = False
			If (oldSelectedContainerIndex >= m_TopVisibleBodyRegionIndex AndAlso oldSelectedContainerIndex <= m_BottomVisibleBodyRegionIndex) OrElse _
			  oldSelectedContainerIndex = m_headerContainerIndex OrElse oldSelectedContainerIndex = m_footerContainerIndex Then oldRegionIsVisible = True

			Dim newRegionIsVisible As Boolean = False
			If (m_selectedContainerIndex >= m_TopVisibleBodyRegionIndex AndAlso m_selectedContainerIndex <= m_BottomVisibleBodyRegionIndex) OrElse _
			   m_selectedContainerIndex = m_headerContainerIndex OrElse m_selectedContainerIndex = m_footerContainerIndex Then newRegionIsVisible = True

			If oldRegionIsVisible AndAlso newRegionIsVisible Then
				If Not m_RefreshContainerIndexes.Contains(oldSelectedContainerIndex) Then
					m_RefreshContainerIndexes.Add(oldSelectedContainerIndex)
				End If

				If Not m_RefreshContainerIndexes.Contains(m_selectedContainerIndex) Then
					m_RefreshContainerIndexes.Add(m_selectedContainerIndex)
				End If

				'Make sure we remove the greybar and focus from the row BEFORE we scroll to the location.
				If m_CurrentBodyContainerIndex >= 0 AndAlso Not m_RefreshContainerIndexes.Contains(m_CurrentBodyContainerIndex) Then
					m_RefreshContainerIndexes.Add(m_CurrentBodyContainerIndex)
				End If

				' The header and footer are repainted too, because their focused look depends on
				' which container is selected.
				If m_headerContainerIndex >= 0 AndAlso Not m_RefreshContainerIndexes.Contains(m_headerContainerIndex) Then
					m_RefreshContainerIndexes.Add(m_headerContainerIndex)
				End If

				If m_footerContainerIndex >= 0 AndAlso Not m_RefreshContainerIndexes.Contains(m_footerContainerIndex) Then
					m_RefreshContainerIndexes.Add(m_footerContainerIndex)
				End If

				' Tells OnPaint to redraw only the listed containers over the current buffer.
				m_skipBufferRedraw = True
				Invalidate()
			End If
		End If
		' Invalidates in every case. When no partial redraw was armed, the next paint redraws the
		' whole buffer.
		Invalidate()
	End Sub

	Public Overloads Function Focus(ByVal area As AreaType) As Boolean
		' Focuses the header, the row of item 0, or the footer. Returns False when that container
		' does not exist or, in field-selecting areas, when it has no selectable field.
		Dim fIndex As Integer = 0

		Select Case area
			Case AreaType.Header
				fIndex = m_headerContainerIndex
			Case AreaType.DataRow
				fIndex = FindContainerIndexByDataSourceIndex(0)
			Case AreaType.Footer
				fIndex = m_footerContainerIndex
		End Select

		If fIndex = -1 Then Return False
		Dim fc As FieldContainer = m_fieldContainers.Item(fIndex)
		' Header, footer and element-selecting rows focus their first selectable field. A data row
		' without SelectElements is selected as a whole, and the control itself takes focus.
		If area <> AreaType.DataRow Or (m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Then
			Dim fieldIndex As Integer = fc.GetFirstAvailableFieldIndex
			If fieldIndex < 0 Then Return False

			m_focusedFromClick = True
			SetSelectedContainerIndex(fIndex)
			If area = AreaType.DataRow Then
				' Writes the selection field directly, so SelectedDataSourceIndexChanged is not
				' raised here.
				m_selectedDataSourceIndex = 0
				ScrollContainerToVisibleArea(fIndex, False)
			End If
			m_skipBufferRedraw = False
			OnFieldFocused(fc, fieldIndex, -1, -1, False)
			Invalidate()
			Return True
		Else
			m_focusedFromClick = True
			SetSelectedContainerIndex(fIndex)
			m_selectedDataSourceIndex = 0
			ScrollContainerToVisibleArea(fIndex, False)
			m_skipBufferRedraw = False
			Invalidate()
			MyBase.Focus()
			Return True
		End If
	End Function

	Public Overloads Function Focus(ByVal area As AreaType, ByVal dataSourceIndex As Integer) As Boolean
		' Same as the one-argument overload, but for DataRow the target row is given by data
		' source index. A filtered-out or collapsed item gives -1 and so returns False.
		Dim fIndex As Integer = 0

		Select Case area
			Case AreaType.Header
				fIndex = m_headerContainerIndex
			Case AreaType.DataRow
				fIndex = FindContainerIndexByDataSourceIndex(dataSourceIndex)
			Case AreaType.Footer
				fIndex = m_footerContainerIndex
		End Select

		If fIndex = -1 Then Return False
		Dim fc As FieldContainer = m_fieldContainers.Item(fIndex)

		If area <> AreaType.DataRow Or (m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Then
			Dim fieldIndex As Integer = fc.GetFirstAvailableFieldIndex
			If fieldIndex < 0 Then Return False

			m_focusedFromClick = True
			SetSelectedContainerIndex(fIndex)
			If area = AreaType.DataRow Then
				m_selectedDataSourceIndex = dataSourceIndex
				ScrollContainerToVisibleArea(fIndex, False)
			End If

			m_skipBufferRedraw = False
			OnFieldFocused(fc, fieldIndex, -1, -1, False)
			Invalidate()
			Return True
		Else
			m_focusedFromClick = True
			SetSelectedContainerIndex(fIndex)
			m_selectedDataSourceIndex = dataSourceIndex
			ScrollContainerToVisibleArea(fIndex, False)
			m_skipBufferRedraw = False
			Invalidate()
			MyBase.Focus()
			Return True
		End If
	End Function

	Public Overloads Function Focus(ByVal area As AreaType, ByVal dataSourceIndex As Integer, ByVal fieldName As String) As Boolean
		' Focuses a named field. Returns False when the container is missing, or the name is not
		' found or not selectable for that row's data object.
		Dim fIndex As Integer = 0

		Select Case area
			Case AreaType.Header
				fIndex = m_headerContainerIndex
			Case AreaType.DataRow
				fIndex = FindContainerIndexByDataSourceIndex(dataSourceIndex)
			Case AreaType.Footer
				fIndex = m_footerContainerIndex
		End Select

		If fIndex = -1 Then Return False
		Dim fc As FieldContainer = m_fieldContainers.Item(fIndex)
		Dim fieldIndex As Integer = FindFieldIndexByName(fc, fieldName)
		If fieldIndex < 0 Then Return False

		m_focusedFromClick = True
		SetSelectedContainerIndex(fIndex)
		If area = AreaType.DataRow Then
			m_selectedDataSourceIndex = dataSourceIndex
			ScrollContainerToVisibleArea(fIndex, False)
		End If

		m_skipBufferRedraw = False
		OnFieldFocused(fc, fieldIndex, -1, -1, False)
		Invalidate()
		Return True
	End Function

	Public Function SetSelectedField(ByVal area As AreaType, ByVal dataSourceIndex As Integer, ByVal fieldName As String) As Boolean
		' Like the named Focus overload, but it does not take focus.
		Dim fIndex As Integer = -1

		Select Case area
			Case AreaType.Header
				fIndex = m_headerContainerIndex
			Case AreaType.DataRow
				fIndex = FindContainerIndexByDataSourceIndex(dataSourceIndex)
			Case AreaType.Footer
				fIndex = m_footerContainerIndex
		End Select

		If fIndex = -1 Then Return False
		Dim fc As FieldContainer = m_fieldContainers.Item(fIndex)
		Dim fieldIndex As Integer = FindFieldIndexByName(fc, fieldName)
		If fieldIndex < 0 Then Return False

		SetSelectedContainerIndex(fIndex)
		If area = AreaType.DataRow Then
			m_selectedDataSourceIndex = dataSourceIndex
			ScrollContainerToVisibleArea(fIndex, False)
		End If
		m_skipBufferRedraw = False

		' When neither the list nor its editor has focus, only the stored field index changes,
		' keeping the choice for later. Otherwise the field is focused as usual.
		If Not (Me.Focused Or (Me.m_CurrentEditControl IsNot Nothing AndAlso Me.m_CurrentEditControl.Focused)) Then
			Me.CurrentFieldIndex = fieldIndex
		Else
			OnFieldFocused(fc, fieldIndex, -1, -1, False)
			Me.Invalidate()
		End If
		Return True
	End Function

	Public Shared Function FindFieldIndexByName(ByVal fc As FieldContainer, ByVal fieldName As String) As Integer
		' Matches field names case-insensitively, and the first field with that name decides the
		' result. If that field fails its secondary selectability check for the container's data
		' object, the result is -1 even when a later field has the same name.
		Dim fIndexEnd As Integer = fc.Template.Fields.Count - 1
		Dim fieldIndex As Integer = 0
		Dim found As Boolean = False

		While fieldIndex <= fIndexEnd
			If fc.Template.Fields(fieldIndex).Name.Equals(fieldName, StringComparison.InvariantCultureIgnoreCase) Then
				If fc.Template.Fields(fieldIndex).CheckSecondarySelectability(fc.DataObject) Then found = True
				Exit While
			End If
			fieldIndex += 1
		End While

		If Not found Then Return -1

		Return fieldIndex
	End Function

	Public Sub SuspendDataUpdates()
		' While set, OnDataChanged returns at once. Pair every call with ResumeDataUpdates, which
		' rebuilds once.
		m_suspendDataUpdates = True
	End Sub

	Public Sub ResumeDataUpdates()
		m_suspendDataUpdates = False
		OnDataChanged()
	End Sub

	Public Function Seek(ByVal cond As Condition) As Boolean
		' Finds the next body row or group header whose data object matches cond, starting after
		' the current body container and wrapping to the start of the list. Rows in collapsed
		' groups have no container and are not searched.
		Dim bFound As Boolean = False

		If m_firstScrollableContainerIndex >= 0 And m_lastScrollableContainerIndex >= 0 Then
			'do a search from the next record after the selected one, down to the end of the list.
			Dim subSearchStartIndex As Integer = m_CurrentBodyContainerIndex + 1
			Dim searchEnd As Integer = m_lastScrollableContainerIndex
			' With nothing selected (-1) or the header remembered, the first pass starts at the
			' first body container.
			If subSearchStartIndex < m_firstScrollableContainerIndex Then subSearchStartIndex = m_firstScrollableContainerIndex
			For i As Integer = subSearchStartIndex To searchEnd
				If m_fieldContainers(i).Template.AreaType <> AreaType.DataRow AndAlso m_fieldContainers(i).Template.AreaType <> AreaType.GroupHeader Then Continue For
				If cond.Evaluate(m_fieldContainers(i).DataObject) Then
					bFound = True
					' For a group header this is the index of its group's first item.
					m_selectedDataSourceIndex = m_fieldContainers(i).DataSourceIndex
					SetSelectedContainerIndex(i)
					m_CurrentBodyContainerIndex = i
					' A match is scrolled to the top of the body. The selection fields are written
					' directly here, so the change event is raised explicitly below.
					ScrollContainerToTop(m_selectedContainerIndex)
					Invalidate()
					MyBase.Focus()
					RaiseEvent SelectedDataSourceIndexChanged(Me, New System.EventArgs)
					Exit For
				End If
			Next


			If Not bFound AndAlso subSearchStartIndex > m_firstScrollableContainerIndex Then
				'didn't find it in the first search and the first search actually searched through some elements
				'so search again from the front of the list.
				searchEnd = m_firstScrollableContainerIndex
				subSearchStartIndex = m_CurrentBodyContainerIndex - 1
				Dim searchBegin As Integer = m_firstScrollableContainerIndex
				Dim lend As Integer = m_lastScrollableContainerIndex
				' The second pass scans the whole body range from its first container.
				For i As Integer = searchBegin To lend
					If m_fieldContainers(i).Template.AreaType <> AreaType.DataRow AndAlso m_fieldContainers(i).Template.AreaType <> AreaType.GroupHeader Then Continue For
					If cond.Evaluate(m_fieldContainers(i).DataObject) Then
						bFound = True
						m_selectedDataSourceIndex = m_fieldContainers(i).DataSourceIndex
						SetSelectedContainerIndex(i)
						m_CurrentBodyContainerIndex = i
						ScrollContainerToTop(m_selectedContainerIndex)
						Invalidate()
						MyBase.Focus()
						RaiseEvent SelectedDataSourceIndexChanged(Me, New System.EventArgs)
						Exit For
					End If
				Next
			End If
		End If

		' SeekFailed lets the caller report a miss. It is also raised when there are no body
		' containers at all.
		If Not bFound Then
			RaiseEvent SeekFailed(Me, cond)
		End If
		Return bFound
	End Function

	Public Sub GoToInvalidField(ByVal ve As ValidationResult) Implements Norlanor.Forms.IValidatableControl.GoToInvalidField
		' Only results produced by this control's Validate, with in-range row and element indexes,
		' are handled.
		If m_dataSource Is Nothing OrElse ve.Control Is Nothing OrElse Not ve.Control Is Me OrElse _
			ve.ElementIndex < 0 Or ve.ElementIndex >= m_dataTemplate.Fields.Count OrElse _
			ve.RowIndex < 0 OrElse ve.RowIndex >= m_dataSource.Count Then Exit Sub

		MyBase.Focus()
		' The field index is set before the row, so the setter's repaint already shows the invalid
		' field. If that row is already selected, the setter does nothing and no scroll occurs.
		Me.m_selectedDataFieldIndex = ve.ElementIndex
		Me.SelectedDataSourceIndex = ve.RowIndex
	End Sub

	Public Function Validate() As Boolean Implements Norlanor.Forms.IValidatableControl.Validate
		Me.ValidationResults.Clear() 'lets make sure there are no leftover validation results in the collection
		Dim allIsValid As Boolean = True

		If Not m_dataSource Is Nothing Then
			' Validates every item of the data source, including items hidden by filters or
			' collapsed groups, against each DataElement of the data template that has validation.
			For rowIndex As Integer = 0 To m_dataSource.Count - 1
				For elementIndex As Integer = 0 To m_dataTemplate.Fields.Count - 1
					If Not TypeOf (Me.m_dataTemplate.Fields(elementIndex)) Is DataElement Then Continue For
					Dim DE As DataElement = CType(m_dataTemplate.Fields(elementIndex), DataElement)
					If DE.HasValidation Then
						If Not DE.Validate(m_dataSource(rowIndex)) Then
							allIsValid = False

							For Each vr As ValidationResult In DE.ValidationResults
								' Each result is tagged with this control and its row and element
								' index, so GoToInvalidField can navigate to it.
								vr.Control = Me
								vr.RowIndex = rowIndex
								vr.ElementIndex = elementIndex
								Me.ValidationResults.Add(vr)
							Next

						End If
					End If
				Next
			Next
		End If

		Dim invalidateLst As Boolean = False
		' Repaints when anything is invalid, or when the list was invalid before and is valid now,
		' so error marks appear and disappear.
		If Not allIsValid Or (Not Me.m_isValid And allIsValid) Then
			invalidateLst = True
		End If

		If invalidateLst Then Me.Invalidate()

		' ValidationStateChanged fires only when the overall state changes.
		If Me.m_isValid <> allIsValid Then
			Me.m_isValid = allIsValid
			RaiseEvent ValidationStateChanged(Me, m_isValid)
		End If

		Return Me.m_isValid
	End Function

	Private Sub SetOffsetsMax()
		'determine how far we can scroll down before determing we are at the bottom.
		If m_BodyMaxBottom <= m_recBody.Bottom Then
			m_offsetYMAX = 0
		Else
			' Example: a content bottom of 430 with a body bottom of 230 gives m_offsetYMAX =
			' -200, so m_offsetY may range from -200 to 0.
			m_offsetYMAX = m_BodyMaxBottom - m_recBody.Bottom
			m_offsetYMAX *= -1
		End If

		'currently we do not support scrolling right
		If m_offsetXMAX <> 0 Then Exit Sub

		' Unless a horizontal limit is set, recomputing the limits also scrolls back to the top.
		m_offsetY = 0
		Invalidate()
	End Sub

	Private Sub OnDataChanged()
		If m_suspendDataUpdates Then Exit Sub

		m_skipBufferRedraw = False

		Me.m_prevSelectedDataSourceIndex = m_selectedDataSourceIndex 'store off the current selected data source index so it can be restored afterwards
		' All container-based indexes are cleared because the container list is about to be
		' rebuilt, and old indexes would point at different containers.
		m_selectedDataSourceIndex = -1
		m_selectedContainerIndex = -1
		m_CurrentBodyContainerIndex = -1
		m_TopVisibleBodyRegionIndex = -1
		m_BottomVisibleBodyRegionIndex = -1
		m_selectedDataFieldIndex = -1
		m_selectedHeaderFieldIndex = -1
		m_selectedFooterFieldIndex = -1
		m_selectedGroupHeaderFieldIndex = -1
		m_selectedGroupFooterFieldIndex = -1
		m_TopVisibleBodyRegionIndex = -1
		m_BottomVisibleBodyRegionIndex = -1
		m_headerContainerIndex = -1
		m_footerContainerIndex = -1
		Dim prevFilteredCount As Integer = m_filteredCount
		m_filteredCount = 0
		m_dataGroups.Clear()

		If Not m_dataSource Is Nothing Then
			Dim tempht As New Hashtable
			Dim groupnames As New List(Of String)
			Dim groupname As String

			' Items that fail the filter conditions get no group and no container.
			For i As Integer = 0 To m_dataSource.Count - 1
				Dim o As Object = m_dataSource.Item(i)

				If Not m_filters.EvaluateByLogicalOperator(o) Then Continue For

				' Grouping applies only with a grouping property and ShowGroupHeader. Otherwise,
				' or when the value is Nothing, the item goes into the single group SOLO_GROUP.
				' Example: categories A, B, A, Nothing yield groups A [0,2], B [1] and SOLO_GROUP
				' [3], in that order.
				If Not String.IsNullOrEmpty(m_groupingPropertyName) AndAlso (m_styleFlags And ListStyle.ShowGroupHeader) = ListStyle.ShowGroupHeader Then
					Dim groupvalue As Object = GetPropertyValue(o, m_groupingPropertyName)
					If groupvalue Is Nothing Then
						groupname = "SOLO_GROUP"
					Else
						If String.IsNullOrEmpty(Me.m_groupingFormatString) Then
							groupname = groupvalue.ToString
						Else
							' The format string is applied with Format, so values that format the
							' same share a group, for example dates formatted to their month.
							groupname = Format(groupvalue, Me.m_groupingFormatString)
						End If
					End If
				Else
					groupname = "SOLO_GROUP"
				End If

				' groupnames keeps first-seen order, while the hashtable gives lookup by name.
				If Not groupnames.Contains(groupname) Then
					groupnames.Add(groupname)

					' Without group headers a group cannot be expanded, so groups then start
					' expanded.
					If (m_styleFlags And ListStyle.ShowGroupHeader) = ListStyle.ShowGroupHeader Then
						tempht.Add(groupname, New DataGroup(groupname, Not m_CreateGroupsContracted))
					Else
						tempht.Add(groupname, New DataGroup(groupname, True))
					End If
				End If

				DirectCast(tempht.Item(groupname), DataGroup).DataIndexes.Add(i)
				m_filteredCount += 1
			Next

			For i As Integer = 0 To groupnames.Count - 1
				m_dataGroups.Add(DirectCast(tempht.Item(groupnames.Item(i)), DataGroup))
			Next
			tempht.Clear()
			groupnames.Clear()
		End If

		' Lays out containers from the new groups. This also recomputes the scroll limits and
		' resets the vertical offset.
		BuildFieldContainers()

		'auto select the first data row container. this prevents the need to call 
		'focus after the datasource is set out in our client apps.
		If m_firstScrollableContainerIndex >= 0 Then
			For i As Integer = m_firstScrollableContainerIndex To m_lastScrollableContainerIndex
				If m_fieldContainers(i).Template.AreaType = AreaType.DataRow Then
					m_selectedContainerIndex = i
					If (m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Then
						m_selectedDataFieldIndex = m_fieldContainers(i).GetFirstAvailableFieldIndex
					Else
						m_selectedDataFieldIndex = -1
					End If
					' Going through the setter scrolls to, repaints and announces the row. Before
					' the first paint, a positive index is instead deferred to OnPaint.
					Me.SelectedDataSourceIndex = m_fieldContainers(i).DataSourceIndex
					Exit For
				End If
			Next
		End If

		ResetScrollPositionIndicator()
		' Collapsed creation applies only to the first build after DataSource or ListStyle is set.
		m_CreateGroupsContracted = False
		' Revalidates all items, because the data may have changed.
		Validate()

		If prevFilteredCount <> m_filteredCount Then
			RaiseEvent FilteredCountChanged(Me, m_filteredCount)
		End If

		'restore the previously selected data source index
		If Me.m_prevSelectedDataSourceIndex >= 0 Then

			' Restores the earlier selection when that item still has a row container. Otherwise
			' the setter ignores it and the first row stays selected.
			Me.SelectedDataSourceIndex = Me.m_prevSelectedDataSourceIndex
			Me.m_prevSelectedDataSourceIndex = Integer.MinValue
		End If
	End Sub

	Private Sub ResetScrollPositionIndicator()
		' Makes the thumb height proportional to the visible fraction. A body of 200 with
		' m_offsetYMAX -600 gives 200*200/800 = 50 pixels, and the height is never below 25 scaled
		' pixels.
		If m_recBody.Height > 0 Then
			m_scrollPositionIndicatorHeight = CInt((m_recBody.Height * m_recBody.Height) / (Math.Abs(m_offsetYMAX) + m_recBody.Height))
		End If
		If m_scrollPositionIndicatorHeight < NorlanorDraw.ScaleCoordinate(25) Then
			m_scrollPositionIndicatorHeight = NorlanorDraw.ScaleCoordinate(25)
		End If

		' Dropping the bitmap makes OnPaint recreate it at the new height.
		If m_bmpScrollPositionIndicator IsNot Nothing Then
			m_bmpScrollPositionIndicator.Dispose()
			m_bmpScrollPositionIndicator = Nothing
			m_gxScrollPositionIndicator.Dispose()
			m_gxScrollPositionIndicator = Nothing
		End If
	End Sub

	Private Sub BuildFieldContainers()
		m_fieldContainers.Clear()
		m_firstScrollableContainerIndex = -1
		m_lastScrollableContainerIndex = -1
		m_TopVisibleBodyRegionIndex = -1
		m_BottomVisibleBodyRegionIndex = -1
		' Tops are content coordinates, accumulated container by container, and body containers
		' start below the header. With a 30-pixel header, a 20-pixel group header and 40-pixel
		' rows, the tops are 0, 30, 50, 90.
		Dim bodyContainerTop As Integer = 0

		If (m_styleFlags And ListStyle.ShowHeader) = ListStyle.ShowHeader Then
			Dim fc As FieldContainer = FieldContainer.FromTemplate(m_headerTemplate)
			fc.Top = bodyContainerTop
			fc.DataSourceIndex = -1
			fc.DataGroupIndex = -1
			' Header and footer containers use the list itself as their data object and have no
			' data source or group index.
			fc.DataObject = Me
			m_fieldContainers.Add(fc)
			bodyContainerTop += fc.Bounds.Height
			m_headerContainerIndex = 0
			m_firstScrollableContainerIndex = 1
		Else
			m_headerContainerIndex = -1
			m_firstScrollableContainerIndex = 0
		End If

		' With no items or no groups only the header and footer exist, and the body range stays
		' -1.
		If m_dataSource Is Nothing OrElse m_dataSource.Count <= 0 OrElse m_dataGroups.Count <= 0 Then
			m_lastScrollableContainerIndex = -1
			m_firstScrollableContainerIndex = -1
			m_BodyMaxBottom = 0
		Else
			For i As Integer = 0 To m_dataGroups.Count - 1
				Dim DG As DataGroup = m_dataGroups.Item(i)
				If (m_styleFlags And ListStyle.ShowGroupHeader) = ListStyle.ShowGroupHeader Then
					Dim fc As FieldContainer = FieldContainer.FromTemplate(m_groupHeaderTemplate)
					fc.Top = bodyContainerTop
					' Group header and group footer use the group's first item as their data
					' object.
					fc.DataObject = m_dataSource.Item(DG.DataIndexes.Item(0))
					fc.DataSourceIndex = DG.DataIndexes.Item(0)
					fc.IsGroupExpanded = DG.IsGroupExpanded
					fc.DataGroupIndex = i
					m_fieldContainers.Add(fc)
					bodyContainerTop += fc.Bounds.Height
				End If
				' Collapsed groups contribute only their header, so their rows have no container
				' and cannot be selected or sought.
				If DG.IsGroupExpanded Then
					For Each searchDataIndex As Integer In DG.DataIndexes
						Dim fc2 As FieldContainer = FieldContainer.FromTemplate(m_dataTemplate)
						fc2.Top = bodyContainerTop
						fc2.DataObject = m_dataSource.Item(searchDataIndex)
						fc2.DataSourceIndex = searchDataIndex
						fc2.DataGroupIndex = i
						m_fieldContainers.Add(fc2)
						bodyContainerTop += fc2.Bounds.Height
					Next

					If (m_styleFlags And ListStyle.ShowGroupFooter) = ListStyle.ShowGroupFooter Then
						Dim fc3 As FieldContainer = FieldContainer.FromTemplate(m_groupFooterTemplate)
						fc3.Top = bodyContainerTop
						fc3.DataObject = m_dataSource.Item(DG.DataIndexes.Item(0))
						fc3.DataSourceIndex = DG.DataIndexes.Item(0)
						fc3.DataGroupIndex = i
						m_fieldContainers.Add(fc3)
						bodyContainerTop += fc3.Bounds.Height
					End If
				End If
			Next
			m_lastScrollableContainerIndex = m_fieldContainers.Count - 1
			' The content bottom includes the header height, matching the coordinates of m_recBody
			' used for the scroll limit.
			m_BodyMaxBottom = bodyContainerTop
		End If

		If (m_styleFlags And ListStyle.ShowFooter) = ListStyle.ShowFooter Then
			Dim fc As FieldContainer = FieldContainer.FromTemplate(m_footerTemplate)
			' The footer is pinned to the bottom of the control and drawn without scroll offset.
			' OnResize moves it when the height changes.
			fc.Top = Me.Height - fc.Bounds.Height
			fc.DataObject = Me
			fc.DataSourceIndex = -1
			fc.DataGroupIndex = -1
			m_fieldContainers.Add(fc)
			m_footerContainerIndex = m_fieldContainers.Count - 1
		Else
			m_footerContainerIndex = -1
		End If

		'calc the max width in order to set the maximum right we're going to let the user
		'scroll to. Start by setting to the width of the empty body area, then make that the
		'max if it is bigger than it.
		m_BodyMaxRight = m_recBody.Width
		' Takes the widest field extent over all shown templates, with the body width as the
		' minimum.
		If m_dataTemplate.Fields.MaxRight > m_BodyMaxRight Then m_BodyMaxRight = m_dataTemplate.Fields.MaxRight
		If (m_styleFlags And ListStyle.ShowGroupHeader) = ListStyle.ShowGroupHeader AndAlso m_groupHeaderTemplate.Fields.MaxRight > m_BodyMaxRight Then m_BodyMaxRight = m_groupHeaderTemplate.Fields.MaxRight
		If (m_styleFlags And ListStyle.ShowGroupFooter) = ListStyle.ShowGroupFooter AndAlso m_groupFooterTemplate.Fields.MaxRight > m_BodyMaxRight Then m_BodyMaxRight = m_groupFooterTemplate.Fields.MaxRight
		If (m_styleFlags And ListStyle.ShowFooter) = ListStyle.ShowFooter AndAlso m_footerTemplate.Fields.MaxRight > m_BodyMaxRight Then m_BodyMaxRight = m_footerTemplate.Fields.MaxRight
		If (m_styleFlags And ListStyle.ShowHeader) = ListStyle.ShowHeader AndAlso m_headerTemplate.Fields.MaxRight > m_BodyMaxRight Then m_BodyMaxRight = m_headerTemplate.Fields.MaxRight

		'Make sure our body is at least as big as the viewable size
		If m_BodyMaxRight < m_recBody.Width Then m_BodyMaxRight = m_recBody.Width
		' Keeps the content at least as large as the body, so the "larger than the body" checks in
		' mouse handling fail for short lists.
		If m_BodyMaxBottom < m_recBody.Height Then m_BodyMaxBottom = m_recBody.Height
		SetOffsetsMax()
	End Sub

	Private Sub PerformSeekElementSearch()
		' An empty seek text does nothing, not even SeekFailed.
		If String.IsNullOrEmpty(m_CurrentEditSeekElement.Text) Then Exit Sub

		Dim sentence As String = m_CurrentEditSeekElement.Text
		' Wildcards are added per element setting; with both set, 'ab' becomes '*ab*'.
		If m_CurrentEditSeekElement.AutoWildcardStart AndAlso Not sentence.StartsWith("*") Then sentence = "*" + sentence
		If m_CurrentEditSeekElement.AutoWildcardEnd AndAlso Not sentence.EndsWith("*") Then sentence += "*"
		' Converts the wildcard text to a regular expression. Regex.Escape makes it literal, '\*'
		' becomes '.*', and brackets are rewritten as character classes. Example: 'ab(c' with an
		' end wildcard becomes 'ab(c*', then 'ab\(c.*', then 'ab[(]c.*'.
		Dim regexp As String = System.Text.RegularExpressions.Regex.Escape(sentence).Replace("\*", ".*")
		regexp = regexp.Replace("]", "[]]")
		regexp = regexp.Replace("\(", "[(]")
		regexp = regexp.Replace("\)", "[)]")

		Dim cond As New Condition
		cond.PropertyName = m_CurrentEditSeekElement.PropertyName
		cond.Operator = Condition.ConditionOperator.RegExp
		cond.ValueToCompare = regexp

		' Seek may scan the whole list, so the wait cursor is shown meanwhile.
		Cursor.Current = Cursors.WaitCursor
		Seek(cond)
		Cursor.Current = Cursors.Default
	End Sub

	Public Overrides Sub ApplyCulture()
		MyBase.ApplyCulture()
		m_headerTemplate.ApplyCulture()
		m_groupHeaderTemplate.ApplyCulture()
		m_dataTemplate.ApplyCulture()
		m_groupFooterTemplate.ApplyCulture()
		m_footerTemplate.ApplyCulture()
		Invalidate()
	End Sub

	Public Overrides Sub ApplyTheme()
		' Theme colours are pushed into the editor and into scroll brushes that already exist.
		' Brushes not yet created pick up the theme when OnPaint creates them.
		If m_txtEdit IsNot Nothing Then
			m_txtEdit.BackColor = ThemeManager.CurrentTheme.GetColor("edit.back")
			m_txtEdit.ForeColor = ThemeManager.CurrentTheme.GetColor("edit.text")
		End If
		If Not BackColorSK Is Nothing AndAlso BackColorSK.Length > 0 Then
			BackColor = ThemeManager.CurrentTheme.GetColor(BackColorSK)
		Else
			BackColor = ThemeManager.CurrentTheme.GetColor("list.data.back")
		End If
		If Me.m_scrollBodyBrush IsNot Nothing Then Me.m_scrollBodyBrush.Color = ThemeManager.CurrentTheme.GetColor("scroll")
		If Me.m_scrollBorderBrush IsNot Nothing Then Me.m_scrollBorderBrush.Color = ThemeManager.CurrentTheme.GetColor("border")

		m_headerTemplate.ApplyTheme()
		m_groupHeaderTemplate.ApplyTheme()
		m_dataTemplate.ApplyTheme()
		m_groupFooterTemplate.ApplyTheme()
		m_footerTemplate.ApplyTheme()
	End Sub

	Public Overrides Sub Refresh()
		' An explicit Refresh always redraws the whole buffer.
		m_skipBufferRedraw = False
		MyBase.Refresh()
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)

		' The buffer is created on the first paint at the control's current size. OnResize
		' disposes it, so the next paint recreates it.
		If m_bmpBuffer Is Nothing Then
			m_bmpBuffer = New Bitmap(Me.Width, Me.Height)
			m_gxBuffer = Graphics.FromImage(m_bmpBuffer)
			DrawBuffer()
		Else
			If Not m_skipBufferRedraw Then
				DrawBuffer()
			Else
				' Partial repaint: only containers whose selection look changed are redrawn over
				' the existing buffer.
				For i As Integer = 0 To m_RefreshContainerIndexes.Count - 1
					DrawSingleContainer(m_RefreshContainerIndexes(i), Nothing)
				Next
			End If
		End If

		e.Graphics.DrawImage(m_bmpBuffer, 0, 0)
		e.Graphics.DrawRectangle(Me.m_penControlBorder, 0, 0, Me.Width - 1, Me.Height - 1)

		' The scroll indicator is drawn only when the content is taller than the body.
		If m_offsetYMAX <> 0 Then
			'scrollbar
			If m_bmpScrollPositionIndicator Is Nothing Then
				m_bmpScrollPositionIndicator = New Bitmap(m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight)
				m_gxScrollPositionIndicator = Graphics.FromImage(m_bmpScrollPositionIndicator)
			End If

			If m_scrollBodyBrush Is Nothing Then
				m_scrollBodyBrush = New SolidBrush(ThemeManager.CurrentTheme.GetColor("scroll"))
			End If
			If m_scrollBorderBrush Is Nothing Then
				m_scrollBorderBrush = New SolidBrush(ThemeManager.CurrentTheme.GetColor("border"))
			End If

			' Maps the offset to a thumb position. With m_offsetY -300, m_offsetYMAX -600, a body
			' height of 200 and a 50-pixel thumb, the thumb top sits 300*150/600 = 75 pixels below
			' the body top.
			Dim moveYRange As Integer = m_offsetY * (m_recBody.Height - m_scrollPositionIndicatorHeight)
			Dim y3 As Integer = CInt(moveYRange / m_offsetYMAX + m_recBody.Top)

			Dim scrollPosition As New Rectangle
			If m_ScrollArrowsCentered Then
				scrollPosition = New Rectangle(Me.m_recBody.Width - m_scrollPositionIndicatorWidth, y3, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight)
			Else
				scrollPosition = New Rectangle(Me.m_recBody.Width - m_scrollPositionIndicatorWidth, y3, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight)
			End If

			' The thumb bitmap first receives the buffer pixels under it, then the rounded shape.
			' It is drawn at alpha 40 so it blends over the rows.
			m_gxScrollPositionIndicator.DrawImage(m_bmpBuffer, New Rectangle(0, 0, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight), scrollPosition, GraphicsUnit.Pixel)
			NorlanorDraw.FillRoundedRectangle(m_gxScrollPositionIndicator, m_scrollBorderBrush, 0, 0, m_scrollPositionIndicatorWidth, m_scrollPositionIndicatorHeight, NorlanorDraw.ScaleCoordinate(3))
			NorlanorDraw.FillRoundedRectangle(m_gxScrollPositionIndicator, m_scrollBodyBrush, NorlanorDraw.ScaleCoordinate(1), NorlanorDraw.ScaleCoordinate(1), m_scrollPositionIndicatorWidth - NorlanorDraw.ScaleCoordinate(2), m_scrollPositionIndicatorHeight - NorlanorDraw.ScaleCoordinate(2), NorlanorDraw.ScaleCoordinate(3))
			NorlanorDraw.DrawImageAlpha(e.Graphics, m_bmpScrollPositionIndicator, scrollPosition.X, scrollPosition.Y, 40)

		End If

		' Paging arrows need all of the following: m_drawArrows (cleared while dragging or
		' flinging), a body, content above or below the view, and the ScrollFooter style.
		If Me.m_drawArrows AndAlso Not m_fieldContainers Is Nothing AndAlso m_lastScrollableContainerIndex >= 0 AndAlso _
		   (m_offsetY <> 0 OrElse m_fieldContainers.Item(m_lastScrollableContainerIndex).Bounds.Bottom + m_offsetY > m_recBody.Bottom) AndAlso _
		   (m_styleFlags And Norlanor.Forms.ListStyle.ScrollFooter) = Norlanor.Forms.ListStyle.ScrollFooter Then
			If m_bmpArrow Is Nothing Then
				m_bmpArrow = New Bitmap(NorlanorDraw.ScaleCoordinate(64), NorlanorDraw.ScaleCoordinate(64))
				m_gxArrow = Graphics.FromImage(m_bmpArrow)
			End If
			Dim source As Rectangle = New Rectangle(0, 0, m_bmpArrow.Width, m_bmpArrow.Height)

			' The up arrow appears when scrolled away from the top. Its rectangle is kept so
			' OnMouseUp can detect taps on it.
			If m_offsetY <> 0 Then
				Dim desty As Rectangle
				If Not m_ScrollArrowsCentered Then
					desty = New Rectangle(Me.m_recBody.Width - m_bmpArrow.Width, Me.m_recBody.Top, m_bmpArrow.Width, m_bmpArrow.Height)
				Else
					desty = New Rectangle((Me.m_recBody.Width - m_bmpArrow.Width) \ 2, Me.m_recBody.Top + (Me.m_recBody.Height \ 2) - m_bmpArrow.Height - 5, m_bmpArrow.Width, m_bmpArrow.Height)
				End If
				m_gxArrow.DrawImage(m_bmpBuffer, source, desty, GraphicsUnit.Pixel)
				' The arrow image is read from an embedded resource on each paint and drawn
				' through the theme's transparency attributes.
				Using arrowStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("uparrow_64.png"), arrowImage As New Bitmap(arrowStream)
					m_gxArrow.DrawImage(arrowImage, source, 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, ThemeManager.CurrentTheme.TransImageAttributes)
				End Using
				NorlanorDraw.DrawImageAlpha(e.Graphics, m_bmpArrow, desty.X, desty.Y, 40)
				Me.m_recArrowUp = desty
				Me.m_ShowingArrowUp = True
			Else
				Me.m_ShowingArrowUp = False
			End If

			' The down arrow appears when the last body container extends below the body.
			If m_fieldContainers.Item(m_lastScrollableContainerIndex).Bounds.Bottom + m_offsetY > m_recBody.Bottom Then
				Dim desty As Rectangle
				If Not m_ScrollArrowsCentered Then
					desty = New Rectangle(Me.m_recBody.Width - m_bmpArrow.Width, Me.m_recBody.Bottom - m_bmpArrow.Height, m_bmpArrow.Width, m_bmpArrow.Height)
				Else
					desty = New Rectangle((Me.m_recBody.Width - m_bmpArrow.Width) \ 2, Me.m_recBody.Top + (Me.m_recBody.Height \ 2) + 5, m_bmpArrow.Width, m_bmpArrow.Height)
				End If
				m_gxArrow.DrawImage(m_bmpBuffer, source, desty, GraphicsUnit.Pixel)
				Using arrowStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream("downarrow_64.png"), arrowImage As New Bitmap(arrowStream)
					m_gxArrow.DrawImage(arrowImage, source, 0, 0, source.Width, source.Height, GraphicsUnit.Pixel, ThemeManager.CurrentTheme.TransImageAttributes)
				End Using
				NorlanorDraw.DrawImageAlpha(e.Graphics, m_bmpArrow, desty.X, desty.Y, 40)
				Me.m_recArrowDown = desty
				Me.m_ShowingArrowDown = True
			Else
				Me.m_ShowingArrowDown = False
			End If
		End If

		' Resets per-paint state, so the next paint is a full redraw with arrows unless something
		' arms a partial one again.
		Me.m_RefreshContainerIndexes.Clear()
		Me.m_drawArrows = True
		Me.m_skipBufferRedraw = False

		MyBase.OnPaint(e)

		'A data source index was set before the buffer existed: select it now and redraw once more
		If Me.m_tempSetSelectedDataSourceIndex >= 0 Then
			' The setter stores every accepted index in m_tempSetSelectedDataSourceIndex, so
			' the paint after any selection runs one more full repaint here. Resetting it to
			' -1 first, and the setter ignoring a repeated index, keeps this from repeating.
			Dim tempsetdsindex As Integer = Me.m_tempSetSelectedDataSourceIndex
			Me.m_tempSetSelectedDataSourceIndex = -1 'kick out this value so we don't infinite recurse
			Me.SelectedDataSourceIndex = tempsetdsindex

			Me.Refresh()
		End If
	End Sub

	Private Sub DrawBuffer()
		' Set at the first visible container. The loop then ends at the first non-visible
		' container after it, because containers are ordered by Top.
		Dim ShowingInvalidField As Boolean = False
		' recSource is the visible body slice in content coordinates. Offsets are 0 or negative,
		' so their absolute value is the distance scrolled.
		Dim offsetX As Integer = Math.Abs(m_offsetX)
		Dim offsetY As Integer = Math.Abs(m_offsetY)
		Dim cwidth As Integer = Me.Width
		Dim cheight As Integer = Me.Height
		If (m_styleFlags And ListStyle.ShowHeader) = ListStyle.ShowHeader Then
			' Adding the header height maps the body's top to content Y. For example, an offset of
			' -100 with a 30-pixel header starts the slice at content Y 130.
			offsetY += m_headerTemplate.Height
			cheight -= m_headerTemplate.Height
		End If
		If (m_styleFlags And ListStyle.ShowFooter) = ListStyle.ShowFooter Then cheight -= m_footerTemplate.Height
		Dim recSource As Rectangle = New Rectangle(offsetX, offsetY, cwidth, cheight)

		m_gxBuffer.ResetClip()
		m_gxBuffer.Clear(Color.White)

		If m_firstScrollableContainerIndex >= 0 And m_lastScrollableContainerIndex >= 0 Then
			Dim searchBegin As Integer
			Dim searchEnd As Integer
			Dim searchStep As Integer

			' Scrolling upward searches backwards from the last known bottom visible container;
			' otherwise the search runs forwards from the last known top. The cache is reset here
			' and refilled by the loop.
			If m_IsScrollingUpward Then
				If m_BottomVisibleBodyRegionIndex <> -1 Then
					searchBegin = m_BottomVisibleBodyRegionIndex
					m_BottomVisibleBodyRegionIndex = -1
				Else
					searchBegin = m_lastScrollableContainerIndex
				End If
				searchEnd = m_firstScrollableContainerIndex
				searchStep = -1
			Else
				If m_TopVisibleBodyRegionIndex <> -1 Then
					searchBegin = m_TopVisibleBodyRegionIndex
					m_TopVisibleBodyRegionIndex = -1
				Else
					searchBegin = m_firstScrollableContainerIndex
				End If
				searchEnd = m_lastScrollableContainerIndex
				searchStep = 1
			End If

			For i As Integer = searchBegin To searchEnd Step searchStep
				If i >= m_fieldContainers.Count Then Continue For
				Dim FC As FieldContainer = m_fieldContainers(i)
				If Not FC.Bounds.IntersectsWith(recSource) Then
					If ShowingInvalidField Then Exit For
					Continue For
				End If
				ShowingInvalidField = True

				' The first hit in search order fixes one edge, and each later hit moves the other
				' edge. After the loop both visible edges are known.
				If m_IsScrollingUpward AndAlso m_BottomVisibleBodyRegionIndex = -1 Then
					m_BottomVisibleBodyRegionIndex = i
				ElseIf Not m_IsScrollingUpward AndAlso m_TopVisibleBodyRegionIndex = -1 Then
					m_TopVisibleBodyRegionIndex = i
				End If
				DrawSingleContainer(i, FC)
				If m_IsScrollingUpward Then m_TopVisibleBodyRegionIndex = i Else m_BottomVisibleBodyRegionIndex = i
			Next
		End If

		'Draw header and footer areas if there are any
		If m_headerContainerIndex >= 0 Then DrawSingleContainer(m_headerContainerIndex, Nothing)
		If m_footerContainerIndex >= 0 Then DrawSingleContainer(m_footerContainerIndex, Nothing)
		' Remembered so that scroll-optimised drawing knows how far the image has moved since this
		' draw.
		m_offsetYLastDrawn = m_offsetY
	End Sub

	Private Sub DrawSingleContainer(ByVal FieldContainerIndex As Integer, ByVal FC As FieldContainer)
		If FC Is Nothing Then FC = m_fieldContainers(FieldContainerIndex)
		Select Case FC.Template.AreaType
			Case AreaType.Header
				If (m_styleFlags And ListStyle.ShowHeader) <> ListStyle.ShowHeader Then Return
				Dim bIsFocused As Boolean = (m_selectedContainerIndex = m_headerContainerIndex)
				' The header and footer render with zero offsets, so they stay fixed while the
				' body scrolls.
				FC.Render(m_gxBuffer, 0, 0, bIsFocused, Me.Focused, m_selectedHeaderFieldIndex)
			Case AreaType.GroupHeader
				Dim bIsFocused As Boolean = (m_selectedContainerIndex = FieldContainerIndex)
				FC.Render(m_gxBuffer, m_offsetX, m_offsetY, bIsFocused, Me.Focused, m_selectedGroupHeaderFieldIndex)
			Case AreaType.DataRow
				' A row looks selected when it holds the selected item. It looks focused only when
				' it is also the selected container and the list or its editor has focus.
				Dim datasourceselect As Boolean = (FC.DataSourceIndex = m_selectedDataSourceIndex)
				Dim containerselect As Boolean = (m_selectedContainerIndex = FieldContainerIndex AndAlso (Me.Focused OrElse (Me.m_txtEdit IsNot Nothing AndAlso Me.m_txtEdit.Focused)))
				FC.Render(m_gxBuffer, m_offsetX, m_offsetY, datasourceselect, containerselect, m_selectedDataFieldIndex)
			Case AreaType.GroupFooter
				Dim bIsFocused As Boolean = (m_selectedContainerIndex = FieldContainerIndex)
				FC.Render(m_gxBuffer, m_offsetX, m_offsetY, bIsFocused, Me.Focused, m_selectedGroupFooterFieldIndex)
			Case AreaType.Footer
				If (m_styleFlags And ListStyle.ShowFooter) <> ListStyle.ShowFooter Then Return
				Dim bIsFocused As Boolean = (m_selectedContainerIndex = m_footerContainerIndex)
				FC.Render(m_gxBuffer, 0, 0, bIsFocused, Me.Focused, m_selectedFooterFieldIndex)
		End Select
	End Sub

	Private Sub DrawBufferForScrolling()
		' Instead of redrawing the whole body, shifts the pixels already in the buffer by the
		' distance scrolled since the last draw and repaints only the exposed strip.
		Dim ShowingInvalidField As Boolean = False
		m_gxBuffer.ResetClip()
		m_gxBuffer.Clip = New Region(m_recBody)
		Dim changedRecDestination As Rectangle
		Dim changedRecSource As Rectangle
		Dim fieldsRecDestination As Rectangle

		Dim startPt2 As Integer
		Dim lenPt2 As Integer
		Dim destRecy As Integer
		Dim bIsScrollingDown As Boolean = (m_offsetY < m_offsetYLastDrawn)
		Dim searchBegin As Integer
		Dim searchEnd As Integer
		Dim searchStep As Integer

		' Scrolling down (offset more negative): going from -100 to -130 moves the body image up
		' 30 pixels and exposes a 30-pixel strip at the bottom.
		If bIsScrollingDown Then
			startPt2 = m_recBody.Y + Math.Abs(m_offsetY) - Math.Abs(m_offsetYLastDrawn)
			lenPt2 = m_recBody.Bottom - startPt2
			destRecy = m_recBody.Y
			changedRecSource = New Rectangle(0, startPt2, m_bmpBuffer.Width, lenPt2)
			changedRecDestination = New Rectangle(m_recBody.X, m_recBody.Y, m_recBody.Width, lenPt2)
			fieldsRecDestination = New Rectangle(0, changedRecDestination.Bottom, m_recBody.Width, m_recBody.Height - lenPt2)
			m_gxBuffer.DrawImage(m_bmpBuffer, changedRecDestination, changedRecSource, GraphicsUnit.Pixel)

			'These two lines place us in the correct spot to start looping fields.
			searchBegin = FindContainerIndexByPoint(0, changedRecDestination.Bottom - 1)
			searchEnd = m_lastScrollableContainerIndex
			searchStep = 1

			m_TopVisibleBodyRegionIndex = FindContainerIndexByPoint(0, changedRecDestination.Top)
		Else
			' Scrolling up: the image moves down by the distance scrolled, and the strip at the
			' top is exposed.
			startPt2 = m_recBody.Y
			lenPt2 = Math.Abs(m_recBody.Height - Math.Abs(m_offsetYLastDrawn) - Math.Abs(m_offsetY))
			destRecy = m_recBody.Y + Math.Abs(m_offsetYLastDrawn) - Math.Abs(m_offsetY)
			changedRecSource = New Rectangle(0, startPt2, m_bmpBuffer.Width, lenPt2)
			changedRecDestination = New Rectangle(m_recBody.X, destRecy, m_recBody.Width, lenPt2)
			fieldsRecDestination = New Rectangle(0, startPt2, m_recBody.Width, m_recBody.Height - lenPt2)
			m_gxBuffer.DrawImage(m_bmpBuffer, changedRecDestination, changedRecSource, GraphicsUnit.Pixel)

			'These two lines place us in the correct spot to start looping fields.
			searchBegin = FindContainerIndexByPoint(0, changedRecDestination.Top)
			searchEnd = m_firstScrollableContainerIndex
			searchStep = -1

			m_BottomVisibleBodyRegionIndex = FindContainerIndexByPoint(0, changedRecDestination.Bottom - 1)
		End If

		' Clears and repaints only the exposed strip, clipped to the body.
		Dim clipFields As Region = New Region(m_recBody)
		clipFields.Intersect(fieldsRecDestination)
		m_gxBuffer.Clip = clipFields
		m_gxBuffer.Clear(Color.White)

		' Turns the strip into content coordinates for the intersection test.
		fieldsRecDestination.X += Math.Abs(m_offsetX)
		fieldsRecDestination.Y += Math.Abs(m_offsetY)

		If m_firstScrollableContainerIndex >= 0 Then
			For i As Integer = searchBegin To searchEnd Step searchStep
				If i < 0 OrElse i >= m_fieldContainers.Count Then Continue For
				Dim FC As FieldContainer = m_fieldContainers(i)
				If Not FC.Bounds.IntersectsWith(fieldsRecDestination) Then
					If ShowingInvalidField Then Exit For
					Continue For
				End If
				ShowingInvalidField = True

				If m_IsScrollingUpward AndAlso m_BottomVisibleBodyRegionIndex = -1 Then
					m_BottomVisibleBodyRegionIndex = i
				ElseIf Not m_IsScrollingUpward AndAlso m_TopVisibleBodyRegionIndex = -1 Then
					m_TopVisibleBodyRegionIndex = i
				End If
				DrawSingleContainer(i, FC)
				If m_IsScrollingUpward Then m_TopVisibleBodyRegionIndex = i Else m_BottomVisibleBodyRegionIndex = i
			Next
		End If

		m_gxBuffer.ResetClip()

		m_offsetYLastDrawn = m_offsetY
		' Falls back to looking up the visible edges by point when the loop found none.
		If m_TopVisibleBodyRegionIndex = -1 Then m_TopVisibleBodyRegionIndex = FindContainerIndexByPoint(0, changedRecDestination.Top)
		If m_BottomVisibleBodyRegionIndex = -1 Then m_BottomVisibleBodyRegionIndex = FindContainerIndexByPoint(0, changedRecDestination.Bottom)
	End Sub

	Protected Friend Overrides Sub DisposeGraphicsBuffers()
		' Releases every cached bitmap, graphics object and brush. OnPaint recreates each on
		' demand, so this runs on resize as well as on dispose.
		If m_gxBuffer IsNot Nothing Then
			m_gxBuffer.Dispose()
			m_gxBuffer = Nothing
		End If
		If m_bmpBuffer IsNot Nothing Then
			m_bmpBuffer.Dispose()
			m_bmpBuffer = Nothing
		End If
		If m_gxArrow IsNot Nothing Then
			m_gxArrow.Dispose()
			m_gxArrow = Nothing
		End If
		If m_bmpArrow IsNot Nothing Then
			m_bmpArrow.Dispose()
			m_bmpArrow = Nothing
		End If
		If m_gxScrollPositionIndicator IsNot Nothing Then
			m_gxScrollPositionIndicator.Dispose()
			m_gxScrollPositionIndicator = Nothing
		End If
		If m_bmpScrollPositionIndicator IsNot Nothing Then
			m_bmpScrollPositionIndicator.Dispose()
			m_bmpScrollPositionIndicator = Nothing
		End If
		If m_scrollBodyBrush IsNot Nothing Then
			m_scrollBodyBrush.Dispose()
			m_scrollBodyBrush = Nothing
		End If
		If m_scrollBorderBrush IsNot Nothing Then
			m_scrollBorderBrush.Dispose()
			m_scrollBorderBrush = Nothing
		End If
	End Sub

	Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
		' Tab moves through the three areas in order: header fields, then the current body
		' container, then footer fields, and Shift+Tab goes back. When no move is possible, the
		' key goes to the base class so focus can leave the list.
		If e.KeyCode = Keys.Tab Then
			'Tab or Shift Tab
			Dim CantMoveField As Boolean = False
			If CurrentFieldContainer Is Nothing Then
				'we know we've changed focus, but we don't have a current field
				CantMoveField = True
			Else
				Dim bIsShiftTab As Boolean = False
				'accounting for tab forward and backwards
				If (e.Modifiers And Keys.Shift) = Keys.Shift Then bIsShiftTab = True

				Dim ft As AreaType = CurrentFieldContainer.Template.AreaType
				Select Case ft
					Case AreaType.Header
						If bIsShiftTab Then
							If CurrentFieldContainer.GetPrevSelectableFieldIndex(m_selectedHeaderFieldIndex) = -1 Then
								CantMoveField = True
							Else
								SelectPrevField()
							End If
						Else
							' Leaving the last header field goes to the remembered body container
							' and its field. When none is remembered, it goes to the container
							' after the header.
							If CurrentFieldContainer.GetNextSelectableFieldIndex(m_selectedHeaderFieldIndex) = -1 Then
								'no more fields in the header box, so move down to the current body row
								If m_CurrentBodyContainerIndex >= 0 Then
									m_selectedContainerIndex = m_CurrentBodyContainerIndex
									Dim fIndex As Integer = 0
									Select Case m_fieldContainers.Item(m_CurrentBodyContainerIndex).Template.AreaType
										Case AreaType.GroupHeader : fIndex = m_selectedGroupHeaderFieldIndex
										Case AreaType.DataRow : fIndex = m_selectedDataFieldIndex
										Case AreaType.GroupFooter : fIndex = m_selectedGroupFooterFieldIndex
									End Select
									If fIndex >= 0 Then
										OnFieldFocused(m_fieldContainers.Item(m_CurrentBodyContainerIndex), fIndex, -1, -1, False)
									End If
								Else
									IncrementSelectedRow(1)
								End If
							Else
								SelectNextField()
							End If
						End If
					' From the body, Tab jumps straight to the footer's first field and Shift+Tab
					' to the header's last field. Fields inside body rows are reached with the
					' arrow keys.
					Case AreaType.GroupHeader, AreaType.DataRow, AreaType.GroupFooter
						If bIsShiftTab Then
							If m_headerContainerIndex >= 0 Then
								Dim SelectedField As Integer = m_fieldContainers(m_headerContainerIndex).GetLastAvailableFieldIndex
								If SelectedField <> -1 Then
									m_selectedContainerIndex = m_headerContainerIndex
									m_selectedHeaderFieldIndex = SelectedField
									OnFieldFocused(m_fieldContainers.Item(m_headerContainerIndex), SelectedField, -1, -1, False)
								Else
									CantMoveField = True
								End If
							Else
								CantMoveField = True
							End If
						Else
							If Me.m_footerContainerIndex >= 0 Then
								Dim SelectedField As Integer = Me.m_fieldContainers(Me.m_footerContainerIndex).GetFirstAvailableFieldIndex
								If SelectedField <> -1 Then
									Me.m_selectedContainerIndex = Me.m_footerContainerIndex
									Me.m_selectedFooterFieldIndex = SelectedField
									OnFieldFocused(m_fieldContainers.Item(m_footerContainerIndex), SelectedField, -1, -1, False)
								Else
									CantMoveField = True
								End If
							Else
								CantMoveField = True
							End If
						End If
					Case AreaType.Footer
						If bIsShiftTab Then
							If CurrentFieldContainer.GetPrevSelectableFieldIndex(m_selectedFooterFieldIndex) = -1 Then
								' Shift+Tab from the first footer field returns to the remembered
								' body container. When none is remembered, it goes to the
								' container above the footer.
								If Me.m_CurrentBodyContainerIndex >= 0 Then
									'you CAN shift tab out of the footer box into the current body row
									Me.m_selectedContainerIndex = Me.m_CurrentBodyContainerIndex
									Dim fIndex As Integer = 0
									Select Case Me.m_fieldContainers(Me.m_CurrentBodyContainerIndex).Template.AreaType
										Case AreaType.GroupHeader : fIndex = Me.m_selectedGroupHeaderFieldIndex
										Case AreaType.DataRow : fIndex = Me.m_selectedDataFieldIndex
										Case AreaType.GroupFooter : fIndex = Me.m_selectedGroupFooterFieldIndex
									End Select

									If fIndex >= 0 Then
										OnFieldFocused(Me.m_fieldContainers(Me.m_CurrentBodyContainerIndex), fIndex, -1, -1, False)
									End If
								Else
									IncrementSelectedRow(-1)
								End If
							Else
								SelectPrevField()
							End If
						Else
							If CurrentFieldContainer.GetNextSelectableFieldIndex(m_selectedFooterFieldIndex) = -1 Then
								CantMoveField = True
							Else
								SelectNextField()
							End If
						End If
				End Select
			End If

			' Invalidates only when the move happened inside the list.
			If CantMoveField Then
				MyBase.OnKeyUp(e)
			Else
				Invalidate()
			End If
		Else
			If CurrentFieldContainer Is Nothing Then Exit Sub
			' Left/Right move between fields where fields are selectable, and otherwise between
			' rows. Up/Down move between rows in the body and between fields in the header and
			' footer.
			Select Case e.KeyCode
				Case Keys.Enter : OnEnterPress()
				Case Keys.Left
					If CurrentFieldContainer.Template.AreaType <> AreaType.DataRow OrElse _
					 (m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Then
						SelectPrevField()
					Else
						IncrementSelectedRow(-1)
					End If
				Case Keys.Up
					Select Case CurrentFieldContainer.Template.AreaType
						Case AreaType.Header, AreaType.Footer
							SelectPrevField()
						Case AreaType.GroupHeader, AreaType.DataRow, AreaType.GroupFooter
							IncrementSelectedRow(-1)
					End Select
				Case Keys.Right
					If CurrentFieldContainer.Template.AreaType <> AreaType.DataRow OrElse _
					(m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Then
						SelectNextField()
					Else
						IncrementSelectedRow(1)
					End If
				Case Keys.Down
					Select Case CurrentFieldContainer.Template.AreaType
						Case AreaType.Header, AreaType.Footer
							SelectNextField()
						Case AreaType.GroupHeader, AreaType.DataRow, AreaType.GroupFooter
							IncrementSelectedRow(1)
					End Select
				Case Else
					MyBase.OnKeyUp(e)
			End Select
		End If
	End Sub

	Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
		' Records the press position for drag and fling calculations, and clears the drag flag
		' until a move passes the threshold.
		Me.m_AcceptMouseUp = True
		Me.m_currentButtonElement = Nothing
		Me.m_LastY = e.Y
		Me.m_LastX = e.X
		Me.m_LastYatMove = e.Y
		Me.m_LastXatMove = e.X
		Me.m_isDragScrolling = False

		' A tap during an inertial scroll only stops it. m_InScrollGrab then makes the matching
		' mouse up do nothing else.
		If m_tmrInertialScroll.Enabled Then
			m_InScrollGrab = True
			StopInertialScrolling()
			m_skipBufferRedraw = True
			Invalidate()
		Else
			'press a ButtonElement here so it is drawn pressed right away
			Dim fcIndex As Integer = FindContainerIndexByPoint(e.X, e.Y)
			If fcIndex >= 0 Then
				Dim FC As FieldContainer = m_fieldContainers.Item(fcIndex)

				Dim fIndex As Integer
				' The header and footer are hit-tested in control coordinates; body containers in
				' content coordinates.
				If FC.Template.AreaType = AreaType.Header Or FC.Template.AreaType = AreaType.Footer Then
					fIndex = FC.GetFieldIndexByPoint(e.X, e.Y)
				Else
					fIndex = FC.GetFieldIndexByPoint(e.X + Math.Abs(m_offsetX), e.Y + Math.Abs(m_offsetY))
				End If
				If fIndex >= 0 AndAlso TypeOf (FC.Template.Fields(fIndex)) Is ButtonElement Then
					Dim BT As ButtonElement = CType(FC.Template.Fields(fIndex), ButtonElement)

					' A selectable button is shown pressed immediately: the repaint plus a 100 ms
					' sleep make the pressed look visible before the mouse up releases it.
					If BT.IsSelectable Then
						If Not Me.Focused Then
							m_focusedFromClick = True
							MyBase.Focus()
						End If
						m_currentButtonElement = BT
						m_currentButtonElement.IsPressed = True

						SetSelectedContainerIndex(fcIndex)
						CurrentFieldIndex = fIndex

						Select Case FC.Template.AreaType
							Case AreaType.GroupHeader, AreaType.GroupFooter
								' Group containers clear the selected item, and data rows select
								' their item.
								SelectedDataSourceIndex = -1
							Case AreaType.DataRow
								SelectedDataSourceIndex = FC.DataSourceIndex
						End Select

						Refresh()
						System.Threading.Thread.Sleep(100)
					End If
				End If
			End If

			' Counts the press as a significant move, so a quick flick right after it can still
			' start inertial scrolling.
			m_LastSignificantMouseMoveTicks = Environment.TickCount
		End If
	End Sub

	Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
		MyBase.OnMouseMove(e)

		' Dragging scrolls only when the press started here, the pointer is over the body, and the
		' content is larger than the body.
		If m_AcceptMouseUp AndAlso m_recBody.Contains(e.X, e.Y) AndAlso (m_BodyMaxBottom > m_recBody.Height Or m_BodyMaxRight > m_recBody.Width) Then
			'Reset MouseDown Button: Needed to handle the case where we click down on the list but don't click up on it.
			If Not m_currentButtonElement Is Nothing AndAlso m_currentButtonElement.IsPressed Then
				m_currentButtonElement.IsPressed = False
				Me.Refresh()
			End If

			Dim deltaY As Integer = Math.Abs(e.Y - m_LastYatMove)
			Dim deltaX As Integer = Math.Abs(e.X - m_LastXatMove)
			StopInertialScrolling()

			Dim bUpdate As Boolean = False

			'Set our current scroll offsets based on the change in pixels since the last move command.
			If deltaY >= NorlanorDraw.ScaleCoordinate(5) Then
				' A vertical drag needs 5 scaled pixels since the last applied move. Dragging down
				' brings the offset toward 0 and reveals earlier rows, which counts as scrolling
				' upward.
				m_IsScrollingUpward = e.Y >= m_LastYatMove
				m_isDragScrolling = True
				m_offsetY += e.Y - m_LastYatMove
				m_LastYatMove = e.Y

				' Don't go beyond the starting or ending locations
				If m_offsetY > 0 Then m_offsetY = 0
				If m_offsetY < m_offsetYMAX Then m_offsetY = m_offsetYMAX

				If m_offsetY <> m_offsetYLastDrawn Then bUpdate = True
			End If

			' A horizontal drag uses a fixed 15-pixel threshold and is clamped between
			' m_offsetXMAX and 0.
			If deltaX >= 15 Then
				m_isDragScrolling = True
				m_offsetX += e.X - m_LastXatMove
				m_LastXatMove = e.X
				' Don't go beyond the starting or ending locations
				If m_offsetX > 0 Then m_offsetX = 0
				If m_offsetX < m_offsetXMAX Then m_offsetX = m_offsetXMAX
				bUpdate = True
			End If

			' While dragging, the editor is moved off-screen and the arrows are hidden. Both
			' timers are restarted, so the editor and arrows return 400 and 450 ms after the last
			' move.
			If bUpdate Then
				m_tmrReShowEditControl.Enabled = False
				m_tmrDrawArrowsWithMouseDown.Enabled = False
				HideEditControl()
				If m_offsetX = m_InertialTargetX Then m_UseScrollOptimizedDrawing = True
				m_drawArrows = False
				Invalidate()
				m_tmrDrawArrowsWithMouseDown.Enabled = True
				m_tmrReShowEditControl.Enabled = True
			End If

			If deltaX > m_InertialThreshhold Or deltaY > m_InertialThreshhold Then m_LastSignificantMouseMoveTicks = Environment.TickCount
		End If
	End Sub

	Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
		If m_AcceptMouseUp Then
			m_focusedFromClick = True

			'Perform an inertial scroll if all of the following conditions are met:
			' 1. Most recent threshhold-significant mouse move action was less than 400ms ago
			' 2. The mouse up action occured within our body rectangle
			' 3. We actually have elements that can be inertially scrolled - the Body element is larger than the rectangle.
			If Environment.TickCount - m_LastSignificantMouseMoveTicks < 400 AndAlso m_recBody.Contains(e.X, e.Y) AndAlso _
			   (m_BodyMaxBottom > m_recBody.Height Or m_BodyMaxRight > m_recBody.Width) Then

				Dim deltaY As Integer = Math.Abs(e.Y - m_LastY)
				Dim deltaX As Integer = Math.Abs(e.X - m_LastX)

				' The initial step per tick is 60% of the whole drag distance; a 100-pixel swipe
				' starts at 60 pixels per tick.
				m_InertialOffsetX = CInt(deltaX * 0.6)
				m_InertialOffsetY = CInt(deltaY * 0.6)

				If deltaY > m_InertialThreshhold Or deltaX > m_InertialThreshhold Then

					'don't let the X roll inertially if the move was below the threshhold
					If deltaX <= m_InertialThreshhold Then
						m_InertialTargetX = m_offsetX
					Else
						If Not m_SinglePageScroll Then
							'always jump to the beginning or end of the x axis
							m_InertialTargetX = If(e.X >= m_LastX, 0, m_offsetXMAX)
						Else
							'jump to paged horizontal set on the x axis
							m_InertialTargetX = If(e.X >= m_LastX, m_offsetX + m_recBody.Width, m_offsetX - m_recBody.Width)
						End If

						' Don't go beyond the starting or ending locations
						If m_InertialTargetX > 0 Then m_InertialTargetX = 0
						If m_InertialTargetX < m_offsetXMAX Then m_InertialTargetX = m_offsetXMAX
					End If

					If deltaY <= m_InertialThreshhold Then
						m_InertialTargetY = m_offsetY
					Else
						' Vertical flings jump to the top or bottom, or one body height further
						' when single-page scrolling is on. A downward swipe (e.Y increasing)
						' targets the top.
						If m_SinglePageScroll Then
							m_InertialTargetY = If(e.Y >= m_LastY, m_offsetY + m_recBody.Height, m_offsetY - m_recBody.Height)
							m_IsScrollingUpward = e.Y >= m_LastY
						Else
							m_InertialTargetY = If(e.Y >= m_LastY, 0, m_offsetYMAX)
							m_IsScrollingUpward = e.Y >= m_LastY
						End If
						' Don't go beyond the starting or ending locations
						If m_InertialTargetY > 0 Then m_InertialTargetY = 0
						If m_InertialTargetY < m_offsetYMAX Then m_InertialTargetY = m_offsetYMAX
					End If

					StartInertialScrolling()
				End If
			End If

			' Taps that neither dragged nor stopped a fling handle the arrows and row or field
			' selection.
			If Not m_isDragScrolling And Not m_InScrollGrab Then
				Dim bNoSelect As Boolean = False
				If m_ShowingArrowUp AndAlso m_recArrowUp.Contains(e.X, e.Y) Then
					'scroll one page up
					Dim offset As Integer = m_offsetY
					Dim b As Integer = m_recBody.Bottom
					' Moves the top visible container's bottom edge to the body bottom. With an
					' offset of -500, a body bottom of 300 and that container's bottom at 540, the
					' target is -500 + (300 - 40) = -240.
					Dim br As Rectangle = m_fieldContainers(m_TopVisibleBodyRegionIndex).Bounds
					Dim t As Integer = br.Bottom + m_offsetY
					Dim dif As Integer = b - t
					m_InertialTargetY = offset + dif
					m_IsScrollingUpward = True
					bNoSelect = True
				End If
				If m_ShowingArrowDown AndAlso m_recArrowDown.Contains(e.X, e.Y) Then
					Dim offset As Integer = m_offsetY
					' Moves the bottom visible container's top to the body top. An offset of -100,
					' a container top of 350 and a body top of 30 give -100 - 220 = -320.
					Dim br As Rectangle = m_fieldContainers(m_BottomVisibleBodyRegionIndex).Bounds
					Dim t As Integer = br.Top + m_offsetY - m_recBody.Top
					m_InertialTargetY = offset - t
					m_IsScrollingUpward = False
					bNoSelect = True
				End If
				If bNoSelect Then
					' Arrow paging animates in steps of a quarter of the body height.
					m_InertialOffsetY = m_recBody.Height \ 4
					If m_InertialTargetY > 0 Then m_InertialTargetY = 0
					If m_InertialTargetY < m_offsetYMAX Then m_InertialTargetY = m_offsetYMAX
					StartInertialScrolling()
				Else
					Dim clickedContainerIndex As Integer = FindContainerIndexByPoint(e.X, e.Y)
					If clickedContainerIndex >= 0 Then

						Dim FC As FieldContainer = m_fieldContainers.Item(clickedContainerIndex)
						Dim dontSelectTheField As Boolean = False

						' Containers that should offer a selectable field but have none ignore the
						' tap.
						If ((m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Or FC.Template.AreaType <> AreaType.DataRow) AndAlso _
						   FC.GetFirstAvailableFieldIndex = -1 Then dontSelectTheField = True

						If Not dontSelectTheField Then
							If FC.Template.AreaType = AreaType.DataRow AndAlso (m_styleFlags And ListStyle.SelectElements) <> ListStyle.SelectElements Then
								'a data row whose elements can't be selected: select the whole row
								Dim bContainerSameAsLastSelectedContainer As Boolean = False
								' A second tap on the already selected row raises FieldClicked for
								' a selectable field under it, then RowClicked; the first tap only
								' selects.
								If clickedContainerIndex = m_selectedContainerIndex Then bContainerSameAsLastSelectedContainer = True

								If Not Me.Focused Then MyBase.Focus()

								SetSelectedContainerIndex(clickedContainerIndex)
								CurrentFieldIndex = -1
								SelectedDataSourceIndex = FC.DataSourceIndex
								Me.m_CurrentBodyContainerIndex = clickedContainerIndex

								'the user clicked the row that was already selected
								If bContainerSameAsLastSelectedContainer Then
									Dim selectedFieldIndex As Integer = FC.GetFieldIndexByPoint(e.X + Math.Abs(m_offsetX), e.Y + Math.Abs(m_offsetY))
									If FC.IsFieldSelectable(selectedFieldIndex) Then OnFieldClicked(FC, selectedFieldIndex)
									OnDataRowClicked(FC)
								End If
							Else
								Dim selectedFieldIndex As Integer
								If FC.Template.AreaType = AreaType.Header Or FC.Template.AreaType = AreaType.Footer Then
									'header area or footer
									selectedFieldIndex = FC.GetFieldIndexByPoint(e.X, e.Y)
								Else
									selectedFieldIndex = FC.GetFieldIndexByPoint(e.X + Math.Abs(m_offsetX), e.Y + Math.Abs(m_offsetY))
								End If

								If selectedFieldIndex >= 0 Then
									If Not m_currentButtonElement Is Nothing Then m_currentButtonElement.IsPressed = False

									'only fields that can be selected get focused
									If FC.IsFieldSelectable(selectedFieldIndex) Then
										SetSelectedContainerIndex(clickedContainerIndex)
										CurrentFieldIndex = selectedFieldIndex

										Select Case FC.Template.AreaType
											Case AreaType.GroupHeader, AreaType.GroupFooter
												SelectedDataSourceIndex = -1
											Case AreaType.DataRow
												SelectedDataSourceIndex = FC.DataSourceIndex
										End Select
										If FC.Template.AreaType = AreaType.DataRow OrElse _
										   FC.Template.AreaType = AreaType.GroupHeader OrElse _
										   FC.Template.AreaType = AreaType.GroupFooter Then
											Me.m_CurrentBodyContainerIndex = clickedContainerIndex
										End If

										' Focusing may open an editor, a search or a dialog. The
										' click coordinates let a seek element tell an icon tap
										' from a text tap.
										OnFieldFocused(FC, selectedFieldIndex, e.X, e.Y, True)

										OnFieldClicked(FC, selectedFieldIndex)
									End If
								End If
							End If

							' After handling the tap, a truncated read-only value under the
							' pointer is offered through ShowContentBubble.
							If FC.Template.AreaType = AreaType.DataRow Then
								Dim fieldIndex As Integer = FC.GetFieldIndexByPoint(e.X + Math.Abs(m_offsetX), e.Y + Math.Abs(m_offsetY))
								If fieldIndex >= 0 AndAlso FC.IsFieldSelectable(fieldIndex) Then
									If TypeOf (FC.Template.Fields(fieldIndex)) Is DataElement Then
										ShowContentOfElement(FC, fieldIndex, CType(FC.Template.Fields(fieldIndex), DataElement))
									ElseIf TypeOf (FC.Template.Fields(fieldIndex)) Is MultiDataElement Then
										ShowContentOfElement(FC, fieldIndex, CType(FC.Template.Fields(fieldIndex), MultiDataElement))
									End If
								End If
							End If
						End If
					End If
				End If
			End If
			m_isDragScrolling = False
			' m_InScrollGrab stays set while a fling started by this gesture is running.
			If Not m_tmrInertialScroll Is Nothing AndAlso Not m_tmrInertialScroll.Enabled Then m_InScrollGrab = False
		End If

		' Any pressed button is released, even when the gesture was not accepted.
		If Not m_currentButtonElement Is Nothing Then
			m_currentButtonElement.IsPressed = False
			m_currentButtonElement = Nothing
			Invalidate()
		End If

		m_AcceptMouseUp = False
	End Sub

	Private Sub OnEnterPress()
		Dim FC As FieldContainer = CurrentFieldContainer

		Dim AllowNonEditSelect As Boolean = False

		If FC.Template.AreaType = AreaType.Header OrElse FC.Template.AreaType = AreaType.Footer Then
			AllowNonEditSelect = True
		Else
			' In the body, Enter acts only when the focused container lies within the visible
			' range recorded by the last draw.
			If Not (Me.m_selectedContainerIndex < Me.m_TopVisibleBodyRegionIndex OrElse Me.m_selectedContainerIndex > Me.m_BottomVisibleBodyRegionIndex) Then
				AllowNonEditSelect = True
			End If
		End If

		If AllowNonEditSelect Then
			If CurrentFieldIndex >= 0 Then
				' Buttons flash pressed for 100 ms before the click is raised, and OnFieldClicked
				' clears the pressed state.
				If TypeOf FC.Template.Fields(CurrentFieldIndex) Is ButtonElement Then
					Me.m_currentButtonElement = CType(FC.Template.Fields(CurrentFieldIndex), ButtonElement)
					m_currentButtonElement.IsPressed = True
					Me.Refresh()
					System.Threading.Thread.Sleep(100)
				End If
				OnFieldClicked(Me.CurrentFieldContainer, CurrentFieldIndex)
			ElseIf FC.Template.AreaType = AreaType.DataRow Then
				OnDataRowClicked(FC)
			End If
		End If
	End Sub

	Private Sub OnFieldFocused(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal FromClick As Boolean)
		' Stores the field as focused for its area, then starts the field's interaction. Seek
		' elements run or edit the search, filter elements open the filter dialog on click, and
		' editable data elements open a full-screen SIP, a valid-value dialog or the inline
		' editor.
		CurrentFieldIndex = FieldIndex
		Invalidate()

		If TypeOf FC.Template.Fields(FieldIndex) Is ListSeekElement Then
			Dim LSE As ListSeekElement = CType(FC.Template.Fields(FieldIndex), ListSeekElement)

			Dim ClickedOnIcon As Boolean = False
			' X and Y are -1 for keyboard focus, so only a real tap can hit the icon, which
			' occupies the element's rightmost IconWidth pixels.
			If LSE.IconWidth > 0 AndAlso X >= 0 AndAlso Y >= 0 Then
				Dim r As New Rectangle(FC.Bounds.Left + LSE.Bounds.Right - LSE.IconWidth + Math.Abs(m_offsetX), FC.Bounds.Y + LSE.Bounds.Y, LSE.IconWidth, LSE.Bounds.Height)
				If r.Contains(X, Y) Then ClickedOnIcon = True
			End If

			If ClickedOnIcon Then
				'It's already being editted
				If Not m_CurrentEditSeekElement Is Nothing AndAlso m_CurrentEditSeekElement Is LSE Then
					'Update the current text, just in case it changed
					If Not m_txtEdit Is Nothing Then LSE.Text = m_txtEdit.Text
				Else
					m_CurrentEditSeekElement = LSE
				End If
				' A search started from an icon tap uses the seek element's current text.
				PerformSeekElementSearch()
			Else
				If Not Me.Focused Then MyBase.Focus()

				'align the editor over the seek element
				m_CurrentEditSeekElement = CType(FC.Template.Fields(FieldIndex), ListSeekElement)
				m_CurrentEditContainer = FC
				m_CurrentEditFieldIndex = FieldIndex
				InitializeEditTextBox(True)
				m_CurrentEditControl = m_txtEdit
				With m_txtEdit
					.Multiline = True
					.WordWrap = m_CurrentEditSeekElement.WordWrap
					If .WordWrap Then
						.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
					Else
						.ScrollBars = System.Windows.Forms.ScrollBars.None
					End If
					Select Case m_CurrentEditSeekElement.ContentAlignment
						Case Alignment.TopLeft, Alignment.MidLeft, Alignment.BottomLeft
							.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
						Case Alignment.TopCenter, Alignment.MidCenter, Alignment.BottomCenter
							.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
						Case Alignment.TopRight, Alignment.MidRight, Alignment.BottomRight
							.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
					End Select
					.Mask = m_CurrentEditSeekElement.EditMask
					.MaxLength = 0
					.AutoCommitOnTextChanged = False
					.ForceCommitOnEnterKey = True
					.Text = m_CurrentEditSeekElement.Text
					.KillKeyboardInput = False
					.SelectAll()
				End With

				' The editor is inset by 2 scaled pixels on each side and leaves room for the icon
				' on the right.
				Dim offsetBuffer As Integer = NorlanorDraw.ScaleCoordinate(2)
				Dim pr As New Rectangle(offsetBuffer + Me.m_offsetX + m_CurrentEditContainer.Bounds.X + m_CurrentEditSeekElement.Bounds.X, _
				 offsetBuffer + Me.m_CurrentEditContainer.Bounds.Y + m_CurrentEditSeekElement.Bounds.Y, m_CurrentEditSeekElement.Bounds.Width - m_CurrentEditSeekElement.IconWidth - 3 - offsetBuffer * 2, m_CurrentEditSeekElement.Bounds.Height - offsetBuffer * 2)
				m_txtEdit.Bounds = pr

				m_txtEdit.Font = m_CurrentEditSeekElement.Font
				m_txtEdit.ForeColor = ThemeManager.CurrentTheme.GetColor("edit.text")
				m_txtEdit.BackColor = ThemeManager.CurrentTheme.GetColor("edit.back")

				m_txtEdit.Visible = True
				m_txtEdit.BringToFront()
				m_txtEdit.Focus()
			End If
		ElseIf TypeOf FC.Template.Fields(FieldIndex) Is ListFilterElement AndAlso FromClick Then
			If Not Focused Then MyBase.Focus()
			m_CurrentEditFilterElement = CType(FC.Template.Fields(FieldIndex), ListFilterElement)
			' The dialog is set up through shared state before it is shown. Cancelling, or
			' choosing the current filter set, changes nothing.
			ListFilterDialog.Initialize(m_CurrentEditFilterElement.FilterSets, m_CurrentEditFilterElement.CurrentFilterIndex)
			Dim filterDialog As New ListFilterDialog(Nothing)
			Dim filterResult As System.Windows.Forms.DialogResult = filterDialog.ShowDialog()
			filterDialog.Dispose()
			If filterResult <> System.Windows.Forms.DialogResult.OK Then Exit Sub
			If ListFilterDialog.SelectedIndex < 0 OrElse ListFilterDialog.SelectedIndex = m_CurrentEditFilterElement.CurrentFilterIndex Then Exit Sub
			'The filter has been changed.

			Dim prevFilterIndex As Integer = m_CurrentEditFilterElement.CurrentFilterIndex
			' The old set's conditions are removed and the new set's added under
			' SuspendDataUpdates. The list therefore rebuilds once at ResumeDataUpdates rather
			' than on every ConditionsChanged.
			SuspendDataUpdates()
			If prevFilterIndex >= 0 Then
				For Each cond As Condition In m_CurrentEditFilterElement.FilterSets(prevFilterIndex).Filters
					If m_filters.Contains(cond) Then m_filters.Remove(cond)
				Next
			End If

			m_CurrentEditFilterElement.CurrentFilterIndex = ListFilterDialog.SelectedIndex
			If m_CurrentEditFilterElement.CurrentFilterIndex >= 0 Then
				' The list-wide logical operator is taken from the chosen set.
				m_filters.LogicalOperator = m_CurrentEditFilterElement.FilterSets(m_CurrentEditFilterElement.CurrentFilterIndex).Filters.LogicalOperator
				For Each cond As Condition In m_CurrentEditFilterElement.FilterSets(m_CurrentEditFilterElement.CurrentFilterIndex).Filters
					m_filters.Add(cond)
				Next
			End If

			ResumeDataUpdates()
		Else
			If Me.Focused = False Then MyBase.Focus()

			' If not editable, no need to go further here.
			If FC.IsFieldEditable(FieldIndex) = False Then Return

			' Get the targetted element
			Dim datael As DataElement = CType(FC.Template.Fields(FieldIndex), DataElement)

			If datael.EditFullScreen Then
				' need to display fullscreen sip editor so make sure we dont react to only finger down event
				If FromClick = False Then Return

				' The SIP kind follows the edit mask. Date and time masks also pass the element's
				' format string, and any mask not listed asks for the numeric SIP.
				Dim e As New ShowSipEventArgs()

				Select Case datael.EditMask
					Case EditMask.None
						e.SipType = SipType.ShowStandard
					Case EditMask.Dates
						e.SipType = SipType.ShowDate
						e.DateFormatString = datael.FormatString
					Case EditMask.Times
						e.SipType = SipType.ShowTime
						e.DateFormatString = datael.FormatString
					Case EditMask.DateTimes
						e.SipType = SipType.ShowDateTime
						e.DateFormatString = datael.FormatString
					Case Else
						e.SipType = SipType.ShowNumeric
				End Select

				' set the target information
				e.TargetPropertyType = datael.PropertyType
				' The receiver gets the data object, property name and type, so it can write the
				' value itself.
				e.TargetDataSource = FC.DataObject
				e.TargetPropertyName = datael.PropertyName
				e.TextRK = datael.FieldDisplayNameRK
				e.Mask = datael.EditMask
				e.MaxLen = datael.EditMaxLength
				e.PasswordChar = datael.PasswordChar

				e.EditFullScreen = True

				RaiseEvent ShowSip(Me, e)

			ElseIf Not String.IsNullOrEmpty(datael.ValidValueKey) Then
				'Only open the valid value dialog when the field was clicked, like a ComboBox
				If Not Me.m_focusedFromClick Then Exit Sub

				' The dialog is initialised with the element and container before it is created,
				' and the list is refreshed only after OK.
				SelectValidValueDialog.Initialize(datael, FC)
				Dim sel As New SelectValidValueDialog("Norlanor_SelectValidValueDialog.fbp")
				If sel.ShowDialog = System.Windows.Forms.DialogResult.OK Then
					Me.Refresh()
				End If
				sel.Dispose()

			Else
				OnEditStart(FC, FieldIndex)
			End If
		End If

	End Sub

	Private Sub OnFieldClicked(ByVal FC As FieldContainer, ByVal FieldIndex As Integer)
		Dim B As UIElementBase = FC.Template.Fields(FieldIndex)

		' On a collapsible group header, a click toggles expansion on both the DataGroup and its
		' container, then rebuilds all containers. That re-lays out every Top and recomputes the
		' scroll range.
		If FC.Template.AreaType = AreaType.GroupHeader AndAlso (m_styleFlags And ListStyle.GroupCanCollapse) = ListStyle.GroupCanCollapse Then
			If (m_styleFlags And ListStyle.GroupCanCollapse) = ListStyle.GroupCanCollapse Then
				m_dataGroups(FC.DataGroupIndex).IsGroupExpanded = Not m_dataGroups(FC.DataGroupIndex).IsGroupExpanded 'the data obj
				FC.IsGroupExpanded = Not FC.IsGroupExpanded 'the field container

				BuildFieldContainers()

				ResetScrollPositionIndicator() 'mainly so its height wont fall outside the size of the list
				m_skipBufferRedraw = False
				m_drawArrows = True
				m_RefreshContainerIndexes.Clear()
				Me.Invalidate()

				' The clicked group header keeps its index, because only containers after it
				' change, so it can be scrolled into view by index.
				Me.ScrollContainerToVisibleArea(m_selectedContainerIndex, False)
			End If
		Else
			'Reset MouseDown ButtonElement if appropriate
			If TypeOf (B) Is ButtonElement Then
				' Only the button pressed by this gesture counts; for any other button nothing is
				' raised.
				If B IsNot m_currentButtonElement Then Return

				CType(B, ButtonElement).IsPressed = False
				Me.Invalidate()
				NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_CLICK)

			ElseIf TypeOf (B) Is CheckBoxElement Then
				EditCheckBoxElement(FC, FieldIndex, CType(B, CheckBoxElement))
			Else
				Dim DE As MultiDataElement = TryCast(B, MultiDataElement)
			End If
		End If

		Dim ParentForm As Control = Me.TopLevelControl
		' Updates the element's state from the data object before the click is reported. The event
		' rectangle is in control coordinates and includes the scroll offset.
		B.SetCurrentState(FC.DataObject)

		Dim FieldArgs As New FieldClickedEventArgs(FC.Template.AreaType, FC.DataSourceIndex, FieldIndex, B, New Rectangle(FC.Bounds.X + B.Bounds.X + m_offsetX, FC.Bounds.Y + B.Bounds.Y + m_offsetY, B.Bounds.Width, B.Bounds.Height))
		RaiseEvent FieldClicked(Me, FieldArgs)
	End Sub

	Private Sub OnDataRowClicked(ByVal FC As FieldContainer)
		Invalidate()
		' The row rectangle is converted to control coordinates with the current offsets.
		Dim e As New RowClickedEventArgs(FC.DataSourceIndex, New Rectangle(FC.Bounds.X + m_offsetX, FC.Bounds.Y + m_offsetY, FC.Bounds.Width, FC.Bounds.Height))
		RaiseEvent RowClicked(Me, e)
	End Sub

	Private Sub IncrementSelectedRow(ByVal Adjustment As Integer)
		Dim newContainer As Integer = m_selectedContainerIndex + Adjustment
		' Stepping past either end hands focus to the next or previous control of the top-level
		' form. The direction is recorded for the receiving IExtendedFocusControl.
		If newContainer < 0 OrElse newContainer >= m_fieldContainers.Count Then
			If Adjustment > 0 Then
				If Me.Parent Is Nothing Then Exit Sub
				Me.m_isMovingNextFocus = True
				Me.TopLevelControl.SelectNextControl(Me, True, True, True, True)
			Else
				If Me.Parent Is Nothing Then Exit Sub
				Me.m_isMovingNextFocus = False
				Me.TopLevelControl.SelectNextControl(Me, False, True, True, True)
			End If
			Exit Sub
		End If

		SetSelectedContainerIndex(newContainer)
		Dim FC As FieldContainer = CurrentFieldContainer
		Dim FieldIndex As Integer = CurrentFieldIndex

		Dim DontSelectTheField As Boolean = False
		' Containers that offer no selectable field are skipped by recursing one more step in the
		' same direction. The recursion stops at the ends, where focus leaves the list.
		If ((m_styleFlags And ListStyle.SelectElements) = ListStyle.SelectElements Or FC.Template.AreaType <> AreaType.DataRow) AndAlso _
		   FC.GetFirstAvailableFieldIndex = -1 Then
			DontSelectTheField = True
		End If

		If DontSelectTheField Then
			Call IncrementSelectedRow(Adjustment)
			m_skipBufferRedraw = False
			Exit Sub
		End If

		' Keeps the same field index across rows when possible; moving from field 2 of one row
		' keeps field 2 on the next if it is selectable there.
		If Not FC.IsFieldSelectable(FieldIndex) Then FieldIndex = FC.GetFirstAvailableFieldIndex

		Select Case FC.Template.AreaType
			' Group containers become the remembered body container and clear the item selection.
			' A data row selects its item through the setter, which also scrolls it into view.
			Case AreaType.GroupHeader, AreaType.GroupFooter
				m_CurrentBodyContainerIndex = newContainer
				SelectedDataSourceIndex = -1
				ScrollContainerToVisibleArea(m_selectedContainerIndex, False)
			Case AreaType.DataRow
				SelectedDataSourceIndex = FC.DataSourceIndex
		End Select

		If FC.Template.AreaType = AreaType.DataRow AndAlso (m_styleFlags And ListStyle.SelectElements) <> ListStyle.SelectElements Then
			Invalidate()
			If Not Focused Then MyBase.Focus()
		Else
			OnFieldFocused(FC, FieldIndex, -1, -1, False)
		End If
	End Sub

	Private Sub SelectNextField()
		Dim FC As FieldContainer = CurrentFieldContainer
		If FC Is Nothing Then Return

		Dim fieldIndex As Integer = FC.GetNextSelectableFieldIndex(CurrentFieldIndex)
		If fieldIndex >= 0 Then
			OnFieldFocused(FC, fieldIndex, -1, -1, False)
		Else
			IncrementSelectedRow(1)
		End If
	End Sub

	Private Sub SelectPrevField()
		Dim FC As FieldContainer = CurrentFieldContainer
		If FC Is Nothing Then Return

		Dim fieldIndex As Integer = FC.GetPrevSelectableFieldIndex(CurrentFieldIndex)
		If fieldIndex >= 0 Then
			OnFieldFocused(FC, fieldIndex, -1, -1, False)
		Else
			IncrementSelectedRow(-1)
		End If
	End Sub

	Private Sub ScrollContainerToVisibleArea(ByVal ContainerIndex As Integer, ByVal Animate As Boolean)
		' Header, footer and fully visible containers need no scrolling.
		Dim FC As FieldContainer = m_fieldContainers(ContainerIndex)

		'we only need to scroll if its one of them Body Containers
		If Not (FC.Template.AreaType = AreaType.DataRow Or FC.Template.AreaType = AreaType.GroupHeader Or FC.Template.AreaType = AreaType.GroupFooter) OrElse IsContainerFullyVisible(FC) Then Exit Sub

		m_skipBufferRedraw = False

		Dim offset As Integer
		' Containers after the top visible one are aligned to the body bottom, and the others to
		' the top. Example: a container bottom of 500 with a body bottom of 230 gives m_offsetY =
		' -270.
		If ContainerIndex > Me.m_TopVisibleBodyRegionIndex Then
			offset = m_fieldContainers(ContainerIndex).Bounds.Bottom - m_recBody.Bottom
			m_IsScrollingUpward = False
		Else
			offset = m_fieldContainers(ContainerIndex).Bounds.Top - m_recBody.Top
			m_IsScrollingUpward = True
		End If


		If Animate Then
			' Animated scrolls step a quarter of the distance per tick and are clamped to the
			' scroll range.
			m_InertialOffsetY = Math.Abs(Math.Abs(m_offsetY) - offset) \ 4
			m_InertialTargetY = offset * -1
			If m_InertialTargetY > 0 Then m_InertialTargetY = 0
			If m_InertialTargetY < m_offsetYMAX Then m_InertialTargetY = m_offsetYMAX

			StartInertialScrolling()
		Else
			' Clearing the visible-edge cache makes the next draw search from an end of the list.
			m_TopVisibleBodyRegionIndex = -1
			m_BottomVisibleBodyRegionIndex = -1
			m_offsetY = offset * -1
			Invalidate()
		End If
	End Sub

	Private Sub ScrollContainerToTop(ByVal ContainerIndex As Integer)
		Dim FC As FieldContainer = m_fieldContainers(ContainerIndex)
		If Not (FC.Template.AreaType = AreaType.DataRow Or FC.Template.AreaType = AreaType.GroupHeader Or FC.Template.AreaType = AreaType.GroupFooter) Then Exit Sub

		m_skipBufferRedraw = False

		' Aligns the container's top with the body top; Seek uses this.
		Dim offset As Integer = Me.m_fieldContainers(ContainerIndex).Bounds.Top - m_recBody.Top
		m_IsScrollingUpward = True

		m_TopVisibleBodyRegionIndex = -1
		m_BottomVisibleBodyRegionIndex = -1
		m_offsetY = offset * -1
		Invalidate()
	End Sub

	Private Sub StartInertialScrolling()
		' Stops the idle timers and hides the editor while scrolling. The inertial timer starts at
		' 10 ms, and its tick lengthens the interval until the scroll ends.
		m_tmrDrawArrowsWithMouseDown.Enabled = False
		m_tmrReShowEditControl.Enabled = False
		ContextMenu = Nothing
		HideEditControl()
		m_InScrollGrab = True
		m_tmrInertialScroll.Interval = 10
		m_tmrInertialScroll.Enabled = True
	End Sub

	Private Sub StopInertialScrolling()
		m_tmrInertialScroll.Enabled = False
	End Sub

	Private Sub HideEditControl()
		' Moves the editor left by its own width, out of view, without hiding it. It therefore
		' stays visible and keeps focus, so the edit session that its LostFocus would end
		' continues.
		If Not m_CurrentEditControl Is Nothing AndAlso m_CurrentEditControl.Visible Then
			m_CurrentEditControl.Left = m_CurrentEditControl.Width * -1
		End If
	End Sub

	Private Sub ReShowEditControl()
		If m_CurrentEditControl Is Nothing Then Exit Sub

		Dim offset As Integer = NorlanorDraw.ScaleCoordinate(2)
		If Not m_CurrentEditDataElement Is Nothing Then
			' Recomputes the editor's bounds from the current offsets. A data element editor is
			' moved back only when it fits entirely inside the body; otherwise it stays
			' off-screen.
			Dim newBounds As New Rectangle(offset + m_offsetX + m_CurrentEditContainer.Bounds.X + m_CurrentEditDataElement.Bounds.X, offset + m_offsetY + m_CurrentEditContainer.Bounds.Y + m_CurrentEditDataElement.Bounds.Y, m_CurrentEditDataElement.Bounds.Width - (offset * 2), m_CurrentEditDataElement.Bounds.Height - (offset * 2))
			If Not m_recBody.Contains(newBounds) Then Exit Sub
			m_CurrentEditControl.Bounds = newBounds
		ElseIf Not m_CurrentEditSeekElement Is Nothing Then
			m_CurrentEditControl.Bounds = New Rectangle(offset + Me.m_offsetX + m_CurrentEditContainer.Bounds.X + m_CurrentEditSeekElement.Bounds.X, _
			 offset + Me.m_CurrentEditContainer.Bounds.Y + m_CurrentEditSeekElement.Bounds.Y, m_CurrentEditSeekElement.Bounds.Width - m_CurrentEditSeekElement.IconWidth - 1 - offset * 2, m_CurrentEditSeekElement.Bounds.Height - offset * 2)
		ElseIf Not m_CurrentEditFilterElement Is Nothing Then
			m_CurrentEditControl.Bounds = New Rectangle(offset + Me.m_offsetX + m_CurrentEditContainer.Bounds.X + m_CurrentEditFilterElement.Bounds.X, _
			 offset + Me.m_CurrentEditContainer.Bounds.Y + m_CurrentEditFilterElement.Bounds.Y, m_CurrentEditFilterElement.Bounds.Width - offset * 2, m_CurrentEditFilterElement.Bounds.Height - offset * 2)
		End If
	End Sub

	Private Sub InitializeEditTextBox(ByVal EditingSeekElement As Boolean)
		' One editor is created lazily and reused for every edit, and its LostFocus, SIP and
		' Commit handlers are attached once.
		If m_txtEdit Is Nothing Then
			Me.m_txtEdit = New UIEditingTextBox
			With m_txtEdit
				.BackColor = Color.Green
				.Visible = False
				.Parent = Me
				AddHandler .LostFocus, AddressOf _EditControl_LostFocus
				AddHandler .ShowSIP, AddressOf m_txtEdit_ShowSIP
				AddHandler .HideSIP, AddressOf m_txtEdit_HideSIP
				AddHandler .Commit, AddressOf _EditControl_Commit
			End With
			m_txtEdit.BackColor = ThemeManager.CurrentTheme.GetColor("edit.back")
			m_txtEdit.ForeColor = ThemeManager.CurrentTheme.GetColor("edit.text")
		End If

		' KeyUp handlers are swapped on each use: seek elements get the handler without the Enter
		' row advance. Removing both first prevents duplicate subscriptions.
		RemoveHandler m_txtEdit.KeyUp, AddressOf _EditControl_KeyUp
		RemoveHandler m_txtEdit.KeyUp, AddressOf _EditControl_SpectialElement_KeyUp
		If EditingSeekElement Then
			AddHandler m_txtEdit.KeyUp, AddressOf _EditControl_SpectialElement_KeyUp
		Else
			AddHandler m_txtEdit.KeyUp, AddressOf _EditControl_KeyUp
		End If
	End Sub

	Private Sub EditCheckBoxElement(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal CBE As Norlanor.Forms.CheckBoxElement)
		' Toggles a checkbox only when it is editable, the list is enabled and the edit conditions
		' pass. EditStarting and EditCommitting can both cancel, and EditCommitted follows a
		' revalidation.
		If Not (CBE.IsEditable AndAlso Me.Enabled AndAlso CBE.EditConditions.EvaluateByLogicalOperator(FC.DataObject)) Then Exit Sub

		Dim e As New EditStartingEventArgs(FC.DataSourceIndex, FieldIndex, CBE)
		RaiseEvent EditStarting(Me, e)
		If Not e.Cancel Then
			Dim currVal As Boolean = CBool(CBE.GetRawPropertyValue(FC.DataObject))
			Dim newVal As Boolean = Not currVal

			Dim e2 As New EditCommittingEventArgs(FC.DataSourceIndex, FieldIndex, CBE, currVal, newVal)
			RaiseEvent EditCommitting(Me, e2)
			If Not e2.Cancel Then
				CBE.ReversePropertyValue(FC.DataObject)
				Invalidate()
				Me.Validate()
				RaiseEvent EditCommitted(Me, New EditCommittedEventArgs(FC.DataSourceIndex, FieldIndex, CBE, currVal, newVal))
			End If
		End If
	End Sub

	Private Sub ShowContentOfElement(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal s As DataElement)
		' Editable elements get an editor instead, so only truncated read-only text is offered.
		If Not (Me.Enabled AndAlso Not s.IsEditable AndAlso s.IsTextTruncated(FC.DataObject)) Then Exit Sub
		Dim e As New ShowTruncatedContentEventArgs
		' The last dotted segment of the property path names the value; 'Customer.Name' gives
		' 'Name'.
		Dim stringSplitters() As String = Split(s.PropertyName, ".")
		e.ElementName = stringSplitters(UBound(stringSplitters))
		e.ElementContent = s.GetTextFromData(FC.DataObject)
		e.ElementLength = e.ElementContent.Length

		RaiseEvent ShowContentBubble(Me, e)
	End Sub

	Private Sub ShowContentOfElement(ByVal FC As FieldContainer, ByVal FieldIndex As Integer, ByVal s As MultiDataElement)
		If Not (Me.Enabled AndAlso s.IsTextTruncated(FC.DataObject)) Then Exit Sub
		Dim stringDisplay As String = ""
		Dim e As New ShowTruncatedContentEventArgs
		' The names of all bound properties are joined with spaces.
		For Each de As ElementDataSource In s.ElementDataList
			Dim stringSplitters() As String = Split(de.PropertyName, ".")
			stringDisplay = stringDisplay & stringSplitters(UBound(stringSplitters)) & " "
		Next
		e.ElementName = stringDisplay
		e.ElementContent = s.GetTextFromData(FC.DataObject)
		e.ElementLength = e.ElementContent.Length

		RaiseEvent ShowContentBubble(Me, e)
	End Sub

	Private Sub OnEditStart(ByVal FC As FieldContainer, ByVal FieldIndex As Integer)
		' Taking focus back from a visible editor ends the previous edit through its LostFocus
		' before the new one starts.
		If m_CurrentEditControl IsNot Nothing AndAlso m_CurrentEditControl.Visible Then
			MyBase.Focus()
		End If

		m_CurrentEditDataElement = CType(FC.Template.Fields(FieldIndex), DataElement)
		m_CurrentEditContainer = FC
		m_CurrentEditFieldIndex = FieldIndex

		Dim e As New EditStartingEventArgs(FC.DataSourceIndex, FieldIndex, m_CurrentEditDataElement)
		' Handlers can cancel, in which case the edit state is cleared and no editor is shown.
		RaiseEvent EditStarting(Me, e)
		If e.Cancel Then
			m_CurrentEditDataElement = Nothing
			m_CurrentEditContainer = Nothing
			m_CurrentEditFieldIndex = -1
			Exit Sub
		End If

		Dim ValueToEdit As Object = m_CurrentEditDataElement.GetRawPropertyValue(FC.DataObject)
		Dim usesValidValueDialog As Boolean = False
		' Valid-value keys and enum types, plain or nullable, get no inline text editor.
		If m_CurrentEditDataElement.ValidValueKey.Length > 0 Then usesValidValueDialog = True
		If (Not m_CurrentEditDataElement.PropertyType Is Nothing) AndAlso m_CurrentEditDataElement.PropertyType.IsEnum Then usesValidValueDialog = True
		If m_CurrentEditDataElement.TypeIsNullableGeneric AndAlso m_CurrentEditDataElement.UnderlyingPropertyType.IsEnum Then usesValidValueDialog = True

		If Not usesValidValueDialog Then
			InitializeEditTextBox(False)
			With m_txtEdit
				.Multiline = True
				.WordWrap = m_CurrentEditDataElement.WordWrap
				.AcceptsReturn = m_CurrentEditDataElement.WordWrap
				.AcceptsTab = False
				.TabStop = False
				.TabIndex = Me.TabIndex

				If .WordWrap Then
					.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
				Else
					.ScrollBars = System.Windows.Forms.ScrollBars.None
				End If
				Select Case m_CurrentEditDataElement.ContentAlignment
					Case Alignment.TopLeft, Alignment.MidLeft, Alignment.BottomLeft
						.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
					Case Alignment.TopCenter, Alignment.MidCenter, Alignment.BottomCenter
						.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
					Case Alignment.TopRight, Alignment.MidRight, Alignment.BottomRight
						.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
				End Select
				.PasswordChar = m_CurrentEditDataElement.PasswordChar
				.Mask = m_CurrentEditDataElement.EditMask
				.MaxLength = m_CurrentEditDataElement.EditMaxLength
				' Elements with validation commit on every text change, so errors update while
				' typing.
				.AutoCommitOnTextChanged = Me.m_CurrentEditDataElement.HasValidation
				.ForceCommitOnEnterKey = m_CurrentEditDataElement.ForceCommitOnEnterKey
				' The raw value is kept in Tag, and OnEditCommitting uses a DateTime Tag instead
				' of the text.
				.Tag = m_CurrentEditDataElement.GetRawPropertyValue(FC.DataObject)
				Select Case .Mask
					' Date and time masks show formatted text and block typing.
					Case EditMask.Dates, EditMask.Times, EditMask.DateTimes
						.Text = m_CurrentEditDataElement.GetTextFromData(FC.DataObject)
						.KillKeyboardInput = True
					Case Else
						.Text = m_CurrentEditDataElement.GetRawText(FC.DataObject)
						.KillKeyboardInput = False
				End Select
				.SelectAll()
				m_CurrentEditControl = m_txtEdit
			End With
		Else
			' No inline editor exists for these types, so nothing opens.
			m_CurrentEditDataElement = Nothing
			m_CurrentEditContainer = Nothing
			m_CurrentEditFieldIndex = -1
			Exit Sub
		End If

		With m_CurrentEditControl
			Dim offsetBuffer As Integer = NorlanorDraw.ScaleCoordinate(2)
			' Editor bounds are the element's position inside its container plus the scroll
			' offsets, inset by 2 scaled pixels on each side.
			.Bounds = New Rectangle(offsetBuffer + Me.m_offsetX + FC.Bounds.X + m_CurrentEditDataElement.Bounds.X, _
			 offsetBuffer + Me.m_offsetY + FC.Bounds.Y + m_CurrentEditDataElement.Bounds.Y, m_CurrentEditDataElement.Bounds.Width - offsetBuffer * 2, m_CurrentEditDataElement.Bounds.Height - offsetBuffer * 2)
			.Font = m_CurrentEditDataElement.Font
			.Visible = True
			.BringToFront()
			.Focus()
		End With
	End Sub

	Private Sub OnEditCommitting()
		' Converts the editor contents to the property type, compares them with the current value,
		' and writes back only on a change or when ForceCommitOnEnterKey is set.
		If Not m_CurrentEditDataElement Is Nothing Then
			' The text is used unless Tag holds a DateTime. In that case the Tag is used,
			' truncated to the date for the Dates mask, or Nothing when a nullable property's Tag
			' is the logical null.
			Dim textInEdit As Object = If(Not (m_txtEdit.Tag IsNot Nothing AndAlso (TypeOf m_txtEdit.Tag Is System.DateTime Or TypeOf m_txtEdit.Tag Is System.DateTime)), m_txtEdit.Text, If(Not (Me.m_CurrentEditDataElement.TypeIsNullableGeneric AndAlso Norlanor.Util.NullUtil.IsLogicalNull(m_txtEdit.Tag)), If(m_txtEdit.Mask <> EditMask.Dates, m_txtEdit.Tag, CType(m_txtEdit.Tag, System.DateTime).Date), Nothing))
			Dim newValue As Object = textInEdit
			Dim oldValue As Object = m_CurrentEditDataElement.GetRawPropertyValue(m_CurrentEditContainer.DataObject)

			' Non-empty input is converted with the invariant culture, and enums are built from
			' their underlying value. Empty text becomes the type's logical null for non-nullable
			' properties and Nothing for nullable ones. For example, '12.5' for a Decimal property
			' gives 12.5 whatever the device culture.
			If Not m_CurrentEditDataElement.TypeIsNullableGeneric Then
				If Not textInEdit Is Nothing AndAlso (Not TypeOf textInEdit Is String OrElse CStr(textInEdit).Length <> 0) Then
					If Not m_CurrentEditDataElement.PropertyType.IsEnum Then
						newValue = Convert.ChangeType(textInEdit, m_CurrentEditDataElement.PropertyType, System.Globalization.CultureInfo.InvariantCulture)
					Else
						newValue = System.Enum.ToObject(m_CurrentEditDataElement.PropertyType, textInEdit)
					End If
				Else
					newValue = Norlanor.Util.NullUtil.GetLogicalNull(m_CurrentEditDataElement.PropertyType)
					If m_CurrentEditDataElement.PropertyType.IsEnum Then newValue = System.Enum.ToObject(m_CurrentEditDataElement.PropertyType, newValue)
				End If
			Else
				If Not textInEdit Is Nothing AndAlso (Not TypeOf textInEdit Is String OrElse CStr(textInEdit).Length <> 0) Then
					If Not m_CurrentEditDataElement.UnderlyingPropertyType.IsEnum Then
						If m_CurrentEditDataElement.UnderlyingPropertyType Is textInEdit.GetType Then
							newValue = textInEdit
						Else
							newValue = Convert.ChangeType(textInEdit, m_CurrentEditDataElement.UnderlyingPropertyType, System.Globalization.CultureInfo.InvariantCulture)
						End If
					Else
						newValue = System.Enum.ToObject(m_CurrentEditDataElement.UnderlyingPropertyType, textInEdit)
					End If
				Else
					newValue = Nothing
				End If
			End If

			Dim modified As Boolean = False
			' A change is any Nothing/non-Nothing difference, differing enum integer values,
			' unequal value types or unequal strings. Other reference values count as unchanged.
			If (oldValue Is Nothing AndAlso Not newValue Is Nothing) Then
				modified = True
			ElseIf (newValue Is Nothing AndAlso Not oldValue Is Nothing) Then
				modified = True
			ElseIf Not oldValue Is Nothing AndAlso Not newValue Is Nothing Then
				If oldValue.GetType.IsEnum Then
					If CInt(oldValue).Equals(CInt(newValue)) = False Then
						modified = True
					End If
				ElseIf oldValue.GetType.IsValueType Then
					If CType(oldValue, ValueType).Equals(newValue) = False Then
						modified = True
					End If
				Else
					If TypeOf (oldValue) Is String AndAlso CStr(oldValue).Equals(newValue) = False Then
						modified = True
					End If
				End If
			End If

			If modified OrElse m_CurrentEditDataElement.ForceCommitOnEnterKey Then
				Dim e As New EditCommittingEventArgs(m_CurrentEditContainer.DataSourceIndex, m_CurrentEditFieldIndex, m_CurrentEditDataElement, oldValue, newValue)
				RaiseEvent EditCommitting(Me, e)
				' A cancelled commit leaves the property and the editor as they are.
				If e.Cancel Then Exit Sub

				m_CurrentEditDataElement.SetPropertyValue(m_CurrentEditContainer.DataObject, newValue)

				Invalidate()
				' Revalidates so that error marks reflect the new value.
				Me.Validate()
				RaiseEvent EditCommitted(Me, New EditCommittedEventArgs(m_CurrentEditContainer.DataSourceIndex, m_CurrentEditFieldIndex, m_CurrentEditDataElement, oldValue, newValue))
			End If
		ElseIf Not m_CurrentEditSeekElement Is Nothing Then
			' Committing a seek element stores the typed text and runs the search.
			m_CurrentEditSeekElement.Text = m_txtEdit.Text
			PerformSeekElementSearch()
		Else 'not used
			Dim selectedfilter As ListFilterElement = m_CurrentEditFilterElement
		End If
	End Sub

	Friend Sub OnEditEnd()
		' Hides the editor and clears every edit reference; this runs when the editor loses focus.
		If Not m_CurrentEditControl Is Nothing Then m_CurrentEditControl.Visible = False
		m_CurrentEditDataElement = Nothing
		m_CurrentEditContainer = Nothing
		m_CurrentEditFieldIndex = -1
		m_CurrentEditControl = Nothing
		m_CurrentEditSeekElement = Nothing
		m_CurrentEditFilterElement = Nothing
	End Sub

	Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
		' Clears the click flag, so the next focus arrival is treated as tabbing, and repaints to
		' drop the focus highlight.
		m_focusedFromClick = False
		Invalidate()
		MyBase.OnLostFocus(e)
	End Sub

	Protected Overrides Sub OnResize(ByVal e As EventArgs)
		MyBase.OnResize(e)
		If IsDisposed Then Exit Sub

		' The cached bitmaps have the old size, so they are released and recreated on the next
		' paint.
		DisposeGraphicsBuffers()
		m_recBody = New Rectangle(0, 0, Width, Height)

		If (m_styleFlags And ListStyle.ShowHeader) = ListStyle.ShowHeader Then
			m_recBody.Y += m_headerTemplate.Height
			m_recBody.Height -= m_headerTemplate.Height
		End If

		If (m_styleFlags And ListStyle.ShowFooter) = ListStyle.ShowFooter Then
			m_recBody.Height -= m_footerTemplate.Height
		End If

		' Keeps the footer pinned to the new bottom edge.
		If Not m_fieldContainers Is Nothing AndAlso m_footerContainerIndex > -1 Then
			m_fieldContainers.Item(m_footerContainerIndex).Top = Me.Height - m_fieldContainers.Item(m_footerContainerIndex).Bounds.Height
		End If

		'This code keeps the user from shrinking the list beyond the minimum height required to 
		'Properly draw the rows of the list
		Dim minheight As Integer = m_dataTemplate.Height
		'whichever is larger, the groupheader or the data template?
		If (m_styleFlags And ListStyle.ShowGroupHeader) = ListStyle.ShowGroupHeader AndAlso m_groupHeaderTemplate.Height > minheight Then minheight = m_groupHeaderTemplate.Height
		If (m_styleFlags And ListStyle.ShowGroupFooter) = ListStyle.ShowGroupFooter AndAlso m_groupFooterTemplate.Height > minheight Then minheight = m_groupFooterTemplate.Height
		If (m_styleFlags And ListStyle.ShowHeader) = ListStyle.ShowHeader Then
			minheight += m_headerTemplate.Height
		End If
		If (m_styleFlags And ListStyle.ShowFooter) = ListStyle.ShowFooter Then
			minheight += m_footerTemplate.Height
		End If
		' Growing the height back to the minimum keeps the tallest body container plus the header
		' and footer on screen.
		If Height < minheight Then Height = minheight

		' Recomputes the scroll limits and clamps the offset into the new range.
		SetOffsetsMax()
		If m_offsetY < m_offsetYMAX Then m_offsetY = m_offsetYMAX

		ResetScrollPositionIndicator() 'mainly so its height wont fall outside the size of the list

		'Make sure the current selected row is visible before showing the edit control
		If Not m_CurrentBodyContainerIndex < 0 Then ScrollContainerToVisibleArea(m_CurrentBodyContainerIndex, False)

		' Puts the editor back at its element's new position.
		ReShowEditControl()
		Invalidate()
	End Sub

	Protected Overrides Sub ScaleControl(ByVal factor As System.Drawing.SizeF, ByVal specified As System.Windows.Forms.BoundsSpecified)
		' Scales the template sizes and element bounds by the factor, then rebuilds the containers
		' so Tops and scroll limits use the scaled heights.
		MyBase.ScaleControl(factor, specified)

		m_headerTemplate.Width = CInt(m_headerTemplate.Width * factor.Width)
		m_headerTemplate.Height = CInt(m_headerTemplate.Height * factor.Height)
		m_groupHeaderTemplate.Width = CInt(m_groupHeaderTemplate.Width * factor.Width)
		m_groupHeaderTemplate.Height = CInt(m_groupHeaderTemplate.Height * factor.Height)
		m_dataTemplate.Width = CInt(m_dataTemplate.Width * factor.Width)
		m_dataTemplate.Height = CInt(m_dataTemplate.Height * factor.Height)
		m_groupFooterTemplate.Width = CInt(m_groupFooterTemplate.Width * factor.Width)
		m_groupFooterTemplate.Height = CInt(m_groupFooterTemplate.Height * factor.Height)
		m_footerTemplate.Width = CInt(m_footerTemplate.Width * factor.Width)
		m_footerTemplate.Height = CInt(m_footerTemplate.Height * factor.Height)

		m_headerTemplate.Fields.ScaleElements()
		m_groupHeaderTemplate.Fields.ScaleElements()
		m_dataTemplate.Fields.ScaleElements()
		m_groupFooterTemplate.Fields.ScaleElements()
		m_footerTemplate.Fields.ScaleElements()

		m_scrollPositionIndicatorHeight = CInt(m_scrollPositionIndicatorHeight * factor.Height)
		m_scrollPositionIndicatorWidth = CInt(m_scrollPositionIndicatorWidth * factor.Width)

		BuildFieldContainers()

		Invalidate()
	End Sub

	Private Function IsContainerFullyVisible(ByVal FC As FieldContainer) As Boolean
		Dim Visible As Boolean = False

		Select Case FC.Template.AreaType
			Case AreaType.Header, AreaType.Footer 'Header and Footer are always visible regardless of scroll pos
				Visible = True

			Case AreaType.GroupHeader, AreaType.DataRow, AreaType.GroupFooter
				' A body container counts as visible only when both its top and bottom, shifted by
				' m_offsetY, are inside the body.
				If Not (FC.Bounds.Y + m_offsetY < m_recBody.Y OrElse FC.Bounds.Bottom + m_offsetY > m_recBody.Bottom) Then
					Visible = True
				End If

		End Select
		Return Visible
	End Function

	Private Function FindContainerIndexByPoint(ByVal X As Integer, ByVal Y As Integer) As Integer
		'Offset the specifed point with the internal scroll offset to give a location
		'relative to the top left corner of the Body Container
		Dim absX As Integer = X + Math.Abs(m_offsetX)
		Dim absY As Integer = Y + Math.Abs(m_offsetY)

		Dim Found As Boolean = False
		Dim index As Integer = 0

		' The header and footer are fixed, so they are tested with unshifted coordinates and take
		' priority over body containers beneath them.
		If m_headerContainerIndex >= 0 AndAlso m_fieldContainers(m_headerContainerIndex).Bounds.Contains(X, Y) Then
			index = m_headerContainerIndex
			Found = True
		End If

		If Not Found AndAlso m_footerContainerIndex >= 0 AndAlso m_fieldContainers(m_footerContainerIndex).Bounds.Contains(X, Y) Then
			index = m_footerContainerIndex
			Found = True
		End If

		' Body containers are scanned in order; the result is -1 when the point is outside all
		' containers.
		If Not Found AndAlso Y >= 0 AndAlso Y < Me.Height Then
			Dim searchBegin As Integer = m_firstScrollableContainerIndex
			Dim searchEnd As Integer = m_lastScrollableContainerIndex
			If searchBegin < 0 Then searchBegin = m_firstScrollableContainerIndex
			If searchEnd < 0 Then searchEnd = m_lastScrollableContainerIndex

			If searchBegin >= 0 AndAlso searchEnd >= 0 Then
				For i As Integer = searchBegin To searchEnd
					If m_fieldContainers(i).Bounds.Contains(absX, absY) Then
						index = i
						Found = True
						Exit For
					End If
				Next
			End If
		End If

		If Not Found Then Return -1

		Return index
	End Function

	Private Function FindContainerIndexByDataSourceIndex(ByVal DataSourceIndex As Integer) As Integer
		' Only DataRow containers match, so items that are filtered out or in collapsed groups
		' return -1, and group headers sharing the item's index are skipped.
		Dim index As Integer = 0
		Dim indexEnd As Integer = m_fieldContainers.Count - 1
		Dim bFound As Boolean = False

		While index <= indexEnd
			If m_fieldContainers(index).Template.AreaType = AreaType.DataRow AndAlso m_fieldContainers(index).DataSourceIndex = DataSourceIndex Then
				bFound = True
				Exit While
			End If
			index += 1
		End While

		If Not bFound Then Return -1

		Return index
	End Function

	Private Sub _EditControl_Commit(ByVal sender As Object, ByVal text As String)
		OnEditCommitting()
	End Sub

	Private Sub _EditControl_LostFocus(ByVal sender As Object, ByVal e As EventArgs)
		OnEditEnd()
	End Sub

	Private Sub _EditControl_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
		Select Case e.KeyCode
			' Navigation keys pressed in the editor are replayed on the list after focus returns
			' to it, and that focus change ends the edit.
			Case Keys.Tab, Keys.Left, Keys.Right, Keys.Up, Keys.Down
				If Not Focused Then MyBase.Focus()
				OnKeyUp(e)

			' Enter advances to the next row, except while a filter element is current.
			Case Keys.Enter
				If Not Me.m_CurrentEditFilterElement Is Nothing Then Return

				IncrementSelectedRow(1)
		End Select
	End Sub

	Private Sub _EditControl_SpectialElement_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
		Select Case e.KeyCode
			Case Keys.Tab, Keys.Left, Keys.Right, Keys.Up, Keys.Down
				If Not Me.Focused Then MyBase.Focus()
				OnKeyUp(e)
		End Select
	End Sub

	Private Sub m_txtEdit_ShowSIP(ByVal sender As Object, ByVal e As Norlanor.Forms.ShowSipEventArgs)
		If Not Me.m_CurrentEditDataElement Is Nothing Then
			' Date and time SIPs get the edited element's format string before the request is
			' forwarded. When neither a data element nor a seek element is being edited, nothing
			' is forwarded.
			If e.SipType = SipType.ShowDate Or e.SipType = SipType.ShowTime Or e.SipType = SipType.ShowDateTime Then e.DateFormatString = Me.m_CurrentEditDataElement.FormatString
			RaiseEvent ShowSip(sender, e)
		ElseIf Not Me.m_CurrentEditSeekElement Is Nothing Then
			RaiseEvent ShowSip(sender, e)
		End If
	End Sub

	Private Sub m_txtEdit_HideSIP(ByVal sender As Object)
		' HideSip is raised with the list as sender, while ShowSip passes on the editor as sender.
		RaiseEvent HideSip(Me)
	End Sub

	Private Sub m_tmrReShowEditControl_Tick(ByVal sender As Object, ByVal e As EventArgs)
		m_tmrReShowEditControl.Enabled = False
		ReShowEditControl()
	End Sub

	Private Sub m_tmrInertialScroll_Tick(ByVal sender As Object, ByVal e As EventArgs)
		' The interval grows about 10% per tick (10, 11, 12 ... ms), so the scroll slows over
		' time, and past 70 ms it ends regardless of the target.
		m_tmrInertialScroll.Interval += CInt(m_tmrInertialScroll.Interval * 0.1)

		' The step shrinks by 10% per tick while above 10 pixels (60, 54, 49 ...), not going below
		' 5 in that phase, then by 1 pixel per tick down to a minimum of 1.
		If m_InertialOffsetX > 10 Then
			m_InertialOffsetX -= CInt(m_InertialOffsetX * 0.1)
			If m_InertialOffsetX < 5 Then m_InertialOffsetX = 5
		Else
			m_InertialOffsetX -= 1
			If m_InertialOffsetX < 1 Then m_InertialOffsetX = 1
		End If

		If m_InertialOffsetY > 10 Then
			m_InertialOffsetY -= CInt(m_InertialOffsetY * 0.1)
			If m_InertialOffsetY < 5 Then m_InertialOffsetY = 5
		Else
			m_InertialOffsetY -= 1
			If m_InertialOffsetY < 1 Then m_InertialOffsetY = 1
		End If

		' Each axis moves toward its target and snaps to it when the step would overshoot.
		If m_offsetX <> m_InertialTargetX Then
			If m_offsetX > m_InertialTargetX Then
				m_offsetX -= m_InertialOffsetX
				If m_offsetX < m_InertialTargetX Then m_offsetX = m_InertialTargetX
			Else
				m_offsetX += m_InertialOffsetX
				If m_offsetX > m_InertialTargetX Then m_offsetX = m_InertialTargetX
			End If
		End If

		If m_offsetY <> m_InertialTargetY Then
			If m_offsetY > m_InertialTargetY Then
				m_offsetY -= m_InertialOffsetY
				If m_offsetY < m_InertialTargetY Then m_offsetY = m_InertialTargetY
			Else
				m_offsetY += m_InertialOffsetY
				If m_offsetY > m_InertialTargetY Then m_offsetY = m_InertialTargetY
			End If
		End If

		Dim tempFinishInertialScroll As Boolean = False
		If (m_offsetX = m_InertialTargetX AndAlso m_offsetY = m_InertialTargetY) Then tempFinishInertialScroll = True
		If m_tmrInertialScroll.Interval > 70 Then tempFinishInertialScroll = True
		If m_ScrollSoundFX Then NorlanorCore.Instance.DeviceManager.AUDIO_PlayWav(AUDIO_SCROLL)
		'Make sure the control is correctly layed out when done paging, EVEN if on a slow PC, so we still
		'get a nice smooth slide with a button that should be correct.
		If tempFinishInertialScroll Then
			m_tmrInertialScroll.Enabled = False
			m_UseScrollOptimizedDrawing = True
			' A final full repaint with arrows, after which the editor returns to its element.
			Refresh()
			m_InScrollGrab = False
			ReShowEditControl()
			'make sure we collect the garbage from all the utilized objects and disposed graphics objects
			'that we were using during the smooth scroll, thus freeing up memory before the next OnPaint
			GC.Collect()
		Else
			' Arrows stay hidden while moving.
			m_drawArrows = False

			If m_offsetX = m_InertialTargetX Then m_UseScrollOptimizedDrawing = True

			Invalidate()
		End If
	End Sub

	Private Sub m_tmrDrawArrowsWithMouseDown_Tick(ByVal sender As Object, ByVal e As EventArgs)
		m_tmrDrawArrowsWithMouseDown.Enabled = False

		' Repaints with arrows only when there is somewhere to page. With the partial-redraw flag
		' set, only listed containers are redrawn, so the existing buffer is reused and the arrows
		' are drawn over it.
		If (m_offsetY <> 0 OrElse (m_lastScrollableContainerIndex >= 0 AndAlso m_fieldContainers(m_lastScrollableContainerIndex).Bounds.Bottom + m_offsetY > m_recBody.Bottom)) Then
			m_skipBufferRedraw = True
			m_drawArrows = True
			Refresh()
		End If

		GC.Collect()
	End Sub

	Private Sub m_filters_ConditionsChanged(ByVal sender As Object)
		' Any filter change rebuilds the list unless updates are suspended.
		OnDataChanged()
	End Sub

	Public Sub GotFocusEX(ByVal previousTabIndex As Integer, ByVal previousControlIsMovingNext As Boolean) Implements IExtendedFocusControl.GotFocusEX
		' Focus that arrives by keyboard enters at the first container when the previous control
		' was moving forward, and at the last when it was moving backward. The tab index
		' comparison only rules out an equal index, which restores the current field instead.
		If Not m_focusedFromClick Then
			Dim bMoveForward As Boolean = False
			Dim bMoveBackward As Boolean = False

			If previousTabIndex < MyBase.TabIndex Then
				If previousControlIsMovingNext Then
					bMoveForward = True
				Else
					bMoveBackward = True
				End If
			ElseIf previousTabIndex > MyBase.TabIndex Then
				If previousControlIsMovingNext Then
					bMoveForward = True
				Else
					bMoveBackward = True
				End If
			End If

			If bMoveForward Then
				'move down. the previous control was tabbing forward into the list
				If Not m_headerContainerIndex < 0 Then m_selectedHeaderFieldIndex = m_fieldContainers(m_headerContainerIndex).GetFirstAvailableFieldIndex
				If Not m_footerContainerIndex < 0 Then m_selectedFooterFieldIndex = m_fieldContainers(m_footerContainerIndex).GetFirstAvailableFieldIndex
				' Starting from -1 (or from Count below) makes IncrementSelectedRow land on
				' container 0 (or the last container) and skip any container without selectable
				' fields.
				m_selectedContainerIndex = -1
				IncrementSelectedRow(1)
			ElseIf bMoveBackward Then
				'move up. 
				If Not m_headerContainerIndex < 0 Then m_selectedHeaderFieldIndex = m_fieldContainers(m_headerContainerIndex).GetLastAvailableFieldIndex
				If Not Me.m_footerContainerIndex < 0 Then Me.m_selectedFooterFieldIndex = m_fieldContainers(m_footerContainerIndex).GetLastAvailableFieldIndex
				Me.m_selectedContainerIndex = Me.m_fieldContainers.Count
				IncrementSelectedRow(-1)
			Else
				If Not (CurrentFieldContainer Is Nothing OrElse CurrentFieldIndex < 0) Then
					ScrollContainerToVisibleArea(m_selectedContainerIndex, False)
					OnFieldFocused(CurrentFieldContainer, CurrentFieldIndex, -1, -1, False)
				End If
			End If
		End If

		' The click flag is consumed here, so the next arrival is judged afresh.
		m_focusedFromClick = False
		Me.Refresh()
	End Sub

End Class
