<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEnterServerIP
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
        Me.lblIPAddress = New DevComponents.DotNetBar.LabelX()
        Me.TXTIPAddress = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.btnOK = New DevComponents.DotNetBar.ButtonX()
        Me.btnCancel = New DevComponents.DotNetBar.ButtonX()
        Me.HeaderPanel = New DevComponents.DotNetBar.PanelEx()
        Me.lblDescription = New DevComponents.DotNetBar.LabelX()
        Me.PICDescription = New System.Windows.Forms.PictureBox()
        Me.PanelEx1 = New DevComponents.DotNetBar.PanelEx()
        Me.HeaderPanel.SuspendLayout()
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PanelEx1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblIPAddress
        '
        Me.lblIPAddress.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblIPAddress.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblIPAddress.Location = New System.Drawing.Point(12, 86)
        Me.lblIPAddress.Name = "lblIPAddress"
        Me.lblIPAddress.Size = New System.Drawing.Size(311, 23)
        Me.lblIPAddress.TabIndex = 0
        Me.lblIPAddress.Text = "Server IP address:"
        '
        'TXTIPAddress
        '
        '
        '
        '
        Me.TXTIPAddress.Border.Class = "TextBoxBorder"
        Me.TXTIPAddress.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TXTIPAddress.Location = New System.Drawing.Point(12, 115)
        Me.TXTIPAddress.Name = "TXTIPAddress"
        Me.TXTIPAddress.Size = New System.Drawing.Size(330, 20)
        Me.TXTIPAddress.TabIndex = 1
        Me.TXTIPAddress.WatermarkText = "eg. 192.168.0.10"
        '
        'btnOK
        '
        Me.btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnOK.Location = New System.Drawing.Point(143, 153)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 25)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnCancel.Location = New System.Drawing.Point(245, 153)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 25)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'HeaderPanel
        '
        Me.HeaderPanel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.HeaderPanel.CanvasColor = System.Drawing.SystemColors.Control
        Me.HeaderPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.HeaderPanel.Controls.Add(Me.lblDescription)
        Me.HeaderPanel.Controls.Add(Me.PICDescription)
        Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.HeaderPanel.Location = New System.Drawing.Point(0, 0)
        Me.HeaderPanel.Name = "HeaderPanel"
        Me.HeaderPanel.Size = New System.Drawing.Size(354, 69)
        Me.HeaderPanel.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.HeaderPanel.Style.BackColor1.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackColor2.Color = System.Drawing.Color.White
        Me.HeaderPanel.Style.BackgroundImagePosition = DevComponents.DotNetBar.eBackgroundImagePosition.Tile
        Me.HeaderPanel.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.HeaderPanel.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.HeaderPanel.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.HeaderPanel.Style.GradientAngle = 90
        Me.HeaderPanel.TabIndex = 4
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
        Me.lblDescription.Size = New System.Drawing.Size(310, 69)
        Me.lblDescription.TabIndex = 45
        Me.lblDescription.Text = "Enter the IP address of the Taltetra server that the installed clients will connect to"
        Me.lblDescription.WordWrap = True
        '
        'PICDescription
        '
        Me.PICDescription.BackColor = System.Drawing.Color.Transparent
        Me.PICDescription.BackgroundImage = My.Resources.Resources.admin_deploy_MSI
        Me.PICDescription.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PICDescription.Dock = System.Windows.Forms.DockStyle.Left
        Me.PICDescription.Location = New System.Drawing.Point(0, 0)
        Me.PICDescription.Name = "PICDescription"
        Me.PICDescription.Size = New System.Drawing.Size(44, 69)
        Me.PICDescription.TabIndex = 1
        Me.PICDescription.TabStop = False
        '
        'PanelEx1
        '
        Me.PanelEx1.CanvasColor = System.Drawing.SystemColors.Control
        Me.PanelEx1.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PanelEx1.Controls.Add(Me.lblIPAddress)
        Me.PanelEx1.Controls.Add(Me.TXTIPAddress)
        Me.PanelEx1.Controls.Add(Me.btnOK)
        Me.PanelEx1.Controls.Add(Me.btnCancel)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(354, 190)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 5
        '
        'frmEnterServerIP
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(354, 190)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.PanelEx1)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmEnterServerIP"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Taltetra - Server Address"
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEx1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblIPAddress As DevComponents.DotNetBar.LabelX
    Friend WithEvents TXTIPAddress As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btnOK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents HeaderPanel As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblDescription As DevComponents.DotNetBar.LabelX
    Friend WithEvents PICDescription As System.Windows.Forms.PictureBox
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
End Class
