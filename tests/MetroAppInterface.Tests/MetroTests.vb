Imports System.Xml.Serialization
Imports MetroAppInterface

''' <summary>The store-app helper's jobs, each with the service played by ServicePeer.</summary>
Public Class MetroTests

    Private Shared Function Send(ByVal command As String, ByVal field As String) As String
        Return New DorbeRo.clsNamedPipes(Nothing, 1).SendMessageToPipeServer("TaltetraNPMet" & Session, command & ChrW(1) & field, True)
    End Function

    <Fact>
    Public Sub Job1_PackagesDiscoveredAndReported()
        Dim ui = StartApp()
        Dim message As String = Service.Take("METROAPPDISCOVERY" & ChrW(2))
        Dim names = CType(New XmlSerializer(GetType(List(Of String))).Deserialize(New StringReader(message.Split(ChrW(2))(1))), List(Of String))
        Assert.Equal({"Contoso.Weather", "Contoso.Chess"}, names.ToArray())
        Dim packages = Form1.PackageDiscovery.PackagesDiscovered
        Assert.Equal("Contoso.Weather_8wekyb3d8bbwe!App", packages("Contoso.Weather").AppUserModelId)
        Assert.Equal(MetroPackage.AppState.SUSPENDED, packages("Contoso.Weather").State)
        Assert.Equal("Contoso.Chess_8wekyb3d8bbwe!App", packages("Contoso.Chess").AppUserModelId)
        Assert.Equal(MetroPackage.AppState.RUNNING, packages("Contoso.Chess").State)
        ' The search for an AppUserModelId leaves no empty key behind for a package that has none there.
        Assert.Null(Microsoft.Win32.Registry.Users.OpenSubKey(Sid & "\SOFTWARE\Classes\ActivatableClasses\Package\" & Chess))
        ' A later pass finds the packages it knows: it refreshes their state and reports nothing new.
        File.WriteAllText(PackagesFile, File.ReadAllText(PackagesFile).Replace(Weather & "|Suspended", Weather & "|Running"))
        Form1.PackageDiscovery.DiscoverPackages()
        Assert.Equal(MetroPackage.AppState.RUNNING, packages("Contoso.Weather").State)
        StopApp(ui)
        Assert.DoesNotContain(Service.Received, Function(m) m.StartsWith("METROAPPDISCOVERY"))
    End Sub

    <Fact>
    Public Sub Job1_StartThatFailsEndsTheHelper()
        Environment.SetEnvironmentVariable("METRO_PACKAGES_FILE", PackagesFile & ".missing")
        Try
            Dim ui As New Thread(Sub() MetroAppInterface.My.MyApplication.Main(New String() {})) With {.IsBackground = True}
            ui.SetApartmentState(ApartmentState.STA)
            ui.Start()
            Assert.True(ui.Join(60000))
        Finally
            Environment.SetEnvironmentVariable("METRO_PACKAGES_FILE", PackagesFile)
            Form1.PackageDiscovery.namedPipe.StopPipe()
            AliveTimer().Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Job2_RunsWhileTheServiceAnswers()
        Dim ui = StartApp()
        AliveTimer().Interval = 200
        Thread.Sleep(1000)
        Assert.True(ui.IsAlive)
        Assert.Equal("RESPONSECHECKFORMETROINTERFACE", Service.Take("RESPONSECHECK"))
        Service.AliveReply = "NO"
        Try
            Assert.True(ui.Join(60000))
            Assert.False(Form1.PackageDiscovery.namedPipe.PipeThreadAlive)
        Finally
            Service.AliveReply = "TRUE"
            AliveTimer().Stop()
        End Try
    End Sub

    <Fact>
    Public Sub Job3_LaunchAndTerminate()
        Dim ui = StartApp()
        Form1.PackageDiscovery.PerformActionOnMetroApp("Contoso.Weather", MetroPackage.AppAction.LAUNCH)
        Assert.Equal("RUNNING", StateOf(Weather))
        Assert.Equal(MetroPackage.AppState.RUNNING, Form1.PackageDiscovery.PackagesDiscovered("Contoso.Weather").State)
        Form1.PackageDiscovery.PerformActionOnMetroApp("Contoso.Weather", MetroPackage.AppAction.TERMINATE)
        Assert.Equal("TERMINATED", StateOf(Weather))
        StopApp(ui)
    End Sub

    <Fact>
    Public Sub Job4_BlockListOverThePipe()
        Dim ui = StartApp()
        Dim status As New ApplicationDataDLL.MetroBlockStatus
        status.Blocks.Add("Contoso.Chess")
        status.Detect.Add("Contoso.Weather")
        Assert.Equal("FALSE", Send("UPDATEBLOCKS", "not xml"))
        Assert.Equal("True", Send("UPDATEBLOCKS", ApplicationDataDLL.clsXMLSerialise.Serialise(status)))
        Form1.PackageDiscovery.PerformActionOnMetroApp("Contoso.Weather", MetroPackage.AppAction.LAUNCH)
        WaitFor(Function() StateOf(Chess) = "TERMINATED" AndAlso Form1.PackageDiscovery.PackagesDiscovered("Contoso.Weather").Detected)
        Assert.Equal("RUNNING", StateOf(Weather))
        ' UNBLOCKALL: Chess runs again undisturbed.
        Assert.Equal("True", Send("UNBLOCKALL", ""))
        Form1.PackageDiscovery.PerformActionOnMetroApp("Contoso.Chess", MetroPackage.AppAction.LAUNCH)
        Thread.Sleep(4000)
        Assert.Equal("RUNNING", StateOf(Chess))
        StopApp(ui)
    End Sub
End Class
