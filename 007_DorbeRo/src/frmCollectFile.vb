''' <summary>
''' Lets this console ask ticked users to send it files, and shows which of them have replied. Load
''' fills two candidate save folders, each ending in a folder named for today's date. The Collect
''' click does several things: it starts or restarts the shared m_FileSvr as a receiver on a spare
''' port, sends that port to the pipe server, and lists each ticked user as a grey node. The server
''' calls SendFileComplete for each arrival. That method unzips the file into a per-user folder and
''' turns the user's node green, or orange if the user cancelled. Double-clicking a node opens the
''' folder stored in its Tag. The server lives until the form closes.
''' </summary>
Public Class frmCollectFile
    Inherits DevComponents.DotNetBar.Office2007Form


    ' variables to the server of the file tranfer...
    Dim m_FileSvr As FileTransferServer.Server
    ''' <summary>
    ''' Documents-based save folder, built in Load, for example
    ''' "C:\Users\x\Documents\TaltetraDownloads\2024-01-31".
    ''' </summary>
    Dim m_DownloadsLocation As String = ""
    ''' <summary>
    ''' Save folder on the home drive, built in Load from HOMEDRIVE and HOMEPATH.
    ''' </summary>
    Dim m_DownloadsLocationOther As String = ""
    Private m_NumOfClients As Integer = NumOfClients


    Sub New()
        ' Set before InitializeComponent so that controls created there inherit the message box
        ' font unless they set their own.
        Me.Font = SystemFonts.MessageBoxFont
        InitializeComponent()
    End Sub


    Private Sub BTNCollect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNCollect.Click
        Try
            ' Only the folder picked by CheckBoxX1 or CheckBoxX2 is created; the other one is left
            ' untouched.
            If CheckBoxX1.Checked Then
                If Not System.IO.File.Exists(TextBoxX1.Text) Then
                    System.IO.Directory.CreateDirectory(TextBoxX1.Text)
                End If
            Else
                If Not System.IO.File.Exists(TextBoxX2.Text) Then
                    System.IO.Directory.CreateDirectory(TextBoxX2.Text)
                End If
            End If

            ' A second click reuses the same server after stopping it, so only one listener is
            ' held per form.
            If Not m_FileSvr Is Nothing Then
                m_FileSvr.Stop()
            Else
                m_FileSvr = New FileTransferServer.Server
            End If
            ' Both counters are reset for this round; SendFileComplete compares them to decide
            ' when to re-enable the button.
            m_FileSvr.NumClientsDone = 0
            m_FileSvr.NumClientsTotal = 0
            m_FileSvr.Direction = FileTransferDll.FileDirection.FileRecv
            ' The port must be set before Listen and before the message below, which carries it to
            ' the clients.
            m_FileSvr.Port = GetSparePort(30020)
            m_FileSvr.FileName = ""

            ' ensure last character in save string is a backslash...
            Dim bspath As String = ""
            ' RecvFolder must end in "\", so "D:\Files" becomes "D:\Files\". An empty path makes
            ' Substring throw, which the Catch below reports.
            If CheckBoxX1.Checked Then
                bspath = Me.TextBoxX1.Text
                If Not bspath.Substring(bspath.Length - 1, 1) = "\" Then
                    m_FileSvr.RecvFolder = bspath & "\"
                Else
                    m_FileSvr.RecvFolder = bspath
                End If
            Else
                bspath = Me.TextBoxX2.Text
                If Not bspath.Substring(bspath.Length - 1, 1) = "\" Then
                    m_FileSvr.RecvFolder = bspath & "\"
                Else
                    m_FileSvr.RecvFolder = bspath
                End If
            End If

            ' The status and progress callbacks are cleared each round; the completion callback is
            ' attached only if none is set.
            m_FileSvr.TheStatusDelegate = Nothing
            m_FileSvr.TheProgressDelegate = Nothing
            If m_FileSvr.TheFileCompleteDelegate Is Nothing Then
                m_FileSvr.TheFileCompleteDelegate = AddressOf SendFileComplete
            End If
            m_FileSvr.Listen("TaltetraFileTransfer")

            ' pass control onto the panel connection master...
            Dim msgtosend As String = "COLLECTFILE" & vbSTX & "ASK" & vbSoh & m_FileSvr.Port
            ' The pipe name is a fixed prefix followed by this application's session ID.
            Dim resp As String = myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication(), msgtosend, True)
            Dim result As Boolean = True

            ' Any reply other than the text "False" counts as accepted.
            If resp <> Boolean.FalseString Then
                ' display ticked users...
                Dim tickedusers As String = myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication(), "GETTICKEDUSERS", True)

                ' The ticked users come back as a comma-separated list. While the list is
                ' non-empty, result stays False, so the server keeps listening and the button
                ' waits for SendFileComplete.
                If Not String.IsNullOrEmpty(tickedusers) Then
                    result = False
                    Me.BTNCollect.Enabled = False
                    ClientFeedback.Nodes.Clear()
                    Dim users() As String = tickedusers.Split(","c)
                    Dim row As DevComponents.AdvTree.Node
                    Dim cellmain As DevComponents.AdvTree.Cell
                    For Each user As String In users
                        row = New DevComponents.AdvTree.Node(user)
                        cellmain = New DevComponents.AdvTree.Cell
                        ' The grey dot marks a user whose file has not yet arrived. This cell
                        ' becomes Cells(1), which SendFileComplete recolours.
                        cellmain.Images.Image = My.Resources.greydot
                        row.Cells.Add(cellmain)
                        ClientFeedback.Nodes.Add(row)
                    Next
                    ' The hint is added and the form widened by 120 only the first time the list
                    ' is shown, so repeat clicks do not keep growing the form.
                    If Not ClientFeedback.Visible Then
                        Me.lblDescription.Text &= Environment.NewLine & LanguageResources.GetPhrase("Please double click a username to display that downloaded file.", Nothing)
                        Me.Width += 120
                        ClientFeedback.Visible = True
                    End If
                End If
            End If

            ' If the request was refused or nobody is ticked, the server is stopped and unhooked
            ' at once.
            If result Then
                ' no ticked so ok to start process...
                Me.BTNCollect.Enabled = True
                m_FileSvr.TheFileCompleteDelegate = Nothing
                m_FileSvr.Stop()
            End If

        Catch ex As Exception
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, "The files could not be received, reason: " & ex.ToString(), "Taltetra - Collect Files", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, True)
        End Try
    End Sub

    Private Sub frmCollectFile_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        On Error Resume Next
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Stops the receiver so its port is released when the form goes away; On Error Resume Next
    ''' keeps closing from being blocked.
    ''' </summary>
    Private Sub FRMCollectFile_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        LanguageResources.SaveChanges(False)
        If Not m_FileSvr Is Nothing Then
            m_FileSvr.Stop()
            m_FileSvr = Nothing
        End If
    End Sub

    Private Sub FRMCollectFile_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        Try

            If gbl_IsCorporateVersion Then StyleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.VisualStudio2010Blue
            StyleManager1.ManagerColorTint = ColorTintOfUI

            ' The icon set by scaleIcon is replaced on the next line by the send_file icon.
            scaleIcon(My.Resources.action_collect_file, 0.5, Me.Icon)
            Me.Icon = Icon.FromHandle(My.Resources.send_file.GetHicon)
            DevComponents.DotNetBar.MessageBoxEx.EnableGlass = False
            DevComponents.DotNetBar.MessageBoxEx.UseSystemLocalizedString = True
            m_DownloadsLocation = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            ' The trailing backslash is dropped so the appended "\TaltetraDownloads\" part is not
            ' doubled. The last folder is today's date as yyyy-MM-dd.
            If m_DownloadsLocation.Substring(m_DownloadsLocation.Length - 1, 1) = "\" Then
                m_DownloadsLocation = m_DownloadsLocation.Substring(0, m_DownloadsLocation.Length - 1)
            End If
            m_DownloadsLocation &= "\TaltetraDownloads\" & Now.ToString("yyyy-MM-dd")
            ' Doubled separators are collapsed when HOMEPATH is the root, e.g. "H:" & "\" &
            ' "\TaltetraDownloads" becomes "H:\TaltetraDownloads".
            m_DownloadsLocationOther = (Environment.GetEnvironmentVariable("HOMEDRIVE") & Environment.GetEnvironmentVariable("HOMEPATH") & "\TaltetraDownloads\" & Now.ToString("yyyy-MM-dd")).Replace("\\", "\")
            TextBoxX1.Text = m_DownloadsLocation
            TextBoxX2.Text = m_DownloadsLocationOther

            Me.Text = "Taltetra Console - " & LanguageResources.GetPhrase("Collect Files", Nothing)
            Me.lblDescription.Text = LanguageResources.GetPhrase("Collected files can be found in your My Documents area under the folder 'TaltetraDownloads'. Collected files will be in date order.", Nothing)
            Me.BTNCollect.Text = LanguageResources.GetPhrase("Ask For Files", Nothing)
            Me.btnViewDownloadsFolder.Text = LanguageResources.GetPhrase("View Files", Nothing)
            Me.lblDownloadLocation.Text = LanguageResources.GetPhrase("Save collected files to", Nothing) & ":"
            Me.CheckBoxX1.Text = LanguageResources.GetPhrase("'My Documents' area", Nothing)
            Me.CheckBoxX2.Text = LanguageResources.GetPhrase("Your home drive or other location", Nothing)
            Me.ButtonX1.Text = LanguageResources.GetPhrase("Browse", Nothing)

            ' The feedback tree stays hidden until a Collect click returns ticked users.
            ClientFeedback.Visible = False
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Makes sure the chosen folder exists, then opens it with FolderOpener. A failure while
    ''' creating the folder is ignored, and the open is still attempted.
    ''' </summary>
    Private Sub btnViewDownloadsFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewDownloadsFolder.Click
        Dim dpath As String = ""
        Try
            If CheckBoxX1.Checked Then
                If Not System.IO.File.Exists(TextBoxX1.Text) Then
                    System.IO.Directory.CreateDirectory(TextBoxX1.Text)
                End If
                dpath = TextBoxX1.Text
            Else
                If Not System.IO.File.Exists(TextBoxX2.Text) Then
                    System.IO.Directory.CreateDirectory(TextBoxX2.Text)
                End If
                dpath = TextBoxX2.Text
            End If
        Catch ex As Exception

        End Try
        Try
            ' The path is quoted so folders with spaces open.
            Shell(FolderOpener & """" & dpath.Replace("\"c, System.IO.Path.DirectorySeparatorChar) & """", AppWinStyle.NormalFocus)
        Catch ex As Exception
            ' Catch errors, or if the directory isn't been created at all
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResources.GetPhrase("The downloads folder could not be accessed", Nothing), "Taltetra Console -" & LanguageResources.GetPhrase("View Downloads Folder", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Delegate Sub SendFileCompleteDelegate(ByVal filename As String)
    ''' <summary>
    ''' The server calls this method once per received file, possibly off the UI thread. It files
    ''' the data under the sender's name and updates that sender's node and the Collect button.
    ''' </summary>
    Private Sub SendFileComplete(ByVal filename As String)
        If Me.InvokeRequired Then
            ' The call is reposted to the UI thread and returns without waiting; only the
            ' UI-thread pass does any work.
            Me.BeginInvoke(New SendFileCompleteDelegate(AddressOf SendFileComplete), New Object() {filename})
        Else
            ' Both counters are read before any processing, so the button check at the end uses
            ' these snapshot values.
            Dim numctd As Integer = m_FileSvr.NumClientsTotal
            ' The receive folder ends in "\", which is no separator off Windows.
            filename = filename.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
            Dim ndonect As Integer = m_FileSvr.NumClientsDone
            If Not String.IsNullOrEmpty(filename) Then
                ' need to create a user callsign...
                ' work on get user name from received filename...
                Dim filenameonly As String = System.IO.Path.GetFileName(filename)
                ' The user is the text before the first "-" in the file name, so "alice -
                ' notes.zip" gives "alice". A name with no "-" updates no node.
                Dim index As Integer = filenameonly.IndexOf("-")
                If index <> -1 Then
                    Dim user As String = filenameonly.Substring(0, index).Trim
                    Dim foldersave As String
                    Dim curtime As Date = Date.Now
                    ' Hour and minute are not zero-padded, so 9:05 gives "\alice-95". A later
                    ' round in the same minute writes into the same folder.
                    Dim userFolderName As String = System.IO.Path.DirectorySeparatorChar & user & "-" & curtime.Hour & curtime.Minute
                    foldersave = System.IO.Path.GetDirectoryName(filename) & userFolderName
                    Dim bcancelled As Boolean = False

                    ' A name ending in cancelName means the user declined to send. The placeholder
                    ' file is deleted and the node is marked orange.
                    If filename.EndsWith(cancelName) Then
                        bcancelled = True
                        If System.IO.File.Exists(filename) Then System.IO.File.Delete(filename)
                    ElseIf filename.EndsWith(zipFileExtention) Then
                        ' The unzip is tried up to three times. Each exception is logged and the
                        ' attempt is repeated; a success leaves the loop with Exit While.
                        Dim i As Integer = 0
                        While i < 3
                            i += 1
                            Try
                                Using zipped = New Ionic.Zip.ZipFile(filename)
                                    Dim basefull As String = System.IO.Path.GetFullPath(foldersave)
                                    ' basefull ends in a separator so that a sibling folder such
                                    ' as "alice-95x" cannot pass the prefix test.
                                    If Not basefull.EndsWith(System.IO.Path.DirectorySeparatorChar) Then
                                        basefull &= System.IO.Path.DirectorySeparatorChar
                                    End If
                                    For Each entry As Ionic.Zip.ZipEntry In zipped
                                        Dim target As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(foldersave, entry.FileName))
                                        ' Any entry whose combined path resolves outside
                                        ' foldersave is skipped, not extracted.
                                        If Not target.StartsWith(basefull, StringComparison.OrdinalIgnoreCase) Then
                                            Continue For
                                        End If
                                        entry.Extract(foldersave, Ionic.Zip.ExtractExistingFileAction.OverwriteSilently)
                                    Next
                                    zipped.Dispose()
                                End Using

                                System.IO.File.Delete(filename)
                                ' After a successful unzip the zip is deleted, and the Tag gets
                                ' the relative folder "\alice-95", which the double-click handler
                                ' appends to the chosen root. If every attempt fails, the zip
                                ' stays and the full path is kept.
                                filename = userFolderName
                            Catch ex As Exception
                                clsUtils.LogToFile("exception unzipping file=" & ex.ToString, "C:\TaltetraCriticalErrors.txt")
                                Continue While
                            End Try
                            Exit While
                        End While

                    End If

                    ' Only the first node whose text equals the user is updated.
                    For Each node As DevComponents.AdvTree.Node In ClientFeedback.Nodes

                        If node.Text = user Then
                            If bcancelled Then
                                node.Tag = ""
                                node.Cells(1).Images.Image = My.Resources.orangedot
                            Else
                                node.Tag = filename
                                node.Cells(1).Images.Image = My.Resources.greendot
                            End If

                            Exit For
                        End If
                    Next
                End If
            End If
            ClientFeedback.Refresh()

            ' The button is re-enabled only when the server reports every client done; otherwise
            ' it stays disabled.
            If numctd = ndonect Then
                If Not BTNCollect.Enabled Then BTNCollect.Enabled = True
            ElseIf BTNCollect.Enabled Then
                BTNCollect.Enabled = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Opens the folder for the clicked user by appending the node's Tag to the currently selected
    ''' root. An empty Tag, as for a cancelled user, opens the root itself.
    ''' </summary>
    Private Sub ClientFeedback_NodeDoubleClick(sender As Object, e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles ClientFeedback.NodeDoubleClick
        Dim dpath As String = ""
        Try
            If CheckBoxX1.Checked Then
                If Not System.IO.File.Exists(TextBoxX1.Text) Then
                    System.IO.Directory.CreateDirectory(TextBoxX1.Text)
                End If
                dpath = TextBoxX1.Text
            Else
                If Not System.IO.File.Exists(TextBoxX2.Text) Then
                    System.IO.Directory.CreateDirectory(TextBoxX2.Text)
                End If
                dpath = TextBoxX2.Text
            End If
            dpath += e.Node.Tag
            Shell(FolderOpener & """" & dpath.Replace("\"c, System.IO.Path.DirectorySeparatorChar) & """", AppWinStyle.NormalFocus)
        Catch ex As Exception
            ' Catch errors, or if the directory isn't been created at all
            DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResources.GetPhrase("The downloads folder could not be accessed", Nothing), "Taltetra Console -" & LanguageResources.GetPhrase("View Downloads Folder", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' The two checkboxes act as a pair: ticking one unticks the other. Browse is enabled only for
    ''' the home-drive option.
    ''' </summary>
    Private Sub CheckBoxX1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxX1.CheckedChanged
        TextBoxX1.Enabled = CheckBoxX1.Checked
        CheckBoxX2.Checked = Not CheckBoxX1.Checked
        ButtonX1.Enabled = Not CheckBoxX1.Checked
    End Sub

    Private Sub CheckBoxX2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBoxX2.CheckedChanged
        TextBoxX2.Enabled = CheckBoxX2.Checked
    End Sub

    Private Sub FolderBrowserDialog1_HelpRequest(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FolderBrowserDialog1.HelpRequest

    End Sub

    ''' <summary>
    ''' Only TextBoxX2 can be browsed. An empty SelectedPath, as when nothing was ever chosen,
    ''' leaves the text as it was.
    ''' </summary>
    Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonX1.Click
        Try
            FolderBrowserDialog1.ShowDialog()
            If FolderBrowserDialog1.SelectedPath.Length > 0 Then
                TextBoxX2.Text = FolderBrowserDialog1.SelectedPath
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
