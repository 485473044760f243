''' <summary>
''' Shows a remote screen broadcast in a borderless, maximised, always-on-top window through the RC
''' viewer control. OptionsString, split on Chr(1), supplies the window mode, the close permission
''' and the port. Load then tries each address in myIPList until one connects, and closes the form
''' if none does. c_connected and c_AllowClose are updated by RC events and by a network-check
''' timer, and FormClosing reads them to decide whether a user close is allowed. When the stream
''' breaks, the form hides and a one-second timer closes it through UnloadMe on the UI thread.
''' Closing then either notifies the pipe server or shuts down the parent.
''' </summary>
Public Class FRMRemoteBroadcast
    Public OptionsString As String = ""
    Dim c_FullScreen As Boolean = True
    Dim c_AllowClose As Boolean = True
    Dim c_connected As Boolean = False
    Private WithEvents timer1 As New Timers.Timer()
    Private WithEvents tmr As New Timers.Timer()
    Private Sub FRMRemoteBroadcast_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error Resume Next
    End Sub
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' Returning True marks Alt+F4 as handled, so the keyboard close shortcut never reaches the
        ' form.
        If keyData = (Keys.Alt Or Keys.F4) Then
            Return True
        End If

        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub FRMRemoteBroadcast_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' A user close is blocked only while connected and not permitted. Once a break or a
        ' network loss clears c_connected, the same close proceeds.
        If Not c_AllowClose And e.CloseReason = CloseReason.UserClosing And c_connected Then
            e.Cancel = True
        Else
            connectionTimer.Stop()
            timer1.Stop()

            ' The parent decides whether helper utilities can be stopped. If they can, the pipe
            ' server for this session is told the broadcast is done; otherwise the parent is shut
            ' down.
            If thisParent.CheckIfCanKillUtils("BROADCAST") Then
                myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication(), "UTILSDONE", False)
            Else
                thisParent.KillParent("BROADCAST")
            End If
        End If
    End Sub

    Private Sub FRMRemoteBroadcast_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' With no SynchronizingObject, the network check runs on a thread-pool thread once a
        ' second for as long as the form is open.
        connectionTimer = New Timers.Timer
        connectionTimer.Interval = 1000
        connectionTimer.Start()
        Try
            With RC
                .License = "YOUR_VIEWER_LICENSE_KEY"
                .Stretch = False
                .Tracked = False
                .AllowDrop = True
                .SupportDropFiles = True
                .Operable = False
                .NeverShowScrollBar = True

            End With

            ' A one-pixel client area keeps the window out of sight until Shown maximizes it (under
            ' Mono, a size smaller than the frame leaves a negative client area that fails to paint).
            Me.ClientSize = New Size(1, 1)

            ' Options without Chr(1) skip the connection attempt entirely. Fields are used by
            ' position: 0 windowed, 2 allow close, 5 port. Fewer than six fields, or text that
            ' cannot convert to Boolean or Integer, throws into the outer Catch, so the title is
            ' left unset.
            If OptionsString.Contains(Chr(1)) Then
                Dim info() As String = OptionsString.Split(Chr(1))
                Dim windowedString As String = info(0)
                Dim nameString As String = info(1)
                Dim allowClose As Boolean = info(2)
                Dim user As String = info(3)
                Dim pass As String = info(4)
                Dim port As Integer = info(5)
                ' A windowed field of "True" gives c_FullScreen False, and that choice later
                ' drives how resolution changes are handled.
                c_FullScreen = Not CBool(windowedString)
                If Not allowClose Then
                    c_AllowClose = False
                End If

                Dim Result As Boolean = False
                Dim indx As Integer
                ' Empty entries are skipped, and the loop stops at the first successful connect.
                ' For example, if the first of three addresses fails, it waits 250 ms and then
                ' tries the second.
                For indx = 0 To myIPList.Length - 1
                    If Not myIPList(indx).Length = 0 Then
                        Result = RC.Connect(myIPList(indx), port, "")

                        If Result Then Exit For

                        Threading.Thread.Sleep(250)
                    End If
                Next

                ' The final check uses RC.Connected rather than the last result, so the form
                ' closes immediately when no address worked.
                If Not RC.Connected Then
                    c_connected = False
                    Me.Close()
                    Exit Sub
                End If
            End If
            Me.Text = "Taltetra - " & LanguageResources.GetPhrase("Receiving Broadcast", Nothing)
        Catch ex As Exception

        End Try
    End Sub

    Private WithEvents connectionTimer As Timers.Timer

    Private Sub connectionTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles connectionTimer.Elapsed
        ' When the network drops, the stream is broken and user closes are allowed again. Break
        ' errors are ignored because the connection may already be gone.
        If Not isNetworkAvailble Then
            Try : RC.Break() : Catch ex As Exception : End Try
            c_AllowClose = True
            c_connected = False
        End If
    End Sub


    Private Sub rc_OnBreak(ByVal sender As Object, ByVal e As System.EventArgs) Handles RC.OnBreak
        Try
            c_connected = False
            ' Restores the cursor hidden in Shown and hides the window at once. The actual close
            ' waits for tmr's first Elapsed, one second later.
            Cursor.Show()
            Me.Hide()

            tmr.Interval = 1000
            tmr.Start()
        Catch ex As Exception

        End Try
    End Sub
    Private Delegate Sub UnloadMeDelegate()
    Private Sub UnloadMe()
        ' tmr raises Elapsed off the UI thread, so the call is re-posted to the form's thread
        ' before Close runs.
        If Me.InvokeRequired Then
            Me.BeginInvoke(New UnloadMeDelegate(AddressOf UnloadMe))
            Exit Sub
        End If

        Me.Close()
    End Sub
    Private Sub rc_OnConnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles RC.OnConnected
        c_connected = True
    End Sub
    Private Sub rc_OnResolutionChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles RC.OnResolutionChange
        Try
            If c_FullScreen Then
                ' In full screen, a width mismatch turns on stretching so the remote image fills
                ' the form.
                If RC.RemoteScreenWidth <> Me.Width Then RC.Stretch = True

            Else
                ' In windowed mode, the form is sized to the remote screen plus fixed frame
                ' allowances. A 1280×720 remote gives a 1285×752 form.
                Me.Width = RC.RemoteScreenWidth + 5
                Me.Height = RC.RemoteScreenHeight + 32

            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Runs after Load, so a failed connection has already closed the form before this point.
    ''' </summary>
    Private Sub FRMRemoteBroadcast_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Try
            Me.Left = 0
            Me.Top = 0
            Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
            Me.WindowState = Windows.Forms.FormWindowState.Maximized
            Cursor.Hide()
            Me.TopMost = True
            timer1.Interval = 1000
            ' The tick sets TopMost, so it is raised on the form's thread.
            timer1.SynchronizingObject = Me
            timer1.AutoReset = True
            timer1.Start()
            Me.BringToFront()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timer1.Elapsed
        ' TopMost is reasserted every second except while iAmLocked is True.
        If Not iAmLocked Then
            Me.TopMost = True
        End If
    End Sub

    Private Sub tmr_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmr.Elapsed
        Try
            ' Stopping first makes the close fire once even though tmr keeps its default
            ' AutoReset.
            tmr.Stop()
            Me.UnloadMe()
        Catch ex As Exception

        End Try
    End Sub

End Class
