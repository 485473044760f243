' Builds the log viewer's navigation tree and fills the per-category log tabs. The tvDates tree is
' loaded lazily in four levels: date, user, computer and logon time. ExpandNode starts a loader
' for whichever level is expanded, and each loader hands its list to a ShowAll…UI method. That
' method re-enters itself on the UI thread through InvokeLabel, adds the child nodes and then
' closes the wait form. Clicking a logon-time node fills the log tabs from LogViewerClient.
' ShowResultItem replays that expand-and-click path to jump from a search result straight to a
' single entry.
Imports System.Threading
Imports DevComponents.AdvTree
Imports System.Linq
Imports LogViewerDll
Imports DevComponents.DotNetBar
Imports System.Net.Sockets
Imports System.Drawing
Imports System.Threading.Thread


Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Passed as the last argument to every LogViewerClient query in DisplayEntries.
    ''' </summary>
    Private _bShortName As Boolean = True
    Private _iCurrentPageNum As Int32 = 0
    Private _iCurrentPrintYPos As Int32 = 0
    Private _bPrintApps As Boolean = True
    Private _bPrintDeletedFiles As Boolean = True
    Private _bPrintPrintedDocs As Boolean = True
    Private _bPrintURLs As Boolean = True
    Private _bPrintWindowCaps As Boolean = True
    Private _bPrintViolations As Boolean = True

    Private _bOnlyShowUsersInThisGroup As Boolean = False
    Private _ActiveUsersInCurrentGroup As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Adds one child node per user name under a date node. It runs on the UI thread only, so a
    ''' call from a worker thread is re-posted rather than executed in place.
    ''' </summary>
    Private Sub ShowAllUsersForDateUI(ByVal listUsers As List(Of String), ByVal p_ParentNode As Node)
        LogFunctionCall("ShowAllUsersForDateUI")

        ' BeginInvoke is asynchronous, so a worker-thread caller returns before any node has been
        ' added; the re-posted call then takes the Else branch.
        If InvokeLabel.InvokeRequired Then
            Dim d As New ShowAllUsersForDateUIDelegate(AddressOf ShowAllUsersForDateUI)
            InvokeLabel.BeginInvoke(d, New Object() {listUsers, p_ParentNode})
        Else
            ' BeginUpdate/EndUpdate bracket the additions so the tree repaints once instead of
            ' once per user.
            tvDates.BeginUpdate()

            Dim nodParent As Node = p_ParentNode
            For Each strUser As String In listUsers
                Dim newNode As New Node
                newNode.Text = strUser
                newNode.Image = Nothing
                ' Forcing the expand marker visible lets the user expand a user node before its
                ' computers are loaded; expanding it raises AfterExpand, which loads the next
                ' level.
                newNode.ExpandVisibility = eNodeExpandVisibility.Visible
                newNode.Visible = True
                nodParent.Nodes.Add(newNode)
            Next

            tvDates.EndUpdate()
            ' Closing the wait form here, after the nodes exist, is what ends a wait begun by
            ' ShowWaitForm for this load.
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Refills all six log tabs for one date/user/PC/logon-time combination. Each tab follows the
    ''' same steps: query LogViewerClient, clear the tree, add one node per entry (entry time as
    ''' node text, other fields as cells), sort on column 0, select the first row and put the row
    ''' count into the tab caption.
    ''' </summary>
    Private Sub DisplayEntries(ByVal strDate As String, ByVal strUserName As String, ByVal strPCName As String, ByVal strLogonTime As String)
        LogFunctionCall("DisplayEntries")

  
            Dim ItemCount As Int32 = 0
            Dim listWindowCaptions As List(Of Entry_WindowCaption) = LogViewerClient.GetWindowCaptionEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
            tvWindows.BeginUpdate()
            tvWindows.Nodes.Clear()
            For Each win As Entry_WindowCaption In listWindowCaptions
                ' Only rows whose OpenClosed is exactly "OPEN" are shown, so close records never
                ' appear and never count towards the caption total.
                If win.OpenClosed = "OPEN" Then
                    Dim list As String() = {win.WindowName, win.TimeOpen}
                    Dim newNode As New Node
                    newNode.Text = win.EntryTime.ToString
                    For Each strItem As String In list
                        newNode.Cells.Add(New Cell(strItem))
                    Next
                    tvWindows.Nodes.Add(newNode)
                    newNode = Nothing
                End If
            Next

            ' Sorting happens after all nodes are added, so the order returned by LogViewerClient
            ' does not matter.
            tvWindows.Columns(0).Sort(True)
            tvWindows.EndUpdate()
            ' Selection is skipped for an empty result, because setting SelectedIndex to 0 on an
            ' empty tree has no row to select.
            If tvWindows.Nodes.Count > 0 Then
                tvWindows.SelectedIndex = 0
            End If
            ' The caption reflects the nodes actually added. For example, 12 window records of
            ' which 5 are "OPEN" produce a caption ending in "(5)".
            tabWindows.Text = myLanguageResources.GetPhrase("Window History", Nothing) & " (" & tvWindows.Nodes.Count & ")"

            Dim listApps As List(Of Entry_Application) = LogViewerClient.GetApplicationsEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
            tvApplications.BeginUpdate()
            tvApplications.Nodes.Clear()
            For Each appl As Entry_Application In listApps
                If appl.OpenClosed = "OPEN" Then
                    Dim list As String() = {appl.PathToExe, appl.TimeOpen}
                    Dim newNode As New Node
                    newNode.Text = appl.EntryTime.ToString
                    For Each strItem As String In list
                        newNode.Cells.Add(New Cell(strItem))
                    Next
                    tvApplications.Nodes.Add(newNode)
                    newNode = Nothing
                End If
            Next

            tvApplications.Columns(0).Sort(True)
            tvApplications.EndUpdate()
            If tvApplications.Nodes.Count > 0 Then
                tvApplications.SelectedIndex = 0
            End If
            tabApplications.Text = myLanguageResources.GetPhrase("Applications Used", Nothing) & " (" & tvApplications.Nodes.Count & ")"

            Dim listURLs As List(Of Entry_WebsiteURL) = LogViewerClient.GetURLEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
            tvWebsites.BeginUpdate()
            tvWebsites.Nodes.Clear()
            For Each ent As Entry_WebsiteURL In listURLs
                Dim list As String() = {ent.URL}
                Dim newNode As New Node
                newNode.Text = ent.EntryTime.ToString
                For Each strItem As String In list
                    newNode.Cells.Add(New Cell(strItem))
                Next
                tvWebsites.Nodes.Add(newNode)
                newNode = Nothing
            Next
            tvWebsites.Columns(0).Sort(True)
            tvWebsites.EndUpdate()
            If tvWebsites.Nodes.Count > 0 Then
                tvWebsites.SelectedIndex = 0
            End If
            tabWebsites.Text = myLanguageResources.GetPhrase("Websites Visited", Nothing) & " (" & tvWebsites.Nodes.Count & ")"

            Dim listDocs As List(Of Entry_PrintedDocument) = LogViewerClient.GetPrintedDocEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
            tvPrintouts.BeginUpdate()
            tvPrintouts.Nodes.Clear()
            ' The cell lists below start with an empty string, so the hidden column holds that
            ' blank cell and the printer name appears in the next one.
            tvPrintouts.Columns(1).Visible = False     ' Hide the Printers column since we don't know it yet

            For Each doc As Entry_PrintedDocument In listDocs
                ' Pages and Copies go in as separate cells. HighlightLogItem searches this tab in
                ' cell 2 rather than cell 1, because of the leading blank cell.
                Dim list As String() = {"", doc.PrinterName, doc.Title, doc.Pages, doc.Copies}
                Dim newNode As New Node
                newNode.Text = doc.EntryTime.ToString
                For Each strItem As String In list
                    newNode.Cells.Add(New Cell(strItem))
                Next
                tvPrintouts.Nodes.Add(newNode)
                newNode = Nothing
            Next

            tvPrintouts.Columns(0).Sort(True)
            tvPrintouts.EndUpdate()
            If tvPrintouts.Nodes.Count > 0 Then
                tvPrintouts.SelectedIndex = 0
            End If
            tabPrintouts.Text = myLanguageResources.GetPhrase("Printed Documents", Nothing) & " (" & tvPrintouts.Nodes.Count & ")"

            Dim listDeletedFiles As List(Of Entry_DeletedFile) = LogViewerClient.GetDeletedFileEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
            tvDeletedFiles.BeginUpdate()
            tvDeletedFiles.Nodes.Clear()
            For Each ent As Entry_DeletedFile In listDeletedFiles
                Dim list As String() = {ent.FileName}
                Dim newNode As New Node
                newNode.Text = ent.EntryTime.ToString
                For Each strItem As String In list
                    newNode.Cells.Add(New Cell(strItem))
                Next
                tvDeletedFiles.Nodes.Add(newNode)
                newNode = Nothing
            Next
            tvDeletedFiles.Columns(0).Sort(True)
            tvDeletedFiles.EndUpdate()
            If tvDeletedFiles.Nodes.Count > 0 Then
                tvDeletedFiles.SelectedIndex = 0
            End If
            tabDeletedFiles.Text = myLanguageResources.GetPhrase("Deleted Files", Nothing) & " (" & tvDeletedFiles.Nodes.Count & ")"

            Dim listViolations As List(Of Entry_Violation) = LogViewerClient.GetViolationEntries(strUserName, strDate, strLogonTime, strPCName, _bShortName)
            ItemCount = 0
            tvViolations.BeginUpdate()
            tvViolations.Nodes.Clear()

            For Each ent As Entry_Violation In listViolations
                Dim list As String()
                ' Every violation is listed, whether or not it is a false positive. A zero
                ' FalsePositive writes "No" in the flag column; any other value writes "Yes" and
                ' greys the row further down.
                If ent.FalsePositive = 0 Then
                    ' CDate throws if LogonTime cannot be parsed as a date. The user name shown
                    ' comes from the method parameter, not from the entry.
                    list = {strUserName, ent.PCName, CDate(ent.LogonTime).ToString("HH:mm:ss"), ent.SubType.ToString, ent.Reason, "No", ent.Notes, ent.ScreenShot}
                    'BUT SHOW (but grey out) any values marked as false positive
                Else
                    list = {strUserName, ent.PCName, CDate(ent.LogonTime).ToString("HH:mm:ss"), ent.SubType.ToString, ent.Reason, "Yes", ent.Notes, ent.ScreenShot}
                End If

                Dim newNode As New Node
                newNode.Image = Nothing
                newNode.Text = ent.EntryTime.ToString
                ' The whole entry object is attached to the node, so later handlers can reach its
                ' fields without parsing cell text.
                newNode.DataKey = ent
                For Each strItem As String In list
                    newNode.Cells.Add(New Cell(strItem))
                Next
                ' A new ElementStyle is created per node, so greying one row does not affect the
                ' style of other rows.
                If ent.FalsePositive <> 0 Then
                    Dim s1 As New ElementStyle
                    s1.TextColor = Color.Gray
                    newNode.Style = s1
                    s1 = Nothing
                End If

                tvViolations.Nodes.Add(newNode)
                newNode = Nothing
                ItemCount += 1
            Next

            tvViolations.Columns(0).Sort(True)
            tvViolations.EndUpdate()
            If tvViolations.Nodes.Count > 0 Then
                tvViolations.SelectedIndex = 0
            End If
            tabViolations.Text = myLanguageResources.GetPhrase("Violations", Nothing) & " (" & tvViolations.Nodes.Count & ")"

    End Sub

    ''' <summary>
    ''' Adds one child node per computer name under a user node, using the same UI-thread
    ''' marshalling and wait-form close as ShowAllUsersForDateUI.
    ''' </summary>
    Private Sub ShowAllComputersForUserAndDateUI(ByVal listPC As List(Of String), ByVal p_ParentNode As Node)
        LogFunctionCall("ShowAllComputersForUserAndDateUI")

        If InvokeLabel.InvokeRequired Then
            Dim d As New ShowAllComputersForUserAndDateUIDelegate(AddressOf ShowAllComputersForUserAndDateUI)
            InvokeLabel.BeginInvoke(d, New Object() {listPC, p_ParentNode})
        Else
            tvDates.BeginUpdate()

            For Each strComputerName As String In listPC

                Dim newNode As New Node
                newNode.Text = strComputerName
                newNode.ExpandVisibility = eNodeExpandVisibility.Visible
                p_ParentNode.Nodes.Add(newNode)
            Next

            tvDates.EndUpdate()
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Adds logon-time leaves under a computer node; these are the level-3 nodes that
    ''' DatesNodeClick uses to open the log tabs.
    ''' </summary>
    Private Sub ShowAllLogonTimesForComputerUserAndDateUI(ByVal listLogonTime As List(Of String), ByVal p_ParentNode As Node)
        LogFunctionCall("ShowAllLogonTimesForComputerUserAndDateUI")

        If InvokeLabel.InvokeRequired Then
            Dim d As New ShowAllLogonTimesForComputerUserAndDateUIDelegate(AddressOf ShowAllLogonTimesForComputerUserAndDateUI)
            InvokeLabel.BeginInvoke(d, New Object() {listLogonTime, p_ParentNode})
        Else
            tvDates.BeginUpdate()
            ' when user selects a log on date show time and click on User node
            ' will show summary first
            For Each strLogonTime As String In listLogonTime
                Dim newNode As New Node
                ' The visible text keeps only HH:mm:ss while Name keeps the full original string.
                ' DateTime.Parse throws on a value it cannot read.
                newNode.Text = DateTime.Parse(strLogonTime).ToString("HH:mm:ss")
                newNode.Name = strLogonTime
                newNode.Image = Nothing
                ' Logon times are the last tree level, so no expand marker is shown.
                newNode.ExpandVisibility = eNodeExpandVisibility.Hidden
                p_ParentNode.Nodes.Add(newNode)
            Next

            tvDates.EndUpdate()
            HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when a worker is still running and the user refuses to abort it;
    ''' otherwise it shows the wait form modelessly over p_OwnerForm and returns True.
    ''' </summary>
    Public Function ShowWaitForm(ByVal p_OwnerForm As Form) As Boolean
        LogFunctionCall("ShowWaitForm")
        ' The short sleep gives a worker that is about to finish a chance to do so before
        ' m_WorkerThread is checked.
        Sleep(100)
        If m_WorkerThread IsNot Nothing Then
            Dim res As DialogResult = MessageBoxEx.Show(p_OwnerForm, myLanguageResources.GetPhrase("Taltetra log viewer is already busy performing an operation", Nothing) & vbCrLf & vbCrLf & myLanguageResources.GetPhrase("Would you like to abort this operation?", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Taltetra Log Viewer", Nothing), MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If res = Windows.Forms.DialogResult.Yes Then
                ' Choosing Yes only assigns Nothing to WorkerThread and then carries on to show
                ' the wait form for the new operation.
                WorkerThread = Nothing
            Else
                Return False
            End If
        End If

        ' Any exception from Show is swallowed, and Refresh still runs so the form paints at once
        ' even though the UI thread is about to be busy.
        Try
            frmLogViewerPleasewait.Show(p_OwnerForm)
        Catch ex As Exception
        End Try
        frmLogViewerPleasewait.Refresh()
        Return True
    End Function

    ''' <summary>
    ''' Called by each ShowAll…UI method once its nodes are added. It assigns Nothing to
    ''' WorkerThread and closes the wait form.
    ''' </summary>
    Public Sub HideWaitForm()
        LogFunctionCall("HideWaitForm")
        ' Resume Next lets WorkerThread still be cleared, and the method return normally, even if
        ' closing the wait form raises an error.
        On Error Resume Next
        Sleep(100)
        WorkerThread = Nothing
        frmLogViewerPleasewait.Close()

    End Sub

    ''' <summary>
    ''' Navigates from a search hit to its entry. It reloads the date list, then walks date, user,
    ''' PC and logon time by exact text match, expanding each match synchronously so its children
    ''' exist before the next level is searched.
    ''' </summary>
    Public Sub ShowResultItem(ByVal searchOption As Enums.SearchOption, ByVal strDate As String, ByVal strUser As String, ByVal strPCName As String, ByVal strLogonTime As String, ByVal strEntryTime As String, ByVal strCaption As String)
        LogFunctionCall("ShowResultItem")
        tvDates.Nodes.Clear()

        ' Refresh the Dates list
        GetLogDatesAndFillTreeview(True, True)

        ' In VB, comparing a String to Nothing is also true for an empty string, so both cases
        ' stop after the tree has been refreshed.
        If strDate = Nothing Then
            Exit Sub
        End If

        ' selItem starts as a fresh Node and is replaced only when a logon-time node matches; the
        ' Text check after the loops detects whether a match was found.
        Dim selItem As New Node

        For Each logDateNode As Node In tvDates.Nodes
            If logDateNode.Text <> strDate Then
                Continue For
            End If

            ' Have to expand the Tree node in case nothing is expanded.
            ExpandNode(logDateNode, True)

            Dim logUserName As String
            For Each logUserNode As Node In logDateNode.Nodes
                logUserName = logUserNode.Text
                If logUserName <> strUser Then
                    Continue For
                End If

                ' Passing True makes ExpandNode wait for the background load, so logUserNode.Nodes
                ' is filled by the time the next loop reads it.
                ExpandNode(logUserNode, True)

                For Each logPCNameNode As Node In logUserNode.Nodes
                    If logPCNameNode.Text <> strPCName Then
                        Continue For
                    End If

                    ExpandNode(logPCNameNode, True)

                    For Each logLogonTimeNode As Node In logPCNameNode.Nodes
                        ' Logon-time node text is HH:mm:ss, so strLogonTime must be in that form
                        ' to match, for example "08:15:00".
                        If logLogonTimeNode.Text <> strLogonTime Then
                            Continue For
                        End If
                        selItem = logLogonTimeNode

                        ' This Exit For leaves only the logon-time loop. The outer loops keep
                        ' scanning, but a later match would overwrite selItem.
                        Exit For
                    Next
                Next
            Next
        Next

        If selItem.Text <> "" Then

            tvDates.Focus()
            ' Clicking a level-3 node shows the log tabs and loads their rows, which
            ' HighlightLogItem needs before it can search them.
            DatesNodeClick(selItem)
            HighlightLogItem(searchOption, strEntryTime, strCaption)
            tvDates.SelectedNode = selItem
            Show()
        End If
    End Sub

    ''' <summary>
    ''' Switches to the tab for pSearchType and selects the first row whose compared cell text
    ''' equals pCaption exactly.
    ''' </summary>
    Private Sub HighlightLogItem(ByVal pSearchType As Enums.SearchOption, ByVal pEntryTime As String, ByVal pCaption As String)
        LogFunctionCall("HighlightLogItem")
        'Now select the actual result wanted
        Dim tvVar As DevComponents.AdvTree.AdvTree = Nothing
        Select Case pSearchType
            Case Enums.SearchOption.ApplicationsUsed
                tvVar = tvApplications
                tabs.SelectedTab = tabApplications
            Case Enums.SearchOption.DeletedFiles
                tvVar = tvDeletedFiles
                tabs.SelectedTab = tabDeletedFiles
            Case Enums.SearchOption.PrintoutsMade
                tvVar = tvPrintouts
                tabs.SelectedTab = tabPrintouts
            Case Enums.SearchOption.WebsitesBrowsed
                tvVar = tvWebsites
                tabs.SelectedTab = tabWebsites
            Case Enums.SearchOption.WindowHistory
                tvVar = tvWindows
                tabs.SelectedTab = tabWindows
        End Select

        ' Search options without a case above (such as violations) leave tvVar as Nothing, and the
        ' method does nothing.
        If tvVar Is Nothing Then
            Exit Sub
        End If
        Dim caption As String = ""
        Dim colNum As Integer = 1
        For Each nodTmp As Node In tvVar.Nodes
            ' The printouts tab compares cell 2 because its row layout begins with an extra blank
            ' cell; every other tab compares cell 1.
            If pSearchType = Enums.SearchOption.PrintoutsMade Then
                colNum = 2
            End If
            caption = nodTmp.Cells(colNum).Text

            If caption = pCaption Then
                tvVar.Focus()
                ' DoEvents before and after selecting lets the focus change and selection repaint
                ' be processed before the method returns.
                Application.DoEvents()
                tvVar.SelectedNode = nodTmp
                Application.DoEvents()
                Exit Sub
            End If
        Next
    End Sub
    Private Sub CancelReport()
        LogFunctionCall("CancelReport")

    End Sub

#Region "Private Constructors"
    Private m_WaitingForReport As Boolean = False
    Private m_GettingUsersForDate As Boolean = False
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

#End Region

#Region "Private Properties"
    ''' <summary>
    ''' Resume Next keeps the close path from raising if Dispose fails.
    ''' </summary>
    Private Sub FrmLogViewerMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        LogFunctionCall("FrmLogViewerMain_FormClosed")
        On Error Resume Next
        Me.Dispose()

    End Sub

    ''' <summary>
    ''' Stopping and restarting the timer on every Resize event restarts its interval, so its tick
    ''' only comes once resizing has paused for a full interval.
    ''' </summary>
    Private Sub FrmLogViewerMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        LogFunctionCall("FrmLogViewerMain_Resize")
        tmrResizeTreeviews.Stop()
        tmrResizeTreeviews.Start()
    End Sub

    ''' <summary>
    ''' The date list is loaded only once the form is on screen, after which the resize timer runs
    ''' once to lay out the trees.
    ''' </summary>
    Private Sub FrmLogViewerMain_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        LogFunctionCall("FrmLogViewerMain_Shown")
        GetLogDatesAndFillTreeview(False, False)

        tmrResizeTreeviews.Start()
    End Sub
#End Region

#Region "tvDates UITreeView"
    ''' <summary>
    ''' Every expand, whether by the user or by code, goes through ExpandNode without waiting for
    ''' the load to finish.
    ''' </summary>
    Private Sub tvDates_AfterExpand(ByVal sender As Object, ByVal e As DevComponents.AdvTree.AdvTreeNodeEventArgs) Handles tvDates.AfterExpand
        LogFunctionCall("tvDates_AfterExpand")
        ExpandNode(e.Node, False)
    End Sub

    ''' <summary>
    ''' Loads one level of children for theNode according to its depth (0 = date, 1 = user, 2 =
    ''' computer). If pWaitForWorkerThreadToFinish is True, it blocks until the load completes.
    ''' </summary>
    Private Sub ExpandNode(theNode As Node, pWaitForWorkerThreadToFinish As Boolean)
        LogFunctionCall("ExpandNode")
        ' Why bother expanding the tree again if it's already expanded
        If theNode.Nodes.Count > 0 Then
            Exit Sub
        End If

        ' Fill the node with Users for the selected date
        If theNode.Level = 0 Then
            ' The ShowAll… loaders are passed theNode and add their results under it. Nodes at
            ' level 3 or deeper trigger no load.
            ShowAllUsersForDate(theNode)
        ElseIf theNode.Level = 1 Then
            ' Fill the node with PCs for the selected User and Date
            ShowAllComputersForUserAndDate(theNode)
        ElseIf theNode.Level = 2 Then
            ' Fill the node with Logon Times
            ShowAllLogonTimesForComputerUserAndDate(theNode)
        End If

        ' The TreeView wasn't correctly filled if this Click event was called when running the Search tool
        ' so we must first expand all the items
        If pWaitForWorkerThreadToFinish Then
            ' Polls every 200 ms while pumping messages, so the UI-thread callback that adds the
            ' children can run. It stops when m_WorkerThread is Nothing or after 30 000 ms,
            ' whichever comes first.
            Dim dtStartTime As Int32 = Environment.TickCount
            While m_WorkerThread IsNot Nothing
                Application.DoEvents()
                Sleep(200)
                If Environment.TickCount > dtStartTime + 30000 Then
                    Exit While
                End If
            End While
        End If
    End Sub

    Private Sub tvDates_NodeClick(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvDates.NodeClick
        LogFunctionCall("tvDates_NodeClick")
        DatesNodeClick(e.Node)
    End Sub

    ''' <summary>
    ''' Decides what the right-hand pane shows from the depth of the clicked node. Only a logon-time
    ''' node (level 3) opens the log tabs; shallower nodes hide them, and a date node also shows
    ''' that date's violation summary.
    ''' </summary>
    Private Sub DatesNodeClick(pNode As Node)
        LogFunctionCall("DatesNodeClick")
        Select Case pNode.Level
            Case 0
                ' If user clicks on a Date node then hide log tabs
                ' and show Violations chart and detailed list for that date
                HideLogTabs()
                ShowViolationSummary(pNode.Text)
            Case 1

                ' If user clicks on a User node then hide log tabs
                HideLogTabs()
            Case 2
                HideLogTabs()
            Case 3
                ' If user clicks on a Logon Time node then show log tabs, and
                ' show report for that combination of date/username/computer name/logon time
                ShowLogTabs()
                ShowUserSummaryAndLogs(pNode)
        End Select
    End Sub

    ''' <summary>
    ''' Hides the application, website, window and deleted-file tabs. Printouts and Violations keep
    ''' whatever visibility they already had.
    ''' </summary>
    Private Sub HideLogTabs()
        LogFunctionCall("HideLogTabs")
        tabApplications.Visible = False
        tabWebsites.Visible = False
        tabWindows.Visible = False
        tabDeletedFiles.Visible = False
    End Sub

    ''' <summary>
    ''' Makes the printouts tab visible together with the four tabs that HideLogTabs hides.
    ''' </summary>
    Private Sub ShowLogTabs()
        LogFunctionCall("ShowLogTabs")
        tabApplications.Visible = True
        tabWebsites.Visible = True
        tabWindows.Visible = True
        tabDeletedFiles.Visible = True
        tabPrintouts.Visible = True
    End Sub

    Private Sub tvDates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvDates.Click
        LogFunctionCall("tvDates_Click")

    End Sub
#End Region

#Region "Tabs population"
    Private Sub tabs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabs.Click
        LogFunctionCall("tabs_Click")
    End Sub

    Private Sub tabs_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tabs.SizeChanged
        LogFunctionCall("tabs_SizeChanged")

    End Sub
#End Region

End Class
