Imports System.Net
Imports System.Net.Sockets
Imports DorbeRo

''' <summary>The session helper (jobs 1-5), started once through Main, driven over its pipe.</summary>
Public Class HelperTests
    Private Shared ReadOnly s_Helper As New Lazy(Of frmUtilsParent)(Function() StartMain(Of frmUtilsParent)())
    Private ReadOnly helper As frmUtilsParent = s_Helper.Value

    Public Sub New()
        Agent.Clear()
    End Sub

    ''' <summary>Starts a broadcast to a teacher listening on 127.0.0.1 and returns the teacher's end.</summary>
    Private Function StartBroadcast() As TcpClient
        Dim teacher As New TcpListener(IPAddress.Loopback, 0)
        teacher.Start()
        Dim port As Integer = CType(teacher.LocalEndpoint, IPEndPoint).Port
        Assert.Equal("True", Send("BEGINBROADCAST", "127.0.0.1", "False", "Teacher", "True", "user", "pass", port))
        Dim accept = teacher.AcceptTcpClientAsync()
        Assert.True(accept.Wait(10000))
        teacher.Stop()
        Return accept.Result
    End Function

    <Fact>
    Public Sub Job1_HelperServesItsPipe()
        Assert.True(myNamedPipe.PipeThreadAlive)
        Assert.Equal("True", Send("NOSUCHCOMMAND", "x"))
        ' A second pipe object serves, and its StopPipe ends its listeners through the empty message.
        Dim other As New clsNamedPipes(Nothing, 2)
        other.StartPipe("DorbeRoTestPipe")
        Assert.Equal("Active: True", other.PipeThreadActive)
        Assert.Equal("True", other.SendMessageToPipeServer("DorbeRoTestPipe", "ENDBROADCAST" & ChrW(1), True))
        other.StopPipe()
        Assert.False(other.PipeThreadAlive)
    End Sub

    <Fact>
    Public Sub Job2_LockAndUnlock()
        Assert.Equal("FALSE", Send("LOCK", "secret"))
        OnUi(helper, Sub() helper.m_lock = Nothing)
        Dim image As String = Path.Combine(NewFolder(), "back.png")
        Using b As New Bitmap(4, 4)
            b.Save(image)
        End Using
        Assert.Equal("True", Send("LOCK", "secret", image, "Locked for the test", "255,0,128,0", image))
        Dim locks = FormsOf(Of frmLock)(helper)
        Assert.Equal(Screen.AllScreens.Length, locks.Count)
        Assert.Equal("Locked for the test", locks(0).lblInformation.Text)
        ' Shown with no reason set, a lock screen gives the default message.
        OnUi(helper, Sub()
                         Dim plain As New frmLock
                         plain.Show()
                         Assert.Equal("This computer has been locked", plain.ReasonLocked)
                         plain.Dispose()
                     End Sub)
        Assert.Equal(Color.FromArgb(255, 0, 128, 0), locks(0).TextColor)
        Assert.NotNull(locks(0).BackImage)
        Assert.True(iAmLocked)
        ' With the policy window open too, UNLOCK takes the lock screens away.
        Dim aup As String = Path.GetTempFileName()
        Send("SHOWAUP", aup)
        Assert.Equal("True", Send("UNLOCK", ""))
        Assert.Empty(FormsOf(Of frmLock)(helper))
        Assert.False(iAmLocked)
        OnUi(helper, Sub()
                         FormsOf(Of frmAUP)(helper).ForEach(Sub(f) f.Dispose())
                         helper.m_aup = Nothing
                     End Sub)
        ' When the lock was the last util, UNLOCK tells the agent UTILSDONE.
        Send("LOCK", "", "", "", "", "")
        Send("UNLOCK", "")
        Assert.Equal("UTILSDONE", Agent.Take())
        OnUi(helper, Sub()
                         FormsOf(Of frmLock)(helper).ForEach(Sub(f) f.Dispose())
                         helper.m_lock = Nothing
                     End Sub)

        ' The agent of the README (DorbeRoAgent serve, its pipes in a folder of their own) then ends
        ' the helper process it started, lock window and all, and starts a fresh one for the next LOCK.
        Dim pipes As String = NewFolder()
        Dim agentRun = Function(args As String) As Process
                           Dim info As New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DorbeRoAgent.exe"), args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
                           info.EnvironmentVariables("TMPDIR") = pipes
                           Return Process.Start(info)
                       End Function
        Dim sendLock = Function(command As String) agentRun("send " & command & " """" """" """" """" """"").StandardOutput.ReadToEnd().Trim()
        Dim agentOut As New Concurrent.BlockingCollection(Of String)
        Dim processes As New List(Of Process)
        Dim nextHelper = Function() As Process
                             Dim line As String = ""
                             While Not line.StartsWith("agent started the helper")
                                 Assert.True(agentOut.TryTake(line, 15000), "no helper started")
                             End While
                             processes.Add(Process.GetProcessById(CInt(line.Split(" "c).Last())))
                             Return processes.Last()
                         End Function
        Dim agentServe As Process = agentRun("serve " & pipes)
        AddHandler agentServe.OutputDataReceived, Sub(s, e) agentOut.Add(If(e.Data, ""))
        agentServe.BeginOutputReadLine()
        Try
            Dim first As Process = nextHelper()
            WaitFor(Function() sendLock("LOCK") = "True")
            Assert.Equal("True", sendLock("UNLOCK"))
            Dim second As Process = nextHelper()
            Assert.True(first.WaitForExit(10000))
            WaitFor(Function() sendLock("LOCK") = "True")
            Assert.False(second.HasExited)
        Finally
            processes.Add(agentServe)
            processes.Where(Function(p) Not p.HasExited).ToList().ForEach(Sub(p) p.Kill())
        End Try
    End Sub

    <Fact>
    Public Sub Job3_BroadcastViewedUntilTheLinkBreaks()
        Using teacher As TcpClient = StartBroadcast()
            Dim viewer = FormsOf(Of FRMRemoteBroadcast)(helper).Single()
            Assert.True(viewer.RC.Connected)
            Assert.Equal({"127.0.0.1"}, myIPList)
            Assert.Equal("True", Send("ENDBROADCAST", ""))
        End Using
        Assert.Equal("UTILSDONE", Agent.Take())
        WaitFor(Function() FormsOf(Of FRMRemoteBroadcast)(helper).Count = 0)
        OnUi(helper, Sub() helper.m_broadcast = Nothing)
    End Sub

    <Fact>
    Public Sub Job4_PolicyShownAndAnswerReported()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "Use the network kindly.")
        Assert.Equal("True", Send("SHOWAUP", file))
        Dim aup = FormsOf(Of frmAUP)(helper).Single()
        Assert.Equal("Use the network kindly.", aup.txtAUP.Text)
        Assert.False(IO.File.Exists(file))
        OnUi(helper, Sub() aup.btnAccept.PerformClick())
        ' Both go out at once without waiting, so either may arrive first.
        Assert.Equal({"UTILAUPSIGNATURE" & ChrW(2) & "TRUE", "UTILSDONE"}, {Agent.Take(), Agent.Take()}.OrderBy(Function(m) m, StringComparer.Ordinal))
        OnUi(helper, Sub()
                         aup.Dispose()
                         helper.m_aup = Nothing
                     End Sub)
    End Sub

    <Fact>
    Public Sub Job5_NetworkFlagBreaksTheBroadcast()
        Assert.Equal("FALSE", Send("NETAVAILCHG", "perhaps"))
        Using teacher As TcpClient = StartBroadcast()
            Assert.Equal("True", Send("NETAVAILCHG", "False"))
            Assert.False(isNetworkAvailble)
            teacher.ReceiveTimeout = 10000
            Assert.Equal(0, teacher.GetStream().Read(New Byte(0) {}, 0, 1))
        End Using
        Assert.Equal("UTILSDONE", Agent.Take())
        Assert.Equal("True", Send("NETAVAILCHG", "True"))
        Assert.True(isNetworkAvailble)
        OnUi(helper, Sub() helper.m_broadcast = Nothing)
    End Sub
End Class
