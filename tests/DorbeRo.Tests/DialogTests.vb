Imports System.Collections.Concurrent
Imports DevComponents.AdvTree
Imports DorbeRo

''' <summary>
''' The console dialogs (jobs 6-9), each started through Main; the agent answers on its pipe and
''' does its side of the file transfer with FileTransferClient.
''' </summary>
Public Class DialogTests
    Private ReadOnly source As String = NewFolder()
    Private ReadOnly received As String = NewFolder()
    Private ReadOnly got As New BlockingCollection(Of String)

    Public Sub New()
        Agent.Clear()
        ' The agent's client fetches what a SENDFILE offers into the received folder.
        Agent.Reply = Function(message)
                          If message.StartsWith("SENDFILE") Then
                              ' The port is the eighth field, or the last one in the Mac mode.
                              Dim f() As String = message.Split(ChrW(1))
                              Dim client As New FileTransferClient.Client With {.RemoteIP = "127.0.0.1", .RemotePort = CInt(If(f.Length > 8, f(7), f.Last())), .RecvFolder = received & "/"}
                              client.TheFileCompleteDelegate = Sub(name) got.Add(name)
                              ' Like the agent, the users' machines fetch the file once the dialog has its answer.
                              ThreadPool.QueueUserWorkItem(Sub()
                                                               Thread.Sleep(500)
                                                               client.Connect()
                                                           End Sub)
                          End If
                          Return "True"
                      End Function
    End Sub

    ''' <summary>Opens the dialog through Main and selects the given paths in its file browser.</summary>
    Private Function OpenSendFile(ByVal mode As String, ParamArray paths() As String) As FRMSendFile
        MACInstallMode = False
        Dim form = StartMain(Of FRMSendFile)(mode)
        OnUi(form, Sub()
                       form.FileFolderBrowser1.StartCustomFolderBrowser(source, "Source")
                       Dim tree = CType(form.FileFolderBrowser1.Controls.Find("tv", True)(0), AdvTree)
                       For Each p In paths
                           tree.SelectedNodes.Add(tree.FindNodeByName(p))
                       Next
                   End Sub)
        Return form
    End Function

    <Fact>
    Public Sub Job6_SendFilesAndFoldersToTheTickedUsers()
        Dim notes As String = Path.Combine(source, "notes.txt")
        Dim project As String = Path.Combine(source, "Project")
        File.WriteAllText(notes, "homework")
        Directory.CreateDirectory(project)
        File.WriteAllText(Path.Combine(project, "plan.txt"), "plan")
        Dim form = OpenSendFile("/SENDFILE", notes, project)
        Dim stopTimer = CType(GetType(FRMSendFile).GetField("stopTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(form), Timers.Timer)
        stopTimer.Interval = 500
        OnUi(form, Sub() form.btnSend.PerformClick())

        Dim fields() As String = Agent.Take().Split(ChrW(2), ChrW(1))
        Assert.Equal({"SENDFILE", ".\", "False", "", "", "", ""}, {fields(0), fields(2), fields(3), fields(4), fields(5), fields(6), fields(7)})
        Assert.True(CInt(fields(8)) >= 30020)
        Assert.Equal({"True", notes & ", " & project}, {fields(9), fields(10)})
        Dim zip As String = Nothing
        Assert.True(got.TryTake(zip, 15000))
        Using archive = Ionic.Zip.ZipFile.Read(zip)
            Dim names = archive.Entries.Where(Function(en) Not en.IsDirectory).Select(Function(en) en.FileName.TrimStart("."c, "/"c)).OrderBy(Function(n) n, StringComparer.Ordinal)
            Assert.Equal({"Project/plan.txt", "notes.txt"}, names)
        End Using
        WaitFor(Function() OnUi(form, Function() form.PBSend.Value = 100))
        WaitFor(Function() Not File.Exists(fields(1)))
        OnUi(form, Sub() form.Close())
    End Sub

    <Fact>
    Public Sub Job7_MacInstallerSentAsItIs()
        Dim installer As String = Path.Combine(source, "Tool.pkg")
        IO.File.WriteAllBytes(installer, {1, 2, 3, 4, 5})
        Dim form = OpenSendFile("/MACINSTALL", installer)
        Assert.True(MACInstallMode)
        OnUi(form, Sub() form.ButtonX1.PerformClick())

        Dim message As String = Agent.Take()
        Dim port As String = message.Split(ChrW(1)).Last()
        Assert.Equal("SENDFILE" & ChrW(2) & String.Join(ChrW(1), {installer, ".", "True", "", "", "INSTALL", port}), message)
        Dim file As String = Nothing
        Assert.True(got.TryTake(file, 15000))
        Assert.Equal({"Tool.pkg"}, {Path.GetFileName(file)})
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, IO.File.ReadAllBytes(file))
        OnUi(form, Sub() form.Close())
    End Sub

    <Fact>
    Public Sub Job8_CollectFilesFromTheTickedUsers()
        Dim downloads As String = NewFolder()
        Dim work As String = Path.Combine(source, "work.zip")
        Using archive As New Ionic.Zip.ZipFile
            archive.AddEntry("essay.txt", "my essay")
            archive.Save(work)
        End Using
        Dim declined As String = Path.Combine(source, "none")
        File.WriteAllText(declined, "")
        Dim port As Integer
        Agent.Reply = Function(message)
                          If message.StartsWith("COLLECTFILE" & ChrW(2) & "ASK") Then port = CInt(message.Split(ChrW(1))(1))
                          If message <> "GETTICKEDUSERS" Then Return "True"
                          ThreadPool.QueueUserWorkItem(Sub()
                                                           SendToServer(port, work, "PC01 - work.zip")
                                                           SendToServer(port, declined, "PC02 - cancel")
                                                       End Sub)
                          Return "PC01,PC02,PC03"
                      End Function
        Dim form = StartMain(Of frmCollectFile)("/COLLECTFILE")
        OnUi(form, Sub()
                       form.CheckBoxX1.Checked = True
                       form.TextBoxX1.Text = downloads
                       form.BTNCollect.PerformClick()
                   End Sub)

        Dim dot = Function(user As String) OnUi(form, Function() CType(form.ClientFeedback.Nodes.Cast(Of Node).Single(Function(n) n.Text = user).Cells(1).Images.Image, Bitmap).GetPixel(4, 4).ToArgb())
        WaitFor(Function() dot("PC01") = Color.FromArgb(0, 160, 0).ToArgb() AndAlso dot("PC02") = Color.FromArgb(255, 140, 0).ToArgb())
        Assert.Equal(Color.FromArgb(128, 128, 128).ToArgb(), dot("PC03"))
        Dim folder As String = Directory.GetDirectories(downloads, "PC01-*").Single()
        Assert.Equal("my essay", File.ReadAllText(Path.Combine(folder, "essay.txt")))
        Assert.Empty(Directory.GetFiles(downloads))
        OnUi(form, Sub() form.Close())
    End Sub

    <Fact>
    Public Sub Job9_DownloadsFolderOpenedWithThisMachinesOpener()
        Dim downloads As String = NewFolder()
        Dim bin As String = NewFolder()
        Dim opened As String = Path.Combine(bin, "opened.txt")
        File.WriteAllText(Path.Combine(bin, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > '" & opened & "'" & vbLf)
        Process.Start("chmod", "+x " & Path.Combine(bin, "xdg-open")).WaitForExit()
        Environment.SetEnvironmentVariable("PATH", bin & ":" & Environment.GetEnvironmentVariable("PATH"))
        Agent.Reply = Function(message) If(message = "GETTICKEDUSERS", "PC01", "True")
        Dim form = StartMain(Of frmCollectFile)("/COLLECTFILE")
        ' A double click on a user's node opens the downloads folder (that user's folder once
        ' their files are in).
        OnUi(form, Sub()
                       form.CheckBoxX1.Checked = True
                       form.TextBoxX1.Text = downloads
                       form.BTNCollect.PerformClick()
                       Dim args As New TreeNodeMouseEventArgs(form.ClientFeedback.Nodes(0), MouseButtons.Left, 2, 0, 0, 0)
                       GetType(frmCollectFile).GetMethod("ClientFeedback_NodeDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {form.ClientFeedback, args})
                   End Sub)
        WaitFor(Function() File.Exists(opened) AndAlso File.ReadAllText(opened).Trim() = downloads)
        OnUi(form, Sub() form.Close())
    End Sub

    ''' <summary>A user's machine sending a file to the collecting dialog's server.</summary>
    Private Shared Sub SendToServer(ByVal port As Integer, ByVal file As String, ByVal nameForServer As String)
        Dim client As New FileTransferClient.Client With {.RemoteIP = "127.0.0.1", .RemotePort = port, .FileName = file, .FileNameForServer = nameForServer}
        client.Connect()
        client.Send()
    End Sub
End Class
