' Shows a modal dialog listing failed validation results and lets the user close it with OK or
' Cancel. Its controls come from the blueprint or from GenerateDefaultControls, both run inside
' the base constructor. AddControlEventHandlers then walks the finished tree to find the list and
' panels, filter the list and hook their clicks. The OK field or any row gives DialogResult.OK;
' the IGNORE field gives Cancel.
Imports Norlanor.Forms.Config
Imports System.Windows.Forms

Public Class ValidationDialog

#Region "Members"

    Private m_bodyList As UIList
    Private m_actionBar As UIPanel
    Private m_validationResults As ValidationResultCollection
    Private m_selectedResult As ValidationResult

#End Region

#Region "Properties"

    Public Property ValidationResults() As ValidationResultCollection
        Get
            Return m_validationResults
        End Get
        Set(ByVal value As ValidationResultCollection)
            m_validationResults = value
            ' If no UIList has been found, for example when the blueprint has none, the collection
            ' is only stored and never shown.
            If m_bodyList Is Nothing Then Exit Property

            m_bodyList.DataSource = m_validationResults
        End Set
    End Property

    Public ReadOnly Property SelectedValidationResult() As ValidationResult

        Get
            If m_bodyList IsNot Nothing Then
                Return DirectCast(m_bodyList.SelectedDataObject, ValidationResult)
            Else
                Return Nothing
            End If
        End Get

    End Property

#End Region

#Region "Constructors"

    Public Sub New(ByVal ConfigFileName As String)
        MyBase.New(ConfigFileName)
        ' By this point the base constructor has moved every control into its panel, so the search
        ' must recurse rather than scan only direct children.
        AddControlEventHandlers(Me)
    End Sub

    Private Sub AddControlEventHandlers(ByVal parentCtl As Control)
        For Each c As Control In parentCtl.Controls
            If TypeOf c Is UIPanel Then
                AddHandler DirectCast(c, UIPanel).FieldClicked, AddressOf Control_FieldClicked
                ' Panels are bound to the dialog itself, so their field bindings and conditions
                ' read the dialog's own properties.
                DirectCast(c, UIPanel).DataSource = Me
            ElseIf TypeOf c Is UIList Then
                ' If several UIList controls exist, the last one visited becomes m_bodyList.
                m_bodyList = DirectCast(c, UIList)
                m_bodyList.Filters.Clear()
                ' Replaces any blueprint filters, so only results whose IsValid is False are
                ' listed.
                m_bodyList.Filters.Add(New Condition("IsValid", Condition.ConditionOperator.Equals, False))
                AddHandler m_bodyList.FieldClicked, AddressOf Control_FieldClicked
                AddHandler m_bodyList.RowClicked, AddressOf List_RowClicked
            End If

            If c.Controls.Count > 0 Then
                AddControlEventHandlers(c)
            End If
        Next
    End Sub

#End Region

