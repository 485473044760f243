<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits DevComponents.DotNetBar.Office2007Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.HeaderPanel = New DevComponents.DotNetBar.PanelEx()
        Me.lblDescription = New DevComponents.DotNetBar.LabelX()
        Me.PICDescription = New System.Windows.Forms.PictureBox()
        Me.AdvTree_networkPCs = New DevComponents.AdvTree.AdvTree()
        Me.ColumnHeader1 = New DevComponents.AdvTree.ColumnHeader()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.BTNClear = New DevComponents.DotNetBar.ButtonX()
        Me.btnManualAdd = New DevComponents.DotNetBar.ButtonX()
        Me.ContextMenuBar1 = New DevComponents.DotNetBar.ContextMenuBar()
        Me.mnuPopup = New DevComponents.DotNetBar.ButtonItem()
        Me.btnRemoveComputers = New DevComponents.DotNetBar.ButtonItem()
        Me.LBLPCCount = New DevComponents.DotNetBar.LabelX()
        Me.btnInstallNow = New DevComponents.DotNetBar.ButtonX()
        Me.btnAddDomain = New DevComponents.DotNetBar.ButtonX()
        Me.AdvTree_InstallPCs = New DevComponents.AdvTree.AdvTree()
        Me.ColumnHeader2 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader3 = New DevComponents.AdvTree.ColumnHeader()
        Me.NodeConnector2 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle2 = New DevComponents.DotNetBar.ElementStyle()
        Me.sToolTip = New DevComponents.DotNetBar.SuperTooltip()
        Me.tmrResizeColumns = New System.Windows.Forms.Timer(Me.components)
        Me.StyleManager1 = New DevComponents.DotNetBar.StyleManager(Me.components)
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AdvTree_networkPCs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEx1.SuspendLayout()
        CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.AdvTree_InstallPCs, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.HeaderPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.HeaderPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.HeaderPanel.Controls.Add(Me.lblDescription)
        Me.HeaderPanel.Controls.Add(Me.PICDescription)
        Me.HeaderPanel.DisabledBackColor = System.Drawing.Color.Empty
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(645, 69)
        Me.HeaderPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.HeaderPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Right
        Me.HeaderPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.HeaderPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.HeaderPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.HeaderPanel.Style.GradientAngle = 90
        Me.HeaderPanel.TabIndex = 26
        '
        'lblDescription
        '
        Me.lblDescription.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblDescription.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Location = New System.Drawing.Point(44, 0)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(601, 69)
        Me.lblDescription.TabIndex = 47
        Me.lblDescription.Text = "Use this tool to deploy software to remote computers that do not already have Impe" & _
            "ro installed.  Software will be deployed to the ticked computers."
        Me.lblDescription.WordWrap = True
        '
        'PICDescription
        '
        Me.PICDescription.BackColor = System.Drawing.Color.Transparent
        Me.PICDescription.BackgroundImage = My.Resources.admin_deploy_MSI
        Me.PICDescription.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PICDescription.Dock = System.Windows.Forms.DockStyle.Left
        Me.PICDescription.Location = New System.Drawing.Point(0, 0)
        Me.PICDescription.Name = "PICDescription"
        Me.PICDescription.Size = New System.Drawing.Size(44, 69)
        Me.PICDescription.TabIndex = 1
        Me.PICDescription.TabStop = False
        '
        'AdvTree_networkPCs
        '
        Me.AdvTree_networkPCs.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.AdvTree_networkPCs.AllowDrop = True
        Me.AdvTree_networkPCs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.AdvTree_networkPCs.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.AdvTree_networkPCs.BackgroundStyle.Class = "TreeBorderKey"
        Me.AdvTree_networkPCs.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.AdvTree_networkPCs.Columns.Add(Me.ColumnHeader1)
        Me.AdvTree_networkPCs.DragDropEnabled = False
        Me.AdvTree_networkPCs.DragDropNodeCopyEnabled = False
        Me.AdvTree_networkPCs.ExpandWidth = 20
        Me.AdvTree_networkPCs.GridColumnLines = False
        Me.AdvTree_networkPCs.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.AdvTree_networkPCs.Location = New System.Drawing.Point(12, 82)
        Me.AdvTree_networkPCs.Name = "AdvTree_networkPCs"
        Me.AdvTree_networkPCs.NodesConnector = Me.NodeConnector1
        Me.AdvTree_networkPCs.NodeStyle = Me.ElementStyle1
        Me.AdvTree_networkPCs.PathSeparator = ";"
        Me.AdvTree_networkPCs.Size = New System.Drawing.Size(275, 317)
        Me.AdvTree_networkPCs.Styles.Add(Me.ElementStyle1)
        Me.AdvTree_networkPCs.TabIndex = 41
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Text = "Found Computers"
        Me.ColumnHeader1.Width.Absolute = 250
        '
        'NodeConnector1
        '
        Me.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle1
        '
        Me.ElementStyle1.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle1.Name = "ElementStyle1"
        Me.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.BTNClear)
        Me.PanelEx1.Controls.Add(Me.btnManualAdd)
        Me.PanelEx1.Controls.Add(Me.ContextMenuBar1)
        Me.PanelEx1.Controls.Add(Me.LBLPCCount)
        Me.PanelEx1.Controls.Add(Me.btnInstallNow)
        Me.PanelEx1.Controls.Add(Me.btnAddDomain)
        Me.PanelEx1.Controls.Add(Me.AdvTree_InstallPCs)
        Me.PanelEx1.Controls.Add(Me.AdvTree_networkPCs)
        Me.PanelEx1.DisabledBackColor = System.Drawing.Color.Empty
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(645, 442)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 43
        '
        'BTNClear
        '
        Me.BTNClear.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.BTNClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.BTNClear.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.BTNClear.Location = New System.Drawing.Point(431, 408)
        Me.BTNClear.Name = "BTNClear"
        Me.BTNClear.Size = New System.Drawing.Size(97, 23)
        Me.BTNClear.Style = DevComponents.DotNetBar.eDotNetBarStyle.OfficeMobile2014
        Me.BTNClear.TabIndex = 49
        Me.BTNClear.Text = "Clear"
        '
        'btnManualAdd
        '
        Me.btnManualAdd.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnManualAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnManualAdd.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.btnManualAdd.Location = New System.Drawing.Point(88, 408)
        Me.btnManualAdd.Name = "btnManualAdd"
        Me.btnManualAdd.Size = New System.Drawing.Size(96, 23)
        Me.btnManualAdd.TabIndex = 48
        Me.btnManualAdd.Text = "Manual Add"
        '
        'ContextMenuBar1
        '
        Me.ContextMenuBar1.DockSide = DevComponents.DotNetBar.eDockSide.Document
        Me.ContextMenuBar1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ContextMenuBar1.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.mnuPopup})
        Me.ContextMenuBar1.Location = New System.Drawing.Point(12, 411)
        Me.ContextMenuBar1.Name = "ContextMenuBar1"
        Me.ContextMenuBar1.Size = New System.Drawing.Size(108, 25)
        Me.ContextMenuBar1.Stretch = True
        Me.ContextMenuBar1.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.ContextMenuBar1.TabIndex = 47
        Me.ContextMenuBar1.TabStop = False
        Me.ContextMenuBar1.Text = "ContextMenuBar1"
        '
        'mnuPopup
        '
        Me.mnuPopup.AutoExpandOnClick = True
        Me.mnuPopup.Name = "mnuPopup"
        Me.mnuPopup.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btnRemoveComputers})
        Me.mnuPopup.Text = "ButtonItem1"
        '
        'btnRemoveComputers
        '
        Me.btnRemoveComputers.Name = "btnRemoveComputers"
        Me.btnRemoveComputers.Text = "Remove"
        '
        'LBLPCCount
        '
        Me.LBLPCCount.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.LBLPCCount.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.LBLPCCount.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.LBLPCCount.Location = New System.Drawing.Point(295, 405)
        Me.LBLPCCount.Name = "LBLPCCount"
        Me.LBLPCCount.Size = New System.Drawing.Size(122, 23)
        Me.LBLPCCount.TabIndex = 46
        Me.LBLPCCount.Text = "0 computers selected"
        '
        'btnInstallNow
        '
        Me.btnInstallNow.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnInstallNow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnInstallNow.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.btnInstallNow.Enabled = False
        Me.btnInstallNow.Location = New System.Drawing.Point(535, 408)
        Me.btnInstallNow.Name = "btnInstallNow"
        Me.btnInstallNow.Size = New System.Drawing.Size(97, 22)
        Me.btnInstallNow.TabIndex = 45
        Me.btnInstallNow.Text = "<b>Install Now</b>"
        '
        'btnAddDomain
        '
        Me.btnAddDomain.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnAddDomain.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnAddDomain.ColorTable = DevComponents.DotNetBar.eButtonColor.Office2007WithBackground
        Me.btnAddDomain.Location = New System.Drawing.Point(190, 408)
        Me.btnAddDomain.Name = "btnAddDomain"
        Me.btnAddDomain.Size = New System.Drawing.Size(96, 23)
        Me.btnAddDomain.TabIndex = 43
        Me.btnAddDomain.Text = "Add Domain"
        '
        'AdvTree_InstallPCs
        '
        Me.AdvTree_InstallPCs.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.AdvTree_InstallPCs.AllowDrop = True
        Me.AdvTree_InstallPCs.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.AdvTree_InstallPCs.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.AdvTree_InstallPCs.BackgroundStyle.Class = "TreeBorderKey"
        Me.AdvTree_InstallPCs.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.AdvTree_InstallPCs.Columns.Add(Me.ColumnHeader2)
        Me.AdvTree_InstallPCs.Columns.Add(Me.ColumnHeader3)
        Me.AdvTree_InstallPCs.DragDropEnabled = False
        Me.AdvTree_InstallPCs.DragDropNodeCopyEnabled = False
        Me.AdvTree_InstallPCs.ExpandWidth = 0
        Me.AdvTree_InstallPCs.GridColumnLines = False
        Me.AdvTree_InstallPCs.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.AdvTree_InstallPCs.Location = New System.Drawing.Point(295, 82)
        Me.AdvTree_InstallPCs.MultiSelect = True
        Me.AdvTree_InstallPCs.Name = "AdvTree_InstallPCs"
        Me.AdvTree_InstallPCs.NodesConnector = Me.NodeConnector2
        Me.AdvTree_InstallPCs.NodeStyle = Me.ElementStyle2
        Me.AdvTree_InstallPCs.PathSeparator = ";"
        Me.AdvTree_InstallPCs.Size = New System.Drawing.Size(337, 317)
        Me.AdvTree_InstallPCs.Styles.Add(Me.ElementStyle2)
        Me.AdvTree_InstallPCs.TabIndex = 42
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Text = "Install Software To"
        Me.ColumnHeader2.Width.Absolute = 150
        '
        'ColumnHeader3
        '
        Me.ColumnHeader3.Name = "ColumnHeader3"
        Me.ColumnHeader3.Text = "Information"
        Me.ColumnHeader3.Width.Absolute = 150
        '
        'NodeConnector2
        '
        Me.NodeConnector2.LineColor = System.Drawing.SystemColors.ControlText
        '
        'ElementStyle2
        '
        Me.ElementStyle2.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.ElementStyle2.Name = "ElementStyle2"
        Me.ElementStyle2.TextColor = System.Drawing.SystemColors.ControlText
        '
        'sToolTip
        '
        Me.sToolTip.DefaultTooltipSettings = New DevComponents.DotNetBar.SuperTooltipInfo("", "", "", Nothing, Nothing, DevComponents.DotNetBar.eTooltipColor.Lemon)
        Me.sToolTip.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.sToolTip.PositionBelowControl = False
        Me.sToolTip.ShowTooltipImmediately = True
        '
        'tmrResizeColumns
        '
        Me.tmrResizeColumns.Interval = 300
        '
        'StyleManager1
        '
        Me.StyleManager1.ManagerColorTint = System.Drawing.Color.FromArgb(CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer), CType(CType(50, Byte), Integer))
        Me.StyleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.Office2010Black
        Me.StyleManager1.MetroColorParameters = New DevComponents.DotNetBar.Metro.ColorTables.MetroColorGeneratorParameters(System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(163, Byte), Integer), CType(CType(26, Byte), Integer)))
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(645, 442)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.PanelEx1)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(661, 481)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Taltetra - Remote Deploy MSI"
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AdvTree_networkPCs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEx1.ResumeLayout(False)
        CType(Me.ContextMenuBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.AdvTree_InstallPCs, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents HeaderPanel As DevComponents.DotNetBar.PanelEx
    Friend WithEvents PICDescription As System.Windows.Forms.PictureBox
    Friend WithEvents AdvTree_networkPCs As DevComponents.AdvTree.AdvTree
    Friend WithEvents ColumnHeader1 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents AdvTree_InstallPCs As DevComponents.AdvTree.AdvTree
    Friend WithEvents ColumnHeader2 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents NodeConnector2 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle2 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents btnInstallNow As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnAddDomain As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ColumnHeader3 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents LBLPCCount As DevComponents.DotNetBar.LabelX
    Friend WithEvents ContextMenuBar1 As DevComponents.DotNetBar.ContextMenuBar
    Friend WithEvents mnuPopup As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnRemoveComputers As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btnManualAdd As DevComponents.DotNetBar.ButtonX
    Friend WithEvents sToolTip As DevComponents.DotNetBar.SuperTooltip
    Friend WithEvents tmrResizeColumns As System.Windows.Forms.Timer
    Friend WithEvents lblDescription As DevComponents.DotNetBar.LabelX
    Friend WithEvents BTNClear As DevComponents.DotNetBar.ButtonX
    Friend WithEvents StyleManager1 As DevComponents.DotNetBar.StyleManager

End Class
