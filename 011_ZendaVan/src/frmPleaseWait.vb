''' <summary>
''' Shown by frmMain's Load while Shown lists the network's computers; Shown closes it.
''' </summary>
Public Class frmPleaseWait

    Public Sub New()
        Me.Font = (SystemFonts.MessageBoxFont)
        InitializeComponent()
    End Sub

    Private Sub frmPleaseWait_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " + LanguageResource.GetPhrase("Remote Deploy MSi", Nothing)
        lblPleaseWait.Text = LanguageResource.GetPhrase("Please wait, searching the network for computers...", Nothing)
    End Sub

End Class
