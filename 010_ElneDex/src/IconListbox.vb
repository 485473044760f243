' Shows a vertical, scrollable list of rows inside the designer panel `myPanel`. Each row is
' either a bold group-header label or an icon, an optional checkbox and a checkable button. `Add`
' creates a `clsItem`, which builds its controls and raises `ItemClick` and `ItemCheck`.
' `IconListbox` handles those events, keeps exactly one button checked, caches the selection in
' its `mSelected*` fields and re-raises the events to its own callers. Removal renumbers the list
' so each item's `ItemIndex` stays equal to its list position, because the layout and selection
' code depend on that.
Imports System.Runtime.InteropServices
Public Class IconListbox
    Const WM_SETREDRAW As Integer = &HB
    ''' <summary>
    ''' True only between a `BeginUpdate` that actually sent the redraw-off message and the matching
    ''' `EndUpdate`, so unbalanced calls never re-enable drawing twice.
    ''' </summary>
    Private m_PaintFrozen As Boolean = False
    ''' <summary>
    ''' Cached selection; -1 means nothing is selected, and the sibling fields below describe the
    ''' same item.
    ''' </summary>
    Private mSelectedItemIndex As Integer = -1
    Private mSelectedItemText As String = ""
    Private mSelectedItemObject As Object = Nothing
    Private mShowCheckboxes As Boolean = False
    Private mSelectedItemChecked As Boolean = False
    <DllImport("User32", PreserveSig:=False)> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Redraw is switched off only when the handle exists and the control is visible, so a call
    ''' made before the control is shown does nothing.
    ''' </summary>
    Public Sub BeginUpdate()
        If m_PaintFrozen = False AndAlso Me.IsHandleCreated = True AndAlso Me.Visible = True Then
            SendMessage(Me.Handle, WM_SETREDRAW, 0, 0)
            m_PaintFrozen = True
        End If
    End Sub

    Public Sub EndUpdate()
        ' Skipped unless `BeginUpdate` really froze painting; the invalidate then repaints the
        ' control and its children once.
        If m_PaintFrozen = True Then
            SendMessage(Me.Handle, WM_SETREDRAW, 1, 0)
            m_PaintFrozen = False
            Me.Invalidate(True)
        End If
    End Sub
    ''' <summary>
    ''' One row of the list: owns its label, icon, button and checkbox, and reports user clicks and
    ''' checks through its two events.
    ''' </summary>
    Public Class clsItem
        Public Sub New()
        End Sub
        Public myPictureBox As New System.Windows.Forms.PictureBox
        Public WithEvents myLabel As New System.Windows.Forms.Label
        Public WithEvents myBtn As New DevComponents.DotNetBar.ButtonX
        Public WithEvents myCheckBox As New DevComponents.DotNetBar.Controls.CheckBoxX
        Private mItemIndex As Integer = 0
        Private mItemText As String = ""
        Private mItemData As Object = Nothing
        Private mItemImage As Image = Nothing
        Private mItemChecked As Boolean = False
        ''' <summary>
        ''' Set by the owner around code-driven checkbox changes so that `myCheckBox_CheckedChanged`
        ''' does not raise `ItemCheck` for them.
        ''' </summary>
        Private mUpdatingCheckbox As Boolean = False
        ''' <summary>
        ''' Exposed as String over an Integer field, so values convert implicitly both ways;
        ''' `Remove(String)` converts back with `CInt`.
        ''' </summary>
        Public Property ItemIndex() As String
            Get
                Return mItemIndex
            End Get
            Set(ByVal value As String)
                mItemIndex = value
            End Set
        End Property
        Public Property ItemText() As String
            Get
                Return mItemText
            End Get
            Set(ByVal value As String)
                mItemText = value
            End Set
        End Property
        Public Property ItemData() As Object
            Get
                Return mItemData
            End Get
            Set(ByVal value As Object)
                mItemData = value
            End Set
        End Property
        Public Property ItemImage() As Image
            Get
                Return mItemImage
            End Get
            Set(ByVal value As Image)
                mItemImage = value
            End Set
        End Property
        Public Property ItemChecked() As Boolean
            Get
                Return mItemChecked
            End Get
            Set(ByVal value As Boolean)
                mItemChecked = value
            End Set
        End Property
        Public Property UpdatingCheckbox() As Boolean
            Get
                Return mUpdatingCheckbox
            End Get
            Set(ByVal value As Boolean)
                mUpdatingCheckbox = value
            End Set
        End Property
        Public Event ItemClick(ByVal pItemIndex As Integer, ByVal pItemText As String, ByVal pItemData As Object, ByVal pItemChecked As Boolean)
        Public Event ItemCheck(ByVal pItemIndex As Integer, ByVal pItemText As String, ByVal pItemData As Object, ByVal pItemChecked As Boolean)
        ''' <summary>
        ''' Stacks rows by `mItemIndex` at 20 pixels each. For index 3, the button top is 2 + 3*20 =
        ''' 62, and the icon and checkbox tops are 64. A header adds only its label, while the
        ''' button, icon and checkbox are still constructed but never placed in the panel. Every
        ''' path returns True.
        ''' </summary>
        Public Function CreateControls(pParentControl As Panel, pCheckboxesEnabled As Boolean, pMakeThisAGroupHeader As Boolean) As Object
            If pMakeThisAGroupHeader = True Then
                myLabel.Name = "myLabel" & mItemIndex
                myLabel.Size = New Drawing.Size(89, 20)
                myLabel.Location = New Drawing.Point(2, 2 + (mItemIndex * myLabel.Size.Height))
                myLabel.TabIndex = 1
                myLabel.Text = mItemText
                ' Each header label gets its own bold font; `RemoveAll` disposes fonts that differ
                ' from the panel's.
                myLabel.Font = New Drawing.Font("Tahoma", 8.25!, Drawing.FontStyle.Bold, Drawing.GraphicsUnit.Point, CType(0, Byte))
                myLabel.BackColor = Drawing.Color.Transparent
                pParentControl.Controls.Add(myLabel)
                Return True
            End If
            myBtn.Name = "myBtn" & mItemIndex
            myBtn.Size = New Drawing.Size(181, 20)
            myBtn.Location = New Drawing.Point(38, 2 + (mItemIndex * myBtn.Size.Height))
            myBtn.TabIndex = 11
            myBtn.Text = mItemText
            myBtn.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton
            myBtn.AntiAlias = True
            myBtn.AutoCheckOnClick = True
            myBtn.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground
            myBtn.HotTrackingStyle = DevComponents.DotNetBar.eHotTrackingStyle.None
            myBtn.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Left
            myPictureBox.BackColor = Drawing.Color.Transparent
            ' Icon at x 2 and checkbox at x 20, each 16 wide, leave room for the button at x 38
            ' when checkboxes are shown.
            myPictureBox.Location = New Drawing.Point(2, 4 + (mItemIndex * myBtn.Size.Height))
            myPictureBox.Name = "myPictureBox" & mItemIndex
            myPictureBox.Size = New Drawing.Size(16, 16)
            myPictureBox.TabIndex = 10
            myPictureBox.TabStop = False
            myPictureBox.Image = mItemImage
            myCheckBox.CheckBoxStyle = DevComponents.DotNetBar.eCheckBoxStyle.CheckBox
            myCheckBox.AutoSize = False
            myCheckBox.Location = New Drawing.Point(20, 4 + (mItemIndex * myBtn.Size.Height))
            myCheckBox.Name = "myCheckbox" & mItemIndex
            myCheckBox.Size = New Drawing.Size(16, 16)
            myCheckBox.TabIndex = 0
            If pCheckboxesEnabled = True Then
                myCheckBox.Visible = True
            Else
                myCheckBox.Visible = False
            End If
            pParentControl.Controls.Add(myCheckBox)
            pParentControl.Controls.Add(myBtn)
            pParentControl.Controls.Add(myPictureBox)
            Return True
        End Function
        Private Sub myBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myBtn.Click
            ' Reports a click only when the button ends up checked after it, so a click that
            ' leaves it unchecked raises nothing.
            If myBtn.Checked = True Then
                RaiseEvent ItemClick(mItemIndex, mItemText, mItemData, mItemChecked)
            End If
        End Sub

        Private Sub myCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myCheckBox.CheckedChanged
            ' The cached checked state follows the checkbox even for code-driven changes; only the
            ' event is suppressed.
            mItemChecked = myCheckBox.Checked
            If Me.mUpdatingCheckbox = False Then
                RaiseEvent ItemCheck(mItemIndex, mItemText, mItemData, mItemChecked)
            End If
        End Sub

        Private Sub myLabel_Paint(sender As Object, e As Windows.Forms.PaintEventArgs) Handles myLabel.Paint
            e.Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        End Sub
    End Class
    Public Event ItemClicked(ByVal pItemIndex As Integer, ByVal pItemText As String, ByVal pItemData As Object, ByVal pItemChecked As Boolean)
    Public Event ItemCheck(ByVal pItemIndex As Integer, ByVal pItemText As String, ByVal pItemData As Object, ByVal pItemChecked As Boolean)
    ''' <summary>
    ''' Position in this list must match each item's `ItemIndex`; `Add` and `Remove` keep them
    ''' equal.
    ''' </summary>
    Public Items As New List(Of clsItem)
    Public Property ShowCheckboxes() As Boolean
        Get
            Return mShowCheckboxes
        End Get
        Set(ByVal value As Boolean)
            ' Re-lays out existing rows so their checkbox visibility and button offset match the
            ' new setting.
            mShowCheckboxes = value
            ResizeControls()
        End Set
    End Property
    Public Property SelectedItemIndex() As Integer
        Get
            Return mSelectedItemIndex
        End Get
        Set(ByVal value As Integer)
            Dim i As Integer
            If Me.Items Is Nothing Then
                Exit Property
            End If
            ' -1 clears only the index: button states and the cached text, object and checked
            ' values are left as they were.
            If value = -1 Then
                mSelectedItemIndex = value
                Exit Property
            End If
            ' An index at or past the end is ignored. Otherwise every other button is unchecked,
            ' this one is checked and focused, and the cache is filled without raising
            ' `ItemClicked`.
            If Me.Items.Count > value Then
                For i = 0 To Me.Items.Count - 1
                    If i <> value Then
                        Me.Items(i).myBtn.Checked = False
                    End If
                Next
                Me.Items(value).myBtn.Checked = True
                Me.Items(value).myBtn.Focus()
                mSelectedItemIndex = value
                mSelectedItemText = Me.Items(value).ItemText
                mSelectedItemObject = Me.Items(value).ItemData
                mSelectedItemChecked = Me.Items(value).ItemChecked
            End If
        End Set
    End Property
    Public Property SelectedItemText() As String
        Get
            Return mSelectedItemText
        End Get
        Set(ByVal value As String)
            Dim i As Integer
            Dim lMatchedIndex As Integer = -1
            If Me.Items Is Nothing Then
                Exit Property
            End If
            ' Every button is unchecked before the match is known, so text with no match leaves no
            ' button checked while the cached selection stays unchanged. With duplicate texts, the
            ' last match wins.
            For i = 0 To Me.Items.Count - 1
                Me.Items(i).myBtn.Checked = False
                If Me.Items(i).ItemText = value Then
                    lMatchedIndex = i
                End If
            Next
            If lMatchedIndex > -1 Then
                Me.Items(lMatchedIndex).myBtn.Checked = True
                Me.Items(lMatchedIndex).myBtn.Focus()
                mSelectedItemText = value
                mSelectedItemIndex = Me.Items(lMatchedIndex).ItemIndex
                mSelectedItemObject = Me.Items(lMatchedIndex).ItemData
                mSelectedItemChecked = Me.Items(lMatchedIndex).ItemChecked
            End If
        End Set
    End Property
    Public ReadOnly Property SelectedItemObject() As Object
        Get
            Return mSelectedItemObject
        End Get
    End Property
    Public Property SelectedItemChecked() As Boolean
        Get
            Return mSelectedItemChecked
        End Get
        Set(ByVal value As Boolean)
            ' Ignored when nothing is selected. The flag is raised around the change so that
            ' setting the checkbox does not fire `ItemCheck` back to the caller.
            If mSelectedItemIndex > -1 Then
                mSelectedItemChecked = value
                Me.Items(mSelectedItemIndex).UpdatingCheckbox = True
                Me.Items(mSelectedItemIndex).myCheckBox.Checked = mSelectedItemChecked
                Me.Items(mSelectedItemIndex).UpdatingCheckbox = False
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the new item's position, which is also its `ItemIndex`; with two items already
    ''' present it returns 2. Controls use the current `ShowCheckboxes` value, and `ResizeControls`
    ''' then fits every button's width to the panel.
    ''' </summary>
    Public Function Add(ByVal pItemText As String, ByVal pItemData As Object, ByVal pItemImage As Image, Optional ByVal pMakeThisAGroupHeader As Boolean = False) As Integer
        Items.Add(New clsItem())
        Items(Items.Count - 1).ItemIndex = Items.Count - 1
        Items(Items.Count - 1).ItemText = pItemText
        Items(Items.Count - 1).ItemData = pItemData
        Items(Items.Count - 1).ItemImage = pItemImage
        Items(Items.Count - 1).CreateControls(Me.myPanel, mShowCheckboxes, pMakeThisAGroupHeader)
        AddHandler Items(Items.Count - 1).ItemClick, AddressOf HandleItemClick
        AddHandler Items(Items.Count - 1).ItemCheck, AddressOf HandleItemCheck
        ResizeControls()
        Return Items.Count - 1
    End Function
    Public Function Remove(ByVal pIndex As Integer) As Boolean
        Dim i As Integer
        If Me.Items Is Nothing Then
            Exit Function
        End If
        ' Indexes at or past the end remove nothing and return False. A removal disposes all four
        ' controls of the row and unhooks its handlers.
        If Me.Items.Count > pIndex Then
            Me.myPanel.Controls.Remove(Items(pIndex).myBtn)
            Me.myPanel.Controls.Remove(Items(pIndex).myPictureBox)
            Me.myPanel.Controls.Remove(Items(pIndex).myCheckBox)
            Me.myPanel.Controls.Remove(Items(pIndex).myLabel)
            Items(pIndex).myBtn.Dispose()
            Items(pIndex).myPictureBox.Dispose()
            Items(pIndex).myCheckBox.Dispose()
            Items(pIndex).myLabel.Dispose()
            RemoveHandler Items(pIndex).ItemClick, AddressOf HandleItemClick
            RemoveHandler Items(pIndex).ItemCheck, AddressOf HandleItemCheck
            ' Shifts later items down one slot and renumbers them. Removing index 1 of four moves
            ' items 2 and 3 into slots 1 and 2, and the now-duplicated last slot is dropped.
            For i = pIndex To Items.Count - 2
                Items(i) = Items(i + 1)
                Items(i).ItemIndex = i
            Next
            Items(Items.Count - 1) = Nothing
            Items.RemoveAt(Items.Count - 1)
            ' Controls keep their old tops until this pass moves each row to its new position.
            RearrangeControls()
            ' Any removal clears the selection and unchecks every button, even when a different
            ' item was removed.
            mSelectedItemObject = Nothing
            mSelectedItemText = ""
            mSelectedItemIndex = -1
            mSelectedItemChecked = False
            For i = 0 To Me.Items.Count - 1
                Me.Items(i).myBtn.Checked = False
            Next
            Return True
        End If
    End Function
    Public Function Remove(ByVal pItemText As String) As Boolean
        Dim i As Integer
        If Me.Items Is Nothing Then
            Exit Function
        End If
        ' Walks backwards so the shifting done by `Remove(Integer)` never skips an item; every
        ' item with matching text is removed.
        For i = Items.Count - 1 To 0 Step -1
            If Me.Items(i).ItemText = pItemText Then
                Remove(CInt(Items(i).ItemIndex))
            End If
        Next
        RearrangeControls()
    End Function

    Public Function RemoveAll()
        Dim i As Integer
        If Me.Items Is Nothing Then
            Return False
        End If
        If Me.Items.Count = 0 Then
            Return False
        End If
        myPanel.SuspendLayout()
        ' Removes panel controls from the last index down so earlier indexes stay valid. Label
        ' fonts that are not the panel's own are disposed after their label.
        For i = Me.myPanel.Controls.Count - 1 To 0 Step -1
            Dim lControl As Control = Me.myPanel.Controls(i)
            Dim lFont As Drawing.Font = Nothing
            If TypeOf lControl Is Label AndAlso lControl.Font IsNot Me.myPanel.Font Then lFont = lControl.Font
            Me.myPanel.Controls.RemoveAt(i)
            lControl.Dispose()
            If lFont IsNot Nothing Then lFont.Dispose()
        Next i
        myPanel.ResumeLayout(True)
        ' Handlers are detached after the controls are gone, and then the list and the cached
        ' selection are reset.
        For i = 0 To Items.Count - 1
            RemoveHandler Items(i).ItemClick, AddressOf Me.HandleItemClick
            RemoveHandler Items(i).ItemCheck, AddressOf Me.HandleItemCheck
            Items(i) = Nothing
        Next
        Items.Clear()
        mSelectedItemObject = Nothing
        mSelectedItemText = ""
        mSelectedItemIndex = -1
        mSelectedItemChecked = False
        Return True
    End Function
    ''' <summary>
    ''' Only suspends panel layout and does not stop painting; pair each call with
    ''' `AllowControlRepaint`.
    ''' </summary>
    Public Sub DisallowControlRepaint()
        myPanel.SuspendLayout()
    End Sub
    Public Sub AllowControlRepaint()
        myPanel.ResumeLayout(True)
    End Sub
    Public Function CheckItem(pItemIndex As Integer, pChecked As Boolean)
        If Me.Items Is Nothing Then
            Return False
        End If
        ' Sets the box without raising `ItemCheck`, but the item's own `ItemChecked` still updates
        ' through its `CheckedChanged` handler.
        If Items.Count > pItemIndex Then
            Me.Items(pItemIndex).UpdatingCheckbox = True
            Me.Items(pItemIndex).myCheckBox.Checked = pChecked
            Me.Items(pItemIndex).UpdatingCheckbox = False
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' With checkboxes, the button sits at x 38, otherwise at x 22. Its width is the panel's client
    ''' width minus that offset minus 20, so 240 wide with checkboxes gives 240 - 38 - 20 = 182.
    ''' </summary>
    Private Sub ResizeControls()
        Dim i As Integer
        If Me.Items Is Nothing Then
            Exit Sub
        End If
        myPanel.SuspendLayout()
        For i = 0 To Items.Count - 1
            If mShowCheckboxes = True Then
                Items(i).myBtn.Left = 38
                Items(i).myCheckBox.Visible = True
            Else
                Items(i).myBtn.Left = 22
                Items(i).myCheckBox.Visible = False
            End If
            Items(i).myBtn.Width = myPanel.ClientSize.Width - Items(i).myBtn.Left - 20
        Next
        myPanel.ResumeLayout(True)
    End Sub
    ''' <summary>
    ''' Positions each row from its list position rather than the stored `ItemIndex`. Auto-scroll is
    ''' off while rows move and is turned back on afterwards so the panel recomputes its scroll
    ''' range.
    ''' </summary>
    Private Sub RearrangeControls()
        Dim i As Integer
        If Me.Items Is Nothing Then
            Exit Sub
        End If
        myPanel.SuspendLayout()
        myPanel.AutoScroll = False
        For i = 0 To Items.Count - 1
            Items(i).myBtn.Top = 2 + (i * Items(i).myBtn.Size.Height)
            Items(i).myPictureBox.Top = 4 + (i * Items(i).myBtn.Size.Height)
            Items(i).myCheckBox.Top = 4 + (i * Items(i).myBtn.Size.Height)
            ' Header labels use their own 20-pixel height, which matches the button height, so
            ' headers and buttons share one row grid.
            Items(i).myLabel.Top = 2 + (i * Items(i).myLabel.Size.Height)
        Next
        myPanel.AutoScroll = True
        myPanel.ResumeLayout(True)
    End Sub
    Private Sub myPanel_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles myPanel.SizeChanged
        ResizeControls()
    End Sub
    Private Sub HandleItemClick(ByVal pItemIndex As Integer, ByVal pItemText As String, ByVal pItemData As Object, ByVal pItemChecked As Boolean)
        Dim i As Integer
        For i = 0 To Items.Count - 1
            ' Unchecks every other button so that only the clicked one stays checked, then caches
            ' the selection and forwards the click.
            If i <> pItemIndex Then
                Items(i).myBtn.Checked = False
            End If
        Next
        mSelectedItemObject = pItemData
        mSelectedItemIndex = pItemIndex
        mSelectedItemText = pItemText
        mSelectedItemChecked = pItemChecked
        RaiseEvent ItemClicked(pItemIndex, pItemText, pItemData, pItemChecked)
    End Sub

    Private Sub HandleItemCheck(ByVal pItemIndex As Integer, ByVal pItemText As String, ByVal pItemData As Object, ByVal pItemChecked As Boolean)
        ' The cached checked value changes only when the checked item is the selected one; every
        ' check is forwarded either way.
        If pItemIndex = mSelectedItemIndex Then
            mSelectedItemChecked = pItemChecked
        End If
        RaiseEvent ItemCheck(pItemIndex, pItemText, pItemData, pItemChecked)
    End Sub

    Private Sub IconListbox_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        Try
            ' Any exception from the cleanup is caught and ignored so that disposal always
            ' completes.
            RemoveAll()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' The list starts empty after the designer setup, so `Add` numbering begins at 0.
        Items.Clear()
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub myPanel_Click(sender As Object, e As EventArgs) Handles myPanel.Click

    End Sub
End Class
