' Wraps an SMTP client and one reusable mail message: callers add recipients, then call Send with
' the sender, subject, body and attachment paths. The constructor sets the server, port and
' credentials once. Recipients stay on the message across sends until ClearRecipients, while
' attachments are cleared after each attempt. Send reports its outcome as a string, "TRUE" on
' success and error text otherwise. Dispose releases the attachments, the message and the client.
Namespace Utilities
Public Class Email
    Private smtp As System.Net.Mail.SmtpClient
    Private mail As System.Net.Mail.MailMessage

    Public Function AddRecipient(ByVal pEmailAddress As String) As Boolean
        Try
            ' An address that cannot be parsed is not added and False is returned.
            mail.To.Add(pEmailAddress)
            Return True
        Catch ex As Exception

        End Try
    End Function

    Public Sub ClearRecipients()
        Try
            mail.To.Clear()
        Catch ex As Exception

        End Try
    End Sub

    Public Function Send(ByVal pWhoFrom As String, ByVal pSubject As String, _
        ByVal pBody As String, ByVal pIsBodyHtml As Boolean, _
        ByVal pAttachementLocations As List(Of String), Optional ByVal p_WhoFromDisplayName As String = "") As String
        Try
            ' With no recipients, this returns before any message field is changed.
            If mail.To.Count = 0 Then
                Return "You didn't specify any recipients"
            End If
            If p_WhoFromDisplayName = "" Then
                mail.From = New System.Net.Mail.MailAddress(pWhoFrom)
            Else
                mail.From = New System.Net.Mail.MailAddress(pWhoFrom, p_WhoFromDisplayName)
            End If
            mail.Subject = pSubject
            mail.Body = pBody
            mail.IsBodyHtml = pIsBodyHtml
            For Each Attachements As String In pAttachementLocations
                ' Paths that don't exist are skipped without error, so a send can succeed with
                ' fewer attachments than paths given.
                If IO.File.Exists(Attachements) Then
                    mail.Attachments.Add(New System.Net.Mail.Attachment(Attachements))
                End If
            Next
            ' The inner handler lets the Finally block free the attachment file handles before the
            ' error text is returned.
            Try
                smtp.Send(mail)
                Return "TRUE"
            Catch ex As Exception
                Return ex.Message
            Finally
                ' Attachments are released and cleared after every send attempt.
                For Each att As System.Net.Mail.Attachment In mail.Attachments
                    att.Dispose()
                Next
                mail.Attachments.Clear()
            End Try
        Catch ex As Exception
            ' Catches failures before sending, such as a sender address that MailAddress cannot
            ' parse or an attachment list that is Nothing.
            Return ex.Message
        End Try
        Return "TRUE"
    End Function

    Public Sub New(ByVal pMailServerAddress As String, ByVal pPort As Integer, ByVal pUsername As String, ByVal pPassword As String)
        Try
            mail = New System.Net.Mail.MailMessage
            smtp = New System.Net.Mail.SmtpClient(pMailServerAddress, pPort)
            smtp.Credentials = New Net.NetworkCredential(pUsername, pPassword)
        Catch ex As Exception
            ' Rethrown so that a bad server address or port reaches the caller instead of leaving
            ' a half-built object.
            Throw
        End Try
    End Sub

    Public Sub Dispose()
        Try
            For Each att As System.Net.Mail.Attachment In mail.Attachments
                att.Dispose()
            Next
            mail.Attachments.Clear()
            mail.Dispose()
            smtp.Dispose()
            smtp = Nothing
        Catch ex As Exception

        End Try
    End Sub
End Class
End Namespace
