' Lets the user pick files or folders and push them to remote clients through a
' FileTransferServer.Server, or, in chooser mode, only pick a selection for the caller. In normal
' mode btnSend_Click packs the options into a SOH-separated command and hands the files to
' zipupFilesAndSend on a thread pool thread. That method zips them into a temporary archive,
' starts m_FileSvr on it and sends a SENDFILE message over a named pipe. Server callbacks arrive
' off the UI thread and go through updateProgress, which drives the bar and arms stopTimer;
' timerTick and FormClosing both stop the server and delete the archive. In MACInstallMode a
' single installer file is served as is, without zipping.
Imports System.Threading
Imports System.IO
Imports DorbeRo.clsUtils
Imports System.Timers
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Metro.ColorTables


Public Class FRMSendFile

#Region "Private Vars"

    ''' <summary>
    ''' The current transfer server. zipupFilesAndSend replaces it on each send, and it is set to
    ''' Nothing when the pipe reply is "false" or the form closes. It is set and read from the UI
    ''' thread, thread pool threads and the timer thread.
    ''' </summary>
    Private m_FileSvr As FileTransferServer.Server
    ''' <summary>
    ''' One-shot 60 second timer. updateProgress starts it once every client is done and stops it
    ''' while any are still receiving. When it fires, timerTick stops the server and deletes the
    ''' temporary archive.
    ''' </summary>
    Private stopTimer As New Timers.Timer(60 * 1000)
    ' The temporary archive made by zipupFilesAndSend, if any. A Mac installer is never stored here.
    Private m_ZipFile As String = Nothing

    Private Delegate Sub SendFileProgressDelegate(ByVal BytesSent As Long, ByVal BytesTotal As Long)
    ''' <summary>
    ''' Matches updateProgress, so BeginInvoke can call it again on the UI thread with the same
    ''' three arguments.
    ''' </summary>
    Private Delegate Sub delLong(ByVal done As Integer, ByVal total As Integer, ByVal lng As Long)
    ''' <summary>
    ''' Matches setBtnSendEnabled, so a worker thread can run it through Invoke.
    ''' </summary>
    Private Delegate Sub delsetBtnSendEnabled(ByVal enabled As Boolean)
    ''' <summary>
    ''' The caller sets these before Load. When fileChooser is True, the form only picks files,
    ''' btnChooserSelect returns OK, and chooserText becomes the description.
    ''' </summary>
    Public fileChooser As Boolean = False
    Public chooserText As String = String.Empty

#End Region

#Region "Form Notifications"


    Public Sub New()

        MyBase.New()
        Font = SystemFonts.MessageBoxFont

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' With AutoReset off, the timer raises Elapsed once per Start and not again until it is
        ' restarted.
        stopTimer.AutoReset = False
        ' timerTick takes no parameters; VB's relaxed delegate conversion still lets it handle
        ' Elapsed(sender, e).
        AddHandler stopTimer.Elapsed, New ElapsedEventHandler(AddressOf timerTick)

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Called by the transfer server off the UI thread. curPersent is the sent percentage of the
    ''' current file, 0 to 100.
    ''' </summary>
    Private Sub SendFileProgress(ByVal BytesSent As Long, ByVal BytesTotal As Long)
        Dim curPersent As Long
        ' In VB "/" is floating division and CType rounds to the nearest Long. For example, 512 of
        ' 2048 bytes gives 25, and 1 of 3 bytes gives 33.33, which rounds to 33.
        curPersent = CType(BytesSent * 100 / BytesTotal, Long)
        ' The client counts are read from the server when the callback runs, not passed in by it.
        Dim done As Integer = m_FileSvr.NumClientsDone
        Dim total As Integer = m_FileSvr.NumClientsTotal
        updateProgress(done, total, curPersent)
    End Sub

    Private Sub updateProgress(ByVal done As Integer, ByVal total As Integer, ByVal curPersent As Long)
        If lblSendOptions.InvokeRequired Then
            ' BeginInvoke queues the call and returns at once, so the server's thread does not
            ' wait for the UI.
            lblSendOptions.BeginInvoke(New delLong(AddressOf updateProgress), done, total, curPersent)
        Else

            Try
                PBSend.Maximum = 100
                Dim persentVal As Integer = 0
                logIfExists(m_FileSvr.NumClientsDone & "/" & m_FileSvr.NumClientsTotal & " - " & curPersent & "%", "c:\sendfile.txt")
                ' Each client is worth 100/total percent. Example: total 4, done 1, curPersent 100
                ' gives 25 + 25 = 50.
                If total > 1 Then
                    Dim eachval As Double = (100 / total)
                    logIfExists("eachval=" & eachval, "c:\sendfile.txt")
                    ' Math.Min caps the sum at 100, and the Double is rounded when stored in the
                    ' Integer. Example: total 3, done 1, curPersent 50 gives 33.33 + 16.67 = 50.
                    persentVal = Math.Min(100, (eachval * done) + (eachval * curPersent / 100))
                    logIfExists("ProgressBar val=" & persentVal, "c:\sendfile.txt")
                    PBSend.Text = done & "/" & total & " - " & persentVal & "%"

                Else
                    ' With one client the bar shows the current file's percentage.
                    If done = total Then
                        persentVal = 100
                    Else
                        persentVal = curPersent
                    End If
                    logIfExists("progress val=" & persentVal, "c:\sendfile.txt")
                    PBSend.Text = persentVal & "%"
                End If

                PBSend.Value = persentVal
                logIfExists("pbsend.value=" & PBSend.Value & " done=" & done & " total=" & total, "c:\sendfile.txt")
                ' Once every client is done, Send is enabled again and the one-shot timer is
                ' armed. Any later report with clients still pending stops the timer again, so the
                ' server is not shut down mid-transfer.
                If done = total Then
                    If Not btnSend.Enabled Then
                        btnSend.Enabled = True
                    End If


                    stopTimer.Start()
                Else
                    stopTimer.Stop()

                    If btnSend.Enabled Then btnSend.Enabled = False

                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Counts the finishing client by passing NumClientsDone plus one, with a current percentage of
    ''' 0. Example: 1 of 2 done becomes 2 of 2, so the bar shows 100 and stopTimer starts.
    ''' </summary>
    Private Sub FileComplete(ByVal filename As String)
        Dim done As Integer = (m_FileSvr.NumClientsDone + 1)
        Dim total As Integer = m_FileSvr.NumClientsTotal
        updateProgress(done, total, 0)

    End Sub
   
    ''' <summary>
    ''' Runs on a thread pool thread, not the UI thread. It deletes the temporary archive in
    ''' m_ZipFile, if any.
    ''' </summary>
    Private Sub timerTick()
        stopTimer.Stop()
        ' The local copy keeps the check and the Stop call on the same object even if another
        ' thread sets m_FileSvr to Nothing in between.
        Dim svr As FileTransferServer.Server = m_FileSvr
        If svr IsNot Nothing Then svr.Stop()
        ' The archive is deleted only after the server has been told to stop.
        deleteTempFile(m_ZipFile)
        m_ZipFile = Nothing
    End Sub

    ''' <summary>
    ''' Does nothing for Nothing or a missing path. Any exception from the delete, such as a file
    ''' still in use, is swallowed and the file stays on disk.
    ''' </summary>
    Private Sub deleteTempFile(ByVal fileName As String)
        Try
            If fileName IsNot Nothing AndAlso IO.File.Exists(fileName) Then IO.File.Delete(fileName)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FRMSendFile_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Errors from disposing are skipped so the close finishes.
        On Error Resume Next
        stopTimer.Dispose()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' The timer is stopped first so it cannot fire and call timerTick during teardown. The server
    ''' is stopped before its archive is deleted.
    ''' </summary>
    Private Sub FRMSendFile_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            LanguageResources.SaveChanges(False)
            stopTimer.Stop()
            If m_FileSvr IsNot Nothing Then
                m_FileSvr.Stop()
            End If
            m_FileSvr = Nothing
            deleteTempFile(m_ZipFile)
            m_ZipFile = Nothing
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets up one of three layouts: chooser (fileChooser), installer (MACInstallMode, Panel2) or
    ''' normal send (Panel1). Any exception during setup is swallowed.
    ''' </summary>
    Private Sub FRMSendFile_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            'Recieve UI TINT Color from Main UI.
            If gbl_IsCorporateVersion Then StyleManager1.ManagerStyle = eStyle.VisualStudio2010Blue
            StyleManager1.ManagerColorTint = ColorTintOfUI

            Panel1.Visible = False
            Panel2.Visible = False
            Me.Text = "Taltetra - " & LanguageResources.GetPhrase("Send File(s)", Nothing)
            If fileChooser Then

                FileFolderBrowser1.Visible = True
                btnChooserSelect.Visible = True
                lblDescription.Text = chooserText
                Me.FileFolderBrowser1.Anchor = AnchorStyles.Left + AnchorStyles.Top
                Me.MinimumSize = New System.Drawing.Size(370, 485)
                FileFolderBrowser1.Size = New System.Drawing.Size(333, 307)
                Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
                btnChooserSelect.Location = New Point(250, 425)
            Else

                Me.MinimumSize = New System.Drawing.Size(807, 507)
                lblSendProgress.Text = LanguageResources.GetPhrase("Send Progress:", Nothing)
                If MACInstallMode Then
                    Panel2.Visible = True
                    Me.Text = "Taltetra Console - " & LanguageResources.GetPhrase("Install Apple MAC Software", Nothing)
                    PictureBox1.Image = My.Resources.admin_deploy_MAC_software

                    lblDescription.Text = LanguageResources.GetPhrase("This feature allows you to install Apple MAC software.", Nothing)
                    LabelX1.Text = LanguageResources.GetPhrase("Install MAC Software", Nothing)
                    LabelX2.Text = LanguageResources.GetPhrase("Choose the installer file you wish to install to your Apple MAC computers and press send.", Nothing) & vbCrLf & vbCrLf & LanguageResources.GetPhrase("We accept the following file types:", Nothing) & vbCrLf & vbCrLf & LanguageResources.GetPhrase("Apple Installer Package - *.pkg", Nothing) & vbCrLf & LanguageResources.GetPhrase("Apple Master Installer Package - *.mpkg", Nothing) & vbCrLf & LanguageResources.GetPhrase("Apple Disk Image File - *.dmg", Nothing) & vbCrLf & vbCrLf & LanguageResources.GetPhrase("Please Note:", Nothing) & vbCrLf & LanguageResources.GetPhrase("The MAC installer file will be sent to the ticked users. Users who are not on an Apple MAC will be ignored", Nothing) & "."
                    ButtonX1.Text = LanguageResources.GetPhrase("Send", Nothing)
                Else
                    'Set the UI of this screen with the correct phrases.
                    Panel1.Visible = True
                    PictureBox1.Image = My.Resources.action_send_file
                    lblSendOptions.Text = LanguageResources.GetPhrase("Send Options:", Nothing)
                    chkHomefolder.Text = LanguageResources.GetPhrase("Save file(s) to users home directory (under TaltetraDownloads)", Nothing)
                    chkFileLocation.Text = LanguageResources.GetPhrase("Save file(s) to the following location:", Nothing)
                    chkRunAfterSend.Text = LanguageResources.GetPhrase("Run the file after sending", Nothing)
                    chkRunAsLoggedInuser.Text = LanguageResources.GetPhrase("Run As logged in user", Nothing)
                    chkRunAsOtherUser.Text = LanguageResources.GetPhrase("Run As:", Nothing)
                    lblDescription.Text = LanguageResources.GetPhrase("This feature allows you to send a file(s) to all the users selected.", Nothing)
                    txtUsername.WatermarkText = LanguageResources.GetPhrase("Domain\Username", Nothing)
                    txtPassword.WatermarkText = LanguageResources.GetPhrase("Password", Nothing)
                    txtCommandParams.WatermarkText = LanguageResources.GetPhrase("Extra Parameters ( e.g- /q )", Nothing)
                    btnSend.Text = LanguageResources.GetPhrase("Send", Nothing)
                    txtSaveto.WatermarkText = LanguageResources.GetPhrase("e.g - H:\ (the users Home Drive)", Nothing)
                End If
            End If
            ' The form opens at the minimum size chosen for its mode. Mono moves only visible anchored
            ' controls, so the progress label and bar are shown while the size is set.
            PBSend.Visible = True : lblSendProgress.Visible = True
            Me.Size = Me.MinimumSize
            PBSend.Visible = False : lblSendProgress.Visible = False

            Me.FileFolderBrowser1.Anchor = AnchorStyles.Bottom + AnchorStyles.Top + AnchorStyles.Left + AnchorStyles.Right

            scaleIcon(My.Resources.action_send_file, 0.5, Me.Icon)
            MessageBoxEx.EnableGlass = False
            MessageBoxEx.UseSystemLocalizedString = True
            lblSendFileHeader.Text = LanguageResources.GetPhrase("Select File(s) to send:", Nothing)
          
            ' The run-as panel is shown only when allowedToRunAs is set. Otherwise
            ' txtCommandParams moves up to the panel's vertical position and is enabled here,
            ' because chkRunAsOtherUser would normally enable it.
            GroupPanel2.Visible = allowedToRunAs

            'UI If not allowed to run as
            If Not allowedToRunAs Then
                Dim tmpPnt As Point = txtSaveto.Location
                Dim tmpP As New Point(tmpPnt.X, GroupPanel2.Location.Y)
                txtCommandParams.Location = tmpP
                txtCommandParams.Enabled = True
            End If
           
        Catch ex As Exception

        End Try


    End Sub

#End Region

#Region "File Transfer Subs"

    Private Sub btnSend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Try
            Dim files As List(Of String) = FileFolderBrowser1.SelectedFilesOrFolders
            If files.Count = 0 Then
                MessageBoxEx.Show(Me, LanguageResources.GetPhrase("Please choose a file that you would like to send", Nothing), "Taltetra - " & LanguageResources.GetPhrase("Send File", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            ' "." stands for the home-folder option.
            Dim saveTo As String = IIf(chkHomefolder.Checked, ".", txtSaveto.Text)
            ' An empty runAs and password mean the file runs as the logged-in user.
            Dim runAs As String = IIf(chkRunAsLoggedInuser.Checked, "", txtUsername.Text)
            Dim pass As String = IIf(chkRunAsLoggedInuser.Checked, "", txtPassword.Text)
            Dim commandParams As String = txtCommandParams.Text
            Dim runAfterSend As Boolean = chkRunAfterSend.Checked

            ' A file to run is named only when exactly one item is selected; with several, the
            ' last field stays empty.
            Dim filetobeRun As String = IIf(runAfterSend AndAlso files.Count = 1, files(0), "")


            ' Adds a trailing backslash, so "H:" becomes "H:\" and "." becomes ".\". An empty path
            ' stays empty, because LastIndexOf returns -1, which equals Length - 1.
            If Not saveTo.LastIndexOf("\") = (saveTo.Length - 1) Then
                saveTo = saveTo & "\"
            End If

            ' The fields are positional: save path, run flag as "True"/"False", run-as user,
            ' password, extra parameters, file to run, each separated by vbSoh.
            Dim com As String = saveTo & _
            vbSoh & runAfterSend & _
            vbSoh & runAs & _
            vbSoh & pass & _
             vbSoh & commandParams & _
            vbSoh & filetobeRun
            ' Zipping runs on a thread pool thread so the form stays responsive; the array carries
            ' the file list and the command.
            Dim callback As New WaitCallback(AddressOf zipupFilesAndSend)
            Dim arr(1) As Object
            arr(0) = files
            arr(1) = com
            ThreadPool.QueueUserWorkItem(callback, arr)

        Catch ex As Exception
            clsUtils.LogToFile("exception=" & ex.ToString, "C:\TaltetraCriticalErrors.txt")
            btnSend.Enabled = True
            m_FileSvr.Stop()
            PBSend.Value = 0
        End Try
    End Sub

    Private Sub zipupFilesAndSend(ByVal obj As Object)
        Dim params() As Object = CType(obj, Object())
        Dim files As List(Of String) = CType(params(0), List(Of String))
        Dim com As String = CType(params(1), String)

        ' GetTempFileName creates an empty file, so every early exit below deletes it.
        Dim fileBeingZipped As String = Path.GetTempFileName()
        Dim saved As Boolean = False
        Dim filesSent As New List(Of String)
        Try
        Using zp As New Ionic.Zip.ZipFile
            For Each f In files
                'zip up and send
                If IO.File.Exists(f) Then
                    filesSent.Add(f)
                    ' Files are added at the archive root ".".
                    zp.AddFile(f, ".")
                    saved = True
                ElseIf IO.Directory.Exists(f) Then
                    ' A folder is stored under its own last path part. For example,
                    ' C:\Data\Reports becomes ".\Reports". Paths that are neither a file nor a
                    ' folder are skipped.
                    zp.AddDirectory(f, "." & f.Substring(f.LastIndexOf(Path.DirectorySeparatorChar)))
                    saved = True
                    filesSent.Add(f)
                End If
            Next
            zp.Save(fileBeingZipped)

        End Using
        Catch ex As Exception
            clsUtils.LogToFile("exception=" & ex.ToString, "C:\TaltetraCriticalErrors.txt")
            deleteTempFile(fileBeingZipped)
            Exit Sub
        End Try
        If Not saved Then
            deleteTempFile(fileBeingZipped)
            Exit Sub
        End If

        ' The previous transfer is torn down first. Stopping the timer keeps a pending timerTick
        ' from deleting the new archive once m_ZipFile points to it.
        stopTimer.Stop()
        If Not m_FileSvr Is Nothing Then
            m_FileSvr.Stop()
            m_FileSvr = Nothing
        End If
        deleteTempFile(m_ZipFile)
        m_ZipFile = fileBeingZipped
        m_FileSvr = New FileTransferServer.Server()
        m_FileSvr.Direction = FileTransferDll.FileDirection.Put
        m_FileSvr.Port = GetSparePort(30020)
        m_FileSvr.FileName = fileBeingZipped
        ' The server is new, so its delegates start as Nothing and the checks below always attach
        ' both callbacks.
        m_FileSvr.TheStatusDelegate = Nothing
        If m_FileSvr.TheProgressDelegate Is Nothing Then m_FileSvr.TheProgressDelegate = New FileTransferServer.ProgressDelegate(AddressOf SendFileProgress)
        If m_FileSvr.TheFileCompleteDelegate Is Nothing Then m_FileSvr.TheFileCompleteDelegate = New FileTransferServer.FileCompleteDelegate(AddressOf FileComplete)
        m_FileSvr.Listen("TaltetraFileTransfer")

        'all clients
        Dim commandToPipe As String = "SENDFILE" & vbSTX & fileBeingZipped & _
            vbSoh & com & _
            vbSoh & m_FileSvr.Port & _
             vbSoh & True & _
            vbSoh & String.Join(", ", filesSent.ToArray())
        logIfExists("sendfile file=" & fileBeingZipped & " port=" & m_FileSvr.Port & " files=" & String.Join(", ", filesSent.ToArray()), "C:/sendfile.txt")
        ' The pipe name is "IMPERONPC" followed by this application's session ID.
        Dim retMsg As String = myNamedPipe.SendMessageToPipeServer("IMPERONPC" & GetSessionIDOfApplication(), commandToPipe, True)

        ' A reply of "false", in any letter case, ends the send: setBtnSendEnabled(True) stops the
        ' server. Any other reply disables Send and shows the progress bar until updateProgress
        ' re-enables it.
        If retMsg.ToLower = "false" Then
            setBtnSendEnabled(True)
        Else
            setBtnSendEnabled(False)
        End If
    End Sub

    ''' <summary>
    ''' Invoke is synchronous, so the worker thread waits until the UI has been updated.
    ''' </summary>
    Private Sub setBtnSendEnabled(ByVal enabled As Boolean)
        If btnSend.InvokeRequired Then
            btnSend.Invoke(New delsetBtnSendEnabled(AddressOf setBtnSendEnabled), enabled)
        Else
            ' Enabling Send means the send is over, so the server is stopped and dropped.
            ' Disabling Send shows the progress bar and label reset to 0.
            If enabled Then
                m_FileSvr.Stop()
                m_FileSvr = Nothing
            End If
            btnSend.Enabled = enabled
            PBSend.Visible = Not enabled
            PBSend.Value = 0
            lblSendProgress.Visible = Not enabled
        End If
    End Sub

