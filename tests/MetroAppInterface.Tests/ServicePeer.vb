Imports System.Collections.Concurrent
Imports System.IO.Pipes
Imports System.Text
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the service: serves the pipes IMPERONPC (the package list) and IMPERONPC + session id (the
''' alive check), one message and one reply per connection.
''' </summary>
Public Class ServicePeer
    Public ReadOnly Received As New BlockingCollection(Of String)
    Public AliveReply As String = "TRUE"

    Private ReadOnly listening As CountdownEvent

    Public Sub New(ByVal ParamArray names() As String)
        listening = New CountdownEvent(names.Length)
        For Each name In names
            Dim t As New Thread(Sub() Serve(name)) With {.IsBackground = True}
            t.Start()
        Next
        listening.Wait()
    End Sub

    Private Sub Serve(ByVal name As String)
        Dim server As New NamedPipeServerStream(name, PipeDirection.InOut, -1, PipeTransmissionMode.Byte)
        listening.Signal()
        Do
            server.WaitForConnection()
            Dim connected As NamedPipeServerStream = server
            server = New NamedPipeServerStream(name, PipeDirection.InOut, -1, PipeTransmissionMode.Byte)
            ThreadPool.QueueUserWorkItem(Sub() Answer(connected))
        Loop
    End Sub

    Private Sub Answer(ByVal pipe As NamedPipeServerStream)
        Using pipe
            Dim buffer(65535) As Byte
            Dim count As Integer = pipe.Read(buffer, 0, buffer.Length)
            If count = 0 Then Return
            Dim message As String = Encoding.UTF8.GetString(buffer, 0, count)
            Dim reply() As Byte = Encoding.UTF8.GetBytes(If(message = "RESPONSECHECKFORMETROINTERFACE", AliveReply, "True"))
            pipe.Write(reply, 0, reply.Length)
            Received.Add(message)
        End Using
    End Sub

    ''' <summary>The next message that starts with the prefix, or Nothing after 60 seconds.</summary>
    Public Function Take(ByVal prefix As String) As String
        Dim message As String = Nothing
        Dim until As Date = Now.AddSeconds(60)
        While Received.TryTake(message, 60000) AndAlso Now < until
            If message.StartsWith(prefix) Then Return message
        End While
        Return Nothing
    End Function
End Class

Public Module Shared_
    Public ReadOnly Session As Integer = Process.GetCurrentProcess().SessionId
    Public ReadOnly Service As ServicePeer
    Public ReadOnly PackagesFile As String = Path.GetTempFileName()
    Public Const Weather As String = "Contoso.Weather_1.0.0.0_x64__8wekyb3d8bbwe"
    Public Const Chess As String = "Contoso.Chess_2.1.0.0_x64__8wekyb3d8bbwe"
    Public ReadOnly Sid As String

    Sub New()
        ' Mono's registry for this run, seeded with the AppUserModelIds the two ways Windows keeps
        ' them: under ActivatableClasses (Windows 8) and in an AppX class (Windows 10).
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "metro-registry-" & Guid.NewGuid().ToString("N"))).FullName)
        Environment.SetEnvironmentVariable("METRO_PACKAGES_FILE", PackagesFile)
        Sid = MetroAppInterface.AccountSid.SidOf(New Security.Principal.NTAccount(Environment.UserDomainName, Environment.UserName)).ToString()
        Registry.Users.CreateSubKey(sid & "\SOFTWARE\Classes\ActivatableClasses\Package\" & Weather & "\Server\App").SetValue("AppUserModelId", "Contoso.Weather_8wekyb3d8bbwe!App")
        Using appx = Registry.Users.CreateSubKey(sid & "\SOFTWARE\Classes\AppX4hxtad77fbk3\Application")
            appx.SetValue("ApplicationName", "@{" & Chess & "?ms-resource://Chess/Resources/AppName}")
            appx.SetValue("AppUserModelID", "Contoso.Chess_8wekyb3d8bbwe!App")
        End Using
        Service = New ServicePeer("IMPERONPC", "IMPERONPC" & Session)
    End Sub

    ''' <summary>Writes the packages file: Weather suspended, Chess running, and one with no AppUserModelId.</summary>
    Public Sub ResetPackages()
        File.WriteAllLines(PackagesFile, {Weather & "|Suspended", Chess & "|Running", "Contoso.Unlisted_1.0.0.0_x64__8wekyb3d8bbwe|Running"})
    End Sub

    Public Function StateOf(ByVal fullName As String) As String
        Return File.ReadAllLines(PackagesFile).Single(Function(l) l.StartsWith(fullName & "|")).Split("|"c)(1)
    End Function

    ''' <summary>Starts the helper through its Main on a UI thread of its own; returns that thread.</summary>
    Public Function StartApp() As Thread
        ResetPackages()
        MetroAppInterface.Form1.PackageDiscovery = Nothing
        Dim ui As New Thread(Sub() MetroAppInterface.My.MyApplication.Main(New String() {})) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        WaitFor(Function() MetroAppInterface.Form1.PackageDiscovery IsNot Nothing AndAlso MetroAppInterface.Form1.PackageDiscovery.namedPipe.PipeThreadAlive AndAlso MetroAppInterface.Form1.PackageDiscovery.PackagesDiscovered.Count = 2)
        Return ui
    End Function

    ''' <summary>The helper's 30-second alive-check timer.</summary>
    Public Function AliveTimer() As Timers.Timer
        Return CType(GetType(MetroAppInterface.PackageDiscovery).GetProperty("taltetraResponseChecker", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(MetroAppInterface.Form1.PackageDiscovery), Timers.Timer)
    End Function

    ''' <summary>Ends the helper as its alive check would, and waits for its thread.</summary>
    Public Sub StopApp(ByVal ui As Thread)
        AliveTimer().Stop()
        MetroAppInterface.Form1.PackageDiscovery.namedPipe.StopPipe()
        Dim form = Application.OpenForms.OfType(Of MetroAppInterface.Form1)().First()
        form.Invoke(Sub() form.Close())
        Assert.True(ui.Join(60000))
    End Sub

    Public Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(60)
        While Not condition()
            If Now > until Then Throw New TimeoutException("condition not met")
            Thread.Sleep(50)
        End While
    End Sub
End Module
