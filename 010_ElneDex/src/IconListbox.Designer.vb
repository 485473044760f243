<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class IconListbox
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
        Me.myPanel = New DevComponents.DotNetBar.Controls.GroupPanel
        Me.SuspendLayout()
        '
        'myPanel
        '
        Me.myPanel.AutoScroll = True
        Me.myPanel.BackColor = System.Drawing.Color.White
        Me.myPanel.ColorSchemeStyle = DevComponents.DotNetBar.eDotNetBarStyle.Office2007
        Me.myPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.myPanel.DrawTitleBox = False
        Me.myPanel.Location = New System.Drawing.Point(0, 0)
        Me.myPanel.Name = "myPanel"
        Me.myPanel.Size = New System.Drawing.Size(295, 131)
        Me.myPanel.Style.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.myPanel.Style.BackColor2 = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.myPanel.Style.BackColorGradientAngle = 90
        Me.myPanel.Style.BackColorGradientType = DevComponents.DotNetBar.eGradientType.Radial
        Me.myPanel.Style.BorderBottom = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.myPanel.Style.BorderBottomWidth = 1
        Me.myPanel.Style.BorderColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelBorder
        Me.myPanel.Style.BorderLeft = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.myPanel.Style.BorderLeftWidth = 1
        Me.myPanel.Style.BorderRight = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.myPanel.Style.BorderRightWidth = 1
        Me.myPanel.Style.BorderTop = DevComponents.DotNetBar.eStyleBorderType.Solid
        Me.myPanel.Style.BorderTopWidth = 1
        Me.myPanel.Style.CornerDiameter = 4
        Me.myPanel.Style.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
        Me.myPanel.Style.TextColorSchemePart = DevComponents.DotNetBar.eColorSchemePart.PanelText
        Me.myPanel.Style.TextLineAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
        Me.myPanel.TabIndex = 0
        '
        'IconListbox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Controls.Add(Me.myPanel)
        Me.Name = "IconListbox"
        Me.Size = New System.Drawing.Size(295, 131)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents myPanel As DevComponents.DotNetBar.Controls.GroupPanel
End Class
