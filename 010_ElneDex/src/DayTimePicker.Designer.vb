<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DayTimePicker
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
        Me.lblSplitter = New DevComponents.DotNetBar.LabelX()
        Me.lblDay = New DevComponents.DotNetBar.LabelX()
        Me.lblTime = New DevComponents.DotNetBar.LabelX()
        Me.cboDay = New DevComponents.DotNetBar.Controls.ComboBoxEx()
        Me.ComboItem0 = New DevComponents.Editors.ComboItem()
        Me.ComboItem1 = New DevComponents.Editors.ComboItem()
        Me.ComboItem2 = New DevComponents.Editors.ComboItem()
        Me.ComboItem3 = New DevComponents.Editors.ComboItem()
        Me.ComboItem4 = New DevComponents.Editors.ComboItem()
        Me.ComboItem5 = New DevComponents.Editors.ComboItem()
        Me.ComboItem6 = New DevComponents.Editors.ComboItem()
        Me.upDownHour = New DevComponents.Editors.IntegerInput()
        Me.upDownMinute = New DevComponents.Editors.IntegerInput()
        CType(Me.upDownHour, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.upDownMinute, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lblSplitter
        '
        Me.lblSplitter.AutoSize = False
        Me.lblSplitter.Location = New System.Drawing.Point(60, 82)
        Me.lblSplitter.Name = "lblSplitter"
        Me.lblSplitter.Size = New System.Drawing.Size(13, 20)
        Me.lblSplitter.TabIndex = 5
        Me.lblSplitter.Text = ":"
        '
        'lblDay
        '
        Me.lblDay.Location = New System.Drawing.Point(3, 3)
        Me.lblDay.Name = "lblDay"
        Me.lblDay.Size = New System.Drawing.Size(31, 20)
        Me.lblDay.TabIndex = 1
        Me.lblDay.Text = "Day"
        '
        'lblTime
        '
        Me.lblTime.Location = New System.Drawing.Point(3, 56)
        Me.lblTime.Name = "lblTime"
        Me.lblTime.Size = New System.Drawing.Size(37, 20)
        Me.lblTime.TabIndex = 2
        Me.lblTime.Text = "Time"
        '
        'cboDay
        '
        Me.cboDay.DisplayMember = "Text"
        Me.cboDay.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.cboDay.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDay.FormattingEnabled = True
        Me.cboDay.ItemHeight = 14
        Me.cboDay.Items.AddRange(New Object() {Me.ComboItem0, Me.ComboItem1, Me.ComboItem2, Me.ComboItem3, Me.ComboItem4, Me.ComboItem5, Me.ComboItem6})
        Me.cboDay.Location = New System.Drawing.Point(20, 29)
        Me.cboDay.Name = "cboDay"
        Me.cboDay.Size = New System.Drawing.Size(151, 20)
        Me.cboDay.TabIndex = 6
        '
        'ComboItem0
        '
        Me.ComboItem0.Text = "Monday"
        '
        'ComboItem1
        '
        Me.ComboItem1.Text = "Tuesday"
        '
        'ComboItem2
        '
        Me.ComboItem2.Text = "Wednesday"
        '
        'ComboItem3
        '
        Me.ComboItem3.Text = "Thursday"
        '
        'ComboItem4
        '
        Me.ComboItem4.Text = "Friday"
        '
        'ComboItem5
        '
        Me.ComboItem5.Text = "Saturday"
        '
        'ComboItem6
        '
        Me.ComboItem6.Text = "Sunday"
        '
        'upDownHour
        '
        Me.upDownHour.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.upDownHour.Location = New System.Drawing.Point(20, 82)
        Me.upDownHour.MaxValue = 23
        Me.upDownHour.MinValue = 0
        Me.upDownHour.Name = "upDownHour"
        Me.upDownHour.ShowUpDown = True
        Me.upDownHour.Size = New System.Drawing.Size(40, 20)
        Me.upDownHour.TabIndex = 7
        '
        'upDownMinute
        '
        Me.upDownMinute.BackgroundStyle.Class = "DateTimeInputBackground"
        Me.upDownMinute.Location = New System.Drawing.Point(76, 82)
        Me.upDownMinute.MaxValue = 59
        Me.upDownMinute.MinValue = 0
        Me.upDownMinute.Name = "upDownMinute"
        Me.upDownMinute.ShowUpDown = True
        Me.upDownMinute.Size = New System.Drawing.Size(40, 20)
        Me.upDownMinute.TabIndex = 8
        '
        'DayTimePicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.upDownMinute)
        Me.Controls.Add(Me.upDownHour)
        Me.Controls.Add(Me.cboDay)
        Me.Controls.Add(Me.lblDay)
        Me.Controls.Add(Me.lblTime)
        Me.Controls.Add(Me.lblSplitter)
        Me.Name = "DayTimePicker"
        Me.Size = New System.Drawing.Size(203, 134)
        CType(Me.upDownHour, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.upDownMinute, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents lblTime As DevComponents.DotNetBar.LabelX
    Private WithEvents lblDay As DevComponents.DotNetBar.LabelX
    Friend WithEvents lblSplitter As DevComponents.DotNetBar.LabelX
    Friend WithEvents cboDay As DevComponents.DotNetBar.Controls.ComboBoxEx
    Friend WithEvents upDownHour As DevComponents.Editors.IntegerInput
    Friend WithEvents upDownMinute As DevComponents.Editors.IntegerInput
    Friend WithEvents ComboItem0 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem1 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem2 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem3 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem4 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem5 As DevComponents.Editors.ComboItem
    Friend WithEvents ComboItem6 As DevComponents.Editors.ComboItem

End Class
