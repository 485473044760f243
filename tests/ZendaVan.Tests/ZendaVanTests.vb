Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports DevComponents.AdvTree
Imports Xunit
Imports ZendaVan

''' <summary>
''' ZendaVan's jobs, each run through the program's default frmMain and its dialogs as the start
''' command opens them. The network list comes from zendavan-hosts.txt (App.config).
''' </summary>
Public Class ZendaVanTests

    ' ---------------------------------------------------------------- jobs

    <Fact>
    Public Sub Start_ListsTheNetworksComputers()
        RunJob(Sub(main)
                   Assert.Equal({"localhost", "lab-pc-01", "lab-pc-02", "ip6-localhost"}, Texts(Network(main).Nodes))
                   Assert.Empty(Application.OpenForms.OfType(Of frmPleaseWait))
               End Sub)
    End Sub

    <Fact>
    Public Sub ManualAdd_AddsTheNamesTicked()
        RunJob(Sub(main)
                   WhenShown(Of frmManualAdd)(Sub(f)
                                                  f.TXTComputers.Text = "lab-pc-01" & vbCrLf & vbCrLf & "  new-pc  "
                                                  f.btnOK.PerformClick()
                                              End Sub)
                   main.btnManualAdd.PerformClick()

                   ' A name the tree already holds is ticked where it is, not added twice.
                   Assert.Equal({"new-pc"}, Texts(main.AdvTree_networkPCs.FindNodeByName("ManuallyAdded").Nodes))
                   Assert.Equal({"lab-pc-01", "new-pc"}, Texts(main.AdvTree_InstallPCs.Nodes))
                   Assert.Equal("2 computers selected", main.LBLPCCount.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub Ticking_FillsTheInstallList_UntickRemoveAndClearEmptyIt()
        RunJob(Sub(main)
                   Dim group As Node = Network(main)
                   group.Checked = True
                   Assert.Equal({"localhost", "lab-pc-01", "lab-pc-02", "ip6-localhost"}, Texts(main.AdvTree_InstallPCs.Nodes))
                   Assert.Equal("Ready", main.AdvTree_InstallPCs.Nodes(0).Cells(1).Text)

                   ' Unticking a computer takes it out and unticks its group.
                   main.AdvTree_networkPCs.FindNodeByName("lab-pc-01").Checked = False
                   Assert.Equal({"localhost", "lab-pc-02", "ip6-localhost"}, Texts(main.AdvTree_InstallPCs.Nodes))
                   Assert.False(group.Checked)

                   main.AdvTree_InstallPCs.SelectedNode = main.AdvTree_InstallPCs.Nodes(0)
                   main.btnRemoveComputers.RaiseClick()
                   Assert.Equal({"lab-pc-02", "ip6-localhost"}, Texts(main.AdvTree_InstallPCs.Nodes))
                   Assert.False(main.AdvTree_networkPCs.FindNodeByName("localhost").Checked)

                   main.BTNClear.PerformClick()
                   Assert.Empty(Texts(main.AdvTree_InstallPCs.Nodes))
                   Assert.False(main.btnInstallNow.Enabled)
                   Assert.Equal("0 computers selected", main.LBLPCCount.Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub InstallNow_TakesEachComputerToItsEnd()
        RunJob(Sub(main)
                   Tick(main, "localhost")
                   StartInstall(main, WritePackage(True), "REBOOT=ReallySuppress")

                   Dim entry As Node = main.AdvTree_InstallPCs.Nodes(0)
                   Assert.True(WaitFor(Function() entry.Cells(1).Text = "Installed"), entry.Cells(1).Text)
                   Assert.Equal("localhost", main.sToolTip.GetSuperTooltip(main.AdvTree_InstallPCs).HeaderText)
               End Sub)
    End Sub

    <Fact>
    Public Sub DuringAnInstall_ClearIsRefused_ClosingAsksAndCancelsTheRest()
        ' A FIFO holds the first computer at its copy step until the test writes to it.
        Dim slowPackage As String = Path.Combine(Path.GetTempPath(), "zendavan-slow-" & Guid.NewGuid.ToString("N") & ".msi")
        Process.Start("mkfifo", slowPackage).WaitForExit()
        Try
            RunJob(Sub(main)
                       Tick(main, "localhost")
                       Tick(main, "lab-pc-01")
                       StartInstall(main, slowPackage, "")
                       Dim first As Node = main.AdvTree_InstallPCs.Nodes(0)
                       Assert.True(WaitFor(Function() first.Cells(1).Text = "Copying package"), first.Cells(1).Text)

                       Dim refusal As New List(Of String)
                       WhenMessageBox(DialogResult.OK, refusal)
                       main.BTNClear.PerformClick()
                       Assert.Contains("You cannot remove computers when installations are still in progress", refusal.Single)
                       Assert.Equal(2, main.AdvTree_InstallPCs.Nodes.Count)

                       Dim question As New List(Of String)
                       WhenMessageBox(DialogResult.Yes, question)
                       main.Close()

                       Assert.Contains("An installation is currently in progress", question.Single)
                       Assert.Equal("Cancelled", main.AdvTree_InstallPCs.Nodes(1).Cells(1).Text)
                       Assert.False(main.Visible)
                   End Sub)
        Finally
            Dim release As New Thread(Sub() File.WriteAllText(slowPackage, "x"))
            release.IsBackground = True
            release.Start()
            release.Join(5000)
            File.Delete(slowPackage)
        End Try
    End Sub

    <Fact>
    Public Sub AFailedInstall_OpensTheMsiErrorHelp()
        ' This machine's opener for web addresses, standing first on the PATH, notes what it is given.
        Dim binDir As String = Path.Combine(Path.GetTempPath(), "zendavan-opener-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(binDir)
        Dim opened As String = Path.Combine(binDir, "opened.txt")
        File.WriteAllText(Path.Combine(binDir, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$@"" > """ & opened & """" & vbLf)
        Process.Start("chmod", "+x """ & Path.Combine(binDir, "xdg-open") & """").WaitForExit()
        Dim oldPath As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", binDir & ":" & oldPath)
        Try
            RunJob(Sub(main)
                       Tick(main, "localhost")
                       StartInstall(main, WritePackage(False), "")
                       Dim information As Cell = main.AdvTree_InstallPCs.Nodes(0).Cells(1)
                       Assert.True(WaitFor(Function() information.Text.StartsWith("Failed, error 1620")), information.Text)

                       Dim at As Drawing.Point = PointOf(main.AdvTree_InstallPCs, information)
                       Mouse(main.AdvTree_InstallPCs, "OnMouseMove", at)
                       Mouse(main.AdvTree_InstallPCs, "OnMouseClick", at)
                       Assert.True(WaitFor(Function() File.Exists(opened)))
                       Assert.Contains("MsiErrorCodes", File.ReadAllText(opened))
                   End Sub)
        Finally
            Environment.SetEnvironmentVariable("PATH", oldPath)
            Directory.Delete(binDir, True)
        End Try
    End Sub

    <Fact>
    Public Sub PressingAColumnHeader_SortsTheInstallList()
        RunJob(Sub(main)
                   Tick(main, "lab-pc-02")
                   Tick(main, "localhost")
                   Tick(main, "lab-pc-01")
                   Mouse(main.AdvTree_InstallPCs, "OnMouseDown", New Drawing.Point(5, 3))
                   Assert.Equal({"lab-pc-01", "lab-pc-02", "localhost"}, Texts(main.AdvTree_InstallPCs.Nodes))
               End Sub)
    End Sub

    ' ---------------------------------------------------------------- rules of Install Now

    <Fact>
    Public Sub InstallNow_APackageThatDoesNotExistIsRefused()
        RunJob(Sub(main)
                   Tick(main, "localhost")
                   Dim message As New List(Of String)
                   WhenMessageBox(DialogResult.OK, message)
                   StartInstall(main, "/no/such/folder/package.msi", "")
                   Assert.Contains("The MSi package you specified cannot be found", message.Single)
                   Assert.Equal("Ready", main.AdvTree_InstallPCs.Nodes(0).Cells(1).Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub InstallNow_AServerPackageIsRefused()
        RunJob(Sub(main)
                   Tick(main, "localhost")
                   Dim package As String = Path.Combine(Path.GetTempPath(), "imperoserver-" & Guid.NewGuid.ToString("N") & ".msi")
                   File.WriteAllText(package, "")
                   s_Packages.Add(package)
                   WhenShown(Of frmChoosePackage)(Sub(f)
                                                      f.TXTLocation.Text = package
                                                      f.btnOK.PerformClick()
                                                  End Sub)
                   WhenShown(Of frmGenericPassword)(Sub(f) f.btnCancel.PerformClick()) ' reached only if the check lets it through
                   Dim message As New List(Of String)
                   WhenMessageBox(DialogResult.OK, message)
                   main.btnInstallNow.PerformClick()
                   Assert.Contains("which is not allowed", message.Single)
                   Assert.Equal("Ready", main.AdvTree_InstallPCs.Nodes(0).Cells(1).Text)
               End Sub)
    End Sub

    <Fact>
    Public Sub InstallNow_WithoutCredentialsNothingIsQueued()
        RunJob(Sub(main)
                   Tick(main, "localhost")
                   WhenShown(Of frmChoosePackage)(Sub(f)
                                                      f.TXTLocation.Text = WritePackage(True)
                                                      f.btnOK.PerformClick()
                                                  End Sub)
                   WhenShown(Of frmGenericPassword)(Sub(f) f.btnCancel.PerformClick())
                   Dim message As New List(Of String)
                   WhenMessageBox(DialogResult.OK, message)
                   main.btnInstallNow.PerformClick()
                   Assert.Contains("You must supply a username and password", message.Single)
                   Assert.Equal("Ready", main.AdvTree_InstallPCs.Nodes(0).Cells(1).Text)
               End Sub)
    End Sub

    ' ---------------------------------------------------------------- harness

    ''' <summary>
    ''' Starts the program's main window on a thread of its own (the default instances belong to
    ''' the thread that makes them, so each job gets a fresh set), waits for the network list,
    ''' runs the job, and rethrows what failed there.
    ''' </summary>
    Private Shared Sub RunJob(ByVal job As Action(Of frmMain))
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Try
                                     Dim main As frmMain = Global.ZendaVan.My.MyProject.Forms.frmMain
                                     main.Show()
                                     Assert.True(WaitFor(Function() Network(main) IsNot Nothing), "the network list never came")
                                     job(main)
                                     main.Dispose()
                                 Catch ex As Exception
                                     failure = ex
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        For Each package As String In s_Packages
            File.Delete(package)
        Next
        s_Packages.Clear()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    Private Shared Function Network(ByVal main As frmMain) As Node
        Return main.AdvTree_networkPCs.FindNodeByName("Network")
    End Function

    Private Shared Function Texts(ByVal nodes As NodeCollection) As String()
        Return nodes.Cast(Of Node).Select(Function(n) n.Text).ToArray
    End Function

    Private Shared Sub Tick(ByVal main As frmMain, ByVal computer As String)
        main.AdvTree_networkPCs.FindNodeByName(computer).Checked = True
    End Sub

    ''' <summary>Install Now with this package and parameters, as user LAB\installer.</summary>
    Private Shared Sub StartInstall(ByVal main As frmMain, ByVal package As String, ByVal parameters As String)
        WhenShown(Of frmChoosePackage)(Sub(f)
                                           f.TXTLocation.Text = package
                                           f.TXTParameters.Text = parameters
                                           f.btnOK.PerformClick()
                                       End Sub)
        WhenShown(Of frmGenericPassword)(Sub(f)
                                             f.TXTUsername.Text = "LAB\installer"
                                             f.TXTPassword.Text = "secret"
                                             f.btnOK.PerformClick()
                                         End Sub)
        main.btnInstallNow.PerformClick()
    End Sub

    Private Shared ReadOnly s_Packages As New List(Of String)

    ''' <summary>A package file: an installer database's signature, or plain text.</summary>
    Private Shared Function WritePackage(ByVal isInstallerDatabase As Boolean) As String
        Dim thePath As String = Path.Combine(Path.GetTempPath(), "zendavan-" & Guid.NewGuid.ToString("N") & ".msi")
        s_Packages.Add(thePath)
        If isInstallerDatabase Then
            File.WriteAllBytes(thePath, New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1, 0, 0, 0, 0})
        Else
            File.WriteAllText(thePath, "not an installer database")
        End If
        Return thePath
    End Function

    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 15) As Boolean
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(10)
        Loop While DateTime.Now < deadline
        Return False
    End Function

    ''' <summary>Answers the next dialog of type T once it shows (a timer ticks inside a modal loop too).</summary>
    Private Shared Sub WhenShown(Of T As Form)(ByVal answer As Action(Of T))
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   Dim shown As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
                                   If shown Is Nothing Then Exit Sub
                                   timer.Dispose()
                                   answer(shown)
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Answers the next message box with the given result, noting its text.</summary>
    Private Shared Sub WhenMessageBox(ByVal result As DialogResult, ByVal texts As List(Of String))
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 20}
        AddHandler timer.Tick, Sub()
                                   Dim box As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Visible AndAlso f.GetType.Name = "MessageBoxForm")
                                   If box Is Nothing Then Exit Sub
                                   timer.Dispose()
                                   texts.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                                   box.DialogResult = result
                               End Sub
        timer.Start()
    End Sub

    ''' <summary>Where a cell shows on the tree.</summary>
    Private Shared Function PointOf(ByVal tree As AdvTree, ByVal target As Cell) As Drawing.Point
        For y As Integer = 0 To tree.ClientSize.Height - 1 Step 2
            For x As Integer = 0 To tree.ClientSize.Width - 1 Step 4
                If tree.GetCellAt(x, y) Is target Then Return New Drawing.Point(x + 2, y + 1)
            Next
        Next
        Throw New InvalidOperationException("the cell isn't shown")
    End Function

    ''' <summary>The tree's own handling of a left-button mouse event at a point.</summary>
    Private Shared Sub Mouse(ByVal tree As AdvTree, ByVal handler As String, ByVal at As Drawing.Point)
        GetType(Control).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(tree, {New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y, 0)})
    End Sub

End Class
