' Builds summary reports from the collected activity logs. The user picks a report type, a date
' period, a daily time window and up to two name filters, and Button_report_Click turns these into
' arguments for ExecuteReport. AppendReportResultsToUI is the public way to deliver results; it
' moves the call onto the UI thread when needed, then DisplayReportResults sorts them by
' descending count, fills the tree and draws a pie chart of the top rows. The date list loaded in
' Load is shared state that GetReportDates reads for the all-dates period, so Load must run before
' a report is requested. Export writes the rows shown in the tree to a CSV file.
Imports LogViewerDll
Imports Graphing.V3.Pie
Imports Graphing.V3

Public Class FrmLogViewerReportForm
    ''' <summary>
    ''' Filled in Load from LogViewerClient.GetDates(True). GetReportDates reads only its first
    ''' item, as the end of the All Dates range, so the list must hold at least one entry when that
    ''' option is used.
    ''' </summary>
    Dim _strDates As List(Of String)

    ''' <summary>
    ''' Writes both out parameters as yyyy-MM-dd strings, chosen by the checked period button. For
    ''' today D, last 3 days gives D-2 to D, which is three calendar days counting today, and last
    ''' week gives D-6 to D. If no period button is checked, strEndDate becomes today and
    ''' strStartDate keeps whatever the caller passed in.
    ''' </summary>
    Private Sub GetReportDates(ByRef strStartDate As String, ByRef strEndDate As String)
        LogFunctionCall("GetReportDates")

        If (RadioButton_allDates.Checked) Then
            ' The fixed early start date lets every logged day qualify. The end date comes from
            ' the loaded date list rather than from the clock.
            strStartDate = "1970-01-01"
            strEndDate = _strDates.Item(0)
        Else
            ' Today is the default end date for every relative period. Particular Date then
            ' overrides both ends with the same day, so the range is that single day.
            strEndDate = Now.ToString("yyyy-MM-dd")
            If (RadioButton_ParticularDate.Checked) Then
                strStartDate = dtExactDate.Value.ToString("yyyy-MM-dd")
                strEndDate = dtExactDate.Value.ToString("yyyy-MM-dd")
            ElseIf (RadioButton_last3days.Checked) Then
                strStartDate = Now.AddDays(-2).ToString("yyyy-MM-dd")
            ElseIf (RadioButton_lastWeek.Checked) Then
                strStartDate = Now.AddDays(-6).ToString("yyyy-MM-dd")
            ElseIf (RadioButton_lastMonth.Checked) Then
                ' AddMonths keeps the day number where it can and clamps it otherwise. For
                ' example, going back from a 31st into a 30-day month lands on the 30th.
                strStartDate = Now.AddMonths(-1).ToString("yyyy-MM-dd")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects and normalises every input, then calls ExecuteReport with the search option that
    ''' matches the selected report. The tree and chart are cleared first, so old results are not
    ''' shown while the new report is prepared.
    ''' </summary>
    Private Sub Button_report_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button_report.Click
        LogFunctionCall("Button_report_Click")

        Dim strStartDate As String = ""
        Dim strEndDate As String = ""
        Dim strStartTime As String = ""
        Dim strEndTime As String = ""
        Dim strTerm1 As String = ""
        Dim strTerm2 As String = ""
        Dim blnLikeLeft As Boolean = True
        Dim blnLikeRight As Boolean = True

        tvResults.Nodes.Clear()
        ' The chart is hidden until DisplayReportResults renders a new image for this run.
        panelChart.BackgroundImage = Nothing
        panelChart.Visible = False
        GetReportDates(strStartDate, strEndDate)

        ' IsDate accepts plain times such as "08:30". Invalid text is reset in the box itself as
        ' well as in the variable, so the form shows the window that is actually searched.
        If IsDate(txtStartTime.Text) = True Then
            strStartTime = txtStartTime.Text
        Else
            txtStartTime.Text = "00:00"
            strStartTime = "00:00"
        End If

        If IsDate(txtEndTime.Text) Then
            strEndTime = txtEndTime.Text
        Else
            txtEndTime.Text = "00:00"
            strEndTime = "00:00"
        End If

        ' An end time of 00:00 means "all day", so it becomes 23:59. With both boxes at 00:00, the
        ' window runs from 00:00 to 23:59 of each day.
        If (strEndTime = "00:00") Then
            strEndTime = "23:59"
        End If

        strTerm1 = txtTerm1.Text
        strTerm2 = txtTerm2.Text

        ' This check comes after the time boxes are corrected, so they are normalised even when no
        ' report is chosen.
        If (Me.ComboBox_report1.SelectedIndex = 0) Then
            'Ignore because no report has been selected.
            Exit Sub
        End If

        Dim strTemp As String()

        ' A term containing * keeps only its first non-empty piece between asterisks and clears
        ' the left flag. For example, "*abc*def" splits to {"abc","def"} and the term becomes
        ' "abc"; "foo*" becomes "foo"; "*" alone leaves no pieces, so the term becomes empty.
        If (strTerm1 <> "") Then
            If (strTerm1.Contains("*") = True) Then
                strTemp = strTerm1.Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
                If (strTemp.Length > 0) Then
                    strTerm1 = strTemp(0)
                Else
                    strTerm1 = ""
                End If
                blnLikeLeft = False
            End If
        End If

        ' The second term follows the same wildcard rule as the first, but it clears blnLikeRight
        ' instead.
        If (strTerm2 <> "") Then
            If (strTerm2.Contains("*") = True) Then
                strTemp = strTerm2.Split(New String() {"*"}, StringSplitOptions.RemoveEmptyEntries)
                If (strTemp.Length > 0) Then
                    strTerm2 = strTemp(0)
                Else
                    strTerm2 = ""
                End If
                blnLikeRight = False
            End If
        End If

        tvResults.Nodes.Clear()

        ' Each case relabels the two tree columns before running its report, so the headers fit
        ' that report. The case numbers must stay in step with the combo items set in Load and
        ' with UpdateSearchTerms.
        Select Case Me.ComboBox_report1.SelectedIndex
            Case 0
                'Ignore because no report has been selected.
            Case 1
                'Most Visited Websites
                tvResults.Columns.Item(0).Text = myLanguageResources.GetPhrase("Visited", Nothing)
                tvResults.Columns.Item(1).Text = myLanguageResources.GetPhrase("Website", Nothing)
                ExecuteReport(Enums.SearchOption.sWebsites, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, blnLikeLeft, blnLikeRight)
            Case 2
                'Most Used Software
                tvResults.Columns.Item(0).Text = myLanguageResources.GetPhrase("Opened", Nothing)
                tvResults.Columns.Item(1).Text = myLanguageResources.GetPhrase("Application", Nothing)
                ExecuteReport(Enums.SearchOption.sProcess, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, blnLikeLeft, blnLikeRight)
            Case 3
                'Most Used PCs
                tvResults.Columns.Item(0).Text = myLanguageResources.GetPhrase("Logons", Nothing)
                tvResults.Columns.Item(1).Text = myLanguageResources.GetPhrase("Computer", Nothing)
                ' The second term is passed as empty here because UpdateSearchTerms hides txtTerm2
                ' for this report, so any text left in it from another report is ignored.
                ExecuteReport(Enums.SearchOption.sComputerNames, strTerm1, "", strStartDate, strEndDate, strStartTime, strEndTime, blnLikeLeft, blnLikeRight)
            Case 4
                'Most Frequent User Logons
                tvResults.Columns.Item(0).Text = myLanguageResources.GetPhrase("Logons", Nothing)
                tvResults.Columns.Item(1).Text = myLanguageResources.GetPhrase("User", Nothing)
                ' This report filters by PC, and UpdateSearchTerms relabels the first box as "PC
                ' name" for it. So txtTerm1 and its flag go in the second slot, where the other reports pass
                ' the PC name from txtTerm2.
                ExecuteReport(Enums.SearchOption.sUsernames, "", strTerm1, strStartDate, strEndDate, strStartTime, strEndTime, blnLikeRight, blnLikeLeft)
            Case 5
                'Longest Time Used
                tvResults.Columns.Item(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
                tvResults.Columns.Item(1).Text = myLanguageResources.GetPhrase("Window", Nothing)
                ExecuteReport(Enums.SearchOption.sWindowCaptions_TotalDuration, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, blnLikeLeft, blnLikeRight)
            Case 6
                'Most common Window Caption
                tvResults.Columns.Item(0).Text = myLanguageResources.GetPhrase("Count", Nothing)
                tvResults.Columns.Item(1).Text = myLanguageResources.GetPhrase("Window Caption", Nothing)
                ExecuteReport(Enums.SearchOption.sWindowCaptions, strTerm1, strTerm2, strStartDate, strEndDate, strStartTime, strEndTime, blnLikeLeft, blnLikeRight)
        End Select

        ' The column headers become visible only after a case has set their text.
        tvResults.ColumnsVisible = True
    End Sub

    ''' <summary>
    ''' The delegate has the same signature as AppendReportResultsToUI, so BeginInvoke can queue
    ''' that same method again on the UI thread.
    ''' </summary>
    Private Delegate Sub AppendReportResultsToUIDelegate(ByVal listReportResults As List(Of LogViewerDll.ReportResult))
    ''' <summary>
    ''' May be called from a thread other than the UI thread. In that case, BeginInvoke posts the
    ''' same call through InvokeLabel and returns at once. The second pass, now on the UI thread,
    ''' displays the results and only then hides the main form's wait form.
    ''' </summary>
    Public Sub AppendReportResultsToUI(ByVal listReportResults As List(Of LogViewerDll.ReportResult))
        LogFunctionCall("AppendReportResultsToUI")

        If (InvokeLabel.InvokeRequired = True) Then
            InvokeLabel.BeginInvoke(New AppendReportResultsToUIDelegate(AddressOf AppendReportResultsToUI), listReportResults)
        Else
            DisplayReportResults(listReportResults)
            FrmLogViewerMain.HideWaitForm()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tree inside one BeginUpdate/EndUpdate batch. Each row holds the count in its
    ''' text and the caption in an added cell. The first nine rows also get a pie slice and the same
    ''' text colour, so the list works as the chart's legend.
    ''' </summary>
    Private Sub DisplayReportResults(ByVal listReportResults As List(Of LogViewerDll.ReportResult))
        LogFunctionCall("DisplayReportResults")

        Dim tnModel As New DevComponents.AdvTree.Node
        ' The chart image is 135 pixels square and the pie is 20 pixels smaller, which leaves a
        ' margin around it.
        Dim width As Integer = 135
        Dim width2 As Integer = width - 20
        Dim pieChart As New Graphing.V3.Pie.PieChart
        Dim Render As New Graphing.V3.Render
        Dim i As Integer = 0
        Dim sliceColor As Color
        Dim elementStyle As DevComponents.DotNetBar.ElementStyle


        With pieChart
            .KeyTitle = ""
            .KeyTitleFontStyle = FontStyle.Bold
            .ImageSize = New Size(width, width)
            .AutoSize = False
            .Diameter = width2
            .GraphBorder = True
            .Thickness = 4
            .Color = Color.White
        End With

        tvResults.BeginUpdate()
        tvResults.Nodes.Clear()

        ' An empty list yields one placeholder node. The pie then has no slices, but it is still
        ' rendered and the panel is shown.
        If (listReportResults.Count = 0) Then
            tnModel.Text = myLanguageResources.GetPhrase("No Results Found", Nothing)
            tvResults.Nodes.Add(tnModel)
        Else
            ' Sorts the caller's list in place using SortReportResults, so the caller sees the new
            ' order too.
            listReportResults.Sort(AddressOf SortReportResults)

            For Each result As LogViewerDll.ReportResult In listReportResults
                i = i + 1
                tnModel = New DevComponents.AdvTree.Node()
                tnModel.Text = result.Count.ToString
                tnModel.Cells.Add(New DevComponents.AdvTree.Cell(result.Caption))

                ' i starts at 1 for the first row, so i < 10 limits colouring to rows 1 through 9.
                ' With 15 results, nine slices are drawn and rows 10 to 15 appear uncoloured with
                ' no slice.
                If (i < 10) Then
                    With pieChart
                        Select Case i
                            Case 1
                                sliceColor = Color.Red
                            Case 2
                                sliceColor = Color.Green
                            Case 3
                                sliceColor = Color.YellowGreen
                            Case 4
                                sliceColor = Color.Blue
                            Case 5
                                sliceColor = Color.Orange
                            Case 6
                                sliceColor = Color.Violet
                            Case 7
                                sliceColor = Color.Gray
                            Case 8
                                sliceColor = Color.Indigo
                            Case 9
                                sliceColor = Color.Pink
                            Case 10
                                sliceColor = Color.LimeGreen
                        End Select
                        ' Each slice is sized by the row's count and has no label; the coloured
                        ' tree text serves as its key.
                        .PieSliceCollection.Add(New Graphing.V3.Pie.PieSlice(result.Count, sliceColor, ""))

                        elementStyle = New DevComponents.DotNetBar.ElementStyle()
                        elementStyle.TextColor = sliceColor
                        tnModel.Style = elementStyle
                    End With
                End If

                tvResults.Nodes.Add(tnModel)
            Next
        End If


        tvResults.EndUpdate(True)

        panelChart.BackgroundImageLayout = ImageLayout.Center
        ' DrawChart renders the configured pie to an image, which is centred in the panel.
        panelChart.BackgroundImage = Render.DrawChart(pieChart)
        panelChart.Visible = True

    End Sub

    ''' <summary>
    ''' Orders rows by descending Count, with Nothing placed before any real result. For example,
    ''' counts 3, 7, 5 sort to 7, 5, 3. Equal counts return 0, and List.Sort is not stable, so tied
    ''' rows may come out in any order.
    ''' </summary>
    Private Function SortReportResults(ByVal x As LogViewerDll.ReportResult, ByVal y As LogViewerDll.ReportResult) As Integer
        LogFunctionCall("SortReportResults")
        '  Sort results in descending count order
        If (x Is Nothing) Then
            If (y Is Nothing) Then
                Return 0
            Else
                Return -1
            End If
        Else
            If (y Is Nothing) Then
                Return 1
            Else
                If (x.Count = y.Count) Then
                    Return 0
                ElseIf (x.Count > y.Count) Then
                    Return -1
                Else
                    Return 1
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs whenever the report type changes, including when Load sets the index, so the filter
    ''' labels always fit the current report.
    ''' </summary>
    Private Sub ComboBox_report1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox_report1.SelectedIndexChanged
        LogFunctionCall("ComboBox_report1_SelectedIndexChanged")

        Dim combo As DevComponents.DotNetBar.Controls.ComboBoxEx = CType(sender, DevComponents.DotNetBar.Controls.ComboBoxEx)
        UpdateSearchTerms(combo.Text, Me.label_report1_1, Me.label_report1_2, Me.txtTerm2)
    End Sub

    ''' <summary>
    ''' Index 0 leaves the labels as they are. The Most Used PCs and Most Frequent User Logons
    ''' reports hide the second filter box, and the logons report renames the first box to PC name,
    ''' which is why Button_report_Click passes txtTerm1 in the second slot for it.
    ''' </summary>
    Private Sub UpdateSearchTerms(ByVal strSelectedText As String, ByVal label1 As DevComponents.DotNetBar.LabelX, ByVal label2 As DevComponents.DotNetBar.LabelX, ByVal textbox As TextBox)
        LogFunctionCall("UpdateSearchTerms")

        If (Me.ComboBox_report1.SelectedIndex = 0) Then
            'Do not change what has been displayed because no report is selected.
        ElseIf (Me.ComboBox_report1.SelectedIndex = 1) Then 'most visited websites
            label1.Text = myLanguageResources.GetPhrase("User name", Nothing)
            label2.Text = myLanguageResources.GetPhrase("PC name", Nothing)
            label2.Visible = True
            textbox.Visible = True

        ElseIf (Me.ComboBox_report1.SelectedIndex = 2) Then 'most used software
            label1.Text = myLanguageResources.GetPhrase("User name", Nothing)
            label2.Text = myLanguageResources.GetPhrase("PC name", Nothing)
            label2.Visible = True
            textbox.Visible = True
        ElseIf (Me.ComboBox_report1.SelectedIndex = 3) Then 'most Used PCs
            label1.Text = myLanguageResources.GetPhrase("User name", Nothing)
            label2.Visible = False
            textbox.Visible = False
        ElseIf (Me.ComboBox_report1.SelectedIndex = 4) Then 'most frequent user logons
            label1.Text = myLanguageResources.GetPhrase("PC name", Nothing)
            label2.Visible = False
            textbox.Visible = False
        ElseIf (Me.ComboBox_report1.SelectedIndex = 5) Then 'longest time used
            label1.Text = myLanguageResources.GetPhrase("User name", Nothing)
            label2.Text = myLanguageResources.GetPhrase("PC name", Nothing)
            label2.Visible = True
            textbox.Visible = True
        ElseIf (Me.ComboBox_report1.SelectedIndex = 6) Then 'most common window caption
            label1.Text = myLanguageResources.GetPhrase("User name", Nothing)
            label2.Text = myLanguageResources.GetPhrase("PC name", Nothing)
            label2.Visible = True
            textbox.Visible = True
        ElseIf (Me.ComboBox_report1.SelectedIndex = 7) Then
            label1.Text = myLanguageResources.GetPhrase("User name", Nothing)
            label2.Text = myLanguageResources.GetPhrase("PC name", Nothing)
            label2.Visible = True
            textbox.Visible = True
        End If
    End Sub

    Private Sub FrmLogViewerReportForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        LogFunctionCall("FrmLogViewerReportForm_FormClosed")

        ' Any error raised by Dispose while closing is ignored, so closing the form does not fail.
        On Error Resume Next
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Localises all captions, loads the date list, then selects the first real report. That
    ''' selection raises SelectedIndexChanged and sets the filter labels. Finally, the exact-date
    ''' picker starts on today.
    ''' </summary>
    Private Sub FrmLogViewerReportForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        LogFunctionCall("FrmLogViewerReportForm_Load")

        Me.Text = "Taltetra - " + myLanguageResources.GetPhrase("LogViewer Generate Report", Nothing)
        Me.lblDescription.Text = myLanguageResources.GetPhrase("Generate a log report.", Nothing)
        Me.lblTypeOfReport.Text = myLanguageResources.GetPhrase("Type of Report", Nothing)
        Me.label_report1_1.Text = myLanguageResources.GetPhrase("User name", Nothing)
        Me.label_report1_2.Text = myLanguageResources.GetPhrase("PC Name", Nothing)
        Me.Label3.Text = myLanguageResources.GetPhrase("(leave blank to search all computer and/or user logs)", Nothing)
        Me.Label1.Text = myLanguageResources.GetPhrase("Report Period", Nothing)
        Me.RadioButton_ParticularDate.Text = myLanguageResources.GetPhrase("Particular Date", Nothing)
        Me.RadioButton_last3days.Text = myLanguageResources.GetPhrase("last 3 days", Nothing)
        Me.RadioButton_lastWeek.Text = myLanguageResources.GetPhrase("last week", Nothing)
        Me.RadioButton_lastMonth.Text = myLanguageResources.GetPhrase("last Month", Nothing)
        Me.RadioButton_allDates.Text = myLanguageResources.GetPhrase("All Dates", Nothing)
        Me.Label5.Text = myLanguageResources.GetPhrase("Between the following times", Nothing)
        Me.LabelX2.Text = myLanguageResources.GetPhrase("and", Nothing)
        Me.LabelX1.Text = myLanguageResources.GetPhrase("(leave 00:00 for all day)", Nothing)
        Me.btnExport.Text = myLanguageResources.GetPhrase("Export", Nothing)
        Me.Button_report.Text = myLanguageResources.GetPhrase("Report", Nothing)

        ' Replacing combo items by index throws if the designer supplied fewer items. Any
        ' exception is swallowed, so the remaining load steps still run. Item 6 is updated through
        ' its late-bound text member rather than replaced.
        Try
            Me.ComboBox_report1.Items.Item(0) = myLanguageResources.GetPhrase("No Report", Nothing)
            Me.ComboBox_report1.Items.Item(1) = myLanguageResources.GetPhrase("Most Visited Websites", Nothing)
            Me.ComboBox_report1.Items.Item(2) = myLanguageResources.GetPhrase("Most Used Software", Nothing)
            Me.ComboBox_report1.Items.Item(3) = myLanguageResources.GetPhrase("Most Used PCs", Nothing)
            Me.ComboBox_report1.Items.Item(4) = myLanguageResources.GetPhrase("Most Frequent User Logons", Nothing)
            Me.ComboBox_report1.Items.Item(5) = myLanguageResources.GetPhrase("Longest Time Used (Window caption)", Nothing)
            Me.ComboBox_report1.Items.Item(6).text = myLanguageResources.GetPhrase("Most Common Window Caption", Nothing)
        Catch ex As Exception

        End Try

        ' Has to be loaded before any report runs with All Dates, because GetReportDates reads its
        ' first entry.
        Me._strDates = LogViewerClient.GetDates(True)
        ' Setting the index here raises ComboBox_report1_SelectedIndexChanged, so
        ' UpdateSearchTerms runs before the form is first shown.
        Me.ComboBox_report1.SelectedIndex = 1

        Me.dtExactDate.Value = Now

    End Sub

    Private Sub ComboBox_timeFromHr_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        LogFunctionCall("ComboBox_timeFromHr_SelectedIndexChanged")

    End Sub

    Private Sub txtStartTime_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStartTime.LostFocus
        LogFunctionCall("txtStartTime_LostFocus")

        ' Unparseable text falls back to 00:00, which Button_report_Click treats as the start of
        ' the day.
        If (IsDate(Me.txtStartTime.Text) = False) Then
            Me.txtStartTime.Text = "00:00"
        End If
    End Sub

    Private Sub txtEndTime_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEndTime.LostFocus
        LogFunctionCall("txtEndTime_LostFocus")

        ' 00:00 in the end box is later read as the whole day and widened to 23:59.
        If (IsDate(Me.txtEndTime.Text) = False) Then
            Me.txtEndTime.Text = "00:00"
        End If
    End Sub

    Private Sub txtStartTime_ButtonCustomClick1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtStartTime.ButtonCustomClick
        LogFunctionCall("txtStartTime_ButtonCustomClick1")

        ' The custom button resets the box to the 00:00 all-day default.
        Me.txtStartTime.Text = "00:00"
    End Sub

    Private Sub txtEndTime_ButtonCustomClick1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEndTime.ButtonCustomClick
        LogFunctionCall("txtEndTime_ButtonCustomClick1")

        Me.txtEndTime.Text = "00:00"
    End Sub

    Private Sub FrmLogViewerReportForm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        LogFunctionCall("FrmLogViewerReportForm_Resize")

        ' The second column takes the tree width minus the first column minus a 40-pixel
        ' allowance, with a floor of 100. For example, a tree 500 wide with a 120 first column
        ' gives 340; a tree 200 wide gives 40, which is raised to 100.
        Dim width As Integer = (Me.tvResults.Width - Me.tvResults.Columns.Item(0).Width.Absolute - 40)
        If (width < 100) Then
            width = 100
        End If

        Me.tvResults.Columns.Item(1).Width.Absolute = width
    End Sub
    ''' <summary>
    ''' Does nothing when the tree is empty. Otherwise it writes a header line and then one line per
    ''' node, built from the node text and its second cell.
    ''' </summary>
    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        'Export to CSV

        If (tvResults.Nodes.Count = 0) Then
            Exit Sub
        End If

        Dim sb As New System.Text.StringBuilder
        Dim strFilePath As String

        SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
        ' Cancelling the dialog leaves an empty path, which skips the write entirely.
        If (SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            strFilePath = SaveFileDialog1.FileName
        Else
            strFilePath = ""
        End If

        If (strFilePath.Length > 0) Then
            sb.AppendLine(myLanguageResources.GetPhrase("Count", Nothing) & "," & myLanguageResources.GetPhrase("Resource", Nothing))
            For Each item As DevComponents.AdvTree.Node In tvResults.Nodes
                ' Both values pass through frmLogViewerSearchForm.CsvField before being joined
                ' with a comma.
                sb.AppendLine(frmLogViewerSearchForm.CsvField(item.Text) & "," & frmLogViewerSearchForm.CsvField(item.Cells.Item(1).Text))
            Next
            ' The success message shows only when WriteAllText returns; a failed write shows its error.
            Try
                ' WriteAllText creates the file or overwrites an existing one with the whole
                ' report in one call.
                IO.File.WriteAllText(strFilePath, sb.ToString)
                DevComponents.DotNetBar.MessageBoxEx.Show(myLanguageResources.GetPhrase("Successfully Exported Results", Nothing), myLanguageResources.GetPhrase("Success", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Catch ex As Exception
                DevComponents.DotNetBar.MessageBoxEx.Show(ex.Message, myLanguageResources.GetPhrase("Export", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub RadioButton_ParticularDate_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton_ParticularDate.CheckedChanged
        ' The picker is usable only while Particular Date is chosen, which is the only case in
        ' which GetReportDates reads it.
        dtExactDate.Enabled = RadioButton_ParticularDate.Checked
    End Sub

    Private Sub panelChart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Private Sub PanelEx1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PanelEx1.Click


    End Sub
End Class
