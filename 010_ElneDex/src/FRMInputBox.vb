''' <summary>
''' The name-entry dialog that RunFileOrWebsiteContent opens for a new favourite: a description,
''' one text box, OK and Cancel. GET_INPUT holds the text once the dialog is closed.
''' </summary>
Public Class FRMInputBox
    Inherits System.Windows.Forms.Form

    Friend WithEvents lblDescription As New Label With {.Location = New Point(12, 12), .Size = New Size(300, 32)}
    Friend WithEvents txtInput As New TextBox With {.Location = New Point(12, 48), .Size = New Size(300, 20)}
    Friend WithEvents butOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Location = New Point(156, 80)}
    Friend WithEvents butCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Location = New Point(237, 80)}

    Public Sub New()
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterParent
        MaximizeBox = False
        MinimizeBox = False
        ClientSize = New Size(324, 114)
        Controls.AddRange(New Control() {lblDescription, txtInput, butOK, butCancel})
        AcceptButton = butOK
        CancelButton = butCancel
    End Sub

    Public Sub Set_Description(ByVal pDescription As String)
        lblDescription.Text = pDescription
    End Sub

    Public ReadOnly Property GET_INPUT() As String
        Get
            Return txtInput.Text
        End Get
    End Property
End Class
