''' <summary>
''' Hosts the lock, broadcast and AUP utilities and routes pipe commands to them. Calls to DoAction
''' from other threads are marshalled onto the form's thread. The action name then picks which
''' utility to create and start, and its field stays set while that utility is active. When
''' finishing, each utility asks CheckIfCanKillUtils whether it is alone, then calls KillParent to
''' clear its field and global flag. Alt+F4 and user closing are blocked.
''' </summary>
Public Class frmUtilsParent
    Public m_broadcast As clsBroadcast
    Public m_lock As clsLock
    Public m_aup As clsAUP
    ''' <summary>
    ''' Starts the pipe, pumps pending messages, then shows any utility assigned before the form
    ''' loaded.
    ''' </summary>
    Private Sub parentForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        StartNamedPipe()
        Application.DoEvents()
        If Not m_aup Is Nothing Then m_aup.ShowAups()
        If Not m_broadcast Is Nothing Then m_broadcast.broadcastFrm.Show()
        If Not m_lock Is Nothing Then m_lock.LockAllScreens()
       

    End Sub

    

    'if one util is active check if its ok to kill other utils
    Public Function CheckIfCanKillUtils(ByVal toKill As String) As Boolean
        ' Returns True only when the other two utility fields are Nothing; an unknown name gives
        ' False.
        Dim retval As Boolean = False
        'If you get this kill message you can kill the broadcast
        Select Case toKill
            Case "AUP"
                If m_lock Is Nothing And m_broadcast Is Nothing Then
                    retval = True

                End If
            Case "LOCK"
                If m_aup Is Nothing And m_broadcast Is Nothing Then
                    retval = True
                End If
            Case "BROADCAST"
                If m_lock Is Nothing And m_aup Is Nothing Then
                    retval = True

                End If
        End Select
        Return retval
    End Function

    'Kill the util and remove pointer from parent
    Public Sub KillParent(ByVal toKill As String)
        'If you get this kill message you can kill the broadcast
        Select Case toKill
            Case "AUP"
                If Not m_aup Is Nothing Then

                    m_aup = Nothing


                End If
            Case "LOCK"
                If Not m_lock Is Nothing Then
                    ' Lock and broadcast also reset their global flags; AUP has none.
                    iAmLocked = False
                    m_lock = Nothing


                End If
            Case "BROADCAST"
                If Not m_broadcast Is Nothing Then
                    amInBroadcast = False
                    m_broadcast = Nothing

                End If
        End Select

    End Sub

    Protected Overloads Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        If keyData = (Keys.Alt Or Keys.F4) Then
            Return True
        Else
            Return MyBase.ProcessCmdKey(msg, keyData)
        End If
    End Function

    'Main driver function- this handles which component to instantiate based on the information on the server
    Public Sub DoAction(ByVal actionToTake As String, ByVal params As String)
        ' A Nothing params becomes empty, so Split and IndexOf below work on a string.
        If params = Nothing Then params = ""
        If thisParent.InvokeRequired Then
            Dim UIDel As DoActionDelegate = AddressOf DoAction
            Dim st() As Object = {actionToTake, params}
            ' Invoke, not BeginInvoke: a command that fails comes back to the pipe, which answers "FALSE".
            thisParent.Invoke(UIDel, st)
        Else
            ' Fields are separated by Chr(1), so "a" & Chr(1) & "b" gives {"a","b"}.
            Dim allParams() As String = params.Split(Chr(1))
            Select Case actionToTake

                Case "BEGINBROADCAST"
                    amInBroadcast = True
                    If m_broadcast Is Nothing Then
                        m_broadcast = New clsBroadcast
                    End If
                    ' The option string is everything after the first Chr(1). With no Chr(1), indx
                    ' is -1 and all of params becomes the option string.
                    Dim indx As Integer = params.IndexOf(Chr(1))
                    Dim optionString As String = params.Substring(indx + 1, params.Length - indx - 1)
                    myIPList = allParams(0).Split(",")
                    m_broadcast.ViewBroadcast(optionString)
                Case "SHOWAUP"
                    If m_aup Is Nothing Then
                        m_aup = New clsAUP
                        ' The first field is a file path whose text becomes the AUP. The file is
                        ' then deleted, and delete errors are ignored. A repeat SHOWAUP while one
                        ' is active is ignored.
                        Using outfile As New System.IO.StreamReader(allParams(0))
                            Dim contents As String = outfile.ReadToEnd()
                            m_aup.AddAUP(contents)
                        End Using
                        'Delete aupfile when done. should be placed in temp directory
                        Try
                            System.IO.File.Delete(allParams(0))
                        Catch ex As Exception

                        End Try
                        m_aup.ShowAups()
                    End If
                   
                Case "LOCK"
                    If m_lock Is Nothing Then
                        m_lock = New clsLock
                        ' Fields by position: password, image, text, colour, logo.
                        m_lock.pass = allParams(0)
                        m_lock.customImage = allParams(1)
                        m_lock.customText = allParams(2)
                        m_lock.customTextColour = allParams(3)
                        m_lock.customLogo = allParams(4)
                        iAmLocked = True
                        m_lock.LockAllScreens()
                    End If
                Case "UNLOCK"
                    If Not m_lock Is Nothing Then
                        m_lock.UnlockScreens()
                        iAmLocked = False
                    End If
            End Select


        End If

    End Sub
    Delegate Sub DoActionDelegate(ByVal actionToTake As String, ByVal params As String)

    Private Sub frmUtilsParent_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only user-initiated closes are cancelled; other close reasons proceed.
        If e.CloseReason = CloseReason.UserClosing Then e.Cancel = True
    End Sub
End Class
