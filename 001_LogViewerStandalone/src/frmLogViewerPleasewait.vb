''' <summary>
''' Wait dialog for the log viewer that shows localized wait and cancel text. Cancel sets the main
''' form's WorkerThread to Nothing and closes the dialog, and the form disposes itself once closed.
''' </summary>
Public Class frmLogViewerPleasewait
    ''' <summary>
    ''' Read only in the Shown handler, so it must be set before the form is displayed.
    ''' </summary>
    Public ForComputerUsageForm As Boolean = False

    Private Sub frmLogViewerPleasewait_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Any error raised while disposing is ignored.
        On Error Resume Next
        Me.Dispose()
    End Sub

    Private Sub frmLogViewerPleasewait_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblPleasewait.Text = myLanguageResources.GetPhrase("Please wait ...", Nothing)
        Me.btnCancel.Text = myLanguageResources.GetPhrase("Cancel", Nothing)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        My.Forms.FrmLogViewerMain.WorkerThread = Nothing

        Me.Close()
    End Sub

    Private Sub lblPleasewait_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPleasewait.Click

    End Sub

    Private Sub frmLogViewerPleasewait_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' With Cancel hidden, this dialog offers no way to clear WorkerThread.
        If ForComputerUsageForm Then
            Me.btnCancel.Visible = False
        End If
    End Sub
End Class
