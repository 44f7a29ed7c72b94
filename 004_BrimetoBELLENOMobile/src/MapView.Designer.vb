Imports Odyssey.CFCOM

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MapView
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CEPlan1 = New Odyssey.CFCOM.ComControl
        Me.menuDemand = New System.Windows.Forms.ContextMenu
        Me.mnuWMS_GoogleHybrid = New System.Windows.Forms.MenuItem
        Me.mnuWMS_GoogleStreetMap = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.mnuWMSCancel = New System.Windows.Forms.MenuItem
        Me.mnuWMSExtents = New System.Windows.Forms.MenuItem
        Me.panelMsg = New System.Windows.Forms.Panel
        Me.lblMsg = New System.Windows.Forms.Label
        Me.panelDS = New System.Windows.Forms.Panel
        Me.btnOK = New System.Windows.Forms.Button
        Me.Label4 = New System.Windows.Forms.Label
        Me.cboDemandDist = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.cboDemandSource = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.panelMsg.SuspendLayout()
        Me.panelDS.SuspendLayout()
        Me.SuspendLayout()
        '
        'CEPlan1
        '
        Me.CEPlan1.Location = New System.Drawing.Point(1, 1)
        Me.CEPlan1.Name = "CEPlan1"
        Me.CEPlan1.ProgID = "{5F913989-FEE6-11D2-BFD1-000000000000}"
        Me.CEPlan1.Size = New System.Drawing.Size(149, 172)
        Me.CEPlan1.TabIndex = 2
        '
        'menuDemand
        '
        Me.menuDemand.MenuItems.Add(Me.mnuWMS_GoogleHybrid)
        Me.menuDemand.MenuItems.Add(Me.mnuWMS_GoogleStreetMap)
        Me.menuDemand.MenuItems.Add(Me.MenuItem2)
        Me.menuDemand.MenuItems.Add(Me.mnuWMSCancel)
        Me.menuDemand.MenuItems.Add(Me.mnuWMSExtents)
        '
        'mnuWMS_GoogleHybrid
        '
        Me.mnuWMS_GoogleHybrid.Text = "Google Hybrid"
        '
        'mnuWMS_GoogleStreetMap
        '
        Me.mnuWMS_GoogleStreetMap.Text = "Google StreetMap"
        '
        'MenuItem2
        '
        Me.MenuItem2.Text = "-"
        '
        'mnuWMSCancel
        '
        Me.mnuWMSCancel.Text = "Cancel"
        '
        'mnuWMSExtents
        '
        Me.mnuWMSExtents.Text = "Optimum Demand Extents"
        '
        'panelMsg
        '
        Me.panelMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.panelMsg.Controls.Add(Me.lblMsg)
        Me.panelMsg.Location = New System.Drawing.Point(108, 19)
        Me.panelMsg.Name = "panelMsg"
        Me.panelMsg.Size = New System.Drawing.Size(109, 19)
        Me.panelMsg.Visible = False
        '
        'lblMsg
        '
        Me.lblMsg.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lblMsg.Location = New System.Drawing.Point(0, 0)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(100, 15)
        Me.lblMsg.Text = "StatusMsg"
        '
        'panelDS
        '
        Me.panelDS.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.panelDS.Controls.Add(Me.btnOK)
        Me.panelDS.Controls.Add(Me.Label4)
        Me.panelDS.Controls.Add(Me.cboDemandDist)
        Me.panelDS.Controls.Add(Me.Label3)
        Me.panelDS.Controls.Add(Me.cboDemandSource)
        Me.panelDS.Controls.Add(Me.Label2)
        Me.panelDS.Location = New System.Drawing.Point(240, 14)
        Me.panelDS.Name = "panelDS"
        Me.panelDS.Size = New System.Drawing.Size(204, 197)
        Me.panelDS.Visible = False
        '
        'btnOK
        '
        Me.btnOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(216, Byte), Integer), CType(CType(216, Byte), Integer))
        Me.btnOK.Location = New System.Drawing.Point(134, 152)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(62, 35)
        Me.btnOK.TabIndex = 15
        Me.btnOK.Text = "OK"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(1, 94)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(185, 29)
        Me.Label4.Text = "Select optimum extents for primary mapping display"
        '
        'cboDemandDist
        '
        Me.cboDemandDist.Items.Add("100")
        Me.cboDemandDist.Items.Add("200")
        Me.cboDemandDist.Items.Add("300")
        Me.cboDemandDist.Items.Add("400")
        Me.cboDemandDist.Items.Add("500")
        Me.cboDemandDist.Items.Add("600")
        Me.cboDemandDist.Location = New System.Drawing.Point(5, 125)
        Me.cboDemandDist.Name = "cboDemandDist"
        Me.cboDemandDist.Size = New System.Drawing.Size(191, 22)
        Me.cboDemandDist.TabIndex = 12
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(1, 31)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(185, 29)
        Me.Label3.Text = "Select source of primary demand mapping data"
        '
        'cboDemandSource
        '
        Me.cboDemandSource.Items.Add("3-Google Aerial")
        Me.cboDemandSource.Items.Add("4-Google Streets")
        Me.cboDemandSource.Location = New System.Drawing.Point(5, 62)
        Me.cboDemandSource.Name = "cboDemandSource"
        Me.cboDemandSource.Size = New System.Drawing.Size(191, 22)
        Me.cboDemandSource.TabIndex = 10
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.FromArgb(CType(CType(100, Byte), Integer), CType(CType(100, Byte), Integer), CType(CType(100, Byte), Integer))
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular)
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(-3, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(213, 22)
        Me.Label2.Text = "  Demand Settings"
        '
        'MapView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.Controls.Add(Me.panelDS)
        Me.Controls.Add(Me.panelMsg)
        Me.Controls.Add(Me.CEPlan1)
        Me.Name = "MapView"
        Me.Size = New System.Drawing.Size(240, 240)
        Me.panelMsg.ResumeLayout(False)
        Me.panelDS.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents CEPlan1 As Odyssey.CFCOM.ComControl
    Friend WithEvents menuDemand As System.Windows.Forms.ContextMenu
    Friend WithEvents mnuWMS_GoogleHybrid As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMS_GoogleStreetMap As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMS_GetMapMasterMap As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMS_GetMapAerial As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnuWMSCancel As System.Windows.Forms.MenuItem
    Friend WithEvents panelMsg As System.Windows.Forms.Panel
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents mnuWMSExtents As System.Windows.Forms.MenuItem
    Friend WithEvents panelDS As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cboDemandDist As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cboDemandSource As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label

End Class
