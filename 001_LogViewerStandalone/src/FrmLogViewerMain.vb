' Runs a drill-down log browser over a tree of date, user, PC and logon-time nodes, plus
' background search and report requests. Each action method shows the wait form and starts one
' background thread on PerformOperationThread, passing an object array whose element 0 is an
' EnumOperation and whose later elements are that operation's arguments. The worker calls
' LogViewerClient for the data and hands the result to a matching UI method. That method re-posts
' itself to the UI thread through modMain.InvokeLabel, fills the AdvTree views and hides the wait
' form. The methods share m_WorkerThread and the two busy flags, and setting WorkerThread to
' Nothing cancels the running work.
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports LogViewerDll

Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form

    Friend WithEvents btnExport As DevComponents.DotNetBar.ButtonX
    Friend WithEvents ColumnHeader10 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents btnViewImage As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ColumnHeader11 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents ColumnHeader15 As DevComponents.AdvTree.ColumnHeader
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents StyleManager1 As DevComponents.DotNetBar.StyleManager

#Region "Member vars"

    ''' <summary>
    ''' Each launching method overwrites this with the thread it starts. The WorkerThread property
    ''' and the wait loop in GetLogDatesAndFillTreeview both read it.
    ''' </summary>
    Private m_WorkerThread As Thread

#End Region

