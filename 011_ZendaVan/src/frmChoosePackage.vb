''' <summary>
''' Install Now's first step: the MSi package (MSiLocation) and the parameters passed to it
''' (MSiParameters). OK gives DialogResult.OK; Cancel or closing gives Cancel.
''' </summary>
Public Class frmChoosePackage

    Public Sub New()
        Me.Font = (SystemFonts.MessageBoxFont)
        InitializeComponent()
    End Sub

    Public ReadOnly Property MSiLocation() As String
        Get
            Return TXTLocation.Text.Trim
        End Get
    End Property

    Public ReadOnly Property MSiParameters() As String
        Get
            Return TXTParameters.Text.Trim
        End Get
    End Property

    Private Sub frmChoosePackage_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " + LanguageResource.GetPhrase("Choose Package", Nothing)
        lblDescription.Text = LanguageResource.GetPhrase("Choose the MSi package to install on the listed computers, and any parameters to pass to it", Nothing)
        lblLocation.Text = LanguageResource.GetPhrase("MSi package:", Nothing)
        TXTLocation.WatermarkText = LanguageResource.GetPhrase("Path of the MSi package", Nothing)
        lblParameters.Text = LanguageResource.GetPhrase("Parameters:", Nothing)
        TXTParameters.WatermarkText = LanguageResource.GetPhrase("Parameters (optional)", Nothing)
        btnOK.Text = LanguageResource.GetPhrase("OK", Nothing)
        btnCancel.Text = LanguageResource.GetPhrase("Cancel", Nothing)
    End Sub

    Private Sub btnBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowse.Click
        Using theDialog As New OpenFileDialog
            theDialog.Filter = LanguageResource.GetPhrase("MSi packages", Nothing) & " (*.msi)|*.msi|" & LanguageResource.GetPhrase("All files", Nothing) & " (*.*)|*.*"
            If theDialog.ShowDialog(Me) = DialogResult.OK Then
                TXTLocation.Text = theDialog.FileName
            End If
        End Using
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
