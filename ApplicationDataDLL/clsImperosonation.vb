Imports System.Security.Principal

''' <summary>
''' Runs a stretch of code under the Windows identity of the process. Where the process has no
''' Windows identity to impersonate (Mono on Linux), StartImperosonation returns Nothing and
''' StopImperosonation accepts it, so the caller goes on under its own identity.
''' </summary>
Public Class clsImperosonation

    Public Shared Function StartImperosonation() As WindowsImpersonationContext
        Try
            Return WindowsIdentity.GetCurrent().Impersonate()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Sub StopImperosonation(ByVal pContext As WindowsImpersonationContext)
        If pContext IsNot Nothing Then pContext.Undo()
    End Sub

End Class