#Region "Public"

    ''' <summary>
    ''' Read by the WorkerThread setter to decide whether CancelReport must run before the worker is
    ''' aborted.
    ''' </summary>
    Public Property WaitingForReport() As Boolean
        Get
            Return m_WaitingForReport
        End Get
        Set(ByVal value As Boolean)
            m_WaitingForReport = value
        End Set
    End Property

    ''' <summary>
    ''' Set while users for a date are being fetched; ShowViolationSummary returns early while it is
    ''' True. It is cleared when the worker is cancelled through WorkerThread = Nothing.
    ''' </summary>
    Public Property GettingUsersForDate() As Boolean
        Get
            Return m_GettingUsersForDate
        End Get
        Set(ByVal value As Boolean)
            m_GettingUsersForDate = value
        End Set
    End Property

    ''' <summary>
    ''' The thread to be used with all LogViewerPresentation tasks.  To cancel task, set to nothing.
    ''' </summary>
    Public Property WorkerThread() As Thread
        Get
            Return m_WorkerThread
        End Get
        Set(ByVal value As Thread)
            ' Nothing is the cancel signal; any other value is simply stored without starting it.
            If value Is Nothing Then
                'Cancel thread if it's available
                If m_WorkerThread IsNot Nothing Then
                    If m_WorkerThread.IsAlive Then
                        ' The pending report is cancelled and its flag cleared before the thread
                        ' is aborted.
                        If m_WaitingForReport Then
                            m_WaitingForReport = False
                            CancelReport()
                        End If
                        ' Any exception from Abort is swallowed so that the flags below are still
                        ' reset.
                        Try
                            m_WorkerThread.Abort()
                        Catch ex As Exception
                        End Try
                    End If
                    ' Both flags are cleared and the field is emptied whenever a thread was
                    ' stored, whether or not it was still alive.
                    m_GettingUsersForDate = False
                    m_WaitingForReport = False
                    m_WorkerThread = Nothing
                End If
            Else
                m_WorkerThread = value
            End If
        End Set
    End Property

#End Region

#Region "Private"

    Private Sub ShowAllUsersForDate(ByVal pNode As DevComponents.AdvTree.Node)
        ' When ShowWaitForm returns False, no thread is started and the flag stays unchanged.
        If ShowWaitForm(Me) Then
            'Start retrieving users
            m_GettingUsersForDate = True
            Try
                ' A failure while logging is ignored so that it cannot prevent the thread from
                ' starting.
                LogError("Starting thread in client application: ShowAllUsersForDate, address of: PerformOperationThread")
            Catch ex As Exception

            End Try
            m_WorkerThread = New Thread(AddressOf PerformOperationThread)
            ' A background thread does not keep the process alive after the form closes.
            m_WorkerThread.IsBackground = True
            ' Element 1 is the clicked date node; the worker reads its Text as the date.
            m_WorkerThread.Start(New Object() {EnumOperation.ShowAllUsersForDate, pNode})
        End If
    End Sub

    Private Sub ShowAllComputersForUserAndDate(ByVal pNode As DevComponents.AdvTree.Node)
        LogFunctionCall("ShowAllComputersForUserAndDate")
        If ShowWaitForm(Me) Then
            Try
                LogError("Starting thread in client application: ShowAllComputersForUserAndDate, address of: PerformOperationThread")
            Catch ex As Exception

            End Try
            m_WorkerThread = New Thread(AddressOf PerformOperationThread)
            m_WorkerThread.IsBackground = True
            ' The node passed here is a user node, so the worker reads the date from its parent.
            m_WorkerThread.Start(New Object() {EnumOperation.ShowAllComputersForUserAndDate, pNode})
        End If
    End Sub

    Private Sub ShowAllLogonTimesForComputerUserAndDate(ByVal pNode As DevComponents.AdvTree.Node)
        LogFunctionCall("ShowAllLogonTimesForComputerUserAndDate")
        If ShowWaitForm(Me) Then
            Try
                LogError("Starting thread in client application: ShowAllLogonTimesForComputerUserAndDate, address of: PerformOperationThread")
            Catch ex As Exception

            End Try
            m_WorkerThread = New Thread(AddressOf PerformOperationThread)
            m_WorkerThread.IsBackground = True
            ' The node passed here is a PC node; its parent and grandparent supply the user and
            ' the date.
            m_WorkerThread.Start(New Object() {EnumOperation.ShowAllLogonTimesForComputerUserAndDate, pNode})
        End If
    End Sub

    ''' <summary>
    '''Fill the treeview tvDates with all available dates that contain log files
    ''' </summary>
    Private Sub GetLogDatesAndFillTreeview(ByVal p_UseCache As Boolean, ByVal pWaitForWorkerThreadToFinish As Boolean)
        LogFunctionCall("GetLogDatesAndFillTreeview")
        If ShowWaitForm(Me) Then
            ' Client data is cleared before the dates are reloaded.
            LogViewerClient.ClearAll()
            Try
                LogError("Starting thread in client application: GetLogDatesAndFillTreeview, address of: PerformOperationThread")
            Catch ex As Exception

            End Try
            m_WorkerThread = New Thread(AddressOf PerformOperationThread)
            m_WorkerThread.IsBackground = True
            ' p_UseCache goes to the worker as element 1 and is passed on to
            ' LogViewerClient.GetDates.
            m_WorkerThread.Start(New Object() {EnumOperation.GetLogDates, p_UseCache})
        End If

        ' Pumps messages every 200 ms until m_WorkerThread becomes Nothing or 30000 ms pass. For
        ' example, if it starts at TickCount 1000, it exits once TickCount exceeds 31000, after
        ' about 150 iterations. In this file, only the WorkerThread setter clears the field.
        If pWaitForWorkerThreadToFinish Then
            Dim startTime As Integer = Environment.TickCount
            Do While m_WorkerThread IsNot Nothing
                Application.DoEvents()
                Thread.Sleep(200)
                If Environment.TickCount > startTime + 30000 Then
                    'Something went wrong with our thread
                    Exit Do
                End If
            Loop
        End If
    End Sub

    Private Sub ShowViolationSummary(ByVal p_Date As String)
        LogFunctionCall("ShowDateSummary")

        'Don't show this if we're Getting all users for this date
        If m_GettingUsersForDate Then Return


        If ShowWaitForm(Me) Then
            Try
                LogError("Starting thread in client application: ShowDateSummary, address of: PerformOperationThread")
            Catch ex As Exception

            End Try
            m_WorkerThread = New Thread(AddressOf PerformOperationThread)
            m_WorkerThread.IsBackground = True
            ' Element 1 (False) is not read by the ShowViolationSummary case; the date string
            ' travels as element 2.
            m_WorkerThread.Start(New Object() {EnumOperation.ShowViolationSummary, False, p_Date})
        End If
    End Sub

    Private Sub ShowUserSummaryAndLogs(ByVal p_Node As DevComponents.AdvTree.Node)
        LogFunctionCall("ShowUserSummaryAndLogs")

        If ShowWaitForm(Me) Then
            m_WorkerThread = New Thread(AddressOf PerformOperationThread)
            m_WorkerThread.IsBackground = True
            m_WorkerThread.Start(New Object() {EnumOperation.ShowUserSummaryAndLogs, p_Node})
        End If
    End Sub

    ''' <summary>
    ''' Performs operations on the LogViewerClient object.  This is called within a seperate thread native to the client to allow the UI to remain active
    ''' </summary>
    ''' <param name="p_ThreadParams">Object array of parameters.  Element 0 should be the EnumOperation to perform. 
    ''' The ensuing elements should be in order of what is required to perform that operation</param>
    Public Sub PerformOperationThread(ByVal p_ThreadParams As Object)
        LogFunctionCall("PerformOperationThread")

        ' The parameter is an Object indexed by late binding. Each case converts its elements
        ' implicitly, so the array layout must match the case exactly.
        Select Case CType(p_ThreadParams(0), EnumOperation)

            Case EnumOperation.GetLogDates
                ' The date list is fetched on the worker thread; UpdateLogDatesUI then marshals
                ' itself onto the UI thread.
                UpdateLogDatesUI(LogViewerClient.GetDates(p_ThreadParams(1)))

            Case EnumOperation.ShowViolationSummary
                ' Both lists are fetched off the UI thread, so the UI method only has to render
                ' them.
                Dim violationsForDate As List(Of LogViewerDll.Entry_Violation) = LogViewerClient.GetViolationsForDate(p_ThreadParams(2).ToString)
                Dim printoutsForDate As List(Of LogViewerDll.Entry_PrintedDocument) = LogViewerClient.GetPrintoutsForDate(p_ThreadParams(2).ToString)
                ShowDateSummaryOfViolationsAndPrintoutsUI(p_ThreadParams(2).ToString, violationsForDate, printoutsForDate)

            Case EnumOperation.ShowAllUsersForDate
                Dim node As DevComponents.AdvTree.Node = p_ThreadParams(1)
                ShowAllUsersForDateUI(LogViewerClient.GetUsers(node.Text, True), node)

            Case EnumOperation.ShowAllComputersForUserAndDate
                Dim node As DevComponents.AdvTree.Node = p_ThreadParams(1)
                Dim _user As String = node.Text
                ' The user node sits directly under its date node, so the parent's Text is the
                ' date.
                Dim _SpecificDate As String = node.Parent.Text
                ShowAllComputersForUserAndDateUI(LogViewerClient.GetPCsUsedSpecificDateUser(_SpecificDate, _user), node)

            Case EnumOperation.ShowAllLogonTimesForComputerUserAndDate
                Dim node As DevComponents.AdvTree.Node = p_ThreadParams(1)
                Dim _PC As String = node.Text
                Dim _User As String = node.Parent.Text
                ' A PC node is two levels below the date: the parent gives the user and the
                ' grandparent gives the date.
                Dim _Date As String = node.Parent.Parent.Text
                ShowAllLogonTimesForComputerUserAndDateUI(LogViewerClient.GetLogonTimes(_PC, _User, _Date), node)

            Case EnumOperation.ShowUserSummaryAndLogs
                Dim _Node As DevComponents.AdvTree.Node = p_ThreadParams(1)
                ' The path from a logon-time node climbs three parents: PC, then user, then date.
                Dim _Date As String = _Node.Parent.Parent.Parent.Text
                Dim _Username As String = _Node.Parent.Parent.Text
                Dim _PCName As String = _Node.Parent.Text
                Dim _LogonTime As String = _Node.Name 'Logon time is stored in the Name of the Logon time node
                ' Entries are loaded for the whole user and date. The PC and logon time are
                ' applied later, when ShowUserSummaryAndLogsUI displays them.
                LogViewerClient.PopulateLogWithAllEntries(_Username, _Date)
                ShowUserSummaryAndLogsUI(_Node)

            ' Arguments come from a search form as elements 1 to 8, in this order: form, query,
            ' where, date from/to, time from/to, search type.
            Case EnumOperation.Search
                'search thread
                Dim searchForm As frmLogViewerSearchForm = p_ThreadParams(1)
                Dim pQuery As String = p_ThreadParams(2)
                Dim pWhere As Enums.SearchOption = p_ThreadParams(3)
                Dim pDateFrom As String = p_ThreadParams(4)
                Dim pDateTo As String = p_ThreadParams(5)
                Dim pTimeFrom As String = p_ThreadParams(6)
                Dim pTimeTo As String = p_ThreadParams(7)
                Dim pSearchType As Enums.SearchType = p_ThreadParams(8)

                Dim searchResults As List(Of Entry_SearchResult)
                searchResults = LogViewerClient.Search(pQuery, pWhere, pDateFrom, pDateTo, pTimeFrom, pTimeTo, pSearchType)
                ' Results are passed back through the search form's own method rather than through
                ' this form.
                searchForm.AppendSearchResultsToUI(searchResults)

            Case EnumOperation.Report
                ' A report request needs twelve elements: index 0 for the operation and indexes 1
                ' to 11 for the report form and its arguments.
                Dim reportForm As FrmLogViewerReportForm = p_ThreadParams(1)
                Dim pClientID As Integer = p_ThreadParams(2)
                Dim pWhat As Enums.SearchOption = p_ThreadParams(3)
                Dim pStartDate As String = p_ThreadParams(4)
                Dim pEndDate As String = p_ThreadParams(5)
                Dim pStartTime As String = p_ThreadParams(6)
                Dim pEndTime As String = p_ThreadParams(7)
                Dim pTerm1 As String = p_ThreadParams(8)
                Dim pTerm2 As String = p_ThreadParams(9)
                Dim pExact1 As Boolean = p_ThreadParams(10)
                Dim pExact2 As Boolean = p_ThreadParams(11)

                'Fetch the report
                Dim reportResults As List(Of ReportResult)
                ' The report is fetched on the worker thread and then handed to the report form.
                reportResults = LogViewerClient.Report(pClientID, pWhat, pStartDate, pEndDate, pStartTime, pEndTime, pTerm1, pTerm2, pExact1, pExact2)

                'Send results back UI thread
                reportForm.AppendReportResultsToUI(reportResults)
        End Select
    End Sub


#End Region
  

#Region "InvokeRequired"

    '''<summary>
    '''Update dates treeview 'tvDates' from the list of dates passed as a paremter
    ''' </summary>
    Private Sub UpdateLogDatesUI(ByVal lstLogDates As List(Of String))
        LogFunctionCall("UpdateLogDatesUI")

        ' InvokeLabel serves as the thread-affinity check. Off the UI thread, BeginInvoke queues
        ' this same method with the same arguments and returns at once. The queued call then takes
        ' the Else branch.
        If modMain.InvokeLabel.InvokeRequired Then
            modMain.InvokeLabel.BeginInvoke(New UpdateLogDateUIDelegate(AddressOf UpdateLogDatesUI), New Object() {lstLogDates})
        Else
            tvDates.BeginUpdate()
            ' The tree is rebuilt from scratch; BeginUpdate and EndUpdate hold back repainting
            ' until every node is added.
            tvDates.Nodes.Clear()
            Dim tmpNode As DevComponents.AdvTree.Node

            For Each key As String In lstLogDates
                tmpNode = New DevComponents.AdvTree.Node
                tmpNode.Text = key
                tmpNode.Name = key
                ' The expand button is shown even though no child nodes exist yet.
                tmpNode.ExpandVisibility = DevComponents.AdvTree.eNodeExpandVisibility.Visible
                tvDates.Nodes.Add(tmpNode)
            Next
            tvDates.EndUpdate()
            ' The wait form is hidden before the first date is selected and passed to
            ' DatesNodeClick.
            HideWaitForm()

            'Select the first date in the tree
            If tvDates.Nodes.Count > 0 Then
                tvDates.SelectedIndex = 0
                DatesNodeClick(tvDates.SelectedNode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows a summary of violations for a certain date
    ''' </summary>
    Private Sub ShowDateSummaryOfViolationsAndPrintoutsUI(ByVal p_Date As String, ByVal violations As List(Of Entry_Violation), ByVal printouts As List(Of Entry_PrintedDocument))
        LogFunctionCall("ShowDateSummaryUI")
        If modMain.InvokeLabel.InvokeRequired Then
            modMain.InvokeLabel.BeginInvoke(New ShowDateSummaryOfViolationsAndPrintoutsUIDelegate(AddressOf ShowDateSummaryOfViolationsAndPrintoutsUI), New Object() {p_Date, violations, printouts})
        Else
            Dim visibleViolationCount As Integer = 0
            Dim properties() As String = Nothing
            Dim item As Entry_Violation
            Dim tmpNode As DevComponents.AdvTree.Node

            tvViolations.BeginUpdate()
            tvViolations.Nodes.Clear()
            For Each item In violations
                ' The two arrays differ only in the sixth field: "No" when FalsePositive is 0 and
                ' "Yes" otherwise. LogonTime is parsed with CDate, which throws on unparsable
                ' text, and is reformatted to 24-hour time, for example 2:05:09 PM becomes
                ' 14:05:09.
                If item.FalsePositive = 0 Then
                    properties = {item.Username,
                                  item.PCName,
                                  CDate(item.LogonTime).ToString("HH:mm:ss"),
                                  item.SubType.ToString,
                                  item.Reason,
                                  "No",
                                  item.Notes,
                                  item.ScreenShot}

                Else
                    properties = {item.Username,
                                 item.PCName,
                                 CDate(item.LogonTime).ToString("HH:mm:ss"),
                                  item.SubType.ToString,
                                  item.Reason,
                                  "Yes",
                                  item.Notes,
                                  item.ScreenShot}

                End If

                tmpNode = New DevComponents.AdvTree.Node
                tmpNode.Image = Nothing
                ' The node's own text is the entry time, and the properties follow as cells in
                ' array order. DataKey keeps the whole entry on the node.
                tmpNode.Text = item.EntryTime.ToString
                tmpNode.DataKey = item
                For Each s As String In properties
                    tmpNode.Cells.Add(New DevComponents.AdvTree.Cell(s))
                Next

                'Gray out the false positives
                If item.FalsePositive Then
                    Dim es As New DevComponents.DotNetBar.ElementStyle
                    es.TextColor = Color.Gray
                    tmpNode.Style = es
                    es = Nothing
                End If

                ' Every node is made visible, so the count ends up equal to the number of
                ' violations in the list.
                tmpNode.Visible = True
                If tmpNode.Visible Then visibleViolationCount += 1
                tvViolations.Nodes.Add(tmpNode)
                tmpNode = Nothing
            Next

            ' Rows are sorted by the first column, which holds the entry time text.
            tvViolations.Columns(0).Sort(True)
            tvViolations.EndUpdate()

            'Update the tab header with the # of violations
            tabViolations.Text = modMain.myLanguageResources.GetPhrase("Todays Violations", Nothing) + " (" + visibleViolationCount.ToString + ")"

            '---------------------------------------------------------
            ' Printouts
            '---------------------------------------------------------
            Dim printoutProperties() As String = Nothing
            Dim printouts_item As Entry_PrintedDocument

            tvPrintouts.BeginUpdate()
            tvPrintouts.Nodes.Clear()
            ' Column 1 is forced visible each time the printouts view is rebuilt.
            tvPrintouts.Columns(1).Visible = True
            Dim visiblePrintoutCount As Integer = 0
            For Each printouts_item In printouts
                ' Pages and Copies are placed in a String array, so they are converted to text
                ' implicitly.
                printoutProperties = {printouts_item.Username,
                                      printouts_item.PrinterName,
                                      printouts_item.Title,
                                      printouts_item.Pages,
                                      printouts_item.Copies}
                tmpNode = New DevComponents.AdvTree.Node
                tmpNode.Text = printouts_item.EntryTime.ToString
                For Each s As String In printoutProperties
                    tmpNode.Cells.Add(New DevComponents.AdvTree.Cell(s))
                Next
                tmpNode.Visible = True
                If tmpNode.Visible Then visiblePrintoutCount += 1
                tvPrintouts.Nodes.Add(tmpNode)
                tmpNode = Nothing
            Next
            tvPrintouts.Columns(0).Sort(True)
            tvPrintouts.EndUpdate()

            'Set the selected index if necessary
            If tvPrintouts.Nodes.Count > 0 Then tvPrintouts.SelectedIndex = 0

            ' The printouts tab gets the same count suffix as the violations tab.
            tabPrintouts.Text = modMain.myLanguageResources.GetPhrase("Todays Printed Documents", Nothing) + " (" + visiblePrintoutCount.ToString + ")"

            'Hide waitform
            HideWaitForm()
        End If
    End Sub


    Private Function GetViolationEntryAsString(ByVal p_Violation As Entry_Violation) As String
        ' Joins thirteen fields with ChrW(1) as the separator. The second field is always the
        ' literal "5", and the user name is not included.
        Return p_Violation.EntryTime + ChrW(1) + "5" + ChrW(1) + _
               p_Violation.PCName + ChrW(1) + _
               p_Violation.LogonTime + ChrW(1) + _
              CStr(p_Violation.SubType) + ChrW(1) + _
               p_Violation.Reason + ChrW(1) + _
               p_Violation.ScreenShot + ChrW(1) + _
               p_Violation.RecordingLocation + ChrW(1) + _
               p_Violation.AlertConsoles + ChrW(1) + _
               p_Violation.EmailUsers + ChrW(1) + _
               CStr(p_Violation.FalsePositive) + ChrW(1) + _
               p_Violation.Notes + ChrW(1) + p_Violation.Severity
    End Function

    ''' <summary>
    ''' Populate and show the log entries for a specific logontime, user, and machine.
    ''' </summary>
    Private Sub ShowUserSummaryAndLogsUI(ByVal p_Node As DevComponents.AdvTree.Node)
        LogFunctionCall("ShowUserSummaryAndLogsUI")
        If modMain.InvokeLabel.InvokeRequired Then
            modMain.InvokeLabel.BeginInvoke(New ShowUserSummaryAndLogsUIDelegate(AddressOf ShowUserSummaryAndLogsUI), New Object() {p_Node})
        Else
            Dim _Date As String
            Dim _PCName As String
            Dim _Username As String
            Dim _LogonTime As String

            ' A node fewer than three levels deep has a missing parent, which throws here. The
            ' catch only calls tvViolations.EndUpdate, and the wait form is still hidden below.
            Try
                _Date = p_Node.Parent.Parent.Parent.Text
                _Username = p_Node.Parent.Parent.Text
                _PCName = p_Node.Parent.Text
                _LogonTime = p_Node.Name 'Logon time is stored in the Name of the Logon time node

                ' DisplayEntries receives the PC and logon time that narrow the user and date
                ' entries loaded by the worker.
                DisplayEntries(_Date, _Username, _PCName, _LogonTime)
                ' The logon-time node is reselected in tvDates after its entries are displayed.
                tvDates.SelectedNode = p_Node
            Catch ex As Exception
                tvViolations.EndUpdate()
            End Try
            HideWaitForm()
        End If
    End Sub


#End Region

End Class
