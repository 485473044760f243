' Stand-in for the two Windows COM classes behind 004 MetroAppInterface's interfaces:
' PackageDebugSettings (IPackageDebugSettings: a package's execution state, terminating it) and
' ApplicationActivationManager (IApplicationActivationManager: launching an app by its
' AppUserModelId). There is no COM here; written from 004's calls, only the members it calls do
' work, on the packages of the METRO_PACKAGES_FILE file (see WindowsRuntime.vb). The classes
' implement 004's own interfaces, so they are compiled into MetroAppInterface.
Imports MetroAppInterface.PackageStateInterface

Namespace Global.MetroAppInterface
    Public Class PackageDebugSettings
        Implements IPackageDebugSettings

        Private Const S_OK As Integer = 0
        Private Const E_INVALIDARG As Integer = &H80070057

        Public Function GetPackageExecutionState(packageFullName As String, ByRef state As MetroPackage.AppState) As Integer Implements IPackageDebugSettings.GetPackageExecutionState
            Dim packages = PackagesFile.Read()
            If Not packages.ContainsKey(packageFullName) Then Return E_INVALIDARG
            state = packages(packageFullName)
            Return S_OK
        End Function

        ''' <summary>Ends the package's app: its state becomes TERMINATED.</summary>
        Public Function TerminateAllProcesses(packageFullName As String) As Integer Implements IPackageDebugSettings.TerminateAllProcesses
            Return If(PackagesFile.SetState(packageFullName, MetroPackage.AppState.TERMINATED), S_OK, E_INVALIDARG)
        End Function

        ' Not called by 004.
        Public Function EnableDebugging(packageFullName As String, debuggerCommandLine As String, environment As IntPtr) As Integer Implements IPackageDebugSettings.EnableDebugging
            Throw New NotImplementedException()
        End Function
        Public Function DisableDebugging(packageFullName As String) As Integer Implements IPackageDebugSettings.DisableDebugging
            Throw New NotImplementedException()
        End Function
        Public Function Suspend(packageFullName As String) As Integer Implements IPackageDebugSettings.Suspend
            Throw New NotImplementedException()
        End Function
        Public Function IResume(packageFullName As String) As Integer Implements IPackageDebugSettings.IResume
            Throw New NotImplementedException()
        End Function
        Public Function SetTargetSessionId(sessionId As Integer) As Integer Implements IPackageDebugSettings.SetTargetSessionId
            Throw New NotImplementedException()
        End Function
        Public Function EnumerageBackgroundTasks(packageFullName As String, ByRef taskCount As UInteger, ByRef Ptr As Integer, ByRef array() As String) As Integer Implements IPackageDebugSettings.EnumerageBackgroundTasks
            Throw New NotImplementedException()
        End Function
        Public Function ActivateBackgroundTask(something As IntPtr) As Integer Implements IPackageDebugSettings.ActivateBackgroundTask
            Throw New NotImplementedException()
        End Function
        Public Function StartServicing(packageFullName As String) As Integer Implements IPackageDebugSettings.StartServicing
            Throw New NotImplementedException()
        End Function
        Public Function StopServicing(packageFullName As String) As Integer Implements IPackageDebugSettings.StopServicing
            Throw New NotImplementedException()
        End Function
        Public Function StartSessionRedirection(packageFullName As String, sessionId As UInteger) As Integer Implements IPackageDebugSettings.StartSessionRedirection
            Throw New NotImplementedException()
        End Function
        Public Function StopSessionRedirection(packageFullName As String) As Integer Implements IPackageDebugSettings.StopSessionRedirection
            Throw New NotImplementedException()
        End Function
        Public Function RegisterForPackageStateChanges(packageFullName As String, PackageExecutionStateChangeNotification As IntPtr, ByRef pdwCookie As UInteger) As Integer Implements IPackageDebugSettings.RegisterForPackageStateChanges
            Throw New NotImplementedException()
        End Function
        Public Function UnregisterForPackageStateChanges(dwCookie As UInteger) As Integer Implements IPackageDebugSettings.UnregisterForPackageStateChanges
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ApplicationActivationManager
        Implements PackageLaunchInterface.IApplicationActivationManager

        ''' <summary>
        ''' Starts the app whose package family (the AppUserModelId before "!") is in the file: its
        ''' state becomes RUNNING. E_INVALIDARG when no package has that family.
        ''' </summary>
        Public Function ActivateApplication(appUserModelId As String, arguments As String, options As PackageLaunchInterface.ACTIVATEOPTIONS, ByRef processId As Integer) As Integer Implements PackageLaunchInterface.IApplicationActivationManager.ActivateApplication
            Dim family As String = appUserModelId.Split("!"c)(0)
            For Each fullName As String In PackagesFile.Read().Keys
                If New Windows.ApplicationModel.PackageId With {.FullName = fullName}.FamilyName = family Then
                    PackagesFile.SetState(fullName, MetroPackage.AppState.RUNNING)
                    Return 0
                End If
            Next
            Return &H80070057
        End Function
    End Class
End Namespace
