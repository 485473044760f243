''' <summary>
''' The account the installations run as on the remote computers (Username, Password). OK gives
''' DialogResult.OK; Cancel or closing gives Cancel.
''' </summary>
Public Class frmGenericPassword

    Public Sub New()
        Me.Font = (SystemFonts.MessageBoxFont)
        InitializeComponent()
    End Sub

    Public ReadOnly Property Username() As String
        Get
            Return TXTUsername.Text
        End Get
    End Property

    Public ReadOnly Property Password() As String
        Get
            Return TXTPassword.Text
        End Get
    End Property

    Private Sub frmGenericPassword_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " + LanguageResource.GetPhrase("Credentials", Nothing)
        lblDescription.Text = LanguageResource.GetPhrase("Enter the username and password of an account that may install software on the remote computers", Nothing)
        lblUsername.Text = LanguageResource.GetPhrase("Username:", Nothing)
        lblPassword.Text = LanguageResource.GetPhrase("Password:", Nothing)
        TXTPassword.WatermarkText = LanguageResource.GetPhrase("Password", Nothing)
        btnOK.Text = LanguageResource.GetPhrase("OK", Nothing)
        btnCancel.Text = LanguageResource.GetPhrase("Cancel", Nothing)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub TXTPassword_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TXTPassword.KeyUp
        If e.KeyCode = Keys.Enter Then
            Me.DialogResult = DialogResult.OK
        End If
    End Sub

End Class