#Region "Overrides"

    Protected Overrides Sub GenerateDefaultControls()
        MyBase.GenerateDefaultControls()

        ' A height of 210 splits into a 160-high list (210 - 50) and a 50-high action bar at y
        ' 160.
        Me.DialogWidth = 200
        Me.DialogHeight = 210

        m_bodyList = New UIList()
        m_bodyList.TabIndex = 0
        m_bodyList.ListStyle = ListStyle.ShowHeader
        m_bodyList.HeaderTemplate.Width = Me.DialogWidth
        m_bodyList.HeaderTemplate.Height = 25
        m_bodyList.DataTemplate.Width = Me.DialogWidth
        m_bodyList.DataTemplate.Height = 45
        m_bodyList.Parent = Me

        Dim lblTitleBar As New LabelElement
        With lblTitleBar
            .Bounds = New Rectangle(0, 0, m_bodyList.HeaderTemplate.Width, m_bodyList.HeaderTemplate.Height)
            .TabIndex = 0
            .IsSelectable = False
            .TextRK = "System.Title.ValidationDialog"
            .FontSK = "largebold"
            .ContentAlignment = Alignment.MidCenter
            .BorderStyle = Border.All
        End With
        m_bodyList.HeaderTemplate.Fields.Add(lblTitleBar)

        Dim lblHeader As New DataElement
        With lblHeader
            ' Each 45-high row puts the field name in the top 15 and the message in the lower 30,
            ' both 164 wide (200 - 36). That leaves a 36-wide icon column at x 164.
            .Bounds = New Rectangle(0, 0, m_bodyList.DataTemplate.Width - 36, 15)
            .Padding = New Padding(3, 0, 0, 0)
            .ContentAlignment = Alignment.MidLeft
            .TabIndex = 1
            .IsSelectable = False
            .IsEditable = False
            .BorderStyle = Border.Top
            .PropertyName = "FieldDisplayName"
            .FontSK = "mediumbold"
        End With
        m_bodyList.DataTemplate.Fields.Add(lblHeader)

        Dim lblMessage As New DataElement
        With lblMessage
            .Bounds = New Rectangle(0, 15, m_bodyList.DataTemplate.Width - 36, 30)
            .Padding = New Padding(3, 0, 0, 0)
            .ContentAlignment = Alignment.MidLeft
            .TabIndex = 2
            .IsSelectable = False
            .IsEditable = False
            .BorderStyle = Border.Bottom
            .PropertyName = "ErrorMessage"
            .FontSK = "small"
            .WordWrap = True
        End With
        m_bodyList.DataTemplate.Fields.Add(lblMessage)

        Dim iNotice As New IconElement
        With iNotice
            .Bounds = New Rectangle(m_bodyList.DataTemplate.Width - 36, 0, 36, 45)
            .TabIndex = 3
            .IsSelectable = False
            .BorderStyle = Border.Top Or Border.Left
            .ContentAlignment = Alignment.MidCenter

            With .IconConditions
                ' Only ErrorLevel ValidationWarning matches the condition tagged Warning; no other
                ' level has a condition here.
                Dim c1 As New Condition("ErrorLevel", Condition.ConditionOperator.Equals, ValidationErrorLevel.ValidationWarning)
                c1.Tag = "Warning"
                .Add(c1)
            End With
        End With
        m_bodyList.DataTemplate.Fields.Add(iNotice)

        With m_bodyList
            .Bounds = New Rectangle(0, 0, Me.DialogWidth, Me.DialogHeight - 50)
        End With

        m_actionBar = New UIPanel
        m_actionBar.TabIndex = 1
        m_actionBar.Bounds = New Rectangle(0, Me.DialogHeight - 50, Me.DialogWidth, 50)
        m_actionBar.BackColorSK = "popup.back"

        Dim ignoreButtonElement As New ButtonElement()
        With ignoreButtonElement
            .TabIndex = 0
            .Name = "IGNORE"
            .Bounds = (New Rectangle(0, 2, 90, 46))
            .TextRK = "system.ignore"
            ' The action bar's data source is the dialog, so this path reads the dialog's
            ' ValidationResults. IGNORE shows only when HasErrors is False.
            Dim cond As New Condition("ValidationResults.HasErrors", Condition.ConditionOperator.Equals, False)
            .VisbleConditions.Add(cond)
        End With
        m_actionBar.DataTemplate.Fields.Add(ignoreButtonElement)

        Dim okButtonElement As New ButtonElement()
        With okButtonElement
            .TabIndex = 1
            .Name = "OK"
            ' The buttons sit at x 0 and 110, each 90 wide, leaving a 20-pixel gap within the 200
            ' width.
            .Bounds = (New Rectangle(110, 2, 90, 46))
            .TextRK = "system.ok"
        End With
        m_actionBar.DataTemplate.Fields.Add(okButtonElement)
        m_actionBar.DataSource = Me
        m_actionBar.Parent = Me

    End Sub

#End Region

#Region "Event Handlers"

    Private Sub Control_FieldClicked(ByVal sender As Object, ByVal e As FieldClickedEventArgs)
        ' Names are compared upper-cased, so blueprint field names match regardless of case.
        ' Setting DialogResult closes the modal dialog.
        Select Case e.Field.Name.ToUpper
            Case "OK"
                OnIgnoreClick()
            Case "IGNORE"
                OnOKClick()
        End Select
    End Sub

    ''' <summary>
    ''' Clicking any row closes the dialog just as the OK field does, with DialogResult.OK.
    ''' </summary>
    Private Sub List_RowClicked(ByVal sender As Object, ByVal e As RowClickedEventArgs)
        OnIgnoreClick()
    End Sub

    Private Sub OnIgnoreClick()
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub OnOKClick()
        Me.DialogResult = DialogResult.Cancel
    End Sub
#End Region

End Class
