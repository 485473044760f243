<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AdBrowser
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
		Me.tvAd = New DevComponents.AdvTree.AdvTree
		Me.lblPleasewait = New DevComponents.DotNetBar.LabelX
		Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector
		Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle
		CType(Me.tvAd, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.tvAd.SuspendLayout()
		Me.SuspendLayout()
		'
		'tvAd
		'
		Me.tvAd.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
		Me.tvAd.AllowDrop = True
		Me.tvAd.BackColor = System.Drawing.SystemColors.Window
		'
		'
		'
		Me.tvAd.BackgroundStyle.Class = "TreeBorderKey"
		Me.tvAd.Controls.Add(Me.lblPleasewait)
		Me.tvAd.Dock = System.Windows.Forms.DockStyle.Fill
		Me.tvAd.DragDropEnabled = False
		Me.tvAd.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
		Me.tvAd.Location = New System.Drawing.Point(0, 0)
		Me.tvAd.MultiSelectRule = DevComponents.AdvTree.eMultiSelectRule.AnyNode
		Me.tvAd.Name = "tvAd"
		Me.tvAd.NodesConnector = Me.NodeConnector1
		Me.tvAd.NodeStyle = Me.ElementStyle1
		Me.tvAd.PathSeparator = ";"
		Me.tvAd.Size = New System.Drawing.Size(493, 426)
		Me.tvAd.Styles.Add(Me.ElementStyle1)
		Me.tvAd.TabIndex = 7
		'
		'lblPleasewait
		'
		Me.lblPleasewait.BackColor = System.Drawing.Color.Transparent
		Me.lblPleasewait.Dock = System.Windows.Forms.DockStyle.Fill
		Me.lblPleasewait.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblPleasewait.Location = New System.Drawing.Point(0, 0)
		Me.lblPleasewait.Name = "lblPleasewait"
		Me.lblPleasewait.PaddingBottom = 10
		Me.lblPleasewait.PaddingLeft = 10
		Me.lblPleasewait.PaddingRight = 10
		Me.lblPleasewait.PaddingTop = 10
		Me.lblPleasewait.Size = New System.Drawing.Size(493, 426)
		Me.lblPleasewait.TabIndex = 0
		Me.lblPleasewait.Text = "Please wait ..."
		Me.lblPleasewait.TextAlignment = System.Drawing.StringAlignment.Center
		Me.lblPleasewait.Visible = False
		Me.lblPleasewait.WordWrap = True
		'
		'NodeConnector1
		'
		Me.NodeConnector1.LineColor = System.Drawing.SystemColors.ControlText
		'
		'ElementStyle1
		'
		Me.ElementStyle1.Name = "ElementStyle1"
		Me.ElementStyle1.TextColor = System.Drawing.SystemColors.ControlText
		'
		'AdBrowser
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.Controls.Add(Me.tvAd)
		Me.Name = "AdBrowser"
		Me.Size = New System.Drawing.Size(493, 426)
		CType(Me.tvAd, System.ComponentModel.ISupportInitialize).EndInit()
		Me.tvAd.ResumeLayout(False)
		Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tvAd As DevComponents.AdvTree.AdvTree
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents lblPleasewait As DevComponents.DotNetBar.LabelX

End Class
