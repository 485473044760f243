<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WebsiteScreenshot
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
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
    Private WithEvents pbWebsite As System.Windows.Forms.PictureBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.pbWebsite = New System.Windows.Forms.PictureBox
        CType(Me.pbWebsite, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbWebsite
        '
        Me.pbWebsite.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbWebsite.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pbWebsite.Location = New System.Drawing.Point(0, 0)
        Me.pbWebsite.Name = "pbWebsite"
        Me.pbWebsite.Size = New System.Drawing.Size(175, 122)
        Me.pbWebsite.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.pbWebsite.TabIndex = 0
        Me.pbWebsite.TabStop = False
        '
        'WebsiteScreenshot
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pbWebsite)
        Me.Name = "WebsiteScreenshot"
        Me.Size = New System.Drawing.Size(175, 122)
        CType(Me.pbWebsite, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
