' Drives printing, column sizing and startup for the main log viewer form. btnPrint_Click picks a
' print by the depth of the node selected in tvDates: a root node prints the day's violations, and
' a fourth-level node prints one logon session once PrintUserLogs has copied the section choices
' from the options dialog into the _bPrint fields. The session report is drawn by
' PrintDocument_entries_PrintPage, which rebuilds the whole report on every page call; PrintText
' draws only lines whose report position has reached _iCurrentPrintYPos, and NeedNewPage raises
' that threshold when a page fills. _iCurrentPageNum and _iCurrentPrintYPos are shared across page
' calls and are reset before each Print. The load handler reads the language and log folder from
' the command line and translates the form's labels and column headers.
Imports System.Drawing.Printing

Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Sizes the one stretchable column of each log tree to take the width the other columns leave,
    ''' less a margin of 35 (50 for the violations tree). Example: a websites tree 600 wide whose
    ''' first column is 120 gets 600 - 120 - 35 = 445 for column 1.
    ''' </summary>
    Private Sub tmrResizeTreeviews_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrResizeTreeviews.Tick
        LogFunctionCall("tmrResizeTreeviews_Tick")
        Try
            Dim iTotal As Integer
            ' In tvWindows, column 1 takes what columns 0 and 2 leave; no floor of 50 is applied
            ' to this tree, so the result is whatever the subtraction gives.
            iTotal = tvWindows.Columns(0).Width.Absolute + tvWindows.Columns(2).Width.Absolute
            tvWindows.Columns(1).Width.Absolute = tvWindows.Width - iTotal - 35
            iTotal = tvApplications.Columns(0).Width.Absolute + tvApplications.Columns(2).Width.Absolute
            tvApplications.Columns(1).Width.Absolute = tvApplications.Width - iTotal - 35
            ' The floor keeps the column visible when the tree is narrower than its fixed columns
            ' plus the margin: a tree 200 wide with fixed columns of 100 and 80 gives 200 - 180 -
            ' 35 = -15, which is raised to 50.
            If tvApplications.Columns(1).Width.Absolute < 50 Then
                tvApplications.Columns(1).Width.Absolute = 50
            End If
            iTotal = tvWebsites.Columns(0).Width.Absolute
            tvWebsites.Columns(1).Width.Absolute = tvWebsites.Width - iTotal - 35
            If tvWebsites.Columns(1).Width.Absolute < 50 Then
                tvWebsites.Columns(1).Width.Absolute = 50
            End If
            ' In tvPrintouts, column 2 stretches and columns 0, 1, 3 and 4 are summed as the fixed
            ' width.
            iTotal = tvPrintouts.Columns(0).Width.Absolute + tvPrintouts.Columns(1).Width.Absolute _
                    + tvPrintouts.Columns(3).Width.Absolute + tvPrintouts.Columns(4).Width.Absolute
            tvPrintouts.Columns(2).Width.Absolute = tvPrintouts.Width - iTotal - 35
            If tvPrintouts.Columns(2).Width.Absolute < 50 Then
                tvPrintouts.Columns(2).Width.Absolute = 50
            End If
            iTotal = tvDeletedFiles.Columns(0).Width.Absolute
            tvDeletedFiles.Columns(1).Width.Absolute = tvDeletedFiles.Width - iTotal - 35
            If tvDeletedFiles.Columns(1).Width.Absolute < 50 Then
                tvDeletedFiles.Columns(1).Width.Absolute = 50
            End If
            ' In tvViolations, column 5 stretches; columns 0 to 4 and 6 to 8 are summed as fixed,
            ' and the margin here is 50 instead of 35.
            iTotal = tvViolations.Columns(0).Width.Absolute + tvViolations.Columns(1).Width.Absolute _
                    + tvViolations.Columns(2).Width.Absolute + tvViolations.Columns(3).Width.Absolute + tvViolations.Columns(4).Width.Absolute _
                    + tvViolations.Columns(6).Width.Absolute + tvViolations.Columns(7).Width.Absolute _
                    + tvViolations.Columns(8).Width.Absolute
            tvViolations.Columns(5).Width.Absolute = tvViolations.Width() - iTotal - 50
            If tvViolations.Columns(5).Width.Absolute < 50 Then
                ' AutoSize runs before the width is forced, so the column always ends at 50 in
                ' this branch, whatever AutoSize picked.
                tvViolations.Columns(5).AutoSize()
                tvViolations.Columns(5).Width.Absolute = 50
            End If
            ' RecalcLayout follows the width changes so each tree lays out again with the new
            ' column sizes.
            tvViolations.RecalcLayout()

            tvDeletedFiles.RecalcLayout()
            tvPrintouts.RecalcLayout()
            tvWindows.RecalcLayout()
            tvWebsites.RecalcLayout()
            tvApplications.RecalcLayout()
        Catch ex As Exception
        End Try
        ' Stop sits outside the Try, so each Start of the timer gives one resize even when a
        ' column access throws inside it.
        tmrResizeTreeviews.Stop()
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        LogFunctionCall("btnSearch_Click")
        Try
            ' Show(Me) opens the search form modeless and owned by this form; any failure to open
            ' it is dropped by the empty Catch.
            frmLogViewerSearchForm.Show(Me)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub tvViolations_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvViolations.Click
        ' Only records the call through LogFunctionCall; a click does nothing else here.
        LogFunctionCall("tvViolations_Click")
    End Sub

    Private Sub tvViolations_ColumnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvViolations.ColumnHeaderMouseDown
        ' Sorts by the first column whose header is currently pressed; Exit For stops the loop
        ' there, so one mouse-down sorts at most one column.
        For Each col As DevComponents.AdvTree.ColumnHeader In tvViolations.Columns
            If col.IsMouseDown Then
                col.Sort()
                Exit For
            End If
        Next
    End Sub

    Private Sub tvViolations_NodeClick(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvViolations.NodeClick
        ' Only records the node click; selecting a violation triggers nothing else in this
        ' handler.
        LogFunctionCall("tvViolations_NodeClick")
    End Sub

    Private Sub panelDaySummary_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles panelDaySummary.Paint
        ' Runs on every repaint of the panel, so each repaint adds one log call and draws nothing
        ' itself.
        LogFunctionCall("panelDaySummary_Paint")
    End Sub

    Private Sub btnReport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReport.Click
        LogFunctionCall("btnReport_Click")
        Try
            ' Opens the report form modeless and owned by this form; exceptions are dropped by the
            ' empty Catch.
            FrmLogViewerReportForm.Show(Me)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        LogFunctionCall("btnPrint_Click")
        Try
            ' Level 0 is a root (date) node and prints that day's violations; level 3 is the
            ' logon-time node whose FullPath the session report splits into four parts. Levels 1
            ' and 2 get the explanation box. With no node selected, reading Level throws and the
            ' empty Catch ends the click silently.
            If tvDates.SelectedNode.Level = 0 Then
                PrintTodaysViolations()
            ElseIf tvDates.SelectedNode.Level = 3 Then
                PrintUserLogs()
            Else
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("In order to print a users session log you need to select a logon time", Nothing) & vbCrLf & vbCrLf & myLanguageResources.GetPhrase("To choose a logon time you must expand a user, then the computer they were using and choose a logon time", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, True)
            End If
        Catch ex As Exception

        End Try
    End Sub

#Region "Printing"
    '''''''''''''''''''''''' Print entries '''''''''''''''''''''''' 
    Private Sub PrintTodaysViolations()
        ' An empty violations tree stops here with a warning, before any print dialog opens.
        If tvViolations.Nodes.Count = 0 Then
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("There are no violations to print for today", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            Try
                Dim pd As New PrintDialog
                ' Landscape is set on the document before the dialog gets it, so the dialog starts
                ' from landscape and the user can still change it.
                PrintDocument_violations.DefaultPageSettings.Landscape = True
                pd.Document = PrintDocument_violations
                If pd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' The skip threshold outlives a print job, so it has to be reset before every
                    ' Print, to 40, where the document starts; otherwise a second print would skip
                    ' every line.
                    _iCurrentPageNum = 1
                    _iCurrentPrintYPos = 40
                    ' Print raises the document's PrintPage event once per page until a page
                    ' leaves HasMorePages false; the success box shows after it returns, and an
                    ' exception from the print path shows its full text in the Catch below.
                    PrintDocument_violations.Print()
                    DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Print was successfully sent to the printer", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Error: " & ex.ToString, "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub PrintUserLogs()
        ' Only the five session trees are checked; a session with rows only in tvViolations is
        ' treated as empty and warned about.
        If tvApplications.Nodes.Count = 0 AndAlso tvDeletedFiles.Nodes.Count = 0 AndAlso tvPrintouts.Nodes.Count = 0 _
            AndAlso tvWebsites.Nodes.Count = 0 AndAlso tvWindows.Nodes.Count = 0 Then
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("There are no logs to print, please choose a users logon session before pressing print", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            ' The options dialog is modal; Cancel leaves before any flag or print state changes,
            ' so the _bPrint fields keep their previous values.
            If FrmLogViewerPrintOptions.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            Else
                ' The choices are copied into fields because the PrintPage handler runs later,
                ' once per page, and reads them from there.
                _bPrintApps = FrmLogViewerPrintOptions.WantApps
                _bPrintDeletedFiles = FrmLogViewerPrintOptions.WantDeletedFiles
                _bPrintPrintedDocs = FrmLogViewerPrintOptions.WantPrintedDocs
                _bPrintURLs = FrmLogViewerPrintOptions.WantURLs
                _bPrintWindowCaps = FrmLogViewerPrintOptions.WantWindowCaptions
                _bPrintViolations = FrmLogViewerPrintOptions.WantViolations
                ' Dispose follows the six reads, so every choice is already held in the fields
                ' when the form goes away.
                FrmLogViewerPrintOptions.Dispose()
            End If
            Try
                Dim pd As New PrintDialog
                PrintDocument_entries.DefaultPageSettings.Landscape = True
                pd.Document = PrintDocument_entries
                If pd.ShowDialog = Windows.Forms.DialogResult.OK Then
                    ' The page counter and skip threshold are reset here too; the page handler
                    ' compares every line with _iCurrentPrintYPos.
                    _iCurrentPageNum = 1
                    _iCurrentPrintYPos = 40
                    PrintDocument_entries.Print()
                    DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Print was successfully sent to the printer", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Catch ex As Exception
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Error: " & ex.ToString, "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Every call redraws the report from its top. iDocumentYPos is the line's position in the
    ''' whole report and grows for every line; iCurrentYPos is the position on this page and grows
    ''' only for lines PrintText actually draws. Lines whose report position is below
    ''' _iCurrentPrintYPos were printed on earlier pages and are skipped. When NeedNewPage finds the
    ''' page full, it raises that threshold and sets HasMorePages, and Exit Sub ends the page; the
    ''' handler is then called again for the next one.
    ''' </summary>
    Private Sub PrintDocument_entries_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument_entries.PrintPage
        LogFunctionCall("PrintDocument_entries_PrintPage")
        ' Both positions start at 40, the top margin that NeedNewPage also subtracts; on page 1
        ' the threshold is 40 as well, so drawing begins with the very first line.
        Dim iCurrentYPos As Integer = 40
        Dim iDocumentYPos As Integer = 40

        ' The header and summary lines have no NeedNewPage checks; on page 1 they are drawn, and
        ' on later pages they are skipped because their report positions lie below the raised
        ' threshold.
        iCurrentYPos += PrintText("*******************************************", 10, iDocumentYPos, 16, iCurrentYPos, e.Graphics)
        ' The second argument picks the font and the fourth is how far the next line drops, so the
        ' 14-point title is followed by a gap of 24.
        iCurrentYPos += PrintText("Taltetra Active Log Report", 14, iDocumentYPos, 24, iCurrentYPos, e.Graphics)
        iCurrentYPos += PrintText("*******************************************", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)

        'Break node path into bits
        Dim strTemp As String = tvDates.SelectedNode.FullPath
        Dim strArr() As String
        ' The path is split on ";" with empty parts dropped; indexes 0 to 3 need at least four
        ' parts, and a shorter path throws IndexOutOfRangeException inside this handler.
        strArr = strTemp.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        Dim strDate As String = strArr(0)
        ' Part 3 is printed on the second "Date of log" line, and part 0 on the first.
        Dim strDateOfPrintedLog As String = strArr(3)
        Dim strUsername As String = strArr(1)
        Dim strComputer As String = strArr(2)

        ' Date.Now is read on every page call, but this line is drawn only on page 1, where its
        ' report position has reached the threshold.
        iCurrentYPos += PrintText("Printed :        " & Date.Now.ToString, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        iCurrentYPos += PrintText("Date of log :    " & strDate, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        iCurrentYPos += PrintText("Username :       " & strUsername, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        iCurrentYPos += PrintText("Computer :       " & strComputer, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        iCurrentYPos += PrintText("Date of log :    " & strDateOfPrintedLog, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        iCurrentYPos += PrintText("*******************************************", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)

        'Print how many entries logged in summary
        If _bPrintWindowCaps Then iCurrentYPos += PrintText(tvWindows.Nodes.Count.ToString & " windows logged", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        If _bPrintDeletedFiles Then iCurrentYPos += PrintText(tvDeletedFiles.Nodes.Count.ToString & " deleted files logged", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        If _bPrintPrintedDocs Then iCurrentYPos += PrintText(tvPrintouts.Nodes.Count.ToString & " printed docs logged", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
        If _bPrintApps Then iCurrentYPos += PrintText(tvApplications.Nodes.Count.ToString & " applications logged", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
        If _bPrintViolations Then iCurrentYPos += PrintText(tvViolations.Nodes.Count.ToString & " violations logged", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)

        'Print tabs entries
        If _bPrintWindowCaps Then
            ' The windows heading lines go straight into the rows with no page check between them,
            ' unlike the sections below.
            iCurrentYPos += PrintText("    Windows Captions Log", 14, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            iCurrentYPos += PrintText("    [Time / Window Caption / Handle / Open|Closed / Time Open]", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
            For Each windowCaption As DevComponents.AdvTree.Node In tvWindows.Nodes
                Dim strEntry As String = ""
                ' Each cell's text gets four spaces in front, and the row gets four more, so cells
                ' "09:00" and "Notepad" print as eight spaces, "09:00", four spaces, "Notepad" on
                ' one line.
                For Each windowCaptionCell As DevComponents.AdvTree.Cell In windowCaption.Cells
                    strEntry &= "    " & windowCaptionCell.Text
                Next
                iCurrentYPos += PrintText("    " & strEntry, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
                ' Checked after every row: once the page position reaches the bottom limit, the
                ' page ends here, and the next call skips forward to the row after this one.
                If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            Next
        End If
        If _bPrintURLs Then
            ' A blank line with a drop of 40 separates sections; it counts toward the page
            ' position and the report position like any drawn line.
            iCurrentYPos += PrintText(" ", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    Website Log", 14, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    [Time Viewed / Address]", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            ' Website rows are built the same way, one line per node from its cells; nested child
            ' nodes are not visited.
            For Each websiteCaption As DevComponents.AdvTree.Node In tvWebsites.Nodes
                Dim strEntry As String = ""
                For Each websiteCaptionCell As DevComponents.AdvTree.Cell In websiteCaption.Cells
                    strEntry &= "    " & websiteCaptionCell.Text
                Next
                iCurrentYPos += PrintText("    " & strEntry, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
                If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            Next
        End If
        If _bPrintApps Then
            iCurrentYPos += PrintText(" ", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    Application Log", 14, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    [Time Used / Program Name / Process Id / Open|Closed / Time Open]", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            For Each applicationCaption As DevComponents.AdvTree.Node In tvApplications.Nodes
                Dim strEntry As String = ""
                For Each applicationCaptionCell As DevComponents.AdvTree.Cell In applicationCaption.Cells
                    strEntry &= "    " & applicationCaptionCell.Text
                Next
                iCurrentYPos += PrintText("    " & strEntry, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
                If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            Next
        End If
        If _bPrintPrintedDocs Then
            iCurrentYPos += PrintText(" ", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    Printed Documents Log", 14, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    [Time Printed / Printer Name / Document Name / Pages / Copies]", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            For Each printCaption As DevComponents.AdvTree.Node In tvPrintouts.Nodes
                Dim strEntry As String = ""
                For Each printCaptionCell As DevComponents.AdvTree.Cell In printCaption.Cells
                    strEntry &= "    " & printCaptionCell.Text
                Next
                iCurrentYPos += PrintText("    " & strEntry, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
                If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            Next
        End If
        If _bPrintDeletedFiles Then
            iCurrentYPos += PrintText(" ", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    Deleted Files Log", 14, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    [Time Deleted / File Name]", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            For Each filesDeletedCaption As DevComponents.AdvTree.Node In tvDeletedFiles.Nodes
                Dim strEntry As String = ""
                For Each filesDeletedCaptionCell As DevComponents.AdvTree.Cell In filesDeletedCaption.Cells
                    strEntry &= "    " & filesDeletedCaptionCell.Text
                Next
                iCurrentYPos += PrintText("    " & strEntry, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
                If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            Next
        End If
        ' Violations are the last section; if the handler reaches its end without a full page,
        ' HasMorePages stays false and the print job finishes with this page.
        If _bPrintViolations Then
            iCurrentYPos += PrintText(" ", 10, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    Violations Log", 14, iDocumentYPos, 40, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            iCurrentYPos += PrintText("    [Time / Type / Reason / Image]", 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
            If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            For Each violationsCaption As DevComponents.AdvTree.Node In tvViolations.Nodes
                Dim strEntry As String = ""
                For Each violationsCaptionCell As DevComponents.AdvTree.Cell In violationsCaption.Cells
                    strEntry &= "    " & violationsCaptionCell.Text
                Next
                iCurrentYPos += PrintText("    " & strEntry, 10, iDocumentYPos, 20, iCurrentYPos, e.Graphics)
                If NeedNewPage(iCurrentYPos, e) Then Exit Sub
            Next
        End If

    End Sub

    ''' <summary>
    ''' Called after a line is drawn. When the page position is within 40 of the page height, the
    ''' page ends and HasMorePages asks for another PrintPage call. What the page drew (its position
    ''' less the 40 that every page starts at) is also added to _iCurrentPrintYPos so the next call
    ''' skips everything drawn so far. Example: on a page 850 high, a position of 815 ends the page
    ''' because 815 &gt;= 810.
    ''' </summary>
    Private Function NeedNewPage(ByVal currentYpos As Integer, ByRef printer As PrintPageEventArgs) As Boolean
        LogFunctionCall("NeedNewPage")
        NeedNewPage = False
        ' When the page fills, the amount drawn on it, which is its position less the 40 start, is
        ' added to the threshold. Example: page 1 ends at 815, giving 40 + 775 = 815; page 2 ends
        ' at 810, giving 815 + 770 = 1585. That total matches the report position of the first
        ' line not yet drawn.
        If currentYpos >= printer.PageBounds.Height - 40 Then
            printer.HasMorePages = True
            _iCurrentPageNum += 1
            _iCurrentPrintYPos += currentYpos - 40
            NeedNewPage = True
        End If
    End Function

    ''' <summary>
    ''' Draws text at x 40 and y yposDraw only once the report position yposCounter has reached
    ''' _iCurrentPrintYPos, and returns dropY if drawn or 0 if skipped, so the caller's page
    ''' position grows only for drawn lines. yposCounter is ByRef and always grows by dropY, so a
    ''' line keeps the same report position on every page call. Example: with the threshold at 815,
    ''' yposCounter 800 and dropY 20, the line is skipped, 0 is returned and yposCounter becomes
    ''' 820.
    ''' </summary>
    Private Function PrintText(ByVal text As String, ByVal fontsize As Integer, ByRef yposCounter As Integer, ByVal dropY As Integer, ByVal yposDraw As Integer, ByVal printer As Graphics) As Integer
        Dim fnt As New Font("Arial", 10)
        ' Size 12 maps to Arial 10, and 14 and 16 to their own sizes; any other value, including
        ' the 10 most callers pass, keeps the Arial 10 created above.
        Select Case fontsize
            Case 12
                fnt = New Font("Arial", 10)
            Case 14
                fnt = New Font("Arial", 14)
            Case 16
                fnt = New Font("Arial", 16)
        End Select
        Dim iYPosTransalte As Integer = 0
        If yposCounter >= _iCurrentPrintYPos Then 'this will only happen for pages 2 + on first print
            printer.DrawString(text, fnt, Brushes.Black, 40, yposDraw)
            iYPosTransalte += dropY
        End If
        yposCounter += dropY
        PrintText = iYPosTransalte
    End Function
#End Region '------- Print

#Region "Buttons for printing and searching"

#End Region

    Private Sub FrmLogViewerMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LogFunctionCall("FrmLogViewerMain_Load")
        'Get language
        Dim iLanguage As Integer
        ' The command line is read as "language|log folder". For example, "2|D:\Data" gives
        ' language 2 and folder D:\Data. Without a "|", the index 1 lookup throws, and a
        ' non-numeric first part makes CInt throw; nothing in this handler catches either.
        Dim cmdLine As String = Command()
        iLanguage = CInt(cmdLine.Split("|"c)(0))
        LogFilesLocation = cmdLine.Split("|"c)(1)
        LogViewerServer.LogFileDirectory = LogFilesLocation
        InvokeLabel = Label1
        ' Label1 is hidden, and Mono gives a hidden control no handle of its own; without one its
        ' InvokeRequired is False on every thread, so the handle is made here, on this thread.
        Label1.Handle.ToString()
        ' The language is set before the first GetPhrase call in this method, so every caption
        ' below is looked up after the choice is made.
        myLanguageResources.SystemSetLanguage(iLanguage)

        Me.Text = "Taltetra - " & myLanguageResources.GetPhrase("Log Viewer", Nothing)

        ' Each tab's image is cleared, so the tabs show only the translated text set below.
        tabViolations.Image = Nothing
        tabWindows.Image = Nothing
        tabWebsites.Image = Nothing
        tabApplications.Image = Nothing
        tabPrintouts.Image = Nothing
        tabDeletedFiles.Image = Nothing

        lblDescription.Text = myLanguageResources.GetPhrase("The Taltetra Logviewer gives you access to view what has been happening on the computers in your network. Click the date to see violations for that day and expand each node to see more details.", Nothing)

        btnReport.Text = myLanguageResources.GetPhrase("Report", Nothing)
        btnPrint.Text = myLanguageResources.GetPhrase("Print", Nothing)
        btnExport.Text = myLanguageResources.GetPhrase("Export", Nothing)
        btnSearch.Text = myLanguageResources.GetPhrase("Search", Nothing)
        lblLogs.Text = myLanguageResources.GetPhrase("Logs", Nothing)

        tabViolations.Text = myLanguageResources.GetPhrase("Violations", Nothing)
        tabWindows.Text = myLanguageResources.GetPhrase("Window History", Nothing)
        tabApplications.Text = myLanguageResources.GetPhrase("Applications Used", Nothing)
        tabWebsites.Text = myLanguageResources.GetPhrase("Websites Used", Nothing)
        tabPrintouts.Text = myLanguageResources.GetPhrase("Printed Documents", Nothing)
        tabDeletedFiles.Text = myLanguageResources.GetPhrase("Deleted Files", Nothing)

        ' Headers are set by index, so these positions have to match the column order the trees
        ' were built with and the indexes summed in tmrResizeTreeviews_Tick.
        tvViolations.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
        tvViolations.Columns(1).Text = myLanguageResources.GetPhrase("User", Nothing)
        tvViolations.Columns(2).Text = myLanguageResources.GetPhrase("Computer", Nothing)
        tvViolations.Columns(3).Text = myLanguageResources.GetPhrase("Logon Time", Nothing)
        tvViolations.Columns(4).Text = myLanguageResources.GetPhrase("Violation", Nothing)
        tvViolations.Columns(5).Text = myLanguageResources.GetPhrase("Reason", Nothing)
        tvViolations.Columns(6).Text = myLanguageResources.GetPhrase("False Positive", Nothing)
        tvViolations.Columns(7).Text = myLanguageResources.GetPhrase("Notes", Nothing)

        tvWebsites.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
        tvWebsites.Columns(1).Text = myLanguageResources.GetPhrase("Website", Nothing)

        tvWindows.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
        tvWindows.Columns(1).Text = myLanguageResources.GetPhrase("Window Caption", Nothing)
        tvWindows.Columns(2).Text = myLanguageResources.GetPhrase("Time Open", Nothing)

        tvApplications.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
        tvApplications.Columns(1).Text = myLanguageResources.GetPhrase("Path to Exe", Nothing)
        tvApplications.Columns(2).Text = myLanguageResources.GetPhrase("Time Open", Nothing)

        ' Column 2 here is the one tmrResizeTreeviews_Tick stretches; column 5 gets a header but
        ' is not counted in that resize.
        tvPrintouts.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
        tvPrintouts.Columns(1).Text = myLanguageResources.GetPhrase("Username", Nothing)
        tvPrintouts.Columns(2).Text = myLanguageResources.GetPhrase("Printer", Nothing)
        tvPrintouts.Columns(3).Text = myLanguageResources.GetPhrase("Title", Nothing)
        tvPrintouts.Columns(4).Text = myLanguageResources.GetPhrase("Pages", Nothing)
        tvPrintouts.Columns(5).Text = myLanguageResources.GetPhrase("Copies", Nothing)

        tvDeletedFiles.Columns(0).Text = myLanguageResources.GetPhrase("Time", Nothing)
        tvDeletedFiles.Columns(1).Text = myLanguageResources.GetPhrase("Filename", Nothing)
    End Sub

End Class
