<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RunFileOrWebsiteContent
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.components = New System.ComponentModel.Container
        Me.tvFavouritesView = New DevComponents.AdvTree.AdvTree
        Me.ColumnHeader1 = New DevComponents.AdvTree.ColumnHeader
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle
        Me.SuperTabControl1 = New DevComponents.DotNetBar.TabControl
        Me.TabControlPanel2 = New DevComponents.DotNetBar.TabControlPanel
        Me.PanelEx2 = New DevComponents.DotNetBar.PanelEx
        Me.ContextMenuBar2 = New DevComponents.DotNetBar.ContextMenuBar
        Me.ContextMenuFavourites = New DevComponents.DotNetBar.ButtonItem
        Me.btiRemoveFavourites = New DevComponents.DotNetBar.ButtonItem
        Me.butAddWebsiteToFav = New DevComponents.DotNetBar.ButtonX
        Me.butLaunch = New DevComponents.DotNetBar.ButtonX
        Me.lblBrowserSelect = New DevComponents.DotNetBar.LabelX
        Me.cboBrowserSelect = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.lblWebsite = New DevComponents.DotNetBar.LabelX
        Me.cboWebsite = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.tabWebsite = New DevComponents.DotNetBar.TabItem(Me.components)
        Me.TabControlPanel1 = New DevComponents.DotNetBar.TabControlPanel
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx
        Me.butAddFileToFavourites = New DevComponents.DotNetBar.ButtonX
        Me.butRun = New DevComponents.DotNetBar.ButtonX
        Me.cbometrolist = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.lblmetrolist = New DevComponents.DotNetBar.LabelX
        Me.butBrowse = New DevComponents.DotNetBar.ButtonX
        Me.txtExtra = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.lblrunfilePath = New DevComponents.DotNetBar.LabelX
        Me.RunAsPanel = New System.Windows.Forms.Panel
        Me.chkRunAsLoggedOnUser = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.txtPassword = New DevComponents.DotNetBar.Controls.MaskedTextBoxAdv
        Me.txtUsername = New DevComponents.DotNetBar.Controls.TextBoxX
        Me.CHKRunAs = New DevComponents.DotNetBar.Controls.CheckBoxX
        Me.cbofilename = New DevComponents.DotNetBar.Controls.ComboBoxEx
        Me.TabFile = New DevComponents.DotNetBar.TabItem(Me.components)
        CType(Me.tvFavouritesView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.SuperTabControl1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuperTabControl1.SuspendLayout()
        Me.TabControlPanel2.SuspendLayout()
        Me.PanelEx2.SuspendLayout()
        CType(Me.ContextMenuBar2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabControlPanel1.SuspendLayout()
        Me.PanelEx1.SuspendLayout()
        Me.RunAsPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvFavouritesView
        '
        Me.tvFavouritesView.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tvFavouritesView.AllowDrop = True
        Me.tvFavouritesView.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tvFavouritesView.BackColor = System.Drawing.SystemColors.Window
        '
        '
        '
        Me.tvFavouritesView.BackgroundStyle.Class = "TreeBorderKey"
        Me.tvFavouritesView.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.tvFavouritesView.Columns.Add(Me.ColumnHeader1)
        Me.tvFavouritesView.DragDropEnabled = False
        Me.tvFavouritesView.DragDropNodeCopyEnabled = False
        Me.tvFavouritesView.GridColumnLines = False
        Me.tvFavouritesView.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tvFavouritesView.Location = New System.Drawing.Point(480, 0)
        Me.tvFavouritesView.Name = "tvFavouritesView"
        Me.tvFavouritesView.NodesConnector = Me.NodeConnector1
        Me.tvFavouritesView.NodeStyle = Me.ElementStyle1
        Me.tvFavouritesView.PathSeparator = ";"
        Me.tvFavouritesView.Size = New System.Drawing.Size(252, 363)
        Me.tvFavouritesView.Styles.Add(Me.ElementStyle1)
        Me.tvFavouritesView.TabIndex = 1
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.StretchToFill = True
        Me.ColumnHeader1.Text = "Favourites"
        Me.ColumnHeader1.Width.Absolute = 1920
        Me.ColumnHeader1.Width.AutoSize = True
        Me.ColumnHeader1.Width.AutoSizeMinHeader = True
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
        'SuperTabControl1
        '
        Me.SuperTabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.SuperTabControl1.CanReorderTabs = True
        Me.SuperTabControl1.Controls.Add(Me.TabControlPanel1)
        Me.SuperTabControl1.Controls.Add(Me.TabControlPanel2)
        Me.SuperTabControl1.Location = New System.Drawing.Point(0, 0)
        Me.SuperTabControl1.Name = "SuperTabControl1"
        Me.SuperTabControl1.SelectedTabFont = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.SuperTabControl1.SelectedTabIndex = 0
        Me.SuperTabControl1.Size = New System.Drawing.Size(480, 364)
        Me.SuperTabControl1.Style = DevComponents.DotNetBar.eTabStripStyle.Office2007Document
        Me.SuperTabControl1.TabIndex = 2
        Me.SuperTabControl1.TabLayoutType = DevComponents.DotNetBar.eTabLayoutType.FixedWithNavigationBox
        Me.SuperTabControl1.Tabs.Add(Me.TabFile)
        Me.SuperTabControl1.Tabs.Add(Me.tabWebsite)
        Me.SuperTabControl1.Text = "TabControl1"
        '
        'TabControlPanel2
        '
        Me.TabControlPanel2.Controls.Add(Me.PanelEx2)
        Me.TabControlPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel2.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel2.Name = "TabControlPanel2"
        Me.TabControlPanel2.Padding = New System.Windows.Forms.Padding(1)
        Me.TabControlPanel2.Size = New System.Drawing.Size(480, 342)
        '
        '
        '
        Me.TabControlPanel2.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel2.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel2.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Right) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel2.Style.GradientAngle = 90
        Me.TabControlPanel2.TabIndex = 2
        Me.TabControlPanel2.TabItem = Me.tabWebsite
        '
        'PanelEx2
        '
        Me.PanelEx2.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx2.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx2.Controls.Add(Me.ContextMenuBar2)
        Me.PanelEx2.Controls.Add(Me.butAddWebsiteToFav)
        Me.PanelEx2.Controls.Add(Me.butLaunch)
        Me.PanelEx2.Controls.Add(Me.lblBrowserSelect)
        Me.PanelEx2.Controls.Add(Me.cboBrowserSelect)
        Me.PanelEx2.Controls.Add(Me.lblWebsite)
        Me.PanelEx2.Controls.Add(Me.cboWebsite)
        Me.PanelEx2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx2.Location = New System.Drawing.Point(1, 1)
        Me.PanelEx2.Name = "PanelEx2"
        Me.PanelEx2.Size = New System.Drawing.Size(478, 340)
        Me.PanelEx2.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx2.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx2.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx2.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx2.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx2.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx2.Style.GradientAngle = 90
        Me.PanelEx2.TabIndex = 1
        '
        'ContextMenuBar2
        '
        Me.ContextMenuBar2.AntiAlias = True
        Me.ContextMenuBar2.DockSide = DevComponents.DotNetBar.eDockSide.Document
        Me.ContextMenuBar2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.ContextMenuBar2.Items.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.ContextMenuFavourites})
        Me.ContextMenuBar2.Location = New System.Drawing.Point(337, 4)
        Me.ContextMenuBar2.Name = "ContextMenuBar2"
        Me.ContextMenuBar2.Size = New System.Drawing.Size(137, 25)
        Me.ContextMenuBar2.Stretch = True
        Me.ContextMenuBar2.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.ContextMenuBar2.TabIndex = 23
        Me.ContextMenuBar2.TabStop = False
        Me.ContextMenuBar2.Text = "ContextMenuBar2"
        '
        'ContextMenuFavourites
        '
        Me.ContextMenuFavourites.AutoExpandOnClick = True
        Me.ContextMenuFavourites.Name = "ContextMenuFavourites"
        Me.ContextMenuFavourites.SubItems.AddRange(New DevComponents.DotNetBar.BaseItem() {Me.btiRemoveFavourites})
        Me.ContextMenuFavourites.Text = "ContextMenuFavourites"
        '
        'btiRemoveFavourites
        '
        Me.btiRemoveFavourites.Name = "btiRemoveFavourites"
        Me.btiRemoveFavourites.Text = "Remove"
        '
        'butAddWebsiteToFav
        '
        Me.butAddWebsiteToFav.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butAddWebsiteToFav.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butAddWebsiteToFav.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butAddWebsiteToFav.Location = New System.Drawing.Point(259, 297)
        Me.butAddWebsiteToFav.Name = "butAddWebsiteToFav"
        Me.butAddWebsiteToFav.Size = New System.Drawing.Size(97, 24)
        Me.butAddWebsiteToFav.TabIndex = 22
        Me.butAddWebsiteToFav.Text = "Add to Favourites"
        '
        'butLaunch
        '
        Me.butLaunch.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butLaunch.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butLaunch.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butLaunch.Location = New System.Drawing.Point(362, 297)
        Me.butLaunch.Name = "butLaunch"
        Me.butLaunch.Size = New System.Drawing.Size(97, 24)
        Me.butLaunch.TabIndex = 21
        Me.butLaunch.Text = "Launch"
        '
        'lblBrowserSelect
        '
        Me.lblBrowserSelect.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.lblBrowserSelect.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblBrowserSelect.Location = New System.Drawing.Point(53, 165)
        Me.lblBrowserSelect.Margin = New System.Windows.Forms.Padding(0)
        Me.lblBrowserSelect.Name = "lblBrowserSelect"
        Me.lblBrowserSelect.Size = New System.Drawing.Size(227, 19)
        Me.lblBrowserSelect.TabIndex = 20
        Me.lblBrowserSelect.Text = "Browser:"
        '
        'cboBrowserSelect
        '
        Me.cboBrowserSelect.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboBrowserSelect.DisplayMember = "Text"
        Me.cboBrowserSelect.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboBrowserSelect.FormattingEnabled = True
        Me.cboBrowserSelect.ItemHeight = 14
        Me.cboBrowserSelect.Location = New System.Drawing.Point(53, 186)
        Me.cboBrowserSelect.Name = "cboBrowserSelect"
        Me.cboBrowserSelect.Size = New System.Drawing.Size(227, 20)
        Me.cboBrowserSelect.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.cboBrowserSelect.TabIndex = 19
        '
        'lblWebsite
        '
        Me.lblWebsite.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.lblWebsite.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblWebsite.Location = New System.Drawing.Point(53, 87)
        Me.lblWebsite.Margin = New System.Windows.Forms.Padding(0)
        Me.lblWebsite.Name = "lblWebsite"
        Me.lblWebsite.Size = New System.Drawing.Size(380, 19)
        Me.lblWebsite.TabIndex = 18
        Me.lblWebsite.Text = "Website"
        '
        'cboWebsite
        '
        Me.cboWebsite.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboWebsite.DisplayMember = "Text"
        Me.cboWebsite.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboWebsite.FormattingEnabled = True
        Me.cboWebsite.ItemHeight = 14
        Me.cboWebsite.Location = New System.Drawing.Point(53, 108)
        Me.cboWebsite.Name = "cboWebsite"
        Me.cboWebsite.Size = New System.Drawing.Size(356, 20)
        Me.cboWebsite.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.cboWebsite.TabIndex = 17
        '
        'tabWebsite
        '
        Me.tabWebsite.AttachedControl = Me.TabControlPanel2
        Me.tabWebsite.Name = "tabWebsite"
        Me.tabWebsite.Text = "Website"
        '
        'TabControlPanel1
        '
        Me.TabControlPanel1.Controls.Add(Me.PanelEx1)
        Me.TabControlPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControlPanel1.Location = New System.Drawing.Point(0, 22)
        Me.TabControlPanel1.Name = "TabControlPanel1"
        Me.TabControlPanel1.Padding = New System.Windows.Forms.Padding(1)
        Me.TabControlPanel1.Size = New System.Drawing.Size(480, 342)
        '
        '
        '
        Me.TabControlPanel1.Style.BackColor1.Color = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TabControlPanel1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.TabControlPanel1.Style.BorderColor.Color = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.TabControlPanel1.Style.BorderSide = CType(((DevComponents.DotNetBar.eBorderSide.Left Or DevComponents.DotNetBar.eBorderSide.Right) _
                    Or DevComponents.DotNetBar.eBorderSide.Bottom), DevComponents.DotNetBar.eBorderSide)
        Me.TabControlPanel1.Style.GradientAngle = 90
        Me.TabControlPanel1.TabIndex = 1
        Me.TabControlPanel1.TabItem = Me.TabFile
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.butAddFileToFavourites)
        Me.PanelEx1.Controls.Add(Me.butRun)
        Me.PanelEx1.Controls.Add(Me.cbometrolist)
        Me.PanelEx1.Controls.Add(Me.lblmetrolist)
        Me.PanelEx1.Controls.Add(Me.butBrowse)
        Me.PanelEx1.Controls.Add(Me.txtExtra)
        Me.PanelEx1.Controls.Add(Me.lblrunfilePath)
        Me.PanelEx1.Controls.Add(Me.RunAsPanel)
        Me.PanelEx1.Controls.Add(Me.cbofilename)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(1, 1)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(478, 340)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 2
        '
        'butAddFileToFavourites
        '
        Me.butAddFileToFavourites.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butAddFileToFavourites.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butAddFileToFavourites.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butAddFileToFavourites.Location = New System.Drawing.Point(259, 297)
        Me.butAddFileToFavourites.Name = "butAddFileToFavourites"
        Me.butAddFileToFavourites.Size = New System.Drawing.Size(97, 24)
        Me.butAddFileToFavourites.TabIndex = 23
        Me.butAddFileToFavourites.Text = "Add to Favourites"
        '
        'butRun
        '
        Me.butRun.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butRun.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butRun.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butRun.Location = New System.Drawing.Point(362, 297)
        Me.butRun.Name = "butRun"
        Me.butRun.Size = New System.Drawing.Size(97, 24)
        Me.butRun.TabIndex = 20
        Me.butRun.Text = "Run"
        '
        'cbometrolist
        '
        Me.cbometrolist.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbometrolist.DisplayMember = "Text"
        Me.cbometrolist.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbometrolist.FormattingEnabled = True
        Me.cbometrolist.ItemHeight = 14
        Me.cbometrolist.Location = New System.Drawing.Point(47, 140)
        Me.cbometrolist.Name = "cbometrolist"
        Me.cbometrolist.Size = New System.Drawing.Size(310, 20)
        Me.cbometrolist.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.cbometrolist.TabIndex = 19
        '
        'lblmetrolist
        '
        Me.lblmetrolist.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.lblmetrolist.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblmetrolist.Location = New System.Drawing.Point(47, 117)
        Me.lblmetrolist.Margin = New System.Windows.Forms.Padding(0)
        Me.lblmetrolist.Name = "lblmetrolist"
        Me.lblmetrolist.Size = New System.Drawing.Size(310, 19)
        Me.lblmetrolist.TabIndex = 18
        Me.lblmetrolist.Text = "Windows 8 apps"
        '
        'butBrowse
        '
        Me.butBrowse.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.butBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.butBrowse.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground
        Me.butBrowse.Location = New System.Drawing.Point(406, 59)
        Me.butBrowse.Name = "butBrowse"
        Me.butBrowse.Size = New System.Drawing.Size(18, 20)
        Me.butBrowse.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.butBrowse.TabIndex = 17
        Me.butBrowse.Text = "..."
        '
        'txtExtra
        '
        Me.txtExtra.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtExtra.Border.Class = "TextBoxBorder"
        Me.txtExtra.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtExtra.Location = New System.Drawing.Point(47, 85)
        Me.txtExtra.Name = "txtExtra"
        Me.txtExtra.Size = New System.Drawing.Size(310, 20)
        Me.txtExtra.TabIndex = 15
        Me.txtExtra.WatermarkText = "Extra Parameters ( e.g-  /install )"
        '
        'lblrunfilePath
        '
        Me.lblrunfilePath.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.lblrunfilePath.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblrunfilePath.Location = New System.Drawing.Point(47, 38)
        Me.lblrunfilePath.Margin = New System.Windows.Forms.Padding(0)
        Me.lblrunfilePath.Name = "lblrunfilePath"
        Me.lblrunfilePath.Size = New System.Drawing.Size(380, 19)
        Me.lblrunfilePath.TabIndex = 16
        Me.lblrunfilePath.Text = "Filename:"
        '
        'RunAsPanel
        '
        Me.RunAsPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RunAsPanel.BackColor = System.Drawing.Color.Transparent
        Me.RunAsPanel.Controls.Add(Me.chkRunAsLoggedOnUser)
        Me.RunAsPanel.Controls.Add(Me.txtPassword)
        Me.RunAsPanel.Controls.Add(Me.txtUsername)
        Me.RunAsPanel.Controls.Add(Me.CHKRunAs)
        Me.RunAsPanel.Location = New System.Drawing.Point(45, 184)
        Me.RunAsPanel.Name = "RunAsPanel"
        Me.RunAsPanel.Size = New System.Drawing.Size(382, 74)
        Me.RunAsPanel.TabIndex = 13
        '
        'chkRunAsLoggedOnUser
        '
        Me.chkRunAsLoggedOnUser.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.chkRunAsLoggedOnUser.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkRunAsLoggedOnUser.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.chkRunAsLoggedOnUser.Checked = True
        Me.chkRunAsLoggedOnUser.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkRunAsLoggedOnUser.CheckValue = "Y"
        Me.chkRunAsLoggedOnUser.Location = New System.Drawing.Point(3, 2)
        Me.chkRunAsLoggedOnUser.Name = "chkRunAsLoggedOnUser"
        Me.chkRunAsLoggedOnUser.Size = New System.Drawing.Size(376, 19)
        Me.chkRunAsLoggedOnUser.TabIndex = 2
        Me.chkRunAsLoggedOnUser.Text = "Run as the logged on user"
        '
        'txtPassword
        '
        Me.txtPassword.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtPassword.BackgroundStyle.Class = "TextBoxBorder"
        Me.txtPassword.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtPassword.ButtonClear.Visible = True
        Me.txtPassword.Enabled = False
        Me.txtPassword.Location = New System.Drawing.Point(203, 52)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(9679)
        Me.txtPassword.Size = New System.Drawing.Size(179, 20)
        Me.txtPassword.TabIndex = 5
        Me.txtPassword.Text = ""
        Me.txtPassword.WatermarkText = "Password"
        '
        'txtUsername
        '
        Me.txtUsername.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.txtUsername.Border.Class = "TextBoxBorder"
        Me.txtUsername.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.txtUsername.Enabled = False
        Me.txtUsername.Location = New System.Drawing.Point(16, 52)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(181, 20)
        Me.txtUsername.TabIndex = 4
        Me.txtUsername.WatermarkText = "Domain\Username"
        '
        'CHKRunAs
        '
        Me.CHKRunAs.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        '
        '
        '
        Me.CHKRunAs.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.CHKRunAs.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.RadioButton
        Me.CHKRunAs.Location = New System.Drawing.Point(3, 27)
        Me.CHKRunAs.Name = "CHKRunAs"
        Me.CHKRunAs.Size = New System.Drawing.Size(377, 19)
        Me.CHKRunAs.TabIndex = 3
        Me.CHKRunAs.Text = "Run as the following user:"
        '
        'cbofilename
        '
        Me.cbofilename.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbofilename.DisplayMember = "Text"
        Me.cbofilename.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cbofilename.FormattingEnabled = True
        Me.cbofilename.ItemHeight = 14
        Me.cbofilename.Location = New System.Drawing.Point(47, 59)
        Me.cbofilename.Name = "cbofilename"
        Me.cbofilename.Size = New System.Drawing.Size(356, 20)
        Me.cbofilename.Style = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.cbofilename.TabIndex = 10
        '
        'TabFile
        '
        Me.TabFile.AttachedControl = Me.TabControlPanel1
        Me.TabFile.Name = "TabFile"
        Me.TabFile.Text = "File"
        '
        'RunFileOrWebsiteContent
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.SuperTabControl1)
        Me.Controls.Add(Me.tvFavouritesView)
        Me.Name = "RunFileOrWebsiteContent"
        Me.Size = New System.Drawing.Size(732, 364)
        CType(Me.tvFavouritesView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.SuperTabControl1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SuperTabControl1.ResumeLayout(False)
        Me.TabControlPanel2.ResumeLayout(False)
        Me.PanelEx2.ResumeLayout(False)
        CType(Me.ContextMenuBar2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabControlPanel1.ResumeLayout(False)
        Me.PanelEx1.ResumeLayout(False)
        Me.RunAsPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents ColumnHeader1 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents SuperTabControl1 As DevComponents.DotNetBar.TabControl
    Friend WithEvents TabControlPanel2 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents PanelEx2 As DevComponents.DotNetBar.PanelEx
    Friend WithEvents ContextMenuBar2 As DevComponents.DotNetBar.ContextMenuBar
    Friend WithEvents ContextMenuFavourites As DevComponents.DotNetBar.ButtonItem
    Friend WithEvents btiRemoveFavourites As DevComponents.DotNetBar.ButtonItem
    Public WithEvents butAddWebsiteToFav As DevComponents.DotNetBar.ButtonX
    Public WithEvents butLaunch As DevComponents.DotNetBar.ButtonX
    Public WithEvents lblBrowserSelect As DevComponents.DotNetBar.LabelX
    Public WithEvents cboBrowserSelect As DevComponents.DotNetBar.Controls.ComboBoxEx
    Public WithEvents lblWebsite As DevComponents.DotNetBar.LabelX
    Public WithEvents cboWebsite As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents TabControlPanel1 As DevComponents.DotNetBar.TabControlPanel
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
    Public WithEvents butAddFileToFavourites As DevComponents.DotNetBar.ButtonX
    Public WithEvents butRun As DevComponents.DotNetBar.ButtonX
    Public WithEvents cbometrolist As DevComponents.DotNetBar.Controls.ComboBoxEx
    Public WithEvents lblmetrolist As DevComponents.DotNetBar.LabelX
    Public WithEvents butBrowse As DevComponents.DotNetBar.ButtonX
    Public WithEvents txtExtra As DevComponents.DotNetBar.Controls.TextBoxX
    Public WithEvents lblrunfilePath As DevComponents.DotNetBar.LabelX
    Friend WithEvents RunAsPanel As System.Windows.Forms.Panel
    Public WithEvents chkRunAsLoggedOnUser As DevComponents.DotNetBar.Controls.CheckBoxX
    Public WithEvents txtPassword As DevComponents.DotNetBar.Controls.MaskedTextBoxAdv
    Public WithEvents txtUsername As DevComponents.DotNetBar.Controls.TextBoxX
    Public WithEvents CHKRunAs As DevComponents.DotNetBar.Controls.CheckBoxX
    Public WithEvents cbofilename As DevComponents.DotNetBar.Controls.ComboBoxEx
    Public WithEvents tabWebsite As DevComponents.DotNetBar.TabItem
    Public WithEvents TabFile As DevComponents.DotNetBar.TabItem
    Public WithEvents tvFavouritesView As DevComponents.AdvTree.AdvTree

End Class
