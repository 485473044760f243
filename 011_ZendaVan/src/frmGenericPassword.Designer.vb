<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGenericPassword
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
        Me.lblUsername = New DevComponents.DotNetBar.LabelX()
        Me.TXTUsername = New DevComponents.DotNetBar.Controls.TextBoxX()
        Me.lblPassword = New DevComponents.DotNetBar.LabelX()
        Me.TXTPassword = New DevComponents.DotNetBar.Controls.TextBoxX()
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
        'lblUsername
        '
        Me.lblUsername.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblUsername.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblUsername.Location = New System.Drawing.Point(12, 86)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(311, 23)
        Me.lblUsername.TabIndex = 0
        Me.lblUsername.Text = "Username:"
        '
        'TXTUsername
        '
        '
        '
        '
        Me.TXTUsername.Border.Class = "TextBoxBorder"
        Me.TXTUsername.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TXTUsername.Location = New System.Drawing.Point(12, 115)
        Me.TXTUsername.Name = "TXTUsername"
        Me.TXTUsername.Size = New System.Drawing.Size(330, 20)
        Me.TXTUsername.TabIndex = 1
        Me.TXTUsername.WatermarkText = "Username (eg. DOMAIN\Administrator)"
        '
        'lblPassword
        '
        Me.lblPassword.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.lblPassword.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblPassword.Location = New System.Drawing.Point(12, 141)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(311, 23)
        Me.lblPassword.TabIndex = 2
        Me.lblPassword.Text = "Password:"
        '
        'TXTPassword
        '
        '
        '
        '
        Me.TXTPassword.Border.Class = "TextBoxBorder"
        Me.TXTPassword.Border.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.TXTPassword.Location = New System.Drawing.Point(12, 170)
        Me.TXTPassword.UseSystemPasswordChar = True
        Me.TXTPassword.Name = "TXTPassword"
        Me.TXTPassword.Size = New System.Drawing.Size(330, 20)
        Me.TXTPassword.TabIndex = 3
        Me.TXTPassword.WatermarkText = "Password"
        '
        'btnOK
        '
        Me.btnOK.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnOK.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnOK.Location = New System.Drawing.Point(143, 208)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(96, 25)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
        Me.btnCancel.Location = New System.Drawing.Point(245, 208)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(96, 25)
        Me.btnCancel.TabIndex = 5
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
        Me.HeaderPanel.TabIndex = 6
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
        Me.lblDescription.Text = "Enter the username and password of an account that may install software on the remote computers"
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
        Me.PanelEx1.Controls.Add(Me.lblUsername)
        Me.PanelEx1.Controls.Add(Me.TXTUsername)
        Me.PanelEx1.Controls.Add(Me.lblPassword)
        Me.PanelEx1.Controls.Add(Me.TXTPassword)
        Me.PanelEx1.Controls.Add(Me.btnOK)
        Me.PanelEx1.Controls.Add(Me.btnCancel)
        Me.PanelEx1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelEx1.Location = New System.Drawing.Point(0, 0)
        Me.PanelEx1.Name = "PanelEx1"
        Me.PanelEx1.Size = New System.Drawing.Size(354, 245)
        Me.PanelEx1.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PanelEx1.Style.BackColor1.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground
        Me.PanelEx1.Style.BackColor2.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBackground2
        Me.PanelEx1.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PanelEx1.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PanelEx1.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PanelEx1.Style.GradientAngle = 90
        Me.PanelEx1.TabIndex = 7
        '
        'frmGenericPassword
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(354, 245)
        Me.Controls.Add(Me.HeaderPanel)
        Me.Controls.Add(Me.PanelEx1)
        Me.DoubleBuffered = True
        Me.EnableGlass = False
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmGenericPassword"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Taltetra - Credentials"
        Me.HeaderPanel.ResumeLayout(False)
        CType(Me.PICDescription, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PanelEx1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblUsername As DevComponents.DotNetBar.LabelX
    Friend WithEvents TXTUsername As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents lblPassword As DevComponents.DotNetBar.LabelX
    Friend WithEvents TXTPassword As DevComponents.DotNetBar.Controls.TextBoxX
    Friend WithEvents btnOK As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnCancel As DevComponents.DotNetBar.ButtonX
    Friend WithEvents HeaderPanel As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblDescription As DevComponents.DotNetBar.LabelX
    Friend WithEvents PICDescription As System.Windows.Forms.PictureBox
    Friend WithEvents PanelEx1 As DevComponents.DotNetBar.PanelEx
End Class
