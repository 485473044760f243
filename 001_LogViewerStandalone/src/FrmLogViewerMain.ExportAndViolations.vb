' Prints, exports to CSV and shows the logged violation data that the form's trees already hold.
' The selected node of tvDates drives it: its semicolon-separated path gives the date and, at the
' logon-time level, the user, computer and logon time. The violations, printouts, windows,
' websites, applications and deleted-files trees give the rows. Printing and export walk each
' tree's top-level nodes cell by cell. The print handler draws each line through PrintText with a
' running y, and the exports collect lines in a list that is joined and written only after a file
' is chosen in SaveFileDialog1. Screenshots are read from an Images folder under LogFilesLocation
' as Base64 and decoded for the image form.
Partial Public Class FrmLogViewerMain
    Inherits DevComponents.DotNetBar.Office2007Form

#Region "Print Functions"
    ''' <summary>
    ''' Draws one page of the violation report: a banner, the print time, the log date, the two row
    ''' counts, then the violations table and the printouts table. y starts at 40, and each
    ''' PrintText call adds its return value to it, so every line lands below the one before. A
    ''' column header line is the titles, each followed by "/", after four spaces. A data row puts
    ''' four spaces before every cell and four more before the whole row, so the first cell starts
    ''' eight spaces in.
    ''' </summary>
    Private Sub PrintDocument_violations_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument_violations.PrintPage
        LogFunctionCall("PrintDocument_violations_PrintPage")
        Dim i_YPosition As Integer
        Dim i_DocumentYPosition As Integer
        Dim strLineArray() As String
        Dim strDate As String
        i_YPosition = 40
        i_DocumentYPosition = 40


        i_YPosition = i_YPosition + Me.PrintText("*******************************************", 10, i_DocumentYPosition, 16, i_YPosition, e.Graphics)
        i_YPosition = i_YPosition + Me.PrintText("Taltetra Violation Log Report", 14, i_DocumentYPosition, 24, i_YPosition, e.Graphics)
        i_YPosition = i_YPosition + Me.PrintText("*******************************************", 10, i_DocumentYPosition, 40, i_YPosition, e.Graphics)

        ' The split takes its first segment as the date, whatever level is selected. With no
        ' selected node, FullPath throws before anything below is drawn.
        strLineArray = Me.tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        strDate = strLineArray(0)
        i_YPosition = i_YPosition + Me.PrintText("Printed :        " & DateTime.Now.ToString(), 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
        i_YPosition = i_YPosition + Me.PrintText("Date of log :    " & strDate, 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
        i_YPosition = i_YPosition + Me.PrintText("*******************************************", 10, i_DocumentYPosition, 40, i_YPosition, e.Graphics)

        ' Only top-level nodes are counted, and these are the same nodes the loops below draw.
        i_YPosition = i_YPosition + Me.PrintText(Me.tvViolations.Nodes.Count.ToString() & " violations logged", 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
        i_YPosition = i_YPosition + Me.PrintText(Me.tvPrintouts.Nodes.Count.ToString() & " print outs logged", 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
        ' Printing an empty string still adds PrintText's return value to y, which leaves a blank
        ' gap.
        i_YPosition = i_YPosition + Me.PrintText("", 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)

        Dim strLine As String = "    "
        Dim oCol As DevComponents.AdvTree.ColumnHeader
        Dim oNode As DevComponents.AdvTree.Node
        Dim oCell As DevComponents.AdvTree.Cell

        For Each oCol In Me.tvViolations.Columns
            strLine = strLine & oCol.Text & "/"
        Next
        i_YPosition = i_YPosition + Me.PrintText(strLine, 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
        For Each oNode In Me.tvViolations.Nodes
            strLine = ""
            For Each oCell In oNode.Cells
                strLine = strLine & "    " & oCell.Text
            Next
            i_YPosition = i_YPosition + Me.PrintText("    " & strLine, 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
            ' When NeedNewPage returns True the handler returns at once, and the rows after this
            ' one are not drawn in this call.
            If Me.NeedNewPage(i_YPosition, e) = True Then Return

        Next

        ' Blank line between the violations table and the printouts header, which starts again
        ' from four spaces.
        i_YPosition = i_YPosition + Me.PrintText("", 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)

        strLine = "    "


        Dim oColDel As DevComponents.AdvTree.ColumnHeader
        Dim oNodeDel As DevComponents.AdvTree.Node
        Dim oCellDel As DevComponents.AdvTree.Cell

        For Each oColDel In Me.tvPrintouts.Columns
            strLine = strLine & oColDel.Text & "/"
        Next
        i_YPosition = i_YPosition + Me.PrintText(strLine, 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
        For Each oNodeDel In Me.tvPrintouts.Nodes
            strLine = ""
            For Each oCellDel In oNodeDel.Cells
                strLine = strLine & "    " & oCellDel.Text
            Next
            i_YPosition = i_YPosition + Me.PrintText("    " & strLine, 10, i_DocumentYPosition, 20, i_YPosition, e.Graphics)
            If Me.NeedNewPage(i_YPosition, e) = True Then Return

        Next
    End Sub

#End Region


#Region "UI Delegates"
    ''' <summary>
    ''' Signatures for methods that take a loaded list or a date with its entries, plus the tree
    ''' node or list to fill. Nothing in this file invokes them.
    ''' </summary>
    Private Delegate Sub ShowAllComputersForUserAndDateUIDelegate(ByVal listPC As List(Of String), ByVal p_ParentNode As DevComponents.AdvTree.Node)
    Private Delegate Sub ShowAllLogonTimesForComputerUserAndDateUIDelegate(ByVal listLogonTime As List(Of String), ByVal p_ParentNode As DevComponents.AdvTree.Node)
    Private Delegate Sub ShowAllUsersForDateUIDelegate(ByVal listUsers As List(Of String), ByVal p_ParentNode As DevComponents.AdvTree.Node)
    Private Delegate Sub ShowDateSummaryOfViolationsAndPrintoutsUIDelegate(ByVal p_Date As String, ByVal violations As List(Of LogViewerDll.Entry_Violation), ByVal printouts As List(Of LogViewerDll.Entry_PrintedDocument))
    Private Delegate Sub ShowUserSummaryAndLogsUIDelegate(p_Node As DevComponents.AdvTree.Node)
    Private Delegate Sub UpdateLogDateUIDelegate(ByVal lstLogDates As List(Of String))

#End Region

#Region "Menu Button Clicks"
    Public Enum EnumOperation
        GetLogDates
        ShowViolationSummary
        ShowAllUsersForDate
        ShowAllComputersForUserAndDate
        ShowAllLogonTimesForComputerUserAndDate
        ShowUserSummaryAndLogs
        Search
        Report
    End Enum

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        LogFunctionCall("btnExport_Click")
        Try
            ' Level 0 is a date node. A level 3 node has a four-part path, which ExportUserLogs
            ' reads as date, user, computer and logon time. A missing selection or a failed write
            ' throws, and the empty Catch below drops it without any message.
            If Me.tvDates.SelectedNode.Level = 0 Then
                Me.ExportTodaysViolations()
            ElseIf Me.tvDates.SelectedNode.Level = 3 Then
                Me.ExportUserLogs()
            Else
                ' Level 1 (user), level 2 (computer) and any deeper level come here, so nothing is
                ' written.
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("In order to export a users session log you need to select a logon time", Nothing) & ControlChars.NewLine & ControlChars.NewLine & _
                                     myLanguageResources.GetPhrase("To choose a logon time you must expand a user, then the computer they were using and choose a logon time", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, True)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Builds the date-level CSV: the banner, print time, log date and counts, then the violations
    ''' table and the printouts table, both written every time. Header rows come from each tree's
    ''' column titles and are written as they are. Data cells pass through the search form's
    ''' CsvField. Every row ends in a trailing comma, so two cells give field, comma, field, comma.
    ''' </summary>
    Private Sub ExportTodaysViolations()
        LogFunctionCall("ExportTodaysViolations")
        Dim strLineArray() As String
        Dim strFile As String
        Dim strDate As String
        Dim sbData As New List(Of String)

        sbData.Add("*******************************************")
        sbData.Add("Taltetra Violation Log Report")
        sbData.Add("*******************************************")


        strLineArray = Me.tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        ' Index 0 of the split path is the date node's text, the same value the print page shows.
        strDate = strLineArray(0)
        sbData.Add("Printed :        " & DateTime.Now.ToString())
        sbData.Add("Date of log :    " & strDate)
        sbData.Add("*******************************************")

        sbData.Add(Me.tvViolations.Nodes.Count.ToString() & " violations logged")
        ' The newline inside this entry, together with the Join below, leaves a blank line before
        ' the violations header.
        sbData.Add(Me.tvPrintouts.Nodes.Count.ToString() & " print outs logged" & ControlChars.NewLine)

        Dim strTemp As String = ""
        Dim oCol As DevComponents.AdvTree.ColumnHeader
        Dim oNode As DevComponents.AdvTree.Node
        Dim oCell As DevComponents.AdvTree.Cell

        For Each oCol In Me.tvViolations.Columns
            strTemp = strTemp & oCol.Text & ","
        Next

        sbData.Add(strTemp)

        For Each oNode In Me.tvViolations.Nodes
            strTemp = ""
            For Each oCell In oNode.Cells
                strTemp = strTemp & frmLogViewerSearchForm.CsvField(oCell.Text) & ","
            Next

            sbData.Add(strTemp)

        Next


        ' The two empty entries give two blank lines between the last violation row and the
        ' printouts header.
        sbData.Add("")
        sbData.Add("")

        strTemp = ""
        Dim oColDel As DevComponents.AdvTree.ColumnHeader
        Dim oNodeDel As DevComponents.AdvTree.Node
        Dim oCellDel As DevComponents.AdvTree.Cell

        For Each oColDel In Me.tvPrintouts.Columns
            strTemp = strTemp & oColDel.Text & ","
        Next

        sbData.Add(strTemp)

        For Each oNodeDel In Me.tvPrintouts.Nodes
            strTemp = ""
            For Each oCellDel In oNodeDel.Cells
                strTemp = strTemp & frmLogViewerSearchForm.CsvField(oCellDel.Text) & ","
            Next

            sbData.Add(strTemp)

        Next

        ' If the dialog is cancelled, strFile is empty, so no file is written and no message is
        ' shown.
        SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
        If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            strFile = SaveFileDialog1.FileName
        Else
            strFile = ""
        End If
        If strFile.Length > 0 Then
            ' The lines are joined with newlines, with none after the last one. WriteAllText
            ' replaces any existing file of that name. If the write fails, the exception goes up
            ' to btnExport_Click.
            System.IO.File.WriteAllText(strFile, Join(sbData.ToArray, ControlChars.NewLine))
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Export was successful", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Builds the session CSV for one logon time. The six count lines are written in every case,
    ''' while each table is written only when its _bPrint flag is set. Unlike the date export, the
    ''' header rows here are fixed strings and not read from the tree columns.
    ''' </summary>
    Private Sub ExportUserLogs()
        Dim strLineArray() As String
        Dim strFile As String
        Dim strDate As String
        Dim strPC As String
        Dim strUser As String
        Dim sbData As New List(Of String)

        sbData.Add("*******************************************")
        sbData.Add("Taltetra Active Log Report")
        sbData.Add("*******************************************")


        ' RemoveEmptyEntries drops empty segments, so an empty user or computer text would move
        ' the later parts to lower indexes. With fewer than four parts, index 3 throws.
        strLineArray = Me.tvDates.SelectedNode.FullPath.Split(New String() {";"}, StringSplitOptions.RemoveEmptyEntries)
        strDate = strLineArray(0)
        strPC = strLineArray(2)
        strUser = strLineArray(1)

        Dim strLogonTime As String = strLineArray(3)

        sbData.Add("Printed :        " & DateTime.Now.ToString())
        sbData.Add("Date of log :    " & strDate)
        sbData.Add("Computer :       " & strPC)
        sbData.Add("Username :       " & strUser)
        sbData.Add("Date of log :    " & strLogonTime)
        sbData.Add("*******************************************")

        sbData.Add(Me.tvWindows.Nodes.Count.ToString() & " windows logged")
        sbData.Add(Me.tvWebsites.Nodes.Count.ToString() & " websites logged")
        sbData.Add(Me.tvApplications.Nodes.Count.ToString() & " applications logged")
        sbData.Add(Me.tvPrintouts.Nodes.Count.ToString() & " printed docs logged")
        sbData.Add(Me.tvDeletedFiles.Nodes.Count.ToString() & " deleted files logged")
        sbData.Add(Me.tvViolations.Nodes.Count.ToString() & " violations logged")

        Dim strRow As String = ""

        If _bPrintWindowCaps Then
            ' The newline at the start of the entry, joined with the newline before it, leaves a
            ' blank line above each section title.
            sbData.Add(ControlChars.NewLine & "---Window Captions Log---")
            sbData.Add("Time,Window Caption,Handle,Time Open")
            For Each oNode As DevComponents.AdvTree.Node In Me.tvWindows.Nodes
                strRow = ""
                For Each oCell As DevComponents.AdvTree.Cell In oNode.Cells
                    strRow = strRow & frmLogViewerSearchForm.CsvField(oCell.Text) & ","
                Next
                sbData.Add(strRow)
            Next
        End If

        If _bPrintURLs Then
            sbData.Add(ControlChars.NewLine & "---Websites---")
            sbData.Add("Time Viewed,Address")
            For Each oNode As DevComponents.AdvTree.Node In Me.tvWebsites.Nodes
                strRow = ""
                For Each oCell As DevComponents.AdvTree.Cell In oNode.Cells
                    strRow = strRow & frmLogViewerSearchForm.CsvField(oCell.Text) & ","
                Next
                sbData.Add(strRow)
            Next
        End If

        If _bPrintApps Then
            sbData.Add(ControlChars.NewLine & "---Applications---")
            sbData.Add("Time Used,Program Name,Process Id,Time Open")
            For Each oNode As DevComponents.AdvTree.Node In Me.tvApplications.Nodes
                strRow = ""
                For Each oCell As DevComponents.AdvTree.Cell In oNode.Cells
                    strRow = strRow & frmLogViewerSearchForm.CsvField(oCell.Text) & ","
                Next
                sbData.Add(strRow)
            Next
        End If

        If _bPrintPrintedDocs Then
            sbData.Add(ControlChars.NewLine & "---Printed Documents---")
            sbData.Add("Time Printed,Printer Name,Document Name,Pages,Copies")
            For Each oNode As DevComponents.AdvTree.Node In Me.tvPrintouts.Nodes
                strRow = ""
                For Each oCell As DevComponents.AdvTree.Cell In oNode.Cells
                    strRow = strRow & frmLogViewerSearchForm.CsvField(oCell.Text) & ","
                Next
                sbData.Add(strRow)
            Next
        End If

        If _bPrintDeletedFiles Then
            sbData.Add(ControlChars.NewLine & "---Deleted Files Log---")
            sbData.Add("Time Deleted,File Name")
            For Each oNode As DevComponents.AdvTree.Node In Me.tvDeletedFiles.Nodes
                strRow = ""
                For Each oCell As DevComponents.AdvTree.Cell In oNode.Cells
                    strRow = strRow & frmLogViewerSearchForm.CsvField(oCell.Text) & ","
                Next
                sbData.Add(strRow)
            Next
        End If

        If _bPrintViolations Then
            sbData.Add(ControlChars.NewLine & "---Violations Log---")
            sbData.Add("Time,Type,Reason,Image")
            For Each oNode As DevComponents.AdvTree.Node In Me.tvViolations.Nodes
                strRow = ""
                For Each oCell As DevComponents.AdvTree.Cell In oNode.Cells
                    strRow = strRow & frmLogViewerSearchForm.CsvField(oCell.Text) & ","
                Next
                sbData.Add(strRow)
            Next
        End If

        ' Same save step as the date export. Cancelling writes nothing, and a successful write
        ' replaces the file and shows a message.
        SaveFileDialog1.Filter = "CSV comma seperated files (*.csv)|*.csv"
        If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            strFile = SaveFileDialog1.FileName
        Else
            strFile = ""
        End If
        If strFile.Length > 0 Then
            System.IO.File.WriteAllText(strFile, Join(sbData.ToArray, ControlChars.NewLine))
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("Export was successful", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("Export User Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

#End Region

#Region "Violations"

    Private Sub btnViewImage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewImage.Click
        Try
            ' Only a count above one is refused. With nothing selected, SelectedNode is Nothing,
            ' the Cells lookup throws, and the empty Catch drops it.
            If Me.tvViolations.SelectedNodes.Count > 1 Then
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("In order to view a violation screenshot you must select one item only", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("View Violation Screenshot", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Else
                Dim screen As Image
                Dim strData As String
                ' The ninth cell of the violation row holds the image file name that
                ' SendViolationScreenShot looks up.
                strData = Me.SendViolationScreenShot(Me.tvViolations.SelectedNode.Cells(8).Text)
                ' An empty string means the read failed, so nothing is shown.
                If strData.Length > 0 Then
                    screen = ApplicationDataDLL.clsScreenshot.Base64StringToScreenshot(strData)
                    FrmLogViewerViolationImageForm.Show()

                    FrmLogViewerViolationImageForm.PictureBox.SizeMode = PictureBoxSizeMode.StretchImage
                    FrmLogViewerViolationImageForm.PictureBox.BackgroundImageLayout = ImageLayout.Stretch
                    ' TheImage and PictureBox.Image get the same Image object. Clearing the local
                    ' variable below leaves the form holding it.
                    FrmLogViewerViolationImageForm.TheImage = screen
                    FrmLogViewerViolationImageForm.PictureBox.Image = screen
                    FrmLogViewerViolationImageForm.Show()
                    FrmLogViewerViolationImageForm.BringToFront()
                    screen = Nothing

                End If



            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reads LogFilesLocation\Images\p_Data and returns its bytes as Base64. The result is set to
    ''' "" before the read, so a missing or unreadable file ends in the Catch, which logs the
    ''' exception text and returns that empty string.
    ''' </summary>
    Private Function SendViolationScreenShot(ByVal p_Data As String) As String
        LogFunctionCall("SendViolationScreenShot")
        Try
            SendViolationScreenShot = ""
            Dim myFileContents As Byte() = Nothing
            myFileContents = System.IO.File.ReadAllBytes(LogFilesLocation & "\Images\" & p_Data)
            Dim base64String As String = System.Convert.ToBase64String(myFileContents)
            If myFileContents IsNot Nothing Then
                SendViolationScreenShot = base64String
            Else
                SendViolationScreenShot = ""
            End If
        Catch ex As Exception
            Call LogFunctionCall("SendViolationScreenShot Error2 = " & ex.ToString)
        End Try
    End Function
#End Region

#Region "Report Tabs Clicks"
    Private Sub tvViolations_NodeMouseUp(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvViolations.NodeMouseUp
        ' Any button release on a node opens the context menu at the pointer, in coordinates
        ' relative to tvViolations.
        Me.ContextMenuStrip1.Show(Me.tvViolations, e.X, e.Y)
    End Sub

#End Region

    Private Sub tvWindows_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tvWindows.Click

    End Sub

    ''' <summary>
    ''' Sorts by the first column whose IsMouseDown is set and then stops, so one press sorts by one
    ''' column only. The four handlers below do the same for their own trees.
    ''' </summary>
    Private Sub tvWindows_ColumnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvWindows.ColumnHeaderMouseDown
        For Each oColumn As DevComponents.AdvTree.ColumnHeader In Me.tvWindows.Columns
            If oColumn.IsMouseDown Then
                oColumn.Sort()
                Exit Sub
            End If
        Next


    End Sub

    Private Sub tvApplications_ColumnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvApplications.ColumnHeaderMouseDown
        For Each oColumn As DevComponents.AdvTree.ColumnHeader In Me.tvApplications.Columns
            If oColumn.IsMouseDown Then
                oColumn.Sort()
                Exit Sub
            End If
        Next
    End Sub

    Private Sub tvPrintouts_ColumnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvPrintouts.ColumnHeaderMouseDown
        For Each oColumn As DevComponents.AdvTree.ColumnHeader In Me.tvPrintouts.Columns
            If oColumn.IsMouseDown Then
                oColumn.Sort()
                Exit Sub
            End If
        Next
    End Sub

    Private Sub tvWebsites_ColumnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvWebsites.ColumnHeaderMouseDown
        For Each oColumn As DevComponents.AdvTree.ColumnHeader In Me.tvWebsites.Columns
            If oColumn.IsMouseDown Then
                oColumn.Sort()
                Exit Sub
            End If
        Next
    End Sub


    Private Sub tvDeletedFiles_ColumnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tvDeletedFiles.ColumnHeaderMouseDown
        For Each oColumn As DevComponents.AdvTree.ColumnHeader In Me.tvDeletedFiles.Columns
            If oColumn.IsMouseDown Then
                oColumn.Sort()
                Exit Sub
            End If
        Next
    End Sub


    Private Sub tvWebsites_NodeDoubleClick(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvWebsites.NodeDoubleClick
        Try

            ' Only a web address is handed to shell execute; a logged file or program path goes to
            ' the warning below instead of being run on this machine.
            Dim address As Uri = Nothing
            If Not Uri.TryCreate(e.Node.Cells(1).Text, UriKind.Absolute, address) OrElse (address.Scheme <> Uri.UriSchemeHttp AndAlso address.Scheme <> Uri.UriSchemeHttps) Then Throw New ArgumentException("Not a web address")
            Dim oProcess As New Process
            oProcess.StartInfo.UseShellExecute = True
            ' Column 1 of a website row is the address, the same value TryCreate checked above. It
            ' is wrapped in quotes before it goes to the shell.
            oProcess.StartInfo.FileName = """" & e.Node.Cells(1).Text & """"
            ' Elsewhere than Windows, this machine's opener (xdg-open) takes the address.
            If IO.Path.DirectorySeparatorChar = "/"c Then oProcess.StartInfo.Arguments = oProcess.StartInfo.FileName : oProcess.StartInfo.FileName = "xdg-open"
            oProcess.Start()

            ' Disposing the Process object releases only this component; the browser that was
            ' started keeps running.
            oProcess.Dispose()
            oProcess = Nothing

        Catch ex As Exception
            ' This message catches any failure in the block, including the ArgumentException
            ' thrown for a value that is not an http or https address.
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, myLanguageResources.GetPhrase("There was an error and Taltetra couldn't launch your default web browser", Nothing), "Taltetra - " & myLanguageResources.GetPhrase("View Website", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, True)
        End Try

    End Sub
End Class
