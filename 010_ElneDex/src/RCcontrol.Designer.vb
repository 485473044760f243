<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RCcontrol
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
        Me.Header = New DevComponents.DotNetBar.PanelEx()
        Me.pbOSIcon = New System.Windows.Forms.PictureBox()
        Me.pbTakenControl = New System.Windows.Forms.PictureBox()
        Me.chkTick = New DevComponents.DotNetBar.Controls.CheckBoxX()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip()
        Me.PNLMain = New DevComponents.DotNetBar.PanelEx()
        Me.lblDisconnected = New DevComponents.DotNetBar.LabelX()
        Me.SuperTooltip1 = New DevComponents.DotNetBar.SuperTooltip()
        Me.Header.SuspendLayout()
        CType(Me.pbOSIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbTakenControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.PNLMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'Header
        '
        Me.Header.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.Header.Controls.Add(Me.pbOSIcon)
        Me.Header.Controls.Add(Me.pbTakenControl)
        Me.Header.Controls.Add(Me.chkTick)
        Me.Header.Dock = System.Windows.Forms.DockStyle.Top
        Me.Header.Location = New System.Drawing.Point(1, 1)
        Me.Header.Name = "Header"
        Me.Header.Size = New System.Drawing.Size(178, 14)
        Me.Header.Style.BackColor1.Color = System.Drawing.Color.Silver
        Me.Header.Style.BackColor2.Color = System.Drawing.Color.DimGray
        Me.Header.Style.GradientAngle = 90
        Me.Header.TabIndex = 3
        '
        'pbOSIcon
        '
        Me.pbOSIcon.Dock = System.Windows.Forms.DockStyle.Right
        Me.pbOSIcon.Image = My.Resources.Resources.appicns_AppleMac
        Me.pbOSIcon.Location = New System.Drawing.Point(136, 0)
        Me.pbOSIcon.Name = "pbOSIcon"
        Me.pbOSIcon.Size = New System.Drawing.Size(21, 14)
        Me.pbOSIcon.TabIndex = 2
        Me.pbOSIcon.TabStop = False
        Me.pbOSIcon.Visible = False
        '
        'pbTakenControl
        '
        Me.pbTakenControl.Dock = System.Windows.Forms.DockStyle.Right
        Me.pbTakenControl.Image = My.Resources.Resources.PointerHS
        Me.pbTakenControl.Location = New System.Drawing.Point(157, 0)
        Me.pbTakenControl.Name = "pbTakenControl"
        Me.pbTakenControl.Size = New System.Drawing.Size(21, 14)
        Me.pbTakenControl.TabIndex = 1
        Me.pbTakenControl.TabStop = False
        Me.pbTakenControl.Visible = False
        '
        'chkTick
        '
        Me.chkTick.BackColor = System.Drawing.Color.Transparent
        '
        '
        '
        Me.chkTick.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.chkTick.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkTick.FocusCuesEnabled = False
        Me.chkTick.Font = New System.Drawing.Font("Segoe UI", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkTick.Location = New System.Drawing.Point(0, 0)
        Me.chkTick.Name = "chkTick"
        Me.chkTick.Size = New System.Drawing.Size(178, 14)
        Me.chkTick.TabIndex = 0
        Me.chkTick.Text = "No Connection"
        Me.chkTick.TextColor = System.Drawing.Color.White
        '
        'PNLMain
        '
        Me.PNLMain.CanvasColor = System.Drawing.SystemColors.Control
        Me.PNLMain.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.PNLMain.Controls.Add(Me.lblDisconnected)
        Me.PNLMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PNLMain.Location = New System.Drawing.Point(1, 15)
        Me.PNLMain.Name = "PNLMain"
        Me.PNLMain.Size = New System.Drawing.Size(178, 106)
        Me.PNLMain.Style.Alignment = System.Drawing.StringAlignment.Center
        Me.PNLMain.Style.BackColor1.Color = System.Drawing.Color.Black
        Me.PNLMain.Style.BackColor2.Color = System.Drawing.Color.Black
        Me.PNLMain.Style.Border = DevComponents.DotNetBar.eBorderType.SingleLine
        Me.PNLMain.Style.BorderColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.PNLMain.Style.ForeColor.ColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.PNLMain.Style.GradientAngle = 90
        Me.PNLMain.TabIndex = 5
        '
        'lblDisconnected
        '
        '
        '
        '
        Me.lblDisconnected.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
        Me.lblDisconnected.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDisconnected.Location = New System.Drawing.Point(0, 0)
        Me.lblDisconnected.Name = "lblDisconnected"
        Me.lblDisconnected.Size = New System.Drawing.Size(178, 106)
        Me.lblDisconnected.TabIndex = 0
        Me.lblDisconnected.Text = "Connecting ..."
        Me.lblDisconnected.TextAlignment = System.Drawing.StringAlignment.Center
        Me.lblDisconnected.WordWrap = True
        '
        'SuperTooltip1
        '
        Me.SuperTooltip1.LicenseKey = "YOUR_DOTNETBAR_LICENSE_KEY"
        '
        'RCcontrol
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Black
        Me.Controls.Add(Me.PNLMain)
        Me.Controls.Add(Me.Header)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "RCcontrol"
        Me.Padding = New System.Windows.Forms.Padding(1)
        Me.Size = New System.Drawing.Size(180, 122)
        Me.Header.ResumeLayout(False)
        CType(Me.pbOSIcon, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbTakenControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.PNLMain.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Header As DevComponents.DotNetBar.PanelEx
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents chkTick As DevComponents.DotNetBar.Controls.CheckBoxX
    Friend WithEvents pbTakenControl As System.Windows.Forms.PictureBox
    Friend WithEvents PNLMain As DevComponents.DotNetBar.PanelEx
    Friend WithEvents lblDisconnected As DevComponents.DotNetBar.LabelX
    Friend WithEvents SuperTooltip1 As DevComponents.DotNetBar.SuperTooltip
    Friend WithEvents pbOSIcon As System.Windows.Forms.PictureBox

End Class
