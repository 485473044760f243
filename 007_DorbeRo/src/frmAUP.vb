''' <summary>
''' Shows the acceptable-use policy; Accept or Decline hands the answer to clsAUP.RemoveAUP, which
''' reports it to the agent.
''' </summary>
Public Class frmAUP
    Inherits Form

    Friend WithEvents txtAUP As New TextBox With {.Multiline = True, .ReadOnly = True, .ScrollBars = ScrollBars.Vertical, .Dock = DockStyle.Fill}
    Friend WithEvents btnAccept As New Button With {.Dock = DockStyle.Right, .Width = 100}
    Friend WithEvents btnDecline As New Button With {.Dock = DockStyle.Right, .Width = 100}

    Public Sub New()
        Font = SystemFonts.MessageBoxFont
        Text = "Taltetra - " & LanguageResources.GetPhrase("Acceptable Use Policy", Nothing)
        btnAccept.Text = LanguageResources.GetPhrase("Accept", Nothing)
        btnDecline.Text = LanguageResources.GetPhrase("Decline", Nothing)
        Dim buttons As New Panel With {.Dock = DockStyle.Bottom, .Height = 32}
        buttons.Controls.AddRange({btnAccept, btnDecline})
        Controls.AddRange({txtAUP, buttons})
        ControlBox = False
        TopMost = True
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(640, 480)
    End Sub

    Public Sub SetAUPText(ByVal pText As String)
        txtAUP.Text = pText
    End Sub

    Private Sub btnAccept_Click(sender As Object, e As EventArgs) Handles btnAccept.Click, btnDecline.Click
        btnAccept.Enabled = False
        btnDecline.Enabled = False
        thisParent.m_aup.RemoveAUP(sender Is btnAccept)
    End Sub
End Class
