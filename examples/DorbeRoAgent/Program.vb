Imports System.IO.Pipes
Imports System.Text
Imports System.Threading

''' <summary>
''' Plays the service agent that 007 DorbeRo and 004 MetroAppInterface talk to (not in the tree).
'''   send COMMAND [field ...]       sends COMMAND Chr(1) fields to DorbeRo's pipe and prints the reply
'''   metro COMMAND [field]          the same to MetroAppInterface's pipe
'''   seed                           writes, in the (Mono) registry, the AppUserModelId NAME_PUBLISHER!App
'''                                  of each package in the METRO_PACKAGES_FILE file, where 004 reads it
'''   serve FOLDER [USERS] [FILE]    serves the agent's pipes IMPERONPC and IMPERONPC + session id: prints
'''                                  what arrives; starts the session helper DorbeRo.exe beside it, and on
'''                                  UTILSDONE ends it and starts a fresh one; answers the Metro alive
'''                                  check TRUE; SENDFILE fetches
'''                                  the file into FOLDER; COLLECTFILE ASK is accepted; GETTICKEDUSERS
'''                                  answers USERS (default PC01) and each user then sends FILE as
'''                                  "USER - name" (a user with no FILE declines: "USER - cancel")
''' </summary>
Module Program
    ReadOnly Session As Integer = DorbeRo.clsUtils.GetSessionIDOfApplication()
    Dim collectPort As Integer
    Dim helper As Process

    Function Main(ByVal args() As String) As Integer
        If args.Length >= 2 AndAlso (args(0) = "send" OrElse args(0) = "metro") Then
            Dim message As String = args(1) & ChrW(1) & String.Join(ChrW(1), args.Skip(2))
            Console.WriteLine(New DorbeRo.clsNamedPipes(Nothing, 1).SendMessageToPipeServer(If(args(0) = "send", "TaltetraNPUtils", "TaltetraNPMet") & Session, message, True))
            Return 0
        ElseIf args.Length = 1 AndAlso args(0) = "seed" Then
            Dim sid As String = MetroAppInterface.AccountSid.SidOf(New Security.Principal.NTAccount(Environment.UserDomainName, Environment.UserName)).ToString()
            For Each package In New Windows.Management.Deployment.PackageManager().FindPackagesForUser("")
                Microsoft.Win32.Registry.Users.CreateSubKey(sid & "\SOFTWARE\Classes\ActivatableClasses\Package\" & package.Id.FullName & "\Server\App").SetValue("AppUserModelId", package.Id.FamilyName & "!App")
                Console.WriteLine(package.Id.FullName & " -> " & package.Id.FamilyName & "!App")
            Next
            Return 0
        ElseIf args.Length >= 2 AndAlso args(0) = "serve" Then
            Serve(args(1), If(args.Length > 2, args(2), "PC01"), If(args.Length > 3, args(3), ""))
            Return 0
        End If
        Console.Error.WriteLine("usage: DorbeRoAgent send|metro COMMAND [field ...] | seed | serve FOLDER [USERS] [FILE]")
        Return 2
    End Function

    Sub Serve(ByVal folder As String, ByVal users As String, ByVal file As String)
        StartHelper()
        Dim service As New Thread(Sub() ServePipe("IMPERONPC", folder, users, file)) With {.IsBackground = True}
        service.Start()
        ServePipe("IMPERONPC" & Session, folder, users, file)
    End Sub

    Sub ServePipe(ByVal name As String, ByVal folder As String, ByVal users As String, ByVal file As String)
        Console.WriteLine("agent serving pipe " & name)
        Dim server As New NamedPipeServerStream(name, PipeDirection.InOut, -1, PipeTransmissionMode.Byte)
        Do
            server.WaitForConnection()
            Dim connected As NamedPipeServerStream = server
            server = New NamedPipeServerStream(name, PipeDirection.InOut, -1, PipeTransmissionMode.Byte)
            ThreadPool.QueueUserWorkItem(Sub() Answer(connected, folder, users, file))
        Loop
    End Sub

    ''' <summary>Starts the session helper, as the service does in the user's session.</summary>
    Sub StartHelper()
        helper = Process.Start(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DorbeRo.exe"))
        Console.WriteLine("agent started the helper, process " & helper.Id)
    End Sub

    ''' <summary>One message, one reply per connection; the transfer follows once the reply is out.</summary>
    Sub Answer(ByVal pipe As NamedPipeServerStream, ByVal folder As String, ByVal users As String, ByVal file As String)
        Using pipe
            Dim buffer(65535) As Byte
            Dim count As Integer = pipe.Read(buffer, 0, buffer.Length)
            If count = 0 Then Return
            Dim message As String = Encoding.UTF8.GetString(buffer, 0, count)
            Console.WriteLine("agent got: " & message.Replace(ChrW(1), " | ").Replace(ChrW(2), " :: "))
            Dim reply As String = "True"
            Dim fields() As String = message.Split(ChrW(2), ChrW(1))
            If fields(0) = "COLLECTFILE" Then collectPort = CInt(fields(2))
            If fields(0) = "GETTICKEDUSERS" Then reply = users
            If fields(0) = "RESPONSECHECKFORMETROINTERFACE" Then reply = "TRUE"
            Dim answer() As Byte = Encoding.UTF8.GetBytes(reply)
            pipe.Write(answer, 0, answer.Length)
            pipe.Dispose()
            If fields(0) = "UTILSDONE" Then
                ' The last util ended: the helper is left for the agent to end.
                helper.Kill()
                helper.WaitForExit()
                StartHelper()
            ElseIf fields(0) = "SENDFILE" Then
                ' The port is the ninth field, or the last one in the Mac mode.
                Dim client As New FileTransferClient.Client With {.RemoteIP = "127.0.0.1", .RemotePort = CInt(If(fields.Length > 9, fields(8), fields.Last())), .RecvFolder = folder & "/"}
                client.TheFileCompleteDelegate = Sub(received) Console.WriteLine("agent received " & received)
                client.Connect()
            ElseIf fields(0) = "GETTICKEDUSERS" Then
                For Each user In users.Split(","c)
                    Dim client As New FileTransferClient.Client With {.RemoteIP = "127.0.0.1", .RemotePort = collectPort}
                    client.FileName = If(file = "", Path.GetTempFileName(), file)
                    client.FileNameForServer = user & " - " & If(file = "", "cancel", Path.GetFileName(file))
                    client.Connect()
                    client.Send()
                    Console.WriteLine("agent sent " & client.FileNameForServer)
                Next
            End If
        End Using
    End Sub
End Module