#End Region

#Region "UI Control"

    Private Sub chkRunAsOtherUser_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRunAsOtherUser.CheckedChanged
        txtUsername.Enabled = chkRunAsOtherUser.Checked
        txtPassword.Enabled = chkRunAsOtherUser.Checked
        txtCommandParams.Enabled = chkRunAsOtherUser.Checked
    End Sub

    ''' <summary>
    ''' Unticking run-after-send also resets the run-as choice to the logged-in user.
    ''' </summary>
    Private Sub chkRunAfterSend_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRunAfterSend.CheckedChanged
        Me.chkRunAsLoggedInuser.Enabled = chkRunAfterSend.Checked
        chkRunAsOtherUser.Enabled = chkRunAfterSend.Checked
        GroupPanel2.Enabled = chkRunAfterSend.Checked
        If chkRunAfterSend.Checked = False Then
            chkRunAsOtherUser.Checked = False
            chkRunAsLoggedInuser.Checked = True
        End If

    End Sub

    Private Sub chkFileLocation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkFileLocation.CheckedChanged
        txtSaveto.Enabled = chkFileLocation.Checked
    End Sub

#End Region

#Region "MAC"

    Private Sub FRMSendFile_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' DoEvents lets the form finish painting before the browser starts loading folders.
        Application.DoEvents()
        FileFolderBrowser1.IncludeFiles = True
        If MACInstallMode Then

            ' In installer mode the browser offers only these extensions.
            FileFolderBrowser1.AddFileFilter(".pkg")
            FileFolderBrowser1.AddFileFilter(".dmg")
            FileFolderBrowser1.AddFileFilter(".mpkg")

        End If

        FileFolderBrowser1.StartFolderBrowser(LanguageResources.GetPhrase("Desktop", Nothing), LanguageResources.GetPhrase("My Documents", Nothing), LanguageResources.GetPhrase("Computer", Nothing), LanguageResources.GetPhrase("free space", Nothing))
        FileFolderBrowser1.Focus()
    End Sub

    ''' <summary>
    ''' Serves only the first selected item, as is, with no archive. The command has five fields, no
    ''' file to run, an empty user and "INSTALL" as the parameters.
    ''' </summary>
    Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX1.Click
        Dim files As List(Of String) = FileFolderBrowser1.SelectedFilesOrFolders
        Dim saveTo As String = "."
        Dim pass As String = ""
        Dim commandParams As String = "INSTALL"
        Dim runAfterSend As Boolean = True

        Dim com As String = saveTo & _
        vbSoh & runAfterSend & _
        vbSoh & "" & _
        vbSoh & pass & _
        vbSoh & commandParams


        If files.Count = 0 Then
            MessageBoxEx.Show(Me, LanguageResources.GetPhrase("Please choose a file that you would like to install", Nothing), "Taltetra - " & LanguageResources.GetPhrase("Install File", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If IO.Directory.Exists(files(0)) Then
            MessageBoxEx.Show(Me, LanguageResources.GetPhrase("Directories cannot be installed, please choose a file", Nothing), "Taltetra - " & LanguageResources.GetPhrase("Install File", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        If Not IO.File.Exists(files(0)) Then
            MessageBoxEx.Show(Me, LanguageResources.GetPhrase("The file you have chosen cannot be accessed", Nothing), "Taltetra - " & LanguageResources.GetPhrase("Install File", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        PBSend.Visible = True
        lblSendProgress.Visible = True

        ' An existing server is stopped and reused with its delegates kept; otherwise a new one is
        ' made.
        If Not m_FileSvr Is Nothing Then
            m_FileSvr.Stop()
        Else
            m_FileSvr = New FileTransferServer.Server()
        End If
       
        m_FileSvr.Direction = FileTransferDll.FileDirection.Put
        m_FileSvr.Port = GetSparePort(30020)
        m_FileSvr.FileName = files(0)
        m_FileSvr.TheStatusDelegate = Nothing
        ' No file-complete delegate is set here, so on a new server only progress reports reach
        ' updateProgress.
        If m_FileSvr.TheProgressDelegate Is Nothing Then m_FileSvr.TheProgressDelegate = New FileTransferServer.ProgressDelegate(AddressOf SendFileProgress)

        m_FileSvr.Listen("TaltetraFileTransfer")

        'all clients
        Dim commandToPipe As String = "SENDFILE" & vbSTX & files(0) & _
            vbSoh & com & _
            vbSoh & m_FileSvr.Port
        Dim retMsg As String = myNamedPipe.SendMessageToPipeServer("IMPERONPC" & GetSessionIDOfApplication(), commandToPipe, True)

        ' On a "false" reply the server is stopped but kept in m_FileSvr for the next attempt, and
        ' the progress bar stays visible.
        If retMsg.ToLower = "false" Then
            m_FileSvr.Stop()
        End If
    End Sub

#End Region

    Private Sub btnChooserSelect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChooserSelect.Click
        If fileChooser Then
            If FileFolderBrowser1.SelectedFilesOrFolders.Count > 0 Then
                ' Setting DialogResult closes a form shown with ShowDialog and returns OK to the
                ' caller.
                Me.DialogResult = Windows.Forms.DialogResult.OK
            Else
                MessageBoxEx.Show(Me, LanguageResources.GetPhrase("Please choose a file that you would like to send", Nothing), "Taltetra - " & LanguageResources.GetPhrase("Send File", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        End If
    End Sub
End Class
