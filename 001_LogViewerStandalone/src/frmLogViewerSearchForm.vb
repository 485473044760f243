' A search dialog over the logs. The constructor loads the available dates from LogViewerClient
' and fills the date lists. The search button checks the input, splits it into terms and works out
' the category, date range, times and match mode. It then clears the result tree and calls
' DoSearch once per term. AppendSearchResultsToUI can be called from any thread: it moves onto the
' UI thread, adds one row per result and hides the main form's wait form. Double-clicking a row
' passes its cells to FrmLogViewerMain.ShowResultItem, and Export writes the rows to a CSV file.
Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Public Class frmLogViewerSearchForm

    Public Delegate Sub OnCloseDelegate()

    Private _OnCloseDelegate As OnCloseDelegate

    ''' <summary>
    ''' Stores the callback, replacing any earlier one.
    ''' </summary>
    Public Sub SetOnCloseDelegate(ByVal del As OnCloseDelegate)
        _OnCloseDelegate = del
    End Sub

    ''' <summary>
    ''' Matches the signature of AppendSearchResultsToUI so that method can queue itself onto the UI
    ''' thread with BeginInvoke.
    ''' </summary>
    Private Delegate Sub AppendSearchResultsToUIDelegate(ByVal listResults As List(Of LogViewerDll.Entry_SearchResult))

    ''' <summary>
    ''' Dates in the order GetDates returns them. All three date lists mirror this order, so
    ''' index-based picks in the search handler depend on it.
    ''' </summary>
    Private _strDates As List(Of String)
    ''' <summary>
    ''' Category of the last search run, not of the current list selection. A double-click opens
    ''' rows with the category they were found in, even if the list has changed since.
    ''' </summary>
    Private _CurrentSearchType As LogViewerDll.Enums.SearchOption



    Public Sub New()
        InitializeComponent()
        ' Must be filled before PopulateDateComboBoxes, which iterates it.
        _strDates = LogViewerClient.GetDates(True)
        Me.PopulateDateComboBoxes()
        ' Add any initialization after the InitializeComponent() call.

        Me.chkOneDate.Checked = True
        Me.chkContains.Checked = True


        Me.txtStartTime.Text = "00:00"
        Me.txtEndTime.Text = "00:00"
        Me.ComboBox_searchIn.SelectedIndex = 0

        ' Index 0 of ComboBox_dates is the "All Dates" entry, so index 1 is the first real date. A
        ' count of exactly 1 means no dates came back, and only the placeholder can be selected.
        If Me.ComboBox_dates.Items.Count > 1 Then
            ComboBox_dates.SelectedIndex = 1
        ElseIf Me.ComboBox_dates.Items.Count = 1 Then
            ComboBox_dates.SelectedIndex = 0
        End If

        If Me.ComboBox_dateFrom.Items.Count > 0 Then Me.ComboBox_dateFrom.SelectedIndex = 0

        If Me.ComboBox_dateTo.Items.Count > 0 Then Me.ComboBox_dateTo.SelectedIndex = 0
    End Sub

    Private Sub PopulateDateComboBoxes()
        LogFunctionCall("PopulateDateComboBoxes")

        Me.ComboBox_dates.Items.Clear()
        Me.ComboBox_dateFrom.Items.Clear()
        Me.ComboBox_dateTo.Items.Clear()


        ' The placeholder exists only in ComboBox_dates. The search handler detects it by
        ' comparing against the same translated phrase, so both places must use the same key.
        Me.ComboBox_dates.Items.Add(myLanguageResources.GetPhrase("All Dates"))

        For Each strD As String In _strDates

            Me.ComboBox_dates.Items.Add(strD)

            Me.ComboBox_dateFrom.Items.Add(strD)

            Me.ComboBox_dateTo.Items.Add(strD)
        Next

        Me.ComboBox_dates.SelectedIndex = 0

        Me.ComboBox_dateFrom.SelectedIndex = 0

        Me.ComboBox_dateTo.SelectedIndex = 0

    End Sub


    Private Sub Button_search_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles Button_search.Click
        LogFunctionCall("Button_search_Click")

        ' The length check runs on the whole text before splitting. For example, "a|b" has three
        ' characters and passes, even though each term is one letter.
        If Me.txtSearchFor.Text.Length < 3 Then
            Dim s As String = myLanguageResources.GetPhrase("Please complete the 'Search For'. " & _
                "It must have at least three letters")
            MessageBoxEx.Show(Me, s, "Taltetra - " & myLanguageResources.GetPhrase("Search"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' For example, "foo | bar||baz" splits into "foo ", " bar" and "baz", which are trimmed to
        ' foo, bar and baz. A term of only spaces survives the split and becomes an empty string
        ' after trimming.
        Dim strCriteria() As String = Me.txtSearchFor.Text.Split(New String() {"|"}, _
            StringSplitOptions.RemoveEmptyEntries)
        Dim lstWhatToSearchFor As New List(Of String)

        For Each strC As String In strCriteria

            lstWhatToSearchFor.Add(strC.Trim())
        Next

        ' Stays 0 if no list entry matches, for example when SelectedIndex is -1.
        Dim wheretolook As LogViewerDll.Enums.SearchOption = 0

        ' Maps list position to SearchOption, in step with the item order in the designer.
        If Me.ComboBox_searchIn.SelectedIndex = 0 Then wheretolook = LogViewerDll.Enums.SearchOption.WindowHistory
        If Me.ComboBox_searchIn.SelectedIndex = 1 Then wheretolook = LogViewerDll.Enums.SearchOption.ApplicationsUsed
        If Me.ComboBox_searchIn.SelectedIndex = 2 Then wheretolook = LogViewerDll.Enums.SearchOption.WebsitesBrowsed
        If Me.ComboBox_searchIn.SelectedIndex = 3 Then wheretolook = LogViewerDll.Enums.SearchOption.DeletedFiles
        If Me.ComboBox_searchIn.SelectedIndex = 4 Then wheretolook = LogViewerDll.Enums.SearchOption.PrintoutsMade
        If Me.ComboBox_searchIn.SelectedIndex = 5 Then wheretolook = LogViewerDll.Enums.SearchOption.Users
        If Me.ComboBox_searchIn.SelectedIndex = 6 Then wheretolook = LogViewerDll.Enums.SearchOption.Computers

        ' Read later by the double-click handler.
        _CurrentSearchType = wheretolook

        Dim datefrom As String = ""
        Dim dateto As String = ""

        If Me.chkOneDate.Checked = True Then
            datefrom = Me.ComboBox_dates.Text
            dateto = Me.ComboBox_dates.Text

            ' "All Dates" becomes a range from the last list item to item 1. For example, with
            ' items [All Dates, D3, D2, D1], datefrom is D1 and dateto is D3. With no real dates
            ' the search quits without a message.
            If datefrom = myLanguageResources.GetPhrase("All Dates") Then

                If Me.ComboBox_dates.Items.Count < 2 Then Exit Sub
                dateto = CType(Me.ComboBox_dates.Items(1), String)

                datefrom = CType(Me.ComboBox_dates.Items(Me.ComboBox_dates.Items.Count - 1), String)
            End If

        Else
            datefrom = Me.ComboBox_dateFrom.Text
            dateto = Me.ComboBox_dateTo.Text

            ' An unparseable date ends the search without any message.
            If Not IsDate(datefrom) OrElse Not IsDate(dateto) Then Exit Sub

            ' Swaps the dates so that datefrom is never later than dateto.
            If CType(datefrom, DateTime) > CType(dateto, DateTime) Then
                Dim temp2 As String = dateto
                dateto = datefrom
                datefrom = temp2
            End If
        End If

        Dim timef As String = ""
        Dim timet As String = ""

        ' Invalid times fall back to "00:00", the same value the LostFocus handlers put back into
        ' the boxes.
        If IsDate(Me.txtStartTime.Text) Then
            timef = Me.txtStartTime.Text
        Else
            timef = "00:00"
        End If

        If IsDate(Me.txtEndTime.Text) Then
            timet = Me.txtEndTime.Text
        Else
            timet = "00:00"
        End If

        ' An end of "00:00" means the whole day, so the default pair 00:00–23:59 covers the full
        ' date. The test is a string compare, so "0:00" passes IsDate but is kept as typed.
        If timet = "00:00" Then
            timet = "23:59"
        End If


        Dim searchtype As LogViewerDll.Enums.SearchType = 0
        ' If both boxes are checked, Exact_Match wins because it is tested second. If neither is
        ' checked, the value stays 0.
        If Me.chkContains.Checked = True Then
            searchtype = LogViewerDll.Enums.SearchType.Contains_Text

        End If
        If Me.chkExact.Checked = True Then
            searchtype = LogViewerDll.Enums.SearchType.Exact_Match
        End If


        ' Cleared once before the loop, so the results for all terms collect in one tree.
        Me.tvResults.Nodes.Clear()

        ' Each term gets its own call with the same category, dates, times and match mode.
        For Each sWhat As String In lstWhatToSearchFor
            DoSearch(Me, sWhat, wheretolook, datefrom, dateto, timef, _
                                    timet, searchtype)
        Next
    End Sub

    Public Sub AppendSearchResultsToUI(ByVal listResults As List(Of LogViewerDll.Entry_SearchResult))
        LogFunctionCall("AppendSearchResultsToUI")
        ' InvokeLabel is only used to test and reach the UI thread. BeginInvoke does not wait, so
        ' a caller on a worker thread returns before any rows are added.
        If InvokeLabel.InvokeRequired Then
            InvokeLabel.BeginInvoke(New AppendSearchResultsToUIDelegate(AddressOf AppendSearchResultsToUI), New Object() {listResults})
        Else


            ' Suspends repainting until every row in the batch has been added.
            Me.tvResults.BeginUpdate()
            Dim strHolder() As String

            For Each lsr As LogViewerDll.Entry_SearchResult In listResults

                ' Cell order is User, Computer, Logon Time (reformatted as HH:mm:ss), Accessed,
                ' Found Item. With the node text as the Date column, this matches the six column
                ' headers set in Load and the indices read on double-click and export. CDate
                ' throws if LogonTime cannot be parsed as a date.
                strHolder = New String() {lsr.User, lsr.PCName, CDate(lsr.LogonTime).ToString("HH:mm:ss"), _
                    lsr.EntryTime, lsr.Caption}


                Dim parent As New Node
                ' The node text shows as the first column, which is why the double-click handler
                ' reads the date from Cells(0).
                parent.Text = lsr.Date

                For Each strL As String In strHolder
                    parent.Cells.Add(New Cell(strL))
                Next

                Me.tvResults.Nodes.Add(parent)
                parent = Nothing
            Next

            Me.tvResults.EndUpdate()

            ' Runs after every appended batch, on the UI thread.
            FrmLogViewerMain.HideWaitForm()
        End If
    End Sub


    Private Sub chkOneDate_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
        Handles chkOneDate.CheckedChanged
        LogFunctionCall("chkOneDate_CheckedChanged")

        ' The search handler reads the single-date list or the from/to pair depending on this same
        ' checkbox.
        If Me.chkOneDate.Checked = True Then
            Me.ComboBox_dates.Enabled = True
            Me.ComboBox_dateFrom.Enabled = False
            Me.ComboBox_dateTo.Enabled = False
        Else
            Me.ComboBox_dates.Enabled = False
            Me.ComboBox_dateFrom.Enabled = True
            Me.ComboBox_dateTo.Enabled = True
        End If
    End Sub

    Private Sub frmLogViewerSearchForm_FontChanged(ByVal sender As Object, ByVal e As EventArgs) _
        Handles Me.FontChanged
        LogFunctionCall("frmLogViewerSearchForm_FontChanged")

    End Sub

    Private Sub frmLogViewerSearchForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) _
    Handles Me.FormClosed
        LogFunctionCall("frmLogViewerSearchForm_FormClosed")

        ' Any error raised while disposing the form is ignored.
        On Error Resume Next
        Me.Dispose()
    End Sub

    Private Sub frmLogViewerSearchForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load
        LogFunctionCall("frmLogViewerSearchForm_Load")

        ' Entries are relabelled by index below. Their order must stay in step with the
        ' index-to-SearchOption mapping in the search handler.
        Me.ComboBox_searchIn.SelectedIndex = 0
        'set language
        Me.Text = "Taltetra - " & myLanguageResources.GetPhrase("LogViewer Search")
        Me.lblDescription.Text = myLanguageResources.GetPhrase("Search the logs here.  " & _
                                "Results are returned for your search criteria.  Double click a result to go to the log.")
        Me.LabelX1.Text = myLanguageResources.GetPhrase("Search Criteria")
        Me.lblInResource.Text = myLanguageResources.GetPhrase("In")
        Me.lblTimeFrom.Text = myLanguageResources.GetPhrase("between")
        Me.LabelX2.Text = myLanguageResources.GetPhrase("and")
        Me.Label7.Text = myLanguageResources.GetPhrase("(leave 00:00 for all day)")
        Me.lblOn.Text = myLanguageResources.GetPhrase("on")
        Me.chkOneDate.Text = myLanguageResources.GetPhrase("the following date")

        Me.chkBetweenTheDates.Text = myLanguageResources.GetPhrase("between")
        Me.lblOr.Text = myLanguageResources.GetPhrase("or")

        Me.Label3.Text = myLanguageResources.GetPhrase("and")
        Me.LabelX3.Text = myLanguageResources.GetPhrase("using")
        Me.chkContains.Text = myLanguageResources.GetPhrase("Partial Matching")
        Me.chkExact.Text = myLanguageResources.GetPhrase("Exact Matching")
        Me.btnExport.Text = myLanguageResources.GetPhrase("Export")
        Me.Button_search.Text = myLanguageResources.GetPhrase("Search")
        Me.lblSearchResults.Text = myLanguageResources.GetPhrase("Search Results")
        Me.lblSearchFor.Text = myLanguageResources.GetPhrase("Search for")

        Me.ComboBox_searchIn.Items(0).text = myLanguageResources.GetPhrase("Window Captions")
        Me.ComboBox_searchIn.Items(1).text = myLanguageResources.GetPhrase("Applications Used")
        Me.ComboBox_searchIn.Items(2).text = myLanguageResources.GetPhrase("Websites Visited")
        Me.ComboBox_searchIn.Items(3).text = myLanguageResources.GetPhrase("Deleted Files")
        Me.ComboBox_searchIn.Items(4).text = myLanguageResources.GetPhrase("Printed Documents")
        Me.ComboBox_searchIn.Items(5).text = myLanguageResources.GetPhrase("Users (computers they have used)")
        Me.ComboBox_searchIn.Items(6).text = myLanguageResources.GetPhrase("Computers (which users have logged on)")

        Me.tvResults.Columns(0).Text = myLanguageResources.GetPhrase("Date")
        Me.tvResults.Columns(1).Text = myLanguageResources.GetPhrase("User")
        Me.tvResults.Columns(2).Text = myLanguageResources.GetPhrase("Computer")
        Me.tvResults.Columns(3).Text = myLanguageResources.GetPhrase("Logon Time")
        Me.tvResults.Columns(4).Text = myLanguageResources.GetPhrase("Accessed")
        Me.tvResults.Columns(5).Text = myLanguageResources.GetPhrase("Found Item")
    End Sub

    Private Sub frmLogViewerSearchForm_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        LogFunctionCall("frmLogViewerSearchForm_Shown")
        Me.txtSearchFor.Focus()
    End Sub

    Private Sub tvResults_NodeDoubleClick(ByVal sender As Object,
        ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvResults.NodeDoubleClick
        LogFunctionCall("tvResults_NodeDoubleClick")

        Dim strDate As String = ""
        Dim strUser As String = ""
        Dim strPC As String = ""
        Dim strTime As String = ""
        Dim strEntryTime As String = ""
        Dim strCaption As String = ""


        Dim node As DevComponents.AdvTree.Node
        node = e.Node

        ' Indices follow the layout built in AppendSearchResultsToUI. strTime therefore holds the
        ' HH:mm:ss text, not the original LogonTime value.
        strDate = node.Cells(0).Text
        strUser = node.Cells(1).Text
        strPC = node.Cells(2).Text
        strTime = node.Cells(3).Text
        strEntryTime = node.Cells(4).Text
        strCaption = node.Cells(5).Text


        FrmLogViewerMain.ShowResultItem(_CurrentSearchType, strDate, strUser, strPC, strTime, strEntryTime, strCaption)
    End Sub


    Private Sub txtStartTime_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStartTime.LostFocus
        LogFunctionCall("txtStartTime_LostFocus")


        ' Keeps the box parseable, matching the fallback the search uses.
        If IsDate(Me.txtStartTime.Text) = False Then
            Me.txtStartTime.Text = "00:00"
        End If

    End Sub

    Private Sub txtEndTime_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEndTime.LostFocus
        LogFunctionCall("txtEndTime_LostFocus")

        If IsDate(Me.txtEndTime.Text) = False Then
            Me.txtEndTime.Text = "00:00"
        End If

    End Sub

    Private Sub txtStartTime_ButtonCustomClick1(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtStartTime.ButtonCustomClick
        LogFunctionCall("txtStartTime_ButtonCustomClick1")
        ' Resets to the default. For the end time, "00:00" means whole day.
        Me.txtStartTime.Text = "00:00"

    End Sub

    Private Sub txtEndTime_ButtonCustomClick1(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEndTime.ButtonCustomClick
        LogFunctionCall("txtEndTime_ButtonCustomClick1")
        Me.txtEndTime.Text = "00:00"

    End Sub

    Private Sub tvResults_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvResults.Click
        LogFunctionCall("tvResults_Click")

    End Sub

    Private Sub btnExport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExport.Click
        'export all our results to a CSV file 
        If Me.tvResults.Nodes.Count = 0 Then
            Exit Sub
        End If
        Dim sBuilder As New System.Text.StringBuilder
        Me.SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
        If Me.SaveFileDialog1.ShowDialog() <> DialogResult.OK Then Exit Sub
        Dim fname As String = Me.SaveFileDialog1.FileName
        If fname.Length > 0 Then
            'filename choosen
            sBuilder.AppendLine(myLanguageResources.GetPhrase("Date, User, Computer, Logon Time, Accessed, Found Item"))

            For Each nde As Node In Me.tvResults.Nodes
                ' Values holding a comma, quote or line break are quoted. nde.Text is the node's own Date
                ' cell.
                sBuilder.AppendLine(CsvField(nde.Text) & "," & CsvField(nde.Cells(1).Text) & "," & CsvField(nde.Cells(2).Text) & "," & _
                    CsvField(nde.Cells(3).Text) & "," & CsvField(nde.Cells(4).Text) & "," & CsvField(nde.Cells(5).Text))
            Next

            Try
                ' Overwrites any existing file. Any write failure is caught and its message is
                ' shown instead of the success box.
                System.IO.File.WriteAllText(fname, sBuilder.ToString)
                MessageBoxEx.Show(myLanguageResources.GetPhrase("Successfully Exported Results"), myLanguageResources.GetPhrase("Success"), MessageBoxButtons.OK, MessageBoxIcon.Information)

            Catch ex As Exception
                MessageBoxEx.Show(ex.Message, myLanguageResources.GetPhrase("Export"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try


        End If

    End Sub

    ''' <summary>
    ''' Returns the value unchanged unless it contains a comma, a double quote, CR or LF. Otherwise
    ''' it doubles the inner quotes and wraps the value in quotes. For example, `say "hi", bye`
    ''' becomes `"say ""hi"", bye"`. Nothing becomes an empty field.
    ''' </summary>
    Friend Shared Function CsvField(ByVal s As String) As String
        If s Is Nothing Then Return ""
        If s.IndexOfAny(New Char() {","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return s
        Return """" & s.Replace("""", """""") & """"
    End Function

    Private Sub ComboBox_searchIn_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_searchIn.SelectedIndexChanged

    End Sub
End Class
