Imports Windows.ApplicationModel

''' <summary>
''' One installed store app for the user: its package, AppUserModelId and execution state, and the
''' launch, terminate and detect that PackageDiscovery and PackageBlocker ask of it.
''' </summary>
Public Class MetroPackage

    Public Enum AppAction
        LAUNCH
        TERMINATE
        REGISTER
        UNREGISTER
    End Enum

    ''' <summary>The native PACKAGE_EXECUTION_STATE values.</summary>
    Public Enum AppState As Integer
        UNKNOWN = 0
        RUNNING = 1
        SUSPENDING = 2
        SUSPENDED = 3
        TERMINATED = 4
    End Enum

    Private m_Package As Package

    Public Property AppUserModelId As String
    Public Property State As AppState
    ''' <summary>Set by Detect when the app was found running.</summary>
    Public Property Detected As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal pPackage As Package, ByVal pAppUserModelId As String, ByVal pState As AppState)
        m_Package = pPackage
        AppUserModelId = pAppUserModelId
        State = pState
    End Sub

    ''' <summary>The package's name, e.g. Microsoft.BingWeather.</summary>
    Public ReadOnly Property FriendlyName As String
        Get
            Return m_Package.Id.Name
        End Get
    End Property

    ''' <summary>The friendly name first, then the state and the AppUserModelId.</summary>
    Public ReadOnly Property PrintInfo As String
        Get
            Return FriendlyName & " " & State.ToString() & " " & AppUserModelId
        End Get
    End Property

    Public Sub Launch()
        PackageLaunchInterface.ActivateApplication(AppUserModelId)
        State = PackageStateInterface.GetPackageExecutionState(m_Package.Id.FullName)
    End Sub

    Public Sub Terminate()
        PackageStateInterface.TerminateProcess(m_Package.Id.FullName)
        State = PackageStateInterface.GetPackageExecutionState(m_Package.Id.FullName)
    End Sub

    ''' <summary>Flags the app (Detected) when it is running.</summary>
    Public Sub Detect()
        State = PackageStateInterface.GetPackageExecutionState(m_Package.Id.FullName)
        If State = AppState.RUNNING AndAlso Not Detected Then
            Detected = True
            LogToFile("Detected running: " & PrintInfo, "C:\MetroAppDebugOut.txt")
        End If
    End Sub
End Class
