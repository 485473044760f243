Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports DevComponents.AdvTree
Imports LogViewer_Standalone
Imports Xunit

''' <summary>
''' Runs each test in the viewer started the way a user starts it. In the test host, InHost writes a
''' log folder and starts this assembly as a program with "0|&lt;folder&gt;" on its command line; there
''' Main starts the viewer (its My application) and runs the same test on a second thread, which
''' drives the viewer's forms through Invoke and answers their dialogs, and prints whether it passed.
''' </summary>
Public Module Viewer
    Private Const TestVariable As String = "LOGVIEWER_TEST"
    Private Const Passed As String = "LOGVIEWER TEST PASSED"
    Public Win As FrmLogViewerMain
    Public Folder As String

    Public Function InHost(Optional bigDay As Boolean = False, <CallerMemberName> Optional test As String = Nothing) As Boolean
        If Environment.GetEnvironmentVariable(TestVariable) IsNot Nothing Then Return False
        Dim dir As String = LogFolder.Write(bigDay)
        Dim psi As New ProcessStartInfo("mono", """" & New Uri(GetType(Viewer).Assembly.CodeBase).LocalPath & """ ""0|" & dir & """")
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables(TestVariable) = test
        ' A home of its own, so that no other run's Mono settings (a file dialog's last folder) get in.
        psi.EnvironmentVariables("HOME") = Directory.CreateDirectory(Path.Combine(dir, "home")).FullName
        psi.EnvironmentVariables("LOGVIEWER_PDF") = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        Using p As Process = Process.Start(psi)
            Dim out = p.StandardOutput.ReadToEndAsync()
            Dim err = p.StandardError.ReadToEndAsync()
            If Not p.WaitForExit(180000) Then p.Kill()
            p.WaitForExit()
            ' Mono's WinForms may crash in a finalizer while the process exits, so the verdict is the line printed.
            Assert.True(out.Result.Contains(Passed), out.Result & err.Result)
        End Using
        Directory.Delete(dir, True)
        Return True
    End Function

    <STAThread>
    Public Sub Main(args As String())
        Dim script As New Thread(AddressOf RunTest)
        script.IsBackground = True
        script.Start(Environment.GetEnvironmentVariable(TestVariable))
        LogViewer_Standalone.My.MyApplication.Main(args)
        Console.WriteLine("The viewer closed before the test ended")
        Environment.Exit(2)
    End Sub

    Private Sub RunTest(test As Object)
        Dim code As Integer = 1
        Try
            Dim until As Date = Date.Now.AddSeconds(30)
            Do While modMain.InvokeLabel Is Nothing AndAlso Date.Now < until
                Thread.Sleep(100)
            Loop
            Thread.Sleep(300)
            Win = CType(modMain.InvokeLabel.Invoke(New Func(Of Form)(Function() modMain.InvokeLabel.FindForm())), FrmLogViewerMain)
            Folder = modMain.LogFilesLocation
            WaitFor("the dates", Function() Win.tvDates.Nodes.Count > 0)
            WaitIdle()
            GetType(LogViewerJobs).GetMethod(CStr(test)).Invoke(New LogViewerJobs(), Nothing)
            Console.WriteLine(Passed)
            code = 0
        Catch ex As Exception
            Console.WriteLine(If(TryCast(ex, TargetInvocationException)?.InnerException, ex).ToString())
        End Try
        Console.Out.Flush()
        Environment.Exit(code)
    End Sub

    Public Sub Run(a As Action)
        Win.Invoke(a)
    End Sub

    Public Function Ask(Of T)(f As Func(Of T)) As T
        Return CType(Win.Invoke(f), T)
    End Function

    ''' <summary>For a click that opens a modal dialog: the test goes on and answers it.</summary>
    Public Sub Later(a As Action)
        Win.BeginInvoke(a)
    End Sub

    Public Sub WaitFor(what As String, condition As Func(Of Boolean), Optional seconds As Integer = 30)
        Dim until As Date = Date.Now.AddSeconds(seconds)
        Do Until Ask(condition)
            If Date.Now > until Then Throw New TimeoutException("Waited in vain for " & what & "; open: " & Ask(Function() String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & If(f.Visible, "", "(hidden)") & " " & CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(f))))) & "; worker: " & Ask(Function() If(Win.WorkerThread Is Nothing, "none", Win.WorkerThread.ThreadState.ToString())))
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub WaitIdle()
        WaitFor("the operation to end", Function() Win.WorkerThread Is Nothing)
    End Sub

    Public Function Out(name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ' ---- dialogs
    Public Function Dialog() As Form
        Dim d As Form = Nothing
        WaitFor("a dialog", Function()
                                d = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                Return d IsNot Nothing
                            End Function)
        Return d
    End Function

    Public Sub Press(d As Form, button As String)
        Later(Sub() AllControls(d).OfType(Of Button)().First(Function(b) b.Text = button).PerformClick())
        WaitFor("the dialog to close", Function() Not d.Visible)
    End Sub

    ''' <summary>Presses the first button of the message box now open and returns its text.</summary>
    Public Function AnswerMessage() As String
        Dim d As Form = Dialog()
        Dim text As String = CStr(d.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(d))
        Press(d, Ask(Function() AllControls(d).OfType(Of Button)().First().Text))
        Return text
    End Function

    Public Sub AnswerSave(file As String)
        Dim d As Form = Dialog()
        Run(Sub() AllControls(d).OfType(Of ComboBox)().First(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file)
        Press(d, "Save")
    End Sub

    Public Sub AnswerPrint()
        Press(Dialog(), "OK")
    End Sub

    Public Function PdfCount() As Integer
        Dim dir As String = Environment.GetEnvironmentVariable("LOGVIEWER_PDF")
        Return If(Directory.Exists(dir), Directory.GetFiles(dir, "*.pdf").Length, 0)
    End Function

    Private Iterator Function AllControls(c As Control) As IEnumerable(Of Control)
        For Each k As Control In c.Controls
            Yield k
            For Each x As Control In AllControls(k)
                Yield x
            Next
        Next
    End Function

    ' ---- trees
    ''' <summary>Raises a control's event as the control itself does (the event's field in the stand-in).</summary>
    Public Sub Raise(source As Object, eventName As String, e As EventArgs)
        Dim handlers = CType(source.GetType().GetField(eventName, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(source), [Delegate])
        handlers?.DynamicInvoke(source, e)
    End Sub

    Public Sub ClickNode(tree As AdvTree, n As Node, Optional eventName As String = "NodeClick")
        Run(Sub()
                tree.SelectedNode = n
                Raise(tree, eventName, New TreeNodeMouseEventArgs(n, MouseButtons.Left, 1, 0, 0, 0))
            End Sub)
    End Sub

    Public Function Texts(nodes As NodeCollection) As String()
        Return Ask(Function() nodes.Cast(Of Node)().Select(Function(n) n.Text).ToArray())
    End Function

    ''' <summary>Each row of a tree as its cell texts joined by "|".</summary>
    Public Function Rows(tree As AdvTree) As String()
        Return Ask(Function() tree.Nodes.Cast(Of Node)().Select(Function(n) String.Join("|", n.Cells.Cast(Of Cell)().Select(Function(c) c.Text))).ToArray())
    End Function

    ''' <summary>Walks tvDates down the texts given, expanding each node above the logon times.</summary>
    Public Function Open(ParamArray path As String()) As Node
        Dim nodes As NodeCollection = Win.tvDates.Nodes
        Dim n As Node = Nothing
        For Each text As String In path
            n = Ask(Function() nodes.Cast(Of Node)().First(Function(x) x.Text = text))
            nodes = n.Nodes
            If n.Level < 3 Then
                Dim expanding As Node = n
                Run(Sub() expanding.Expand())
                WaitFor("the nodes under " & text, Function() expanding.Nodes.Count > 0)
                WaitIdle()
            End If
        Next
        Return n
    End Function

    ''' <summary>Shows one logon session's six tabs, as a click on its logon time does.</summary>
    Public Sub Session(ParamArray path As String())
        ClickNode(Win.tvDates, Open(path))
        WaitIdle()
    End Sub

    Public Sub ClickDate(day As String)
        ClickNode(Win.tvDates, Ask(Function() Win.tvDates.Nodes.Cast(Of Node)().First(Function(x) x.Text = day)))
        WaitIdle()
    End Sub
End Module
