<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RoomView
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(RoomView))
        Me.imgListview = New System.Windows.Forms.ImageList(Me.components)
        Me.lvRoomView = New System.Windows.Forms.ListView()
        Me.tmrDoMove = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'imgListview
        '
        Me.imgListview.ImageStream = CType(resources.GetObject("imgListview.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgListview.TransparentColor = System.Drawing.Color.Transparent
        Me.imgListview.Images.SetKeyName(0, "user.ico")
        Me.imgListview.Images.SetKeyName(1, "offline_user.ico")
        Me.imgListview.Images.SetKeyName(2, "ChromeUserOffline.jpg")
        Me.imgListview.Images.SetKeyName(3, "ChromeUserOnline.png")
        Me.imgListview.Images.SetKeyName(4, "WindowsUserOffline.png")
        Me.imgListview.Images.SetKeyName(5, "WindowsUserOnline.png")
        Me.imgListview.Images.SetKeyName(6, "MacUserOffline.png")
        Me.imgListview.Images.SetKeyName(7, "MacUserOnline.png")
        Me.imgListview.Images.SetKeyName(8, "IOSUserOffline.png")
        Me.imgListview.Images.SetKeyName(9, "IOSUserOnline.png")
        '
        'lvRoomView
        '
        Me.lvRoomView.Alignment = System.Windows.Forms.ListViewAlignment.SnapToGrid
        Me.lvRoomView.AutoArrange = False
        Me.lvRoomView.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lvRoomView.CheckBoxes = True
        Me.lvRoomView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lvRoomView.LargeImageList = Me.imgListview
        Me.lvRoomView.Location = New System.Drawing.Point(0, 0)
        Me.lvRoomView.Name = "lvRoomView"
        Me.lvRoomView.Scrollable = False
        Me.lvRoomView.ShowItemToolTips = True
        Me.lvRoomView.Size = New System.Drawing.Size(484, 321)
        Me.lvRoomView.SmallImageList = Me.imgListview
        Me.lvRoomView.TabIndex = 2
        Me.lvRoomView.UseCompatibleStateImageBehavior = False
        '
        'tmrDoMove
        '
        Me.tmrDoMove.Interval = 10
        '
        'RoomView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lvRoomView)
        Me.Name = "RoomView"
        Me.Size = New System.Drawing.Size(484, 321)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents imgListview As System.Windows.Forms.ImageList
    Friend WithEvents lvRoomView As System.Windows.Forms.ListView
    Friend WithEvents tmrDoMove As System.Windows.Forms.Timer

End Class
