''' <summary>
''' Connects the log viewer's client object to a server object in the same process, and starts
''' searches and reports on background threads. Each client request event packs its command name and
''' arguments into one string, with Chr(1) between the fields. LogViewerNeedsData splits that
''' string, calls the matching _Serialize method on LogViewerServer, and hands the result back
''' through the event's ByRef strReturn. DoSearch and ExecuteReport first show the main window's
''' wait form. Only after that do they start a worker thread, which receives the operation and its
''' arguments as one Object array.
''' </summary>
Public Enum Languages
    NotSet = -1
    English = 0
    French = 1
    Spanish = 2
    German = 3
    Portuguese = 4
    Chinese = 5
    Dutch = 6
    Japanese = 7
    Arabic = 8
End Enum
Public Delegate Sub ResultItemClickedDelegate(ByVal strDate As String, ByVal strUser As String, ByVal strPCName As String, ByVal strLogonTime As String, ByVal strEntryTime As String, ByVal strCaption As String)
Module modMain
    ''' <summary>
    ''' Resources start in English; the module holds them as shared state for the rest of the
    ''' program.
    ''' </summary>
    Public myLanguageResources As New clsLanguageResources(Languages.English)
    ''' <summary>
    ''' WithEvents is what lets the Handles clauses below bind to this instance. The client then
    ''' reads the answer from the ByRef strReturn once the handler returns.
    ''' </summary>
    Public WithEvents LogViewerClient As New LogViewerDll.LogManager_Client
    ''' <summary>
    ''' Answers every request that the handlers forward, inside the same process, through
    ''' LogViewerNeedsData.
    ''' </summary>
    Public LogViewerServer As New LogViewerDll.LogManager_Server
    Public InvokeLabel As Label = Nothing

    Public LogFilesLocation As String = "D:\Development\TaltetraV3\Finished Files\Server\Data\Logs"

    Public Sub LogError(ByVal pErr As String)
    End Sub

    Public Sub LogFunctionCall(ByVal pFunction As String)
    End Sub

    ''' <summary>
    ''' Field order here must match the indexes read in the "DoReport" case: 1 client ID, 2 option,
    ''' 3–6 dates and times, 7–8 terms, 9–10 flags. The flags go out as "True" or "False" and come
    ''' back through CBool.
    ''' </summary>
    Private Sub m_LogViewerClient_EventDoReport(ByRef strReturn As String, ByVal iClientID As Integer, ByVal eWhat As Integer, ByVal strStartDate As String, ByVal strEndDate As String, ByVal strStartTime As String, ByVal strEndTime As String, ByVal strTerm1 As String, ByVal strTerm2 As String, ByVal bExact1 As Boolean, ByVal bExact2 As Boolean) Handles LogViewerClient.EventDoReport
        strReturn = LogViewerNeedsData("DoReport" & Chr(1) & iClientID & Chr(1) & eWhat.ToString & Chr(1) & strStartDate & Chr(1) & strEndDate & Chr(1) & strStartTime & Chr(1) & strEndTime & Chr(1) & strTerm1 & Chr(1) & strTerm2 & Chr(1) & bExact1.ToString & Chr(1) & bExact2.ToString)
    End Sub

    ''' <summary>
    ''' For example, a search for "abc" with eWhere 2 splits into "DoSearch", "abc", "2", the four
    ''' date and time fields, and the search type. No argument may contain Chr(1), or every later
    ''' field would shift one place.
    ''' </summary>
    Private Sub m_LogViewerClient_EventDoSearch(ByRef strReturn As String, ByVal strWhat As String, ByVal eWhere As Integer, ByVal strStartDate As String, ByVal strEndDate As String, ByVal strStartTime As String, ByVal strEndTime As String, ByVal searchType As Integer) Handles LogViewerClient.EventDoSearch
        LogFunctionCall("m_LogViewerClient_EventDoSearch")
        strReturn = LogViewerNeedsData("DoSearch" & Chr(1) & strWhat & Chr(1) & eWhere.ToString & Chr(1) & strStartDate & Chr(1) & strEndDate & Chr(1) & strStartTime & Chr(1) & strEndTime & Chr(1) & searchType.ToString)
    End Sub

    Private Sub m_LogViewerClient_EventGetApplicationEntries(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String) Handles LogViewerClient.EventGetApplicationEntries
        LogFunctionCall("m_LogViewerClient_EventGetApplicationEntries")
        strReturn = LogViewerNeedsData("GetApplicationEntries" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetDates(ByRef strReturn As String) Handles LogViewerClient.EventGetDates
        LogFunctionCall("m_LogViewerClient_EventGetDates")
        strReturn = LogViewerNeedsData("GetDates")
    End Sub

    Private Sub m_LogViewerClient_EventGetDeletedFiles(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String) Handles LogViewerClient.EventGetDeletedFiles
        LogFunctionCall("m_LogViewerClient_EventGetDeletedFiles")
        strReturn = LogViewerNeedsData("GetDeletedFiles" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    ''' <summary>
    ''' This request carries three values. The dispatcher passes them on and adds two empty strings
    ''' as the server call's last two arguments.
    ''' </summary>
    Private Sub m_LogViewerClient_EventGetLogonTimes(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String, ByVal strValue3 As String) Handles LogViewerClient.EventGetLogonTimes
        LogFunctionCall("m_LogViewerClient_EventGetLogonTimes")
        strReturn = LogViewerNeedsData("GetLogonTimes" & Chr(1) & strValue & Chr(1) & strValue2 & Chr(1) & strValue3)
    End Sub

    Private Sub m_LogViewerClient_EventGetPCsUsedSpecificDateUser(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String) Handles LogViewerClient.EventGetPCsUsedSpecificDateUser
        LogFunctionCall("m_LogViewerClient_EventGetPCsUsedSpecificDateUser")
        strReturn = LogViewerNeedsData("GetPCsUsedSpecificDateUser" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetPrintedDocs(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String) Handles LogViewerClient.EventGetPrintedDocs
        LogFunctionCall("m_LogViewerClient_EventGetPrintedDocs")
        strReturn = LogViewerNeedsData("GetPrintedDocs" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetUsersShort(ByRef strReturn As String, ByVal strValue As String) Handles LogViewerClient.EventGetUsersShort
        LogFunctionCall("m_LogViewerClient_EventGetUsersShort")
        strReturn = LogViewerNeedsData("GetUsersShort" & Chr(1) & strValue)
    End Sub

    Private Sub m_LogViewerClient_EventGetViolations(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String) Handles LogViewerClient.EventGetViolations
        LogFunctionCall("m_LogViewerClient_EventGetViolations")
        strReturn = LogViewerNeedsData("GetViolations" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetViolationsForDate(ByRef strReturn As String, ByVal strValue As String) Handles LogViewerClient.EventGetViolationsForDate
        LogFunctionCall("m_LogViewerClient_EventGetViolationsForDate")
        strReturn = LogViewerNeedsData("GetViolationsForDate" & Chr(1) & strValue)
    End Sub

    Private Sub m_LogViewerClient_EventGetWebsites(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String) Handles LogViewerClient.EventGetWebsites
        LogFunctionCall("m_LogViewerClient_EventGetWebsites")
        strReturn = LogViewerNeedsData("GetWebsites" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    Private Sub m_LogViewerClient_EventGetWindowCaptions(ByRef strReturn As String, ByVal strValue As String, ByVal strValue2 As String) Handles LogViewerClient.EventGetWindowCaptions
        LogFunctionCall("m_LogViewerClient_EventGetWindowCaptions")
        strReturn = LogViewerNeedsData("GetWindowCaptions" & Chr(1) & strValue & Chr(1) & strValue2)
    End Sub

    ''' <summary>
    ''' The command sent is "GetPrintoutsForDate", not the event's name, because that is the text
    ''' the Select Case matches.
    ''' </summary>
    Private Sub m_LogViewerClient_EventPrintoutsForDate(ByRef strReturn As String, ByVal strValue As String) Handles LogViewerClient.EventPrintoutsForDate
        LogFunctionCall("m_LogViewerClient_EventPrintoutsForDate")
        strReturn = LogViewerNeedsData("GetPrintoutsForDate" & Chr(1) & strValue)
    End Sub

    Private Sub m_LogViewerClient_EventThrowError(ByVal ex As Exception) Handles LogViewerClient.EventThrowError
        LogFunctionCall("m_LogViewerClient_EventThrowError")

    End Sub

    ''' <summary>
    ''' Field 0 is the command name and the rest are positional arguments. A command that no Case
    ''' matches leaves strReturn unassigned, so the function returns Nothing rather than "".
    ''' </summary>
    Private Function LogViewerNeedsData(ByVal p_Data As String) As String
        LogFunctionCall("LogViewerNeedsData")
        Dim strReturn As String
        Try
            ' Split keeps empty fields. An empty date still fills its slot, so later indexes stay
            ' aligned. "GetDates" alone gives a one-element array, and its Case reads nothing past
            ' index 0.
            Dim sArr() As String = p_Data.Split(Chr(1))

            Select Case sArr(0)
                Case "GetDates"
                    strReturn = LogViewerServer.GetDates_Serialize()
                Case "GetUsersShort"
                    strReturn = LogViewerServer.GetUsersShort_Serialize(sArr(1))
                Case "GetApplicationEntries"
                    strReturn = LogViewerServer.GetEntries_Application_Serialize(sArr(1), sArr(2))
                Case "GetDeletedFiles"
                    strReturn = LogViewerServer.GetEntries_DeletedFile_Serialize(sArr(1), sArr(2))
                Case "GetLogonTimes"
                    ' The client supplies only three of the server method's five arguments; the
                    ' last two are always empty here.
                    strReturn = LogViewerServer.GetLogonTimes_Serialize(sArr(1), sArr(2), sArr(3), "", "")
                Case "GetPCsUsedSpecificDateUser"
                    strReturn = LogViewerServer.GetPCsUsed_Serialize(sArr(1), sArr(2))
                Case "GetPrintedDocs"
                    strReturn = LogViewerServer.GetEntries_PrintedDoc_Serialize(sArr(1), sArr(2))
                Case "GetViolations"
                    strReturn = LogViewerServer.GetEntries_Violation_Serialize(sArr(1), sArr(2))
                Case "GetWebsites"
                    strReturn = LogViewerServer.GetEntries_URLs_Serialize(sArr(1), sArr(2))
                Case "GetWindowCaptions"
                    strReturn = LogViewerServer.GetEntries_WindowsCaptions_Serialize(sArr(1), sArr(2))
                Case "DoSearch"
                    ' The numeric text is turned into the library enums in two steps, CInt and
                    ' then CType. For example, "2" becomes the SearchOption whose value is 2. The
                    ' same is done for the search type in field 7.
                    strReturn = LogViewerServer.Search_Serialize(sArr(1), CType(CInt(sArr(2)), LogViewerDll.Enums.SearchOption), sArr(3), sArr(4), sArr(5), sArr(6), CType(CInt(sArr(7)), LogViewerDll.Enums.SearchType))
                Case "DoReport"
                    ' The client ID is read back as an integer, and the two match flags pass
                    ' through CBool. Text other than a Boolean form, such as "yes", throws and
                    ' lands in the Catch.
                    strReturn = LogViewerServer.Report_Serialize(CInt(sArr(1)), CType(CInt(sArr(2)), LogViewerDll.Enums.SearchOption), sArr(3), sArr(4), sArr(5), sArr(6), sArr(7), sArr(8), CBool(sArr(9)), CBool(sArr(10)))
                Case "GetViolationsForDate"
                    strReturn = LogViewerServer.GetViolationsForDate_Serialize(sArr(1))
                Case "GetPrintoutsForDate"
                    strReturn = LogViewerServer.GetPrintoutsForDate_Serialize(sArr(1))
            End Select
            Return strReturn
        Catch ex As Exception
            ' Any failure ends here as an empty string, with the exception logged. That includes
            ' too few fields (index out of range), a non-numeric enum field or a non-Boolean flag.
            LogError("LogViewerNeedsData: " & ex.ToString)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Runs one search on the main window's worker thread; the results go to pForm.AppendSearchResultsToUI.
    ''' </summary>
    Public Sub DoSearch(ByVal pForm As frmLogViewerSearchForm, ByVal pWhat As String, ByVal pWhere As LogViewerDll.Enums.SearchOption, ByVal pDateFrom As String, ByVal pDateTo As String, ByVal pTimeFrom As String, ByVal pTimeTo As String, ByVal pType As LogViewerDll.Enums.SearchType)
        ' No thread starts unless ShowWaitForm returns True, so a search never runs without the
        ' wait form being accepted first.
        If FrmLogViewerMain.ShowWaitForm(pForm) Then
            ' The worker reads this array by position. Element 0 is the operation, element 1 the
            ' form that receives results, and the search arguments follow in the order of the
            ' DoSearch event.
            StartOperation(New Object() {FrmLogViewerMain.EnumOperation.Search, pForm, pWhat, pWhere, pDateFrom, pDateTo, pTimeFrom, pTimeTo, pType})
        End If
    End Sub

    ''' <summary>
    ''' Runs one report on the main window's worker thread; the results go to the report form. The
    ''' flags say whether term 1 (user) and term 2 (PC) must match exactly.
    ''' </summary>
    Public Sub ExecuteReport(ByVal pWhat As LogViewerDll.Enums.SearchOption, ByVal pTerm1 As String, ByVal pTerm2 As String, ByVal pStartDate As String, ByVal pEndDate As String, ByVal pStartTime As String, ByVal pEndTime As String, ByVal pExact1 As Boolean, ByVal pExact2 As Boolean)
        ' Results of a report always go to the single FrmLogViewerReportForm instance, whichever
        ' form started the report.
        If FrmLogViewerMain.ShowWaitForm(FrmLogViewerReportForm) Then
            ' The flag is set before the thread starts, so it is already True by the time the
            ' worker can finish and check it.
            FrmLogViewerMain.WaitingForReport = True
            ' The 0 fills the client-ID slot, keeping the report's fields in the same order as the
            ' EventDoReport arguments.
            StartOperation(New Object() {FrmLogViewerMain.EnumOperation.Report, FrmLogViewerReportForm, 0, pWhat, pStartDate, pEndDate, pStartTime, pEndTime, pTerm1, pTerm2, pExact1, pExact2})
        End If
    End Sub

    ''' <summary>
    ''' Each call creates a new thread. The thread is a background thread, so it never keeps the
    ''' application alive after the main window closes.
    ''' </summary>
    Private Sub StartOperation(ByVal pParams As Object())
        Dim worker As New System.Threading.Thread(AddressOf FrmLogViewerMain.PerformOperationThread)
        worker.IsBackground = True
        ' The reference is stored before Start, so the main form can see the thread as soon as it
        ' begins running. A second operation overwrites the reference held for an earlier one.
        FrmLogViewerMain.WorkerThread = worker
        ' Start with an argument needs PerformOperationThread to take a single Object parameter;
        ' the array arrives as that one object.
        worker.Start(pParams)
    End Sub
End Module
