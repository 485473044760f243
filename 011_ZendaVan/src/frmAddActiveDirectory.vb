''' <summary>
''' Dialog that collects directory connection settings and starts enumerating the directory into the
''' main form's network tree. OK disables both buttons, saves domain, server and username (never the
''' password) to settings, then checks the settings through ADEnumerator. If the check fails, the
''' controls are restored and the dialog stays open. If it passes, RefreshADTreeView runs, and
''' WaitDone, passed as the completion callback, unlocks the buttons and closes the form. A disabled
''' OK button marks an enumeration in progress, and FormClosing refuses user closes during that
''' time.
''' </summary>
Public Class frmAddActiveDirectory

    Public Sub New()
        ' Set before InitializeComponent, so any Font the designer code assigns afterwards still
        ' takes precedence.
        Me.Font = (SystemFonts.MessageBoxFont)
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Matches WaitDone's signature so that WaitDone can be re-queued onto the UI thread.
    ''' </summary>
    Private Delegate Sub UpdateUIDelegate_void()
    Private Sub frmAddActiveDirectory_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Me.Dispose()
    End Sub

    Private Sub frmAddActiveDirectory_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Close() called from code is also reported as UserClosing, which is why WaitDone enables
        ' OK before it calls Close.
        If e.CloseReason = CloseReason.UserClosing Then
            If btnOK.Enabled = False Then
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("The directory is being enumerated, please wait", Nothing) & vbCrLf & vbCrLf & LanguageResource.GetPhrase("Note: This may take a few minutes to complete", Nothing), "Taltetra - " + LanguageResource.GetPhrase("Remote Deploy MSi", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Information)
                e.Cancel = True
                Exit Sub
            End If
        End If
    End Sub

    Private Sub frmAddActiveDirectory_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The user domain name is prefilled only when it differs from the computer name.
        If Environment.UserDomainName <> My.Computer.Name Then
            TXTdomainName.Text = Environment.UserDomainName
        End If

        Me.Text = "Taltetra - " + LanguageResource.GetPhrase("Add Directory", Nothing)
        lblDescription.Text = LanguageResource.GetPhrase("Enter your directory settings. Ensure you enter the fully qualified domain name, otherwise the process will most likely fail", Nothing)
        lblDomainServer.Text = LanguageResource.GetPhrase("Domain Server:", Nothing)
        TXTServerName.WatermarkText = LanguageResource.GetPhrase("Domain Server Name (leave empty to use this computer)", Nothing)
        lblDomainName.Text = LanguageResource.GetPhrase("Domain Name", Nothing)
        TXTdomainName.WatermarkText = LanguageResource.GetPhrase("Domain Name (eg. - Test.Local)", Nothing)
        lblUsername.Text = LanguageResource.GetPhrase("Username:", Nothing)
        TXTUsername.WatermarkText = LanguageResource.GetPhrase("Username", Nothing)
        lblPassword.Text = LanguageResource.GetPhrase("Password:", Nothing)
        TXTPassword.WatermarkText = LanguageResource.GetPhrase("Password", Nothing)
        btnOK.Text = LanguageResource.GetPhrase("OK", Nothing)
        btnCancel.Text = LanguageResource.GetPhrase("Cancel", Nothing)
        ' A saved domain name replaces the prefill only when non-empty; server and username are
        ' restored even when empty.
        If Not String.IsNullOrEmpty(My.Settings.DomainName) Then TXTdomainName.Text = My.Settings.DomainName
        TXTServerName.Text = My.Settings.DomainServer
        TXTUsername.Text = My.Settings.DomainUsername
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        btnOK.Enabled = False
        btnCancel.Enabled = False

        ' WaitDone is handed over as the completion callback and may be called from a worker
        ' thread.
        Dim adenumerator As New ADEnumerator(frmMain.AdvTree_networkPCs, New DoneDelegate(AddressOf WaitDone))

        ' save settings
        My.Settings.DomainName = TXTdomainName.Text
        ' Settings are saved before the test, so even a failed attempt is remembered; the password
        ' is never stored.
        My.Settings.DomainServer = TXTServerName.Text
        My.Settings.DomainUsername = TXTUsername.Text

        Me.Cursor = Cursors.WaitCursor
        If Not adenumerator.TestDirectorySettings(TXTdomainName.Text, TXTServerName.Text, TXTUsername.Text, TXTPassword.Text, Me) = True Then
            Me.Cursor = Cursors.Default
            btnOK.Enabled = True
            btnCancel.Enabled = True
            Exit Sub
        End If

        ' The buttons stay disabled until the enumerator calls WaitDone.
        adenumerator.RefreshADTreeView(False, TXTdomainName.Text, TXTServerName.Text, TXTUsername.Text, TXTPassword.Text)
    End Sub

    Private Sub WaitDone()
        ' BeginInvoke queues this same method on the UI thread, where InvokeRequired is False and
        ' the Else branch runs.
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New UpdateUIDelegate_void(AddressOf WaitDone))
        Else
            Me.Cursor = Cursors.Default
            btnCancel.Enabled = True
            btnOK.Enabled = True
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub TXTPassword_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TXTPassword.KeyUp
        ' Enter submits only while OK is enabled, so it cannot start a second enumeration during a
        ' running one.
        If e.KeyCode = Keys.Enter AndAlso btnOK.Enabled Then
            btnOK_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub TXTPassword_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TXTPassword.TextChanged

    End Sub
End Class
