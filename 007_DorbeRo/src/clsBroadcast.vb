''' <summary>
''' Creates and shows a broadcast form from an options string, and tears it down when the broadcast
''' ends. If no lock or AUP is active, teardown only sends UTILSDONE over the pipe and leaves the
''' form open. Otherwise the form is closed, disposed and cleared before the parent drops its
''' broadcast reference.
''' </summary>
Public Class clsBroadcast
    Public customImage As String = ""
    Public customTextColour As String = ""
    Public customLogo As String = ""
    Public customText As String = ""
    Public pass As String = ""
    Public broadcastFrm As FRMRemoteBroadcast
    Public Sub ViewBroadcast(ByVal optionString As String)
        broadcastFrm = New FRMRemoteBroadcast
        broadcastFrm.OptionsString = optionString
        broadcastFrm.Show()

    End Sub
   
    Public Sub RemoveBroadcastScreens()
        'If I'm in the broadcastutil kill the parent and the broadcastU
        If thisParent.CheckIfCanKillUtils("BROADCAST") Then
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication, "UTILSDONE", False)
        Else
            If Not broadcastFrm Is Nothing Then
                broadcastFrm.Close()
                broadcastFrm.Dispose()
                broadcastFrm = Nothing
            End If

            thisParent.KillParent("BROADCAST")
        End If
    End Sub
End Class
