' Enforces the service's block and detect lists. UpdateCurrentBlockState stores the lists and
' starts a 3-second timer the first time either list is non-empty. Each tick runs on the form's
' thread, terminating blocked discovered packages and calling Detect on watched ones.
Imports System.Timers
Imports ApplicationDataDLL

Public Class PackageBlocker

    Dim currentBlockState As New MetroBlockStatus()
    WithEvents blocktimer As Timer = Nothing
    ' PackageDiscovery makes this object in Form1_Load, on the UI thread, so this is the shown form.
    ' Form1 read on the pipe thread that calls UpdateCurrentBlockState would be a new form of that thread.
    Dim uiForm As Form1 = Form1

    Public Function isPackageBlocked(package As MetroPackage) As Boolean
        Try
            ' Compares by friendly name, which is the key PackageDiscovery uses; on any exception
            ' the package counts as not blocked.
            Return currentBlockState.Blocks.Contains(package.FriendlyName)
        Catch ex As Exception
            LogToFile(ex.ToString, "C:\MetroAppDebugOut.txt")
            Return False
        End Try
    End Function

    Private Sub HandlerTimerElapseForBlockCheck() Handles blocktimer.Elapsed

        Try
            LogToFile("Handling Timer", "C:\MetroAppDebugOut.txt")
            For Each package As String In Form1.PackageDiscovery.PackagesDiscovered.Keys
                ' A name in both lists is terminated, not detected. An exception on one package
                ' ends this pass, and the next tick starts over.
                If currentBlockState.Blocks.Contains(package) Then
                    Form1.PackageDiscovery.PackagesDiscovered(package).Terminate()
                ElseIf currentBlockState.Detect.Contains(package) Then
                    Form1.PackageDiscovery.PackagesDiscovered(package).Detect()
                End If
            Next
        Catch ex As Exception
            LogToFile(ex.ToString, "C:\MetroAppDebugOut.txt")
        End Try

    End Sub

    Public Sub UpdateCurrentBlockState(newState As MetroBlockStatus)
        currentBlockState = newState

        If currentBlockState.Blocks.Count > 0 OrElse currentBlockState.Detect.Count > 0 Then
            ' The timer is made only once and keeps ticking even if a later state empties both
            ' lists; ticks then do nothing.
            If blocktimer Is Nothing Then
                blocktimer = New Timer(3000)
                blocktimer.SynchronizingObject = uiForm
                blocktimer.Start()
            End If
        End If
    End Sub
End Class
