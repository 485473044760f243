<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Schedule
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Schedule))
    Me.Label1 = New DevComponents.DotNetBar.LabelX
    Me.Label2 = New DevComponents.DotNetBar.LabelX
    Me.Label3 = New DevComponents.DotNetBar.LabelX
    Me.Label4 = New DevComponents.DotNetBar.LabelX
    Me.Label5 = New DevComponents.DotNetBar.LabelX
    Me.Label6 = New DevComponents.DotNetBar.LabelX
    Me.Label7 = New DevComponents.DotNetBar.LabelX
    Me.Label8 = New DevComponents.DotNetBar.LabelX
    Me.Label9 = New DevComponents.DotNetBar.LabelX
    Me.Label10 = New DevComponents.DotNetBar.LabelX
    Me.Label11 = New DevComponents.DotNetBar.LabelX
    Me.Label12 = New DevComponents.DotNetBar.LabelX
    Me.Label13 = New DevComponents.DotNetBar.LabelX
    Me.Label14 = New DevComponents.DotNetBar.LabelX
    Me.Label18 = New DevComponents.DotNetBar.LabelX
    Me.Label19 = New DevComponents.DotNetBar.LabelX
    Me.Label21 = New DevComponents.DotNetBar.LabelX
    Me.LabelX1 = New DevComponents.DotNetBar.LabelX
    Me.FlowLayoutPanel1 = New System.Windows.Forms.FlowLayoutPanel
    Me.BTNSet = New DevComponents.DotNetBar.ButtonX
    Me.BTNUnset = New DevComponents.DotNetBar.ButtonX
    Me.SuperTooltip1 = New DevComponents.DotNetBar.SuperTooltip
    Me.hourGroup = New System.Windows.Forms.Panel
    Me.Label22 = New System.Windows.Forms.Label
    Me.Label20 = New System.Windows.Forms.Label
    Me.Label17 = New System.Windows.Forms.Label
    Me.Label16 = New System.Windows.Forms.Label
    Me.Label15 = New System.Windows.Forms.Label
    Me.m1 = New System.Windows.Forms.PictureBox
    Me.m12 = New System.Windows.Forms.PictureBox
    Me.m11 = New System.Windows.Forms.PictureBox
    Me.m10 = New System.Windows.Forms.PictureBox
    Me.m9 = New System.Windows.Forms.PictureBox
    Me.m2 = New System.Windows.Forms.PictureBox
    Me.m8 = New System.Windows.Forms.PictureBox
    Me.m7 = New System.Windows.Forms.PictureBox
    Me.m3 = New System.Windows.Forms.PictureBox
    Me.m6 = New System.Windows.Forms.PictureBox
    Me.m5 = New System.Windows.Forms.PictureBox
    Me.m4 = New System.Windows.Forms.PictureBox
    Me.Label23 = New System.Windows.Forms.Label
    Me.Label24 = New System.Windows.Forms.Label
    Me.Label25 = New System.Windows.Forms.Label
    Me.Label26 = New System.Windows.Forms.Label
    Me.Label27 = New System.Windows.Forms.Label
    Me.btnUnsetAll = New DevComponents.DotNetBar.ButtonX
    Me.btnSetAll = New DevComponents.DotNetBar.ButtonX
    Me.hourGroup.SuspendLayout()
    CType(Me.m1, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m12, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m11, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m10, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m9, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m2, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m8, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m7, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m3, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m6, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m5, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.m4, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    '
    '
    '
    Me.Label1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label1.Location = New System.Drawing.Point(6, 39)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(24, 15)
    Me.Label1.TabIndex = 24
    Me.Label1.Text = "Mon"
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    '
    '
    '
    Me.Label2.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label2.Location = New System.Drawing.Point(6, 63)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(21, 15)
    Me.Label2.TabIndex = 49
    Me.Label2.Text = "Tue"
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    '
    '
    '
    Me.Label3.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label3.Location = New System.Drawing.Point(6, 85)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(25, 15)
    Me.Label3.TabIndex = 74
    Me.Label3.Text = "Wed"
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    '
    '
    '
    Me.Label4.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label4.Location = New System.Drawing.Point(6, 108)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(21, 15)
    Me.Label4.TabIndex = 99
    Me.Label4.Text = "Thu"
    '
    'Label5
    '
    Me.Label5.AutoSize = True
    '
    '
    '
    Me.Label5.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label5.Location = New System.Drawing.Point(6, 132)
    Me.Label5.Name = "Label5"
    Me.Label5.Size = New System.Drawing.Size(15, 15)
    Me.Label5.TabIndex = 124
    Me.Label5.Text = "Fri"
    '
    'Label6
    '
    Me.Label6.AutoSize = True
    '
    '
    '
    Me.Label6.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label6.Location = New System.Drawing.Point(6, 155)
    Me.Label6.Name = "Label6"
    Me.Label6.Size = New System.Drawing.Size(19, 15)
    Me.Label6.TabIndex = 149
    Me.Label6.Text = "Sat"
    '
    'Label7
    '
    Me.Label7.AutoSize = True
    '
    '
    '
    Me.Label7.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label7.Location = New System.Drawing.Point(6, 178)
    Me.Label7.Name = "Label7"
    Me.Label7.Size = New System.Drawing.Size(22, 15)
    Me.Label7.TabIndex = 174
    Me.Label7.Text = "Sun"
    '
    'Label8
    '
    Me.Label8.AutoSize = True
    '
    '
    '
    Me.Label8.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label8.Location = New System.Drawing.Point(25, 0)
    Me.Label8.Name = "Label8"
    Me.Label8.Size = New System.Drawing.Size(30, 15)
    Me.Label8.TabIndex = 195
    Me.Label8.Text = "00:00"
    '
    'Label9
    '
    Me.Label9.AutoSize = True
    '
    '
    '
    Me.Label9.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label9.Location = New System.Drawing.Point(525, 0)
    Me.Label9.Name = "Label9"
    Me.Label9.Size = New System.Drawing.Size(30, 15)
    Me.Label9.TabIndex = 196
    Me.Label9.Text = "00:00"
    '
    'Label10
    '
    Me.Label10.AutoSize = True
    '
    '
    '
    Me.Label10.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label10.Location = New System.Drawing.Point(150, 0)
    Me.Label10.Name = "Label10"
    Me.Label10.Size = New System.Drawing.Size(30, 15)
    Me.Label10.TabIndex = 197
    Me.Label10.Text = "06:00"
    '
    'Label11
    '
    Me.Label11.AutoSize = True
    '
    '
    '
    Me.Label11.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label11.Location = New System.Drawing.Point(278, 0)
    Me.Label11.Name = "Label11"
    Me.Label11.Size = New System.Drawing.Size(30, 15)
    Me.Label11.TabIndex = 198
    Me.Label11.Text = "12:00"
    '
    'Label12
    '
    Me.Label12.AutoSize = True
    '
    '
    '
    Me.Label12.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label12.Location = New System.Drawing.Point(403, 0)
    Me.Label12.Name = "Label12"
    Me.Label12.Size = New System.Drawing.Size(30, 15)
    Me.Label12.TabIndex = 199
    Me.Label12.Text = "18:00"
    '
    'Label13
    '
    Me.Label13.AutoSize = True
    '
    '
    '
    Me.Label13.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label13.Location = New System.Drawing.Point(102, 28)
    Me.Label13.Name = "Label13"
    Me.Label13.Size = New System.Drawing.Size(15, 15)
    Me.Label13.TabIndex = 201
    Me.Label13.Text = "00"
    '
    'Label14
    '
    Me.Label14.AutoSize = True
    '
    '
    '
    Me.Label14.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label14.Location = New System.Drawing.Point(169, 28)
    Me.Label14.Name = "Label14"
    Me.Label14.Size = New System.Drawing.Size(15, 15)
    Me.Label14.TabIndex = 202
    Me.Label14.Text = "15"
    '
    'Label18
    '
    Me.Label18.AutoSize = True
    '
    '
    '
    Me.Label18.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label18.Location = New System.Drawing.Point(238, 28)
    Me.Label18.Name = "Label18"
    Me.Label18.Size = New System.Drawing.Size(15, 15)
    Me.Label18.TabIndex = 206
    Me.Label18.Text = "30"
    '
    'Label19
    '
    Me.Label19.AutoSize = True
    '
    '
    '
    Me.Label19.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label19.Location = New System.Drawing.Point(306, 28)
    Me.Label19.Name = "Label19"
    Me.Label19.Size = New System.Drawing.Size(15, 15)
    Me.Label19.TabIndex = 207
    Me.Label19.Text = "45"
    '
    'Label21
    '
    Me.Label21.AutoSize = True
    '
    '
    '
    Me.Label21.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.Label21.Location = New System.Drawing.Point(370, 28)
    Me.Label21.Name = "Label21"
    Me.Label21.Size = New System.Drawing.Size(15, 15)
    Me.Label21.TabIndex = 209
    Me.Label21.Text = "60"
    '
    'LabelX1
    '
    Me.LabelX1.AutoSize = True
    '
    '
    '
    Me.LabelX1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square
    Me.LabelX1.Location = New System.Drawing.Point(3, 7)
    Me.LabelX1.Name = "LabelX1"
    Me.LabelX1.Size = New System.Drawing.Size(291, 15)
    Me.LabelX1.TabIndex = 211
    Me.LabelX1.Text = "Be more specific of when to enable between X and Y below"
    '
    'FlowLayoutPanel1
    '
    Me.FlowLayoutPanel1.Location = New System.Drawing.Point(38, 35)
    Me.FlowLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
    Me.FlowLayoutPanel1.Name = "FlowLayoutPanel1"
    Me.FlowLayoutPanel1.Size = New System.Drawing.Size(518, 163)
    Me.FlowLayoutPanel1.TabIndex = 212
    '
    'BTNSet
    '
    Me.BTNSet.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.BTNSet.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
    Me.BTNSet.Location = New System.Drawing.Point(377, 307)
    Me.BTNSet.Name = "BTNSet"
    Me.BTNSet.Size = New System.Drawing.Size(75, 23)
    Me.BTNSet.TabIndex = 213
    Me.BTNSet.Text = "Set"
    '
    'BTNUnset
    '
    Me.BTNUnset.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.BTNUnset.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
    Me.BTNUnset.Location = New System.Drawing.Point(459, 307)
    Me.BTNUnset.Name = "BTNUnset"
    Me.BTNUnset.Size = New System.Drawing.Size(75, 23)
    Me.BTNUnset.TabIndex = 214
    Me.BTNUnset.Text = "Unset"
    '
    'SuperTooltip1
    '
    Me.SuperTooltip1.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
    Me.SuperTooltip1.PositionBelowControl = False
    Me.SuperTooltip1.ShowTooltipImmediately = True
    '
    'hourGroup
    '
    Me.hourGroup.Controls.Add(Me.Label22)
    Me.hourGroup.Controls.Add(Me.Label20)
    Me.hourGroup.Controls.Add(Me.Label17)
    Me.hourGroup.Controls.Add(Me.Label16)
    Me.hourGroup.Controls.Add(Me.Label15)
    Me.hourGroup.Controls.Add(Me.LabelX1)
    Me.hourGroup.Controls.Add(Me.Label13)
    Me.hourGroup.Controls.Add(Me.Label14)
    Me.hourGroup.Controls.Add(Me.Label21)
    Me.hourGroup.Controls.Add(Me.Label18)
    Me.hourGroup.Controls.Add(Me.Label19)
    Me.hourGroup.Controls.Add(Me.m1)
    Me.hourGroup.Controls.Add(Me.m12)
    Me.hourGroup.Controls.Add(Me.m11)
    Me.hourGroup.Controls.Add(Me.m10)
    Me.hourGroup.Controls.Add(Me.m9)
    Me.hourGroup.Controls.Add(Me.m2)
    Me.hourGroup.Controls.Add(Me.m8)
    Me.hourGroup.Controls.Add(Me.m7)
    Me.hourGroup.Controls.Add(Me.m3)
    Me.hourGroup.Controls.Add(Me.m6)
    Me.hourGroup.Controls.Add(Me.m5)
    Me.hourGroup.Controls.Add(Me.m4)
    Me.hourGroup.Location = New System.Drawing.Point(37, 201)
    Me.hourGroup.Name = "hourGroup"
    Me.hourGroup.Size = New System.Drawing.Size(519, 100)
    Me.hourGroup.TabIndex = 215
    Me.hourGroup.Visible = False
    '
    'Label22
    '
    Me.Label22.AutoSize = True
    Me.Label22.Location = New System.Drawing.Point(380, 46)
    Me.Label22.Name = "Label22"
    Me.Label22.Size = New System.Drawing.Size(9, 13)
    Me.Label22.TabIndex = 216
    Me.Label22.Text = "|"
    '
    'Label20
    '
    Me.Label20.AutoSize = True
    Me.Label20.Location = New System.Drawing.Point(315, 46)
    Me.Label20.Name = "Label20"
    Me.Label20.Size = New System.Drawing.Size(9, 13)
    Me.Label20.TabIndex = 215
    Me.Label20.Text = "|"
    '
    'Label17
    '
    Me.Label17.AutoSize = True
    Me.Label17.Location = New System.Drawing.Point(247, 46)
    Me.Label17.Name = "Label17"
    Me.Label17.Size = New System.Drawing.Size(9, 13)
    Me.Label17.TabIndex = 214
    Me.Label17.Text = "|"
    '
    'Label16
    '
    Me.Label16.AutoSize = True
    Me.Label16.Location = New System.Drawing.Point(178, 46)
    Me.Label16.Name = "Label16"
    Me.Label16.Size = New System.Drawing.Size(9, 13)
    Me.Label16.TabIndex = 213
    Me.Label16.Text = "|"
    '
    'Label15
    '
    Me.Label15.AutoSize = True
    Me.Label15.Location = New System.Drawing.Point(113, 46)
    Me.Label15.Name = "Label15"
    Me.Label15.Size = New System.Drawing.Size(9, 13)
    Me.Label15.TabIndex = 212
    Me.Label15.Text = "|"
    '
    'm1
    '
    Me.m1.BackColor = System.Drawing.Color.Silver
    Me.m1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m1.Image = CType(resources.GetObject("m1.Image"), System.Drawing.Image)
    Me.m1.Location = New System.Drawing.Point(116, 66)
    Me.m1.Name = "m1"
    Me.m1.Size = New System.Drawing.Size(17, 19)
    Me.m1.TabIndex = 175
    Me.m1.TabStop = False
    '
    'm12
    '
    Me.m12.BackColor = System.Drawing.Color.Silver
    Me.m12.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m12.Image = CType(resources.GetObject("m12.Image"), System.Drawing.Image)
    Me.m12.Location = New System.Drawing.Point(368, 66)
    Me.m12.Name = "m12"
    Me.m12.Size = New System.Drawing.Size(17, 19)
    Me.m12.TabIndex = 186
    Me.m12.TabStop = False
    '
    'm11
    '
    Me.m11.BackColor = System.Drawing.Color.Silver
    Me.m11.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m11.Image = CType(resources.GetObject("m11.Image"), System.Drawing.Image)
    Me.m11.Location = New System.Drawing.Point(345, 66)
    Me.m11.Name = "m11"
    Me.m11.Size = New System.Drawing.Size(17, 19)
    Me.m11.TabIndex = 185
    Me.m11.TabStop = False
    '
    'm10
    '
    Me.m10.BackColor = System.Drawing.Color.Silver
    Me.m10.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m10.Image = CType(resources.GetObject("m10.Image"), System.Drawing.Image)
    Me.m10.Location = New System.Drawing.Point(322, 66)
    Me.m10.Name = "m10"
    Me.m10.Size = New System.Drawing.Size(17, 19)
    Me.m10.TabIndex = 184
    Me.m10.TabStop = False
    '
    'm9
    '
    Me.m9.BackColor = System.Drawing.Color.Silver
    Me.m9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m9.Image = CType(resources.GetObject("m9.Image"), System.Drawing.Image)
    Me.m9.Location = New System.Drawing.Point(299, 66)
    Me.m9.Name = "m9"
    Me.m9.Size = New System.Drawing.Size(17, 19)
    Me.m9.TabIndex = 183
    Me.m9.TabStop = False
    '
    'm2
    '
    Me.m2.BackColor = System.Drawing.Color.Silver
    Me.m2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m2.Image = CType(resources.GetObject("m2.Image"), System.Drawing.Image)
    Me.m2.Location = New System.Drawing.Point(139, 66)
    Me.m2.Name = "m2"
    Me.m2.Size = New System.Drawing.Size(17, 19)
    Me.m2.TabIndex = 176
    Me.m2.TabStop = False
    '
    'm8
    '
    Me.m8.BackColor = System.Drawing.Color.Silver
    Me.m8.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m8.Image = CType(resources.GetObject("m8.Image"), System.Drawing.Image)
    Me.m8.Location = New System.Drawing.Point(276, 66)
    Me.m8.Name = "m8"
    Me.m8.Size = New System.Drawing.Size(17, 19)
    Me.m8.TabIndex = 182
    Me.m8.TabStop = False
    '
    'm7
    '
    Me.m7.BackColor = System.Drawing.Color.Silver
    Me.m7.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m7.Image = CType(resources.GetObject("m7.Image"), System.Drawing.Image)
    Me.m7.Location = New System.Drawing.Point(254, 66)
    Me.m7.Name = "m7"
    Me.m7.Size = New System.Drawing.Size(17, 19)
    Me.m7.TabIndex = 181
    Me.m7.TabStop = False
    '
    'm3
    '
    Me.m3.BackColor = System.Drawing.Color.Silver
    Me.m3.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m3.Image = CType(resources.GetObject("m3.Image"), System.Drawing.Image)
    Me.m3.Location = New System.Drawing.Point(162, 66)
    Me.m3.Name = "m3"
    Me.m3.Size = New System.Drawing.Size(17, 19)
    Me.m3.TabIndex = 177
    Me.m3.TabStop = False
    '
    'm6
    '
    Me.m6.BackColor = System.Drawing.Color.Silver
    Me.m6.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m6.Image = CType(resources.GetObject("m6.Image"), System.Drawing.Image)
    Me.m6.Location = New System.Drawing.Point(231, 66)
    Me.m6.Name = "m6"
    Me.m6.Size = New System.Drawing.Size(17, 19)
    Me.m6.TabIndex = 180
    Me.m6.TabStop = False
    '
    'm5
    '
    Me.m5.BackColor = System.Drawing.Color.Silver
    Me.m5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m5.Image = CType(resources.GetObject("m5.Image"), System.Drawing.Image)
    Me.m5.Location = New System.Drawing.Point(208, 66)
    Me.m5.Name = "m5"
    Me.m5.Size = New System.Drawing.Size(17, 19)
    Me.m5.TabIndex = 179
    Me.m5.TabStop = False
    '
    'm4
    '
    Me.m4.BackColor = System.Drawing.Color.Silver
    Me.m4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.m4.Image = CType(resources.GetObject("m4.Image"), System.Drawing.Image)
    Me.m4.Location = New System.Drawing.Point(185, 66)
    Me.m4.Name = "m4"
    Me.m4.Size = New System.Drawing.Size(17, 19)
    Me.m4.TabIndex = 178
    Me.m4.TabStop = False
    '
    'Label23
    '
    Me.Label23.AutoSize = True
    Me.Label23.Location = New System.Drawing.Point(535, 18)
    Me.Label23.Name = "Label23"
    Me.Label23.Size = New System.Drawing.Size(9, 13)
    Me.Label23.TabIndex = 217
    Me.Label23.Text = "|"
    '
    'Label24
    '
    Me.Label24.AutoSize = True
    Me.Label24.Location = New System.Drawing.Point(37, 18)
    Me.Label24.Name = "Label24"
    Me.Label24.Size = New System.Drawing.Size(9, 13)
    Me.Label24.TabIndex = 218
    Me.Label24.Text = "|"
    '
    'Label25
    '
    Me.Label25.AutoSize = True
    Me.Label25.Location = New System.Drawing.Point(160, 18)
    Me.Label25.Name = "Label25"
    Me.Label25.Size = New System.Drawing.Size(9, 13)
    Me.Label25.TabIndex = 219
    Me.Label25.Text = "|"
    '
    'Label26
    '
    Me.Label26.AutoSize = True
    Me.Label26.Location = New System.Drawing.Point(287, 18)
    Me.Label26.Name = "Label26"
    Me.Label26.Size = New System.Drawing.Size(9, 13)
    Me.Label26.TabIndex = 220
    Me.Label26.Text = "|"
    '
    'Label27
    '
    Me.Label27.AutoSize = True
    Me.Label27.Location = New System.Drawing.Point(412, 18)
    Me.Label27.Name = "Label27"
    Me.Label27.Size = New System.Drawing.Size(9, 13)
    Me.Label27.TabIndex = 221
    Me.Label27.Text = "|"
    '
    'btnUnsetAll
    '
    Me.btnUnsetAll.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btnUnsetAll.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
    Me.btnUnsetAll.Location = New System.Drawing.Point(131, 307)
    Me.btnUnsetAll.Name = "btnUnsetAll"
    Me.btnUnsetAll.Size = New System.Drawing.Size(85, 23)
    Me.btnUnsetAll.TabIndex = 223
    Me.btnUnsetAll.Text = "Unset All"
    '
    'btnSetAll
    '
    Me.btnSetAll.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
    Me.btnSetAll.ColorTable = CType(3, DevComponents.DotNetBar.eButtonColor)
    Me.btnSetAll.Location = New System.Drawing.Point(38, 307)
    Me.btnSetAll.Name = "btnSetAll"
    Me.btnSetAll.Size = New System.Drawing.Size(85, 23)
    Me.btnSetAll.TabIndex = 222
    Me.btnSetAll.Text = "Set All"
    '
    'Schedule
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.Color.Transparent
    Me.Controls.Add(Me.btnUnsetAll)
    Me.Controls.Add(Me.btnSetAll)
    Me.Controls.Add(Me.Label27)
    Me.Controls.Add(Me.Label26)
    Me.Controls.Add(Me.Label25)
    Me.Controls.Add(Me.Label24)
    Me.Controls.Add(Me.Label23)
    Me.Controls.Add(Me.hourGroup)
    Me.Controls.Add(Me.BTNUnset)
    Me.Controls.Add(Me.BTNSet)
    Me.Controls.Add(Me.FlowLayoutPanel1)
    Me.Controls.Add(Me.Label12)
    Me.Controls.Add(Me.Label11)
    Me.Controls.Add(Me.Label10)
    Me.Controls.Add(Me.Label9)
    Me.Controls.Add(Me.Label8)
    Me.Controls.Add(Me.Label7)
    Me.Controls.Add(Me.Label6)
    Me.Controls.Add(Me.Label5)
    Me.Controls.Add(Me.Label4)
    Me.Controls.Add(Me.Label3)
    Me.Controls.Add(Me.Label2)
    Me.Controls.Add(Me.Label1)
    Me.Name = "Schedule"
    Me.Size = New System.Drawing.Size(566, 342)
    Me.hourGroup.ResumeLayout(False)
    Me.hourGroup.PerformLayout()
    CType(Me.m1, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m12, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m11, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m10, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m9, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m2, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m8, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m7, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m3, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m6, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m5, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.m4, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
    Friend WithEvents Label1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label2 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label3 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label4 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label5 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label6 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label7 As DevComponents.DotNetBar.LabelX
    Friend WithEvents m12 As System.Windows.Forms.PictureBox
    Friend WithEvents m11 As System.Windows.Forms.PictureBox
    Friend WithEvents m10 As System.Windows.Forms.PictureBox
    Friend WithEvents m9 As System.Windows.Forms.PictureBox
    Friend WithEvents m8 As System.Windows.Forms.PictureBox
    Friend WithEvents m7 As System.Windows.Forms.PictureBox
    Friend WithEvents m6 As System.Windows.Forms.PictureBox
    Friend WithEvents m5 As System.Windows.Forms.PictureBox
    Friend WithEvents m4 As System.Windows.Forms.PictureBox
    Friend WithEvents m3 As System.Windows.Forms.PictureBox
    Friend WithEvents m2 As System.Windows.Forms.PictureBox
    Friend WithEvents m1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label8 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label9 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label10 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label11 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label12 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label13 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label14 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label18 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label19 As DevComponents.DotNetBar.LabelX
    Friend WithEvents Label21 As DevComponents.DotNetBar.LabelX
    Friend WithEvents FlowLayoutPanel1 As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents BTNSet As DevComponents.DotNetBar.ButtonX
    Friend WithEvents BTNUnset As DevComponents.DotNetBar.ButtonX
    Friend WithEvents SuperTooltip1 As DevComponents.DotNetBar.SuperTooltip
    Friend WithEvents LabelX1 As DevComponents.DotNetBar.LabelX
    Friend WithEvents hourGroup As System.Windows.Forms.Panel
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents btnUnsetAll As DevComponents.DotNetBar.ButtonX
    Friend WithEvents btnSetAll As DevComponents.DotNetBar.ButtonX

End Class
