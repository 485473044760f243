' Shows room computers as a free-layout ListView that the user can check, drag and hover over, and
' keeps a clsUser list whose index matches each ListView item. AddRoomViewUser and ClearUsers
' change both lists together. ItemChecked and a polling timer write check state and dragged
' positions back into that list, which the host reads through UserPositions. A drag starts on a
' left press over an item, tmrDoMove shifts every selected item by the mouse motion on each tick,
' and either MouseUp or the timer ends it and recomputes the native scroll ranges.
' m_SuppressTickUserEvent keeps programmatic check changes from raising UserTickedOrUnticked, and
' most failures are reported through ErrorCaptured instead of being thrown.
Imports AxNRControlViewerLib
Imports System.Runtime.InteropServices
Imports ApplicationDataDLL
Public Class RoomView
    Private Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Int32, ByVal wParam As Int32, ByRef lParam As Point) As Integer
    ''' <summary>
    ''' UpdateScrollBarRanges uses this to set lvRoomView's native scroll range, with SB_HORZ or
    ''' SB_VERT choosing the bar.
    ''' </summary>
    Private Declare Function SetScrollRange Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nBar As Integer, ByVal nMinPos As Integer, ByVal nMaxPos As Integer, ByVal bRedraw As Boolean) As Boolean
    Declare Function ShowScrollBar Lib "user32.dll" (ByVal hWnd As System.IntPtr, ByVal wBar As Integer, ByVal bShow As Boolean) As Boolean
    Private Const LVM_SETITEMPOSITION32 As Integer = &H1031
    ''' <summary>
    ''' Win32 redraw switch: wParam 0 stops the window repainting and 1 resumes it. BeginUpdate and
    ''' EndUpdate send it as a pair.
    ''' </summary>
    Private Const WM_SETREDRAW As Integer = &HB

    ' ScrollBar constants
    Private Const SB_HORZ As UInteger = &H0         'horizontal scrollbar
    Private Const SB_VERT As UInteger = &H1         'vertical scrollbar
    Private Const SB_BOTH As UInteger = &H3         'both horizontal and vertical scrollbars

    ' EnableScrollBar constants
    Private Const ESB_ENABLE_BOTH As UInt32 = &H0   ' Enable both arrow buttons
    Private Const ESB_DISABLE_BOTH As UInt32 = &H3 ' Disable both arrow buttons

    ''' <summary>
    ''' Integer-lParam overload of SendMessage. BeginUpdate and EndUpdate pass a literal 0 as
    ''' lParam, so their calls bind here and not to the ByRef Point declaration above.
    ''' </summary>
    <DllImport("User32", EntryPoint:="SendMessage", PreserveSig:=False)> _
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean
    End Function

    Private Const WM_VSCROLL As Integer = &H115
    Private Const SB_THUMBPOSITION As Integer = 4

    ' ScrollBar Functions
    Private Const LVM_FIRST As UInteger = &H1000                        ' ListView messages
    Private Const LVM_SETTEXTBKCOLOR As UInteger = (LVM_FIRST + 38)
    Private Const LVM_REDRAWITEMS As UInteger = (LVM_FIRST + 21)

    Public Shared Function SetScrollPos(ByVal hWnd As IntPtr, ScrollBar As Integer, NewPos As Integer, Redraw As Boolean) As Integer

    End Function

    Private Shared Function PostMessageA(ByVal hWnd As IntPtr, ByVal nBar As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Boolean

    End Function
#Region "Events"
    ''' <summary>
    ''' Most public and event-handler code catches its exceptions and raises this instead of
    ''' throwing, so the host must listen here to see failures.
    ''' </summary>
    Public Event ErrorCaptured(ByVal ex As Exception)
    ''' <summary>
    ''' Raised from lvRoomView_ItemChecked after the matching clsUser.Ticked is updated, and only
    ''' while m_SuppressTickUserEvent is False.
    ''' </summary>
    Public Event UserTickedOrUnticked(ByVal user As RoomView.clsUser)
    ''' <summary>
    ''' Raised on a right-button release over an item, with lvRoomView client coordinates and the
    ''' user found by the hit test.
    ''' </summary>
    Public Event UserMouseUp(ByVal xPos As Integer, ByVal yPos As Integer, ByVal user As RoomView.clsUser)
#End Region

#Region "Private members"
    Private m_MouseDown As Boolean = False
    ''' <summary>
    ''' Holds screen coordinates from Control.MousePosition. The timer replaces it on every tick, so
    ''' each tick moves items only by the motion since the previous tick.
    ''' </summary>
    Private m_StartPosition As Point
    Private m_EndPosition As Point
    Private m_SelectedItem As ListViewItem
    ''' <summary>
    ''' True between a BeginUpdate that actually sent WM_SETREDRAW 0 and the EndUpdate that follows
    ''' it.
    ''' </summary>
    Private m_PaintFrozen As Boolean = False
    ''' <summary>
    ''' Kept parallel to lvRoomView.Items: the user at index i belongs to item i, because users and
    ''' items are added and cleared together and never removed one by one. ItemChecked, the drag
    ''' timer, the mouse-up hit test and the tooltip all index this list with a ListView item index.
    ''' </summary>
    Private m_UsersList As New List(Of clsUser)
    ''' <summary>
    ''' Overflow last computed by UpdateScrollBarRanges, in pixels past the ListView's width or
    ''' height. It is 0 when nothing overflowed.
    ''' </summary>
    Private m_ScrollX As Integer
    Private m_ScrollY As Integer
    Private m_TimerDidMouseUp As Boolean = False     'prevent 2 mouseups due to a timer callback in 'some' cases
    Private m_UserPositionsChanged As Boolean = False   'if the user did much more than a simply single click..ie. a mouse down then a drag
    Private m_SuppressTickUserEvent As Boolean = False
    Private m_SuperTip As New DevComponents.DotNetBar.SuperTooltip
    Private m_SuperTipListviewItemIndex As Integer = -1
    Private m_ViewUsernameFirst As Boolean = False
    Private m_SelectedUser As clsUser = Nothing
    Private m_MadeRoomLayoutChanges As Boolean = False
#End Region

    ''' <summary>
    ''' Labels shown in the tooltip body. TEXT_NoUserLoggedOn also replaces an incoming username
    ''' that equals the literal 'No User Logged On' in AddRoomViewUser.
    ''' </summary>
    Public TEXT_Username As String = "Username"
    Public TEXT_FullName As String = "Full Name"
    Public TEXT_IPAddress As String = "IP Address(s)"
    Public TEXT_Displays As String = "Displays"
    Public TEXT_NoUserLoggedOn As String = "No User Logged On"

#Region "Get/set methods"
    ''' <summary>
    ''' Set to True when a drag actually moves an item. It goes back to False only through
    ''' ClearUsers or through this setter.
    ''' </summary>
    Public Property MadeRoomLayoutChanges() As Boolean
        Get
            Return m_MadeRoomLayoutChanges
        End Get
        Set(ByVal value As Boolean)
            m_MadeRoomLayoutChanges = value
        End Set
    End Property

    ''' <summary>
    ''' Updated on every mouse release to the user under the pointer, or to Nothing when the release
    ''' is over empty space.
    ''' </summary>
    Public Property SelectedUser() As clsUser
        Get
            Return m_SelectedUser
        End Get
        Set(ByVal value As clsUser)
            m_SelectedUser = value
        End Set
    End Property
#End Region

#Region "Form move etc"
    Private Sub RoomView_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Gives the ListView the control's font. Item text and the tooltip measuring in
        ' SetSuperTipInfo then use the same font.
        lvRoomView.Font = Me.Font
    End Sub

    Private Sub lvRoomView_ItemChecked(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemCheckedEventArgs) Handles lvRoomView.ItemChecked
        'raise event so that parnent can do something with this
        If m_SuppressTickUserEvent Then Exit Sub

        ' The item index doubles as the list index, which relies on the parallel-list rule of
        ' m_UsersList.
        m_UsersList(e.Item.Index).Ticked = e.Item.Checked

        RaiseEvent UserTickedOrUnticked(m_UsersList(e.Item.Index))
    End Sub

    Private Sub lvRoomView_ItemMouseHover(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemMouseHoverEventArgs) Handles lvRoomView.ItemMouseHover
        ' Rebuilds and shows the tooltip for the hovered item each time the hover event fires.
        SetSuperTipInfo(e.Item.Index)
    End Sub

    Private Sub lvRoomView_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles lvRoomView.ItemSelectionChanged
    End Sub

    Private Sub lvRoomView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvRoomView.MouseDown
        ' A new press comes after any late MouseUp of a drag that the timer ended.
        m_TimerDidMouseUp = False
        If e.Button = Windows.Forms.MouseButtons.Left Then
            'select which item i sbeing clicked
            m_SelectedItem = lvRoomView.GetItemAt(e.X, e.Y)
            If m_SelectedItem Is Nothing Then Exit Sub

            m_UserPositionsChanged = False
            m_MouseDown = True
            ' Drag motion is polled by this timer instead of being read from MouseMove; see
            ' tmrDoMove_Tick.
            tmrDoMove.Enabled = True
            m_StartPosition = Control.MousePosition
        End If
    End Sub

    Private Sub lvRoomView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles lvRoomView.MouseUp
        Try
            ' m_TimerDidMouseUp is cleared by the next press, so only the late mouse-up of a drag
            ' that the timer ended leaves here.
            If m_TimerDidMouseUp Then Exit Sub  'already caught it

            ' Copies the drag flag into the public layout flag. The timer has usually set it
            ' already when the mouse moved.
            If m_UserPositionsChanged Then
                m_MadeRoomLayoutChanges = True
            End If

            Dim Info As ListViewHitTestInfo
            Info = lvRoomView.HitTest(e.Location)

            If Not Info Is Nothing Then
                Try
                    If Not Info.Item Is Nothing Then
                        ' The item index maps straight to m_UsersList. Any lookup failure leaves
                        ' no selection instead of reporting an error.
                        m_SelectedUser = m_UsersList(Info.Item.Index)
                    Else
                        m_SelectedUser = Nothing
                    End If
                Catch ex As Exception
                    m_SelectedUser = Nothing
                End Try
            End If

            If e.Button = Windows.Forms.MouseButtons.Left Then
                m_MouseDown = False
                tmrDoMove.Enabled = False
                ' Final positions may now lie beyond the visible area, so the scroll ranges are
                ' recomputed once at the end of each drag.
                Me.UpdateScrollBarRanges()
            ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
                If Info.Item Is Nothing Then Exit Sub
                ' If the item was unchecked, checking it runs lvRoomView_ItemChecked, which ticks
                ' the user and raises UserTickedOrUnticked before UserMouseUp is raised.
                Info.Item.Checked = True
                RaiseEvent UserMouseUp(e.X, e.Y, m_SelectedUser)
            End If

            Info = Nothing
        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try
    End Sub

    Private Sub tmrDoMove_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDoMove.Tick
        Try

            ' A tick that arrives after the drag has ended does nothing.
            If Not m_MouseDown Then Exit Sub
            Dim Delta, NewPos As Point
            Delta = New Point

            m_EndPosition = Control.MousePosition
            ' Example: a start of (100,100) and a current position of (105,98) give a delta of
            ' (5,-2), and the next tick measures from (105,98).
            Delta.X = m_EndPosition.X - m_StartPosition.X
            Delta.Y = m_EndPosition.Y - m_StartPosition.Y
            m_StartPosition = m_EndPosition

            ' Any nonzero motion marks the layout as changed, even if clamping later leaves an
            ' item where it was.
            If Delta.X <> 0 Or Delta.Y <> 0 Then
                m_UserPositionsChanged = True
                m_MadeRoomLayoutChanges = True
            End If

            ' Every selected item moves, not only the one pressed, so a multi-selection drags as a
            ' group.
            For Each Sel As ListViewItem In lvRoomView.SelectedItems
                NewPos = New Point(Sel.Position.X + Delta.X, Sel.Position.Y + Delta.Y)

                ' Positions are clamped at 0 on each axis. An item at (3,1) with a delta of (5,-2)
                ' lands at (8,0).
                If NewPos.X < 0 Then
                    NewPos.X = 0
                End If
                If NewPos.Y < 0 Then
                    NewPos.Y = 0
                End If

                ' The item is placed through its Position. The stored position below mirrors it
                ' so the host can save the layout.
                Sel.Position = NewPos

                ' Indexes m_UsersList by the item's index, which keeps the stored position in step
                ' with the item.
                m_UsersList(Sel.Index).RoomPositionX = NewPos.X
                m_UsersList(Sel.Index).RoomPositionY = NewPos.Y
            Next

            ' Scrolls the pressed item into view while it is dragged toward an edge.
            If Not m_SelectedItem Is Nothing Then m_SelectedItem.EnsureVisible()

            ' Ends the drag as soon as the left button is found up, even before MouseUp arrives.
            ' m_TimerDidMouseUp then makes that later MouseUp exit early.
            If Control.MouseButtons <> Windows.Forms.MouseButtons.Left Then
                m_MouseDown = False
                m_TimerDidMouseUp = True
                tmrDoMove.Enabled = False
                Me.UpdateScrollBarRanges()
            End If

        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try
    End Sub
#End Region

#Region "Get Properties & Methods"
    ''' <summary>
    ''' Returns the live list itself, so changes made by the caller act on the control's own entries
    ''' and must keep the index order.
    ''' </summary>
    Public ReadOnly Property UserPositions() As List(Of clsUser)
        Get
            Return m_UsersList
        End Get
    End Property

    Public Property RoomImage() As Image
        Get
            Return lvRoomView.BackgroundImage
        End Get
        Set(ByVal value As Image)
            lvRoomView.BackgroundImage = value
        End Set
    End Property

    Public Property ViewUsernameFirst() As Boolean
        Get
            Return m_ViewUsernameFirst
        End Get
        Set(ByVal value As Boolean)
            ' Exits when the value is unchanged, so the items are not relabelled for nothing.
            If m_ViewUsernameFirst = value Then Exit Property

            m_ViewUsernameFirst = value
            Me.UpdateListitemsWithNameChange()
        End Set
    End Property


    Public Sub BeginUpdate()
        ' Freezes only once, and only for a visible control that has a handle. Otherwise no
        ' message is sent and EndUpdate does nothing.
        If Not m_PaintFrozen AndAlso Me.IsHandleCreated AndAlso Me.Visible Then
            SendMessage(Me.Handle, WM_SETREDRAW, 0, 0)
            m_PaintFrozen = True
        End If
    End Sub

    Public Sub EndUpdate()
        If m_PaintFrozen Then
            ' Sent to the control's own handle. Invalidate(True) then repaints the control and its
            ' children, since changes made while frozen were not drawn.
            SendMessage(Me.Handle, WM_SETREDRAW, 1, 0)
            m_PaintFrozen = False
            Me.Invalidate(True)
        End If
    End Sub

    Public Function UsersToggleTickAll(ByVal p_Ticked As Boolean) As Boolean
        ' Suppression keeps each item change below from raising UserTickedOrUnticked. The model is
        ' set first, and then the items are set to match.
        m_SuppressTickUserEvent = True
        Try
            For Each Us As clsUser In m_UsersList
                Us.Ticked = p_Ticked
            Next

            For Each Item As ListViewItem In lvRoomView.Items
                Item.Checked = p_Ticked
            Next
        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try
        ' Runs after the Try, so suppression is lifted even when a loop fails.
        m_SuppressTickUserEvent = False
    End Function
#End Region

#Region "Add, clear, ToggleTicker"
#Region "AddRoomViewUSer"
    ''' <summary>
    ''' Adds a user, or updates the entry with the same TaltetraID in place, so calling again for a
    ''' known computer never duplicates it.
    ''' </summary>
    Public Function AddRoomViewUser(ByVal p_TaltetraID As Integer, ByVal p_ComputerName As String, ByVal p_Username As String, ByVal p_FullName As String, _
                                    ByVal p_IPAddress As String, ByVal p_Displays As Integer, ByVal p_State As StatusType, _
                                    ByVal p_Ticked As Boolean, ByVal p_RoomPositionX As Integer, ByVal p_RoomPositionY As Integer, _
                                    ByVal p_UpdateScrollBars As Boolean, ByVal p_OS As OperatingSystemType) _
                                    As Boolean

        Try
            ' Linear search by TaltetraID. The first match is updated and the method returns at
            ' once.
            For i As Integer = 0 To m_UsersList.Count - 1
                Dim Us As clsUser = m_UsersList(i)

                If Us.TaltetraID = p_TaltetraID Then
                    Us.ComputerName = p_ComputerName
                    Us.FullName = p_FullName
                    Us.IPAddress = p_IPAddress
                    ' The literal text is swapped for the replaceable TEXT_NoUserLoggedOn. Any
                    ' other username is kept as given.
                    If p_Username = "No User Logged On" Then
                        Us.UserName = TEXT_NoUserLoggedOn
                    Else
                        Us.UserName = p_Username
                    End If
                    Us.Ticked = p_Ticked
                    Us.State = p_State
                    Us.Displays = p_Displays
                    Us.OS = p_OS
                    Us.RoomPositionX = p_RoomPositionX
                    Us.RoomPositionY = p_RoomPositionY
                    ' On update the label is one line with backslash separators, either 'UserName
                    ' (FullName) \ ComputerName' or 'ComputerName \ UserName (FullName)'. An empty
                    ' FullName drops the part in parentheses.
                    If m_ViewUsernameFirst Then
                        If Us.FullName.Length > 0 Then
                            lvRoomView.Items(i).Text = Us.UserName + " (" + Us.FullName + ") \ " + Us.ComputerName
                        Else
                            lvRoomView.Items(i).Text = Us.UserName + " \ " + Us.ComputerName
                        End If
                    Else
                        If Us.FullName.Length > 0 Then
                            lvRoomView.Items(i).Text = Us.ComputerName + " \ " + Us.UserName + " (" + Us.FullName + ")"
                        Else
                            lvRoomView.Items(i).Text = Us.ComputerName + " \ " + Us.UserName
                        End If

                    End If

                    'check the box
                    m_SuppressTickUserEvent = True
                    ' Suppression around this assignment stops ItemChecked from raising
                    ' UserTickedOrUnticked for a change that came from the host.
                    lvRoomView.Items(i).Checked = Us.Ticked
                    m_SuppressTickUserEvent = False

                    ' Uses Or, so the position is applied when either coordinate is above -1. A
                    ' user with only X set still moves, and its Y is then taken as -1.
                    If Us.RoomPositionX > -1 Or Us.RoomPositionY > -1 Then lvRoomView.Items(i).Position = New Point(Us.RoomPositionX, Us.RoomPositionY)

                    ' The icon index depends on state and OS. Active gives 7, 3, 9 or 5 for Mac,
                    ' Chromebook, iOS or any other OS. Every other state gives the index one
                    ' lower: 6, 2, 8 or 4.
                    If Us.State = StatusType.Active Then
                        Select Case Us.OS
                            Case OperatingSystemType.Mac
                                lvRoomView.Items(i).ImageIndex = 7
                            Case OperatingSystemType.Chromebook
                                lvRoomView.Items(i).ImageIndex = 3
                            Case OperatingSystemType.IOS
                                lvRoomView.Items(i).ImageIndex = 9
                            Case Else
                                lvRoomView.Items(i).ImageIndex = 5
                        End Select
                    Else
                        Select Case Us.OS
                            Case OperatingSystemType.Mac
                                lvRoomView.Items(i).ImageIndex = 6
                            Case OperatingSystemType.Chromebook
                                lvRoomView.Items(i).ImageIndex = 2
                            Case OperatingSystemType.IOS
                                lvRoomView.Items(i).ImageIndex = 8
                            Case Else
                                lvRoomView.Items(i).ImageIndex = 4
                        End Select
                    End If

                    Return True
                End If
                Us = Nothing
            Next

            ' No existing entry matched, so a new user and a new item are appended together, which
            ' keeps both lists at the same index.
            Dim lvItem As New ListViewItem
            Dim pClient As New clsUser(p_TaltetraID, p_ComputerName, p_Username, p_FullName, p_IPAddress, p_Displays, p_State, p_Ticked, p_RoomPositionX, p_RoomPositionY, p_OS)
            If p_Username = "No User Logged On" Then
                pClient.UserName = TEXT_NoUserLoggedOn
            Else
                pClient.UserName = p_Username
            End If

            m_UsersList.Add(pClient)
            If m_ViewUsernameFirst Then
                ' New items get a two-line label: the name chosen by ViewUsernameFirst comes
                ' first, then the other name in parentheses.
                lvItem.Text = pClient.UserName + vbNewLine + "(" + pClient.ComputerName + ")"
            Else
                lvItem.Text = pClient.ComputerName + vbNewLine + "(" + pClient.UserName + ")"
            End If

            ' This 0 is replaced by the state-and-OS choice below, which uses the same indices as
            ' the update path.
            lvItem.ImageIndex = 0
            ' Suppression spans both the check and the Items.Add, so neither of them raises
            ' UserTickedOrUnticked.
            m_SuppressTickUserEvent = True
            lvItem.Checked = pClient.Ticked
            If pClient.State = StatusType.Active Then
                Select Case pClient.OS
                    Case OperatingSystemType.Mac
                        lvItem.ImageIndex = 7
                    Case OperatingSystemType.Chromebook
                        lvItem.ImageIndex = 3
                    Case OperatingSystemType.IOS
                        lvItem.ImageIndex = 9
                    Case Else
                        lvItem.ImageIndex = 5
                End Select
            Else
                Select Case pClient.OS
                    Case OperatingSystemType.Mac
                        lvItem.ImageIndex = 6
                    Case OperatingSystemType.Chromebook
                        lvItem.ImageIndex = 2
                    Case OperatingSystemType.IOS
                        lvItem.ImageIndex = 8
                    Case Else
                        lvItem.ImageIndex = 4
                End Select
            End If

            lvRoomView.Items.Add(lvItem)
            ' Unlike the update path, this needs both coordinates above -1. If either is -1, the
            ' ListView keeps the position it chose when the item was added.
            If pClient.RoomPositionX > -1 And pClient.RoomPositionY > -1 Then lvItem.Position = New Point(pClient.RoomPositionX, pClient.RoomPositionY)
            m_SuppressTickUserEvent = False

            ' Passing False skips the scroll-range recalculation, so the host can run
            ' UpdateScrollBarRanges once after a batch of adds.
            If p_UpdateScrollBars = True Then Me.UpdateScrollBarRanges()
            pClient = Nothing
            ' Returns True for both new and updated entries. After an exception, the function
            ' returns its default value of False.
            Return True

        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try
    End Function
#End Region

    Public Function ClearUsers()
        Try
            ' Both lists are cleared together, which keeps their indices aligned and starts a
            ' fresh layout with no pending changes.
            m_MadeRoomLayoutChanges = False

            m_UsersList.Clear()
            lvRoomView.Items.Clear()
            m_SelectedUser = Nothing

        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Finds how far the farthest item reaches past the ListView's width and height, then sets the
    ''' native scroll ranges to that overflow.
    ''' </summary>
    Public Sub UpdateScrollBarRanges()
        Try
            Dim ScrollWidth As Integer = 0
            Dim ScrollHeight As Integer = 0
            Dim useOldScrollX As Boolean = False
            Dim useOldScrollY As Boolean = False

            'do we need scroll bars?
            For Each LV As ListViewItem In lvRoomView.Items
                'horizontal scroll bar?
                If LV.Position.X + LV.Bounds.Width > lvRoomView.Width Then
                    ' Only items that cross the right or bottom edge count, and the largest edge
                    ' wins. Example: with a width of 400, an item at X 350 with a width of 100
                    ' reaches 450, so the overflow becomes 450 - 400 = 50 and the range runs from
                    ' 0 to 50.
                    If LV.Position.X + LV.Bounds.Width > ScrollWidth Then
                        ScrollWidth = LV.Position.X + LV.Bounds.Width
                    End If
                End If
                'vertical scroll bar?
                If LV.Position.Y + LV.Bounds.Height > lvRoomView.Height Then
                    If LV.Position.Y + LV.Bounds.Height > ScrollHeight Then
                        ScrollHeight = LV.Position.Y + LV.Bounds.Height
                    End If
                End If
            Next
            If ScrollWidth > 0 Then
                ScrollWidth = ScrollWidth - lvRoomView.Width
            ElseIf m_ScrollX > 0 Then
                useOldScrollX = True
            End If
            If ScrollHeight > 0 Then
                ScrollHeight = ScrollHeight - lvRoomView.Height
            ElseIf m_ScrollY > 0 Then
                useOldScrollY = True
            End If
            If useOldScrollY Then
                SetScrollRange(lvRoomView.Handle, SB_VERT, -m_ScrollY, 0, True)
            Else
                SetScrollRange(lvRoomView.Handle, SB_VERT, 0, ScrollHeight, True)
            End If
            If useOldScrollX Then
                SetScrollRange(lvRoomView.Handle, SB_HORZ, -m_ScrollX, 0, True)
            Else
                SetScrollRange(lvRoomView.Handle, SB_HORZ, 0, ScrollWidth, True)
            End If
            ' The new overflows are stored so the next call can compare against them.
            m_ScrollX = ScrollWidth
            m_ScrollY = ScrollHeight
            ' Bars are only ever shown here, and only when an overflow is nonzero. This method
            ' never hides them.
            If ScrollWidth <> 0 Then
                ShowScrollBar(lvRoomView.Handle, SB_HORZ, True)
            End If
            If ScrollHeight <> 0 Then
                ShowScrollBar(lvRoomView.Handle, SB_VERT, True)
            End If
        Catch ex As EntryPointNotFoundException ' no user32 scroll-bar calls here (Mono): the bars are left as they are
        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try
    End Sub

    Public Sub ToggleTickUser(ByVal p_TaltetraID As Int32, ByVal p_Ticked As Boolean)
        Try
            ' Scans the whole list without stopping, so every entry with this TaltetraID is set.
            ' An unknown ID changes nothing.
            For i As Integer = 0 To m_UsersList.Count - 1
                Dim Us As clsUser = m_UsersList(i)

                If Us.TaltetraID = p_TaltetraID Then
                    Us.Ticked = p_Ticked
                    ' Suppressed so that a tick made by the host does not come back to it as
                    ' UserTickedOrUnticked. Exceptions here end the loop without raising
                    ' ErrorCaptured.
                    m_SuppressTickUserEvent = True
                    lvRoomView.Items(i).Checked = p_Ticked
                    m_SuppressTickUserEvent = False
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Private Sub SetSuperTipInfo(ByVal p_UserIndex As Integer)
        Try
            m_SuperTip.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
            m_SuperTip.PositionBelowControl = False
            m_SuperTip.ShowTooltipForFocusedControl = True
            m_SuperTip.DelayTooltipHideDuration = 250
            m_SuperTip.DefaultFont = Me.Font

            ' Measures each shown field with the control's graphics and the tooltip font, so the
            ' tooltip can be sized to the longest one.
            Dim Gr As Graphics = Graphics.FromHwnd(Me.Handle)
            Dim IPsize, Namesize, ComputerNameSize, UserNameSize As SizeF
            Dim Labelsize As Integer = 0

            IPsize = Gr.MeasureString(m_UsersList(p_UserIndex).IPAddress, m_SuperTip.DefaultFont)
            Namesize = Gr.MeasureString(m_UsersList(p_UserIndex).FullName, m_SuperTip.DefaultFont)
            ComputerNameSize = Gr.MeasureString(m_UsersList(p_UserIndex).ComputerName, m_SuperTip.DefaultFont)
            UserNameSize = Gr.MeasureString(m_UsersList(p_UserIndex).UserName, m_SuperTip.DefaultFont)

            'Now I need to check which text is the longest so I can determin what size the Tooltip can be..
            Labelsize = IPsize.Width
            ' MeasureString widths are Single and are rounded into the Integer Labelsize. Example:
            ' widths of 80, 120, 60 and 90 give 120, so the minimum width set below becomes 480.
            Labelsize = Math.Max(Labelsize, Namesize.Width)
            Labelsize = Math.Max(Labelsize, ComputerNameSize.Width)
            Labelsize = Math.Max(Labelsize, UserNameSize.Width)

            m_SuperTip.CheckTooltipPosition = False
            ' Only the width changes here. The minimum height is kept as it was.
            m_SuperTip.MinimumTooltipSize = New Size(Labelsize * 4, m_SuperTip.MinimumTooltipSize.Height)

            Dim stt As New DevComponents.DotNetBar.SuperTooltipInfo

            stt.HeaderText = m_UsersList(p_UserIndex).ComputerName
            ' The body uses the tooltip's markup tags for bold labels and line breaks, with a
            ' replaceable TEXT_ label before each value.
            stt.BodyText = "<b>" + TEXT_Username + ":</b> " + m_UsersList(p_UserIndex).UserName + "<br />" + _
                       "<b>" + TEXT_FullName + ":</b> " + m_UsersList(p_UserIndex).FullName + "<br />" + _
                       "<b>" + TEXT_IPAddress + ":</b> " + m_UsersList(p_UserIndex).IPAddress + "<br />" + _
                       "<b>" + TEXT_Displays + ":</b> " + CStr(m_UsersList(p_UserIndex).Displays) + "<br />"
            stt.FooterText = ""

            stt.BodyImage = My.Resources.view_client
            stt.Color = DevComponents.DotNetBar.eTooltipColor.SilverWithBackground

            ' Assigns the content to the ListView and shows it at once, so each hover replaces the
            ' previous tooltip.
            m_SuperTip.SetSuperTooltip(lvRoomView, stt)
            m_SuperTip.ShowTooltip(lvRoomView)

        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try
    End Sub

    Public Sub ResetUserPositions()
        ' Suppression and the redraw freeze wrap the relayout, so check events during it are not
        ' passed on and the items redraw once.
        m_SuppressTickUserEvent = True
        Me.BeginUpdate()
        Try
            ' Switching alignment to Left and back to SnapToGrid makes the ListView lay its items
            ' out again. The stored RoomPositionX and RoomPositionY in m_UsersList are not changed
            ' here.
            lvRoomView.Alignment = ListViewAlignment.Left
            lvRoomView.Alignment = ListViewAlignment.SnapToGrid
        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try

        Me.EndUpdate()
        m_SuppressTickUserEvent = False
    End Sub

    Private Sub UpdateListitemsWithNameChange()
        Me.BeginUpdate()
        Try
            ' Relabels by index, so it relies on m_UsersList matching lvRoomView.Items one to one.
            ' Labels use the same two-line form as newly added items.
            For i = 0 To lvRoomView.Items.Count - 1
                If m_ViewUsernameFirst Then
                    lvRoomView.Items.Item(i).Text = m_UsersList(i).UserName + vbNewLine + "(" + m_UsersList(i).ComputerName + ")"
                Else
                    lvRoomView.Items.Item(i).Text = m_UsersList(i).ComputerName + vbNewLine + "(" + m_UsersList(i).UserName + ")"
                End If
            Next
        Catch ex As Exception
            RaiseEvent ErrorCaptured(ex)
        End Try
        Me.EndUpdate()
    End Sub

    Private Sub lvRoomView_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lvRoomView.SelectedIndexChanged

    End Sub
#End Region

#Region "User class"
    ''' <summary>
    ''' A room position of -1 means no position is stored. Displays starts at 1 and TaltetraID at -1.
    ''' </summary>
    Public Class clsUser
        Private m_IPAddress As String = ""
        Private m_ComputerName As String = ""
        Private m_TaltetraID As Integer = -1
        Private m_UserName As String = ""
        Private m_FullName As String = ""
        Private m_Ticked As Boolean = False
        Private m_Displays As Integer = 1
        Private m_State As StatusType = StatusType.Active
        Private m_RoomPositionX As Integer = -1
        Private m_RoomPositionY As Integer = -1
        Private m_OS As OperatingSystemType

        Public Property OS() As OperatingSystemType
            Get
                Return m_OS
            End Get
            Set(ByVal value As OperatingSystemType)
                m_OS = value
            End Set
        End Property

        ''' <summary>
        ''' Written by tmrDoMove_Tick after every drag step, so the host reads current positions
        ''' through RoomView.UserPositions.
        ''' </summary>
        Public Property RoomPositionX() As Integer
            Get
                Return m_RoomPositionX
            End Get
            Set(ByVal value As Integer)
                m_RoomPositionX = value
            End Set
        End Property

        Public Property RoomPositionY() As Integer
            Get
                Return m_RoomPositionY
            End Get
            Set(ByVal value As Integer)
                m_RoomPositionY = value
            End Set
        End Property

        Public Property State() As StatusType
            Get
                Return m_State
            End Get
            Set(ByVal value As StatusType)
                m_State = value
            End Set
        End Property

        Public Property Displays() As Integer
            Get
                Return m_Displays
            End Get
            Set(ByVal value As Integer)
                m_Displays = value
            End Set
        End Property

        ''' <summary>
        ''' Kept in step with the item's check box by ItemChecked, UsersToggleTickAll,
        ''' ToggleTickUser and AddRoomViewUser.
        ''' </summary>
        Public Property Ticked() As Boolean
            Get
                Return m_Ticked
            End Get
            Set(ByVal value As Boolean)
                m_Ticked = value
            End Set
        End Property

        Public Property IPAddress() As String
            Get
                Return m_IPAddress
            End Get
            Set(ByVal value As String)
                m_IPAddress = value
            End Set
        End Property

        Public Property ComputerName() As String
            Get
                Return m_ComputerName
            End Get
            Set(ByVal value As String)
                m_ComputerName = value
            End Set
        End Property

        Public Property UserName() As String
            Get
                Return m_UserName
            End Get
            Set(ByVal value As String)
                m_UserName = value
            End Set
        End Property

        ''' <summary>
        ''' The key that AddRoomViewUser and ToggleTickUser use to find an existing entry.
        ''' </summary>
        Public Property TaltetraID() As Integer
            Get
                Return m_TaltetraID
            End Get
            Set(ByVal value As Integer)
                m_TaltetraID = value
            End Set
        End Property

        Public Property FullName() As String
            Get
                Return m_FullName
            End Get
            Set(ByVal value As String)
                m_FullName = value
            End Set
        End Property

        ''' <summary>
        ''' Copies every argument into its field. The username is stored as given, and
        ''' AddRoomViewUser overwrites it afterwards in the 'No User Logged On' case.
        ''' </summary>
        Public Sub New(ByVal p_TaltetraID As Integer, ByVal p_ComputerName As String, ByVal p_Username As String, ByVal p_FullName As String, _
                       ByVal p_IPAddress As String, ByVal p_Display As Integer, ByVal p_State As StatusType, ByVal p_Ticked As Boolean, _
                       ByVal p_RoomPositionX As Integer, ByVal p_RoomPositionY As Integer, ByVal OS As OperatingSystemType)
            m_TaltetraID = p_TaltetraID
            m_FullName = p_FullName
            m_ComputerName = p_ComputerName
            m_IPAddress = p_IPAddress
            m_UserName = p_Username
            m_Displays = p_Display
            m_State = p_State
            m_Ticked = p_Ticked
            m_RoomPositionX = p_RoomPositionX
            m_RoomPositionY = p_RoomPositionY
            m_OS = OS
        End Sub
    End Class
#End Region

End Class
