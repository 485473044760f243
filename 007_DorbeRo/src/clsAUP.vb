''' <summary>
''' Holds one AUP form filled with the given text, shows it, and sends the user's accept or decline
''' result over the named pipe tagged with the session ID. AddAUP must run before ShowAups, because
''' the form is only created there. After the result is sent, the code checks whether AUP is the
''' only active utility. If so, it sends UTILSDONE and leaves the form open. Otherwise it closes and
''' disposes the form, and the parent clears its AUP reference.
''' </summary>
Public Class clsAUP
    Private AUP As frmAUP

    

    Public Sub ShowAups()
        'Display AUP form
        AUP.Show()
    End Sub
    Public Sub AddAUP(ByVal AUPtxt As String)
        AUP = New frmAUP
        AUP.SetAUPText(AUPtxt)
    End Sub
    Public Sub RemoveAUP(ByVal result As Boolean)
        Dim toSend As String
        If result Then
            ' The message is the tag, an STX control character, then TRUE or FALSE as text.
            toSend = "UTILAUPSIGNATURE" & vbSTX & "TRUE"
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication, toSend, False)
        Else
            toSend = "UTILAUPSIGNATURE" & vbSTX & "FALSE"
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication, toSend, False)
        End If

        'If I'm in the AUPutil kill the parent and the AUPU
        If thisParent.CheckIfCanKillUtils("AUP") Then
            toSend = "UTILSDONE"
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication, "UTILSDONE", False)
        Else
            'Close down AUP form
            AUP.Close()

            AUP.Dispose()


            thisParent.KillParent("AUP")
        End If
    End Sub


End Class
