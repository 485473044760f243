<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FileFolderBrowser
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
        Me.components = New System.ComponentModel.Container()
        Me.tv = New DevComponents.AdvTree.AdvTree()
        Me.ColumnHeader1 = New DevComponents.AdvTree.ColumnHeader()
        Me.ColumnHeader2 = New DevComponents.AdvTree.ColumnHeader()
        Me.NodeConnector1 = New DevComponents.AdvTree.NodeConnector()
        Me.ElementStyle1 = New DevComponents.DotNetBar.ElementStyle()
        Me.imgLstICONS = New System.Windows.Forms.ImageList(Me.components)
        Me.lblInvoke = New System.Windows.Forms.Label()
        CType(Me.tv, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tv
        '
        Me.tv.AccessibleRole = System.Windows.Forms.AccessibleRole.Outline
        Me.tv.AllowDrop = True
        Me.tv.BackColor = System.Drawing.SystemColors.Window
        Me.tv.BackgroundStyle.Class = "TreeBorderKey"
        Me.tv.Columns.Add(Me.ColumnHeader1)
        Me.tv.Columns.Add(Me.ColumnHeader2)
        Me.tv.ColumnsVisible = False
        Me.tv.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tv.DragDropEnabled = False
        Me.tv.GridColumnLines = False
        Me.tv.GridRowLines = True
        Me.tv.HotTracking = True
        Me.tv.LicenseKey = "F962CEC7-CD8F-4911-A9E9-CAB39962FC1F"
        Me.tv.Location = New System.Drawing.Point(0, 0)
        Me.tv.Name = "tv"
        Me.tv.NodesConnector = Me.NodeConnector1
        Me.tv.NodeStyle = Me.ElementStyle1
        Me.tv.PathSeparator = ";"
        Me.tv.Size = New System.Drawing.Size(551, 288)
        Me.tv.Styles.Add(Me.ElementStyle1)
        Me.tv.TabIndex = 0
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Name = "ColumnHeader1"
        Me.ColumnHeader1.Width.Absolute = 150
        Me.ColumnHeader1.Width.Relative = 100
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Name = "ColumnHeader2"
        Me.ColumnHeader2.Width.Absolute = 90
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
        'imgLstICONS
        '
        Me.imgLstICONS.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgLstICONS.ImageSize = New System.Drawing.Size(16, 16)
        Me.imgLstICONS.TransparentColor = System.Drawing.Color.Transparent
        '
        'lblInvoke
        '
        Me.lblInvoke.AutoSize = True
        Me.lblInvoke.Location = New System.Drawing.Point(209, 197)
        Me.lblInvoke.Name = "lblInvoke"
        Me.lblInvoke.Size = New System.Drawing.Size(61, 13)
        Me.lblInvoke.TabIndex = 1
        Me.lblInvoke.Text = "DontDelete"
        '
        'FileFolderBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tv)
        Me.Controls.Add(Me.lblInvoke)
        Me.Name = "FileFolderBrowser"
        Me.Size = New System.Drawing.Size(551, 288)
        CType(Me.tv, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tv As DevComponents.AdvTree.AdvTree
    Friend WithEvents NodeConnector1 As DevComponents.AdvTree.NodeConnector
    Friend WithEvents ElementStyle1 As DevComponents.DotNetBar.ElementStyle
    Friend WithEvents imgLstICONS As System.Windows.Forms.ImageList
    Friend WithEvents lblInvoke As System.Windows.Forms.Label
    Friend WithEvents ColumnHeader1 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader2 As DevComponents.AdvTree.ColumnHeader
End Class
