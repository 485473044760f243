Imports System.Runtime.InteropServices

Partial Public Class PackageStateInterface

#Region "COM Interfaces"

    ''' <summary>
    ''' Calls bind by vtable slot, not by name. The methods must keep the native order and none may
    ''' be removed, even if unused here.
    ''' </summary>
    <ComImport(), Guid("F27C3930-8029-4AD1-94E3-3DBA417810C1"),
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IPackageDebugSettings

        ' HRESULT EnableDebugging(
        ' [in] PCWSTR packageFullName,
        ' [in] PCWSTR debuggerCommandLine,
        ' [in] PCWSTR environment
        ' );
        Function EnableDebugging(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String,
                                 <MarshalAs(UnmanagedType.LPWStr)> debuggerCommandLine As String,
                                 environment As IntPtr) As Integer

        ' HRESULT DisableDebugging(
        ' [in] PCWSTR packageFullName
        ' );
        Function DisableDebugging(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String) As Integer

        ' HRESULT Suspend(
        ' [in] PCWSTR packageFullName
        ' );
        Function Suspend(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String) As Integer

        ' HRESULT Resume(
        ' [in] PCWSTR packageFullName
        ' );
        Function IResume(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String) As Integer

        ' HRESULT TerminateAllProcesses(
        ' [in] PCWSTR packageFullName
        ' );
        Function TerminateAllProcesses(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String) As Integer

        ' HRESULT SetTargetSessionId(
        ' [in] ULONG sessionId
        ' );
        Function SetTargetSessionId(ByVal sessionId As Integer) As Integer

        ' HRESULT EnumerateBackgroundTasks(
        ' [in] PCWSTR packageFullName,
        ' [out] ULONG* taskCount,
        ' [out, size_is(,*taskCount)] ULONG** taskIds,
        ' [out, size_is(*taskCount,)] PWSTR** taskNames
        ' );
        Function EnumerageBackgroundTasks(
                                         <MarshalAs(UnmanagedType.LPWStr)> packageFullName As String,
                                        ByRef taskCount As UInt32,
                                         ByRef Ptr As Integer,
                                         ByRef array() As String
                                         ) As Integer

        ' HRESULT ActivateBackgroundTask(
        ' [in] ULONG* something
        ');
        Function ActivateBackgroundTask(something As IntPtr) As Integer

        ' HRESULT StartServicing(
        ' [in] PCWSTR PackageFullName
        ' );
        Function StartServicing(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String) As Integer

        ' HRESULT StopServicing(
        ' [in] PCWSTR PackageFullName
        ' );
        Function StopServicing(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String) As Integer


        ' HRESULT StartSessionRedirection(
        ' [in] PCWSTR packageFullName,
        ' [in] ULONG sessionId
        ' );
        Function StartSessionRedirection(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String, sessionId As UInt32) As Integer

        ' HRESULT StopSessionRedirection(
        ' [in] PCWSTR packageFullName
        ' );
        Function StopSessionRedirection(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String) As Integer

        ' HRESULT GetPackageExecutionState(
        ' [in] PCWSTR packageFullName,
        ' [out] PACKAGE_EXECUTION_STATE state
        ' );
        Function GetPackageExecutionState(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String, ByRef state As MetroPackage.AppState
                                         ) As Integer

        ' HRESULT RegisterForPackageStateChanges(
        '[in] PCWSTR packageFullName,
        ' [in] IPackageExecutionStateChangeNotification * pExecutionStateChangeNotification,
        ' [out] DWORD* pdwCookie
        ');
        Function RegisterForPackageStateChanges(<MarshalAs(UnmanagedType.LPWStr)> packageFullName As String,
                                                PackageExecutionStateChangeNotification As IntPtr,
                                                ByRef pdwCookie As UInteger) As Integer

        ' HRESULT UnregisterForPackageStateChanges(
        ' [in] DWORD dwCookie
        ' );
        Function UnregisterForPackageStateChanges(ByVal dwCookie As UInteger) As Integer

    End Interface

#End Region

#Region "Class"

    ''' <summary>
    ''' Returns the native HRESULT. The cookie it fills in is the value
    ''' UnregisterForPackageStateChanges expects.
    ''' </summary>
    Public Shared Function RegisterForPackageStateChanges(ByRef packageFullName As String, PackageExecutionStateChangeNotification As MetroPackage, ByRef pdwCookie As UInteger) As Integer

        Dim packagePtr As IntPtr
        Dim hresult As Integer = 0
        ' Each call creates a fresh PackageDebugSettings COM object. Nothing is cached between
        ' calls.
        Dim packageDebugSettingsObj = New PackageDebugSettings()
        Dim packageDebugSettingsFinObj As IPackageDebugSettings = DirectCast(packageDebugSettingsObj, IPackageDebugSettings)

        Marshal.StructureToPtr(PackageExecutionStateChangeNotification, packagePtr, True)

        hresult = packageDebugSettingsFinObj.RegisterForPackageStateChanges(packageFullName, packagePtr, pdwCookie)

        Return hresult

    End Function

    ''' <summary>
    ''' dwCookie must be a value filled in by RegisterForPackageStateChanges.
    ''' </summary>
    Public Shared Function UnregisterForPackageStateChanges(dwCookie As UInteger) As Integer
        Dim packageDebugSettingsObj = New PackageDebugSettings()
        Dim packageDebugSettingsFinObj As IPackageDebugSettings = DirectCast(packageDebugSettingsObj, IPackageDebugSettings)

        Return packageDebugSettingsFinObj.UnregisterForPackageStateChanges(dwCookie)
    End Function

    ''' <summary>
    ''' A failure of the query itself yields UNKNOWN. Creating the COM object is outside the Try, so
    ''' a failure there still reaches the caller, as at the refresh call in DiscoverPackages.
    ''' </summary>
    Public Shared Function GetPackageExecutionState(packageFullName As String) As MetroPackage.AppState
        Dim state As MetroPackage.AppState = MetroPackage.AppState.UNKNOWN
        Dim packageDebugSettingsObj = New PackageDebugSettings()
        Dim packageDebugSettingsFinObj As IPackageDebugSettings = DirectCast(packageDebugSettingsObj, IPackageDebugSettings)

        Try
            ' The HRESULT is ignored. If the call writes nothing, state stays UNKNOWN.
            packageDebugSettingsFinObj.GetPackageExecutionState(packageFullName, state)
        Catch ex As Exception
            Return MetroPackage.AppState.UNKNOWN
        End Try

        Return state
    End Function

    ''' <summary>
    ''' Attempts to terminate a currently running Metro Application
    ''' </summary>
    ''' <param name="packageFullName">The full package name for the currently running application</param>
    ''' <returns>State of return</returns>
    Public Shared Function TerminateProcess(packageFullName As String) As Integer
        Dim packageDebugSettingsObject As New PackageDebugSettings()
        Dim packageDebugSettingsInterface As IPackageDebugSettings = DirectCast(packageDebugSettingsObject, IPackageDebugSettings)

        Return packageDebugSettingsInterface.TerminateAllProcesses(packageFullName)
    End Function

#End Region

End Class
