Imports System.Drawing
Imports System.Reflection
Imports System.Threading
Imports DevComponents.AdvTree
Imports LogViewer_Standalone
Imports Xunit

''' <summary>The log viewer's jobs, each run in the viewer started on the folder LogFolder writes.</summary>
Public Class LogViewerJobs
    Private Const Day As String = "2024-05-02"

    <Fact> Public Sub Job01_StartListsTheDates()
        If InHost() Then Return
        Assert.Equal({"2024-05-03", Day}, Texts(Win.tvDates.Nodes))
        Assert.Equal("Taltetra - Log Viewer", Ask(Function() Win.Text))
    End Sub

    <Fact> Public Sub Job02_ADayShowsItsViolationsAndPrintouts()
        If InHost() Then Return
        ClickDate(Day)
        Assert.Equal({"09:21:00|SCHOOL\alice|PC-01|08:55:10|Website|Blocked site|No||shot1.png",
                      "10:02:00|SCHOOL\bob|PC-02|10:00:00|Application|Game started|Yes|Allowed|shot2.png"}, Rows(Win.tvViolations).OrderBy(Function(r) r))
        Assert.Equal({"09:30:00|SCHOOL\alice|Office Laser|Budget|2|1"}, Rows(Win.tvPrintouts))
        Assert.Equal("Todays Violations (2)", Ask(Function() Win.tabViolations.Text))
    End Sub

    <Fact> Public Sub Job03_DateUsersComputersLogonTimes()
        If InHost() Then Return
        Dim pc As Node = Open(Day, "alice", "PC-01")
        Assert.Equal({"alice", "bob"}, Texts(pc.Parent.Parent.Nodes))
        Assert.Equal({"PC-01"}, Texts(pc.Parent.Nodes))
        Assert.Equal({"08:55:10"}, Texts(pc.Nodes))
        Assert.Equal("2024-05-02 08:55:10", Ask(Function() pc.Nodes(0).Name))
    End Sub

    <Fact> Public Sub Job04_ASessionFillsTheSixTabs()
        If InHost() Then Return
        Session(Day, "alice", "PC-01", "08:55:10")
        Assert.Equal({"09:10:00|Budget - Sheet|00:40:00", "08:56:00|Inbox - Mail|00:12:30"}, Rows(Win.tvWindows))
        Assert.Equal({"08:55:40|C:\Mail\mail.exe|00:30:00"}, Rows(Win.tvApplications))
        Assert.Equal({"09:20:05|http://intranet.example/timetable"}, Rows(Win.tvWebsites))
        Assert.Equal({"09:30:00||Office Laser|Budget|2|1"}, Rows(Win.tvPrintouts))
        Assert.Equal({"09:45:12|C:\Users\alice\old notes.txt"}, Rows(Win.tvDeletedFiles))
        Assert.Equal({"09:21:00|alice|PC-01|08:55:10|Website|Blocked site|No||shot1.png"}, Rows(Win.tvViolations))
    End Sub

    <Fact> Public Sub Job05_PrintTheDayAndASessionWithOptions()
        If InHost() Then Return
        Dim pdfs As Integer = PdfCount()
        ClickDate(Day)
        Later(Sub() Win.btnPrint.PerformClick())
        AnswerPrint()
        Assert.Equal("Print was successfully sent to the printer", AnswerMessage())
        Assert.True(Ask(Function() Win.PrintDocument_violations.DefaultPageSettings.Landscape))
        Session(Day, "alice", "PC-01", "08:55:10")
        Later(Sub() Win.btnPrint.PerformClick())
        Dim options = CType(Dialog(), FrmLogViewerPrintOptions)
        Run(Sub()
                options.CheckBox_URLs.Checked = False
                options.Button_ok.PerformClick()
            End Sub)
        AnswerPrint()
        Assert.Equal("Print was successfully sent to the printer", AnswerMessage())
        WaitFor("two printed files", Function() PdfCount() >= pdfs + 2, 60)
    End Sub

    <Fact> Public Sub Job06_ExportTheDayAndASessionToCsv()
        If InHost() Then Return
        ClickDate(Day)
        Later(Sub() Win.btnExport.PerformClick())
        AnswerSave(Out("day.csv"))
        Assert.Equal("Export was successful", AnswerMessage())
        Dim dayCsv As String = File.ReadAllText(Out("day.csv"))
        Assert.Contains("2 violations logged", dayCsv)
        Assert.Contains(vbLf & "09:21:00,SCHOOL\alice,PC-01,08:55:10,Website,Blocked site,No,,shot1.png,", dayCsv)
        Session(Day, "alice", "PC-01", "08:55:10")
        Later(Sub() Win.btnExport.PerformClick())
        AnswerSave(Out("session.csv"))
        AnswerMessage()
        Dim sessionCsv As String = File.ReadAllText(Out("session.csv"))
        Assert.Contains("Computer :       PC-01", sessionCsv)
        Assert.Contains("Username :       alice", sessionCsv)
        Assert.Contains(vbLf & "09:20:05,http://intranet.example/timetable,", sessionCsv)
    End Sub

    <Fact> Public Sub Job07_SearchAndJumpToAResult()
        If InHost() Then Return
        Run(Sub() Win.btnSearch.PerformClick())
        Dim s = Opened(Of frmLogViewerSearchForm)()
        Run(Sub() s.txtSearchFor.Text = "ab")
        Later(Sub() s.Button_search.PerformClick())
        Assert.Contains("at least three letters", AnswerMessage())
        Dim terms = {"mail", "launcher", "timetable", "old notes", "budget", "bob", "PC-01"}
        Dim found = {"Inbox - Mail", "C:\Games\launcher.exe", "http://intranet.example/timetable", "C:\Users\alice\old notes.txt", "Budget", "PC-02", "alice"}
        For where As Integer = 0 To 6
            Assert.Equal({found(where)}, Search(s, terms(where), where, Day))
        Next
        Assert.Equal(3, Search(s, "inbox", 0, "2024-05-03", "2024-05-02").Length)
        Assert.Empty(Search(s, "mail", 0, Day, fromTime:="09:00"))
        Assert.Empty(Search(s, "inbox", 0, Day, exact:=True))
        Assert.Equal({"Inbox - Mail"}, Search(s, "inbox - mail", 0, Day, exact:=True))
        Dim row As Node = Ask(Function() s.tvResults.Nodes(0))
        Later(Sub() Raise(s.tvResults, "NodeDoubleClick", New TreeNodeMouseEventArgs(row, MouseButtons.Left, 2, 0, 0, 0)))
        WaitFor("the result's session", Function() Win.tabs.SelectedTab Is Win.tabWindows AndAlso Win.tvWindows.Nodes.Count = 2)
        Assert.Equal(Day & ";alice;PC-01;08:55:10", Ask(Function() Win.tvDates.SelectedNode.FullPath))
    End Sub

    <Fact> Public Sub Job08_SixReportsWithPieChartAndCsv()
        If InHost() Then Return
        Run(Sub() Win.btnReport.PerformClick())
        Dim r = Opened(Of FrmLogViewerReportForm)()
        Assert.Equal("Longest Time Used (Window caption)", Ask(Function() r.ComboBox_report1.Items(5).ToString()))
        Dim tops = {"2|http://intranet.example/timetable", "2|C:\Mail\mail.exe", "3|PC-02", "3|alice", "3900|Game Launcher", "3|Inbox - Mail"}
        For report As Integer = 1 To 6
            Dim index As Integer = report
            Run(Sub()
                    r.ComboBox_report1.SelectedIndex = index
                    ' Report 4 filters by PC from the first box; "PC*" asks for a partial match.
                    r.txtTerm1.Text = If(index = 4, "PC*", "")
                    r.RadioButton_allDates.Checked = True
                    r.Button_report.PerformClick()
                End Sub)
            WaitFor("report " & index, Function() r.panelChart.BackgroundImage IsNot Nothing)
            Assert.Equal(tops(index - 1), Rows(r.tvResults)(0))
            If index = 1 Then Assert.Equal(Color.Red.ToArgb(), Ask(Function() CType(r.panelChart.BackgroundImage, Bitmap).GetPixel(67, 65).ToArgb()))
            Later(Sub() r.btnExport.PerformClick())
            AnswerSave(Out("report" & index & ".csv"))
            AnswerMessage()
            Assert.Equal({"Count,Resource", tops(index - 1).Replace("|", ",")}, File.ReadLines(Out("report" & index & ".csv")).Take(2))
        Next
    End Sub

    <Fact> Public Sub Job09_ViolationScreenshotViewSavePrint()
        If InHost() Then Return
        ClickDate(Day)
        Run(Sub()
                Win.tvViolations.SelectedNode = Win.tvViolations.Nodes.Cast(Of Node)().First(Function(n) n.Cells(8).Text = "shot1.png")
                Win.btnViewImage.PerformClick()
            End Sub)
        Dim v = Opened(Of FrmLogViewerViolationImageForm)()
        Assert.Equal(New Size(64, 48), Ask(Function() v.PictureBox.Image.Size))
        Later(Sub() v.ButtonItem2.RaiseClick())
        AnswerSave(Out("shot.bmp"))
        WaitFor("the saved screenshot", Function() File.Exists(Out("shot.bmp")) AndAlso Win.WorkerThread Is Nothing)
        Using saved As New Bitmap(New MemoryStream(File.ReadAllBytes(Out("shot.bmp"))))
            Assert.Equal(Imaging.ImageFormat.Bmp, saved.RawFormat)
            Assert.Equal(New Size(64, 48), saved.Size)
        End Using
        Dim pdfs As Integer = PdfCount()
        Later(Sub() v.ButtonItem3.RaiseClick())
        AnswerPrint()
        WaitFor("the printed screenshot", Function() PdfCount() > pdfs, 60)
    End Sub

    <Fact> Public Sub Job10_OpenAWebsiteRow()
        If InHost() Then Return
        ' This machine's opener, played by a script that writes down what it was handed.
        Dim opener As String = Out("xdg-open")
        File.WriteAllText(opener, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & Out("opened.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & opener & """").WaitForExit()
        Environment.SetEnvironmentVariable("PATH", Path.GetDirectoryName(opener) & ":" & Environment.GetEnvironmentVariable("PATH"))
        Session(Day, "alice", "PC-01", "08:55:10")
        ClickNode(Win.tvWebsites, Ask(Function() Win.tvWebsites.Nodes(0)), "NodeDoubleClick")
        WaitFor("the opener", Function() File.Exists(Out("opened.txt")) AndAlso File.ReadAllText(Out("opened.txt")).Length > 0)
        Assert.Equal("http://intranet.example/timetable", File.ReadAllText(Out("opened.txt")).Trim())
        ' A logged program path is not handed to the opener.
        File.Delete(Out("opened.txt"))
        Dim row As Node = Ask(Function() Win.tvWebsites.Nodes(0))
        Run(Sub() row.Cells(1).Text = "C:\Mail\mail.exe")
        Later(Sub() Raise(Win.tvWebsites, "NodeDoubleClick", New TreeNodeMouseEventArgs(row, MouseButtons.Left, 2, 0, 0, 0)))
        Assert.Equal("There was an error and Taltetra couldn't launch your default web browser", AnswerMessage())
        Assert.False(File.Exists(Out("opened.txt")))
    End Sub

    <Fact> Public Sub Job11_CancelARunningOperation()
        If InHost(bigDay:=True) Then Return
        ClickDate(Day)
        ClickNode(Win.tvDates, Ask(Function() Win.tvDates.Nodes.Cast(Of Node)().First(Function(n) n.Text = "2024-04-01")))
        Dim worker As Thread = Ask(Function() Win.WorkerThread)
        Assert.True(worker.IsAlive)
        Run(Sub() Application.OpenForms.OfType(Of frmLogViewerPleasewait)().First().btnCancel.PerformClick())
        Assert.True(worker.Join(10000))
        Thread.Sleep(1000)
        Assert.Null(Ask(Function() Win.WorkerThread))
        Assert.Equal(2, Ask(Function() Win.tvViolations.Nodes.Count))
    End Sub

    <Fact> Public Sub Job12_SortAColumn()
        If InHost() Then Return
        Session(Day, "alice", "PC-01", "08:55:10")
        HeaderClick(Win.tvWindows, 2)
        Assert.Equal({"00:12:30", "00:40:00"}, Column(Win.tvWindows, 2))
        HeaderClick(Win.tvWindows, 2)
        Assert.Equal({"00:40:00", "00:12:30"}, Column(Win.tvWindows, 2))
    End Sub

    ' ---- helpers of these jobs
    Private Shared Function Opened(Of T As Form)() As T
        WaitFor(GetType(T).Name, Function() Application.OpenForms.OfType(Of T)().Any(Function(f) f.Visible))
        Return Ask(Function() Application.OpenForms.OfType(Of T)().First())
    End Function

    ''' <summary>Runs one search and returns the "Found Item" column.</summary>
    Private Shared Function Search(s As frmLogViewerSearchForm, term As String, where As Integer, dateOrFrom As String, Optional dateTo As String = Nothing,
                                   Optional fromTime As String = "00:00", Optional exact As Boolean = False) As String()
        Run(Sub()
                s.txtSearchFor.Text = term
                s.ComboBox_searchIn.SelectedIndex = where
                s.chkOneDate.Checked = dateTo Is Nothing
                s.chkBetweenTheDates.Checked = dateTo IsNot Nothing
                s.ComboBox_dates.SelectedItem = dateOrFrom
                s.ComboBox_dateFrom.SelectedItem = dateOrFrom
                If dateTo IsNot Nothing Then s.ComboBox_dateTo.SelectedItem = dateTo
                s.txtStartTime.Text = fromTime
                s.txtEndTime.Text = "00:00"
                s.chkContains.Checked = Not exact
                s.chkExact.Checked = exact
                s.Button_search.PerformClick()
            End Sub)
        WaitIdle()
        Return Column(s.tvResults, 5)
    End Function

    Private Shared Function Column(tree As AdvTree, index As Integer) As String()
        Return Ask(Function() tree.Nodes.Cast(Of Node)().Select(Function(n) n.Cells(index).Text).ToArray())
    End Function

    ''' <summary>Presses and releases the mouse on a column header, as a user sorting does.</summary>
    Private Shared Sub HeaderClick(tree As AdvTree, index As Integer)
        Run(Sub()
                Dim x As Integer = Enumerable.Range(0, index).Where(Function(i) tree.Columns(i).Visible).Sum(Function(i) tree.Columns(i).Width.Absolute) + 3
                Dim e As New MouseEventArgs(MouseButtons.Left, 1, x, 3, 0)
                For Each handler As String In {"OnMouseDown", "OnMouseUp"}
                    GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tree, {e})
                Next
            End Sub)
    End Sub
End Class
