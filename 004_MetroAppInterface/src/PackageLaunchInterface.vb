Imports System.Runtime.InteropServices
''' <summary>
''' Package Launching Code Controller
''' </summary>
Partial Public Class PackageLaunchInterface

#Region "Application Lifetime Manager Interfaces"
    ''' <summary>
    ''' Calls bind by vtable slot. ActivateApplication must stay the first method after IUnknown,
    ''' and further methods may only be appended after it.
    ''' </summary>
    <ComImport,
     Guid("2e941141-7f97-4756-ba1d-9decde894a3d"),
     InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IApplicationActivationManager
        ' Activates the specified immersive application to
        ' for the ContractActivated scenario, passing the provided
        ' IInspectable object as a parameter.
        ' virtual HRESULT STDMETHODCALLTYPE ActivateApplication(
        '_In_ LPCWSTR appUserModelId,
        '_In_opt_ LPCWSTR arguments,
        '_In_ ACTIVATEOPTIONS options,
        '_Out_ DWORD *processId) = 0;
        Function ActivateApplication(<MarshalAs(UnmanagedType.LPWStr)> appUserModelId As String, <MarshalAs(UnmanagedType.LPWStr)> arguments As String, options As ACTIVATEOPTIONS, ByRef processId As Integer) As Integer
    End Interface
#End Region

#Region "Enums"
    ''' <summary>
    ''' Launch options for the app
    ''' </summary>
    Public Enum ACTIVATEOPTIONS As Integer
        ''' <summary>
        ''' These values go to native code unchanged.
        ''' </summary>
        AO_NONE = 0
        AO_DESIGNMODE = 1
        AO_NOERRORUI = 2
        AO_NOSPLACESCREEN = 4
    End Enum
#End Region

#Region "Interface Activation"
    ''' <summary>
    ''' Activates the specified immersive application to
    ''' </summary>
    ''' <param name="appUserModelId"></param>
    Public Shared Sub ActivateApplication(appUserModelId As String)
        Dim context As Security.Principal.WindowsImpersonationContext = Nothing

        ' Activation runs impersonated. The Finally ends impersonation whether or not the call
        ' throws.
        context = Impersonation.StartImperosonation()

        Dim activationManager As IApplicationActivationManager = Nothing

        Dim pid As Integer

        ' Exceptions are passed on to the caller, and pid is not used.
        Try
            activationManager = New ApplicationActivationManager()
            ' must set AllowSetForegroundWindow on client first
            activationManager.ActivateApplication(appUserModelId, Nothing, ACTIVATEOPTIONS.AO_NONE, pid)
        Catch ex As Exception
            Throw
        Finally
            Impersonation.StopImperosonation(context)
        End Try
    End Sub
#End Region

End Class
