' Finds the current user's installed Store packages, keeps them in a dictionary keyed by friendly
' name, and reports the names to the service over a named pipe. The constructor creates the
' PackageBlocker, opens a pipe named after this process's session id, and starts a 30-second check
' that shuts the application down when the service gives no answer. DiscoverPackages adds packages
' whose app user model id it finds in the user's registry hive and refreshes the execution state
' of known ones. PrintPackages, PerformActionOnMetroApp and PackageBlocker's timer all read that
' same dictionary.
Imports System.Runtime.InteropServices
Imports Windows.ApplicationModel
Imports Windows.Management.Deployment
Imports System.Timers
Imports System.Collections.Generic
Imports Microsoft.Win32
Imports ApplicationDataDLL

Public Class PackageDiscovery

    ''' <summary>
    ''' ProcessIdToSessionId returns zero on failure. GetSessionIDOfApplication maps that to -1.
    ''' The kernel32 calls are not to be had here: the process's session id as this machine gives it.
    ''' </summary>
    Private Function ProcessIdToSessionId(ProcessId As UInteger, ByRef SessionId As UInteger) As Integer
        ' An unknown process id throws here. GetSessionIDOfApplication catches that and returns
        ' -1.
        SessionId = CUInt(Process.GetProcessById(CInt(ProcessId)).SessionId)
        Return 1
    End Function
    Private Function GetCurrentProcessId() As UInteger
        Return CUInt(Process.GetCurrentProcess().Id)
    End Function

    Private packageManager As PackageManager = New PackageManager
    Private packageBlocker As PackageBlocker
    ''' <summary>
    ''' Keyed by FriendlyName. This class only adds entries, so a package stays listed after it is
    ''' gone.
    ''' </summary>
    Private discoveredPackages As Dictionary(Of String, MetroPackage) = New Dictionary(Of String, MetroPackage)
    WithEvents taltetraResponseChecker As Timer
    Public namedPipe As clsNamedPipes

    Public Sub New()
        packageBlocker = New PackageBlocker
        StartNamedPipe()
        ' The service must answer the check every 30 seconds, otherwise CheckForResponseFromTaltetra
        ' exits the application.
        taltetraResponseChecker = New Timer(30000)
        taltetraResponseChecker.Start()
    End Sub

    Public ReadOnly Property PackagesDiscovered() As Dictionary(Of String, MetroPackage)
        Get
            Return discoveredPackages
        End Get
    End Property

    'named pipes
    Public Sub StartNamedPipe()
        Try
            ' The session id keeps pipe names apart per logon session; a failed lookup yields the
            ' name "TaltetraNPMet-1".
            Dim sessionId As Int32 = GetSessionIDOfApplication()
            'create a named pipe to receive commands
            If namedPipe Is Nothing Then
                ' Created once, so a later call starts the pipe again on the same object.
                namedPipe = New clsNamedPipes(Nothing, 2)
            End If
            namedPipe.StartPipe("TaltetraNPMet" & sessionId.ToString)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub updateBlocks(newBlocks As ApplicationDataDLL.MetroBlockStatus)
        ' Only stores the lists; the blocker's timer applies them on its next tick.
        packageBlocker.UpdateCurrentBlockState(newBlocks)

    End Sub

    Public Function DiscoverPackages() As Dictionary(Of String, MetroPackage)
        Dim pkgs As IEnumerable(Of Package) = packageManager.FindPackagesForUser("")
        Dim t As MetroPackage
        Dim aumid As String = ""
        Dim somethingsbeenadded As Boolean = False

        ' Starting the flag as True makes the first run report even when every package was already
        ' known; the check after the loop still needs at least one entry.
        If discoveredPackages.Count = 0 Then
            somethingsbeenadded = True
        End If

        For Each p As Package In pkgs
            t = New MetroPackage
            Try
                ' The dictionary is keyed by friendly name (the package's name).
                t = DoesPackageExist(p.Id.Name)
            Catch ex As Exception
                t.AppUserModelId = "Nothing"
            End Try

            ' "Nothing" is the marker DoesPackageExist gives for an unknown name. Only unknown
            ' packages go through the registry lookup; known ones just get their state queried
            ' again.
            If t.AppUserModelId = "Nothing" Then
                aumid = GetAUMIForPackage(p.Id.FullName)
                ' A package with no app user model id is not stored, so it is looked up again on
                ' every discovery.
                If Not aumid = String.Empty Then
                    'There could be an issue getting the state of metro apps if the version of windows doesn't support them
                    Try
                        t = New MetroPackage(p, aumid, PackageStateInterface.GetPackageExecutionState(p.Id.FullName))
                    Catch ex As Exception
                        ' The package is skipped for this run only and is retried on the next
                        ' call.
                        LogToFile("DiscoverPackages() - Error: " & ex.ToString, "C:\MetroAppDebugOut.txt")
                        Continue For
                    End Try
                    ' Two packages sharing a name keep the first one seen, yet the second still
                    ' sets the flag.
                    If Not discoveredPackages.ContainsKey(t.FriendlyName) Then
                        discoveredPackages.Add(t.FriendlyName, t)
                    End If
                    somethingsbeenadded = True
                End If
            Else
                t.State = PackageStateInterface.GetPackageExecutionState(p.Id.FullName)
            End If

        Next

        ' Sends only when this run added something (or the dictionary started empty), and never an
        ' empty list.
        If somethingsbeenadded AndAlso discoveredPackages.Count > 0 Then
            SendDiscoveredPackagesToServer()
        End If

        Return discoveredPackages

    End Function

    Private Function GeneratePackageListForTransport() As String
        Dim xList As List(Of String) = New List(Of String)

        For Each item In discoveredPackages
            xList.Add(item.Value.FriendlyName)
        Next

        ' Only the names travel, as an XML-serialised list of strings.
        Return clsXMLSerialise.Serialise(xList)

    End Function

    Public Sub SendDiscoveredPackagesToServer()
        ' The message is the tag, a Chr(2) separator, then the XML. Unlike the response check, the
        ' target has no session suffix and the reply is ignored.
        namedPipe.SendMessageToPipeServer("IMPERONPC", "METROAPPDISCOVERY" & Chr(2) & GeneratePackageListForTransport, False)
    End Sub

    Public Sub PrintPackages()
        ' The list is rebuilt after a fresh discovery, and that discovery may itself send the
        ' names to the service.
        Form1.ListBox1.Items.Clear()
        DiscoverPackages()

        For Each item In discoveredPackages
            If packageBlocker.isPackageBlocked(item.Value) Then
                Form1.ListBox1.Items.Add(item.Value.PrintInfo & " ---- Blocked")
            Else
                Form1.ListBox1.Items.Add(item.Value.PrintInfo)
            End If
        Next
    End Sub

    Public Sub PerformActionOnMetroApp(ByRef appIdFullName As String, ByRef actionToPerform As MetroPackage.AppAction)

        ' The key is matched against friendly names. Unknown keys, and actions other than LAUNCH
        ' and TERMINATE, do nothing.
        If discoveredPackages.ContainsKey(appIdFullName) Then
            Dim taragetPackage As MetroPackage = discoveredPackages.Item(appIdFullName)

            Select Case actionToPerform
                Case MetroPackage.AppAction.LAUNCH
                    taragetPackage.Launch()

                Case MetroPackage.AppAction.TERMINATE
                    taragetPackage.Terminate()
            End Select
        End If
    End Sub

    Private Function DoesPackageExist(ByRef appIdFullName As String) As MetroPackage
        Try
            If discoveredPackages.ContainsKey(appIdFullName) Then
                Return discoveredPackages.Item(appIdFullName)
            Else
                ' Not stored: a fresh object carrying the marker that tells DoesPackageExist's
                ' caller the name is unknown.
                Return New MetroPackage With {.AppUserModelId = "Nothing"}
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns String.Empty when neither registry layout holds an id for this full package name.
    ''' </summary>
    Private Function GetAUMIForPackage(pPackageIDFullname As String)
        Dim aumid As String = String.Empty


        Dim context As Security.Principal.WindowsImpersonationContext = Nothing

        context = Impersonation.StartImperosonation()

        Dim oUserAccount As System.Security.Principal.NTAccount = New System.Security.Principal.NTAccount(Environment.UserDomainName, Environment.UserName)
        Dim oUserSID As System.Security.Principal.SecurityIdentifier = AccountSid.SidOf(oUserAccount)

        ' The SID string is the key name of the user's hive under HKEY_USERS.
        Dim userSid As String = oUserSID.ToString

        ' The registry reads below run after impersonation ends. They reach the user's hive
        ' through HKEY_USERS with the SID rather than HKEY_CURRENT_USER.
        Impersonation.StopImperosonation(context)

        LogToFile(userSid & "\SOFTWARE\Classes\ActivatableClasses\Package\" & pPackageIDFullname & "\Server\", "C:\MetroAppDebugOut.txt")
        ' First layout: the first subkey under the package's Server key that holds AppUserModelId
        ' wins.
        Using regPack = Registry.Users.OpenSubKey(userSid & "\SOFTWARE\Classes\ActivatableClasses\Package\" & pPackageIDFullname & "\Server\")
            If Not regPack Is Nothing Then
                Dim packageIDs As String() = regPack.GetSubKeyNames
                For Each currentID In packageIDs
                    ' Disposed in Finally, so the early Return does not leak the key.
                    Dim key As RegistryKey = regPack.OpenSubKey(currentID)
                    Try
                        ' Read under the name it was checked by: Mono's registry, unlike Windows's,
                        ' tells the case of value names apart.
                        If Not key.GetValue("AppUserModelId") Is Nothing Then
                            aumid = key.GetValue("AppUserModelId").ToString
                            Return aumid
                        End If
                    Finally
                        If key IsNot Nothing Then
                            DirectCast(key, IDisposable).Dispose()
                        End If
                    End Try
                Next

            End If
        End Using

        ' Second layout, used only when the first found nothing: scan the class keys of the user's
        ' hive. CreateSubKey also creates the Classes key if it is missing.
        Using regPackClasses = Registry.Users.CreateSubKey(userSid & "\SOFTWARE\Classes\", RegistryKeyPermissionCheck.ReadSubTree)
            If Not regPackClasses Is Nothing Then

                Dim classIDs As String() = regPackClasses.GetSubKeyNames
                For Each currentClsID In classIDs
                    ' Any case of "AppX": Mono's registry hands key names back in lower case.
                    If currentClsID.IndexOf("AppX", StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Using reggPackIDs = Registry.Users.CreateSubKey(userSid & "\SOFTWARE\Classes\" & currentClsID, RegistryKeyPermissionCheck.ReadSubTree)
                            Dim packageIDs As String() = reggPackIDs.GetSubKeyNames
                            For Each currentID In packageIDs
                                Dim key As RegistryKey = reggPackIDs.OpenSubKey(currentID)
                                Try
                                    ' A subkey matches when its ApplicationName contains the full
                                    ' package name anywhere in its text.
                                    If Not key.GetValue("ApplicationName") Is Nothing AndAlso key.GetValue("ApplicationName").ToString.Contains(pPackageIDFullname) Then
                                        ' This layout's value name ends in "ID", not "Id" as in
                                        ' the first layout; the exact case matters under Mono.
                                        If Not key.GetValue("AppUserModelID") Is Nothing Then
                                            aumid = key.GetValue("AppUserModelID").ToString

                                            LogToFile("GetAUMIForPackage - Windows 10 method returned: " & aumid, "C:\MetroAppDebugOut.txt")

                                            Return aumid
                                        End If
                                    End If
                                Finally
                                    If key IsNot Nothing Then
                                        DirectCast(key, IDisposable).Dispose()
                                    End If
                                End Try
                            Next
                        End Using
                    End If
                Next

            End If
        End Using

        ' Empty here means neither layout matched.
        Return aumid

        'Try for Windows 8.1
        '   HKEY_CURRENT_USER\SOFTWARE\Classes\ActivatableClasses\Package\[packageFullID]\Server\[AUMIREG]
        'AUMIREG - AppUserModelID         REG_SZ

    End Function

    Public Function GetSessionIDOfApplication() As Int32
        Try
            Dim ProcessId As UInteger = GetCurrentProcessId()
            Dim SessionId As UInt32
            Dim success As Int32 = ProcessIdToSessionId(ProcessId, SessionId)


            ' The ProcessIdToSessionId here always returns 1, so in practice -1 comes only from
            ' the exception path.
            If success = 0 Then
                Return -1
            Else
                Return SessionId
            End If
        Catch ex As Exception
        End Try

        Return -1
    End Function

    '****taltetra response Checker****
    Private Sub CheckForResponseFromTaltetra() Handles taltetraResponseChecker.Elapsed
        ' Repeats every 30 seconds on a pool thread. Any reply other than exactly "TRUE",
        ' including Nothing, stops the pipe and ends the application.
        Dim checkReply As String = namedPipe.SendMessageToPipeServer("IMPERONPC" & GetSessionIDOfApplication(), "RESPONSECHECKFORMETROINTERFACE", True)
        If checkReply Is Nothing OrElse Not checkReply = "TRUE" Then
            namedPipe.StopPipe()
            ' On the UI thread: under Mono, Application.Exit from the timer's thread leaves the UI running.
            Application.OpenForms(0).BeginInvoke(New MethodInvoker(AddressOf Application.Exit))
        End If
    End Sub

End Class
