''' <summary>
''' The address of the server a client package connects to. IPAddress is the address entered, or
''' Nothing when the dialog was cancelled or the text isn't an IP address.
''' </summary>
Public Class frmEnterServerIP

    Public Sub New()
        Me.Font = (SystemFonts.MessageBoxFont)
        InitializeComponent()
    End Sub

    Public ReadOnly Property IPAddress() As String
        Get
            Dim theAddress As Global.System.Net.IPAddress = Nothing
            If Me.DialogResult = DialogResult.OK AndAlso Global.System.Net.IPAddress.TryParse(TXTIPAddress.Text.Trim, theAddress) Then
                Return theAddress.ToString
            End If
            Return Nothing
        End Get
    End Property

    Private Sub frmEnterServerIP_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " + LanguageResource.GetPhrase("Server Address", Nothing)
        lblDescription.Text = LanguageResource.GetPhrase("Enter the IP address of the Taltetra server that the installed clients will connect to", Nothing)
        lblIPAddress.Text = LanguageResource.GetPhrase("Server IP address:", Nothing)
        btnOK.Text = LanguageResource.GetPhrase("OK", Nothing)
        btnCancel.Text = LanguageResource.GetPhrase("Cancel", Nothing)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
