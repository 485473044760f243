''' <summary>
''' Manual Add: the computer names typed here, one a line, go to frmMain.AddComputersManually.
''' </summary>
Public Class frmManualAdd

    Public Sub New()
        Me.Font = (SystemFonts.MessageBoxFont)
        InitializeComponent()
    End Sub

    Private Sub frmManualAdd_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " + LanguageResource.GetPhrase("Manual Add", Nothing)
        lblDescription.Text = LanguageResource.GetPhrase("Enter the names of the computers to add, one a line", Nothing)
        lblComputers.Text = LanguageResource.GetPhrase("Computer names:", Nothing)
        TXTComputers.WatermarkText = LanguageResource.GetPhrase("One computer name a line", Nothing)
        btnOK.Text = LanguageResource.GetPhrase("OK", Nothing)
        btnCancel.Text = LanguageResource.GetPhrase("Cancel", Nothing)
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Blank lines are skipped and each name is trimmed.
        Dim theComputers As New List(Of String)
        For Each theLine As String In TXTComputers.Lines
            If theLine.Trim <> "" Then theComputers.Add(theLine.Trim)
        Next
        frmMain.AddComputersManually(theComputers)
        TXTComputers.Text = ""
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
