' A form that holds one image and lets the user save it as a BMP file or print it on a landscape
' page. Code outside sets the image through the property, and the save and print handlers both
' read the same field. Neither handler draws or saves anything while that field is Nothing.
' Printing attaches a page handler to a new PrintDocument for one print dialog, and that handler
' draws a scaled copy of the image.
Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Drawing.Printing
Imports DevComponents.DotNetBar

Public Class FrmLogViewerViolationImageForm

    ''' <summary>
    ''' Shared by the property, the page handler and the save handler. Nothing means there is no
    ''' image to output.
    ''' </summary>
    Private _img As Image = Nothing

    Public Property TheImage() As Image
        Get
            Return _img
        End Get
        Set(ByVal val As Image)
            _img = val
        End Set
    End Property

    ''' <summary>
    ''' Shrinks the image only when it is wider or taller than the page minus a 40 margin, and then
    ''' fits it to the page minus 80. For example, a 2000x1000 image on a 1100x850 page gives a
    ''' ratio of 1020/2000 = 0.51, so it prints at 1020x510. The height check then passes because
    ''' 510 is not more than 810. A smaller image prints at its own pixel size, placed at (40,40).
    ''' </summary>
    Private Sub printDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim myPoint As New Point(40, 40)   'Location where printing will start from

        If _img IsNot Nothing Then
            Dim theWidth As Integer = _img.Width
            Dim theHeight As Integer = _img.Height
            Dim theRatio As Double
            If _img.Width > e.PageBounds.Width - 40 Then

                theRatio = (e.PageBounds.Width - 80) / _img.Width
                theWidth = CInt(_img.Width * theRatio)
                theHeight = CInt(_img.Height * theRatio)
            End If
            ' This ratio is applied to the height that is already scaled, so the two ratios
            ' multiply and the aspect ratio stays the same.
            If theHeight > e.PageBounds.Height - 40 Then
                theRatio = (e.PageBounds.Height - 80) / theHeight
                theWidth = CInt(theWidth * theRatio)
                theHeight = CInt(theHeight * theRatio)
            End If

            ' The scaled copy exists only for this page and is disposed once it has been drawn to
            ' the printer graphics.
            Dim nImage As Image = New Bitmap(theWidth, theHeight)
            Dim myGraphic As Graphics = Graphics.FromImage(nImage)

            Using myGraphic
                myGraphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                myGraphic.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                myGraphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                myGraphic.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

                myGraphic.DrawImage(_img, 0, 0, theWidth, theHeight)
            End Using

            e.Graphics.DrawImage(nImage, myPoint)
            nImage.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Errors from the dialog or path checks fall to the outer Catch, which ignores them. Errors
    ''' while writing the file show a message instead.
    ''' </summary>
    Private Sub ButtonItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem2.Click
        Try
            If _img IsNot Nothing Then

                SaveFileDialog1.Filter = "BMP Files (*.bmp)|*.bmp"

                If SaveFileDialog1.ShowDialog <> Windows.Forms.DialogResult.OK Then
                    Exit Sub
                End If

                Dim saveFile As String = SaveFileDialog1.FileName

                If saveFile.Length > 0 Then

                    ' The impersonation context is stopped after the inner Try. That code still
                    ' runs when saving fails, because the inner Catch handles every exception.
                    Dim contextImp As Security.Principal.WindowsImpersonationContext = ApplicationDataDLL.clsImperosonation.StartImperosonation()

                    Try

                        ' The image is redrawn into a new bitmap of the same size, and that copy
                        ' is what gets written as BMP.
                        Using newImg As System.Drawing.Image = New System.Drawing.Bitmap(_img.Width, _img.Height)

                        Using myGraphic As Graphics = Graphics.FromImage(newImg)

                            myGraphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                            myGraphic.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                            myGraphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
                            myGraphic.CompositingQuality = Drawing2D.CompositingQuality.HighQuality

                            myGraphic.DrawImage(_img, 0, 0, _img.Width, _img.Height)
                        End Using

                        newImg.Save(saveFile, Imaging.ImageFormat.Bmp)
                        End Using
                    Catch ex As Exception
                        DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Error: " & ex.Message, "Taltetra - " & myLanguageResources.GetPhrase("Save As", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                    ApplicationDataDLL.clsImperosonation.StopImperosonation(contextImp)

                End If

            End If
        Catch ex As Exception
        End Try
    End Sub


    Private Sub ButtonItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem3.Click

        Dim printDoc As New PrintDocument()
        Try

            printDoc.DefaultPageSettings.Landscape = True
            ' The handler is attached before the dialog opens, because Print raises PrintPage on
            ' this document.
            AddHandler printDoc.PrintPage, AddressOf printDoc_PrintPage

            Try

                Dim dlg As New PrintDialog
                dlg.Document = printDoc

                If dlg.ShowDialog = Windows.Forms.DialogResult.OK Then
                    printDoc.Print()
                End If

            Catch ex As Exception
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, "Error: " & ex.ToString, "Taltetra - " & myLanguageResources.GetPhrase("Print Logs", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Catch ex As Exception

        End Try
        ' Runs after the dialog, whether it was cancelled, printing finished, or an exception was
        ' caught above.
        RemoveHandler printDoc.PrintPage, AddressOf printDoc_PrintPage

    End Sub

    Private Sub PictureBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox.Click

    End Sub

    Private Sub FrmLogViewerViolationImageForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles MyBase.FormClosed
        ' Any error raised while disposing on close is ignored.
        On Error Resume Next
        Me.Dispose()
    End Sub

    Private Sub FrmLogViewerViolationImageForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Taltetra - " & modMain.myLanguageResources.GetPhrase("View Violation", Nothing)
        Me.ButtonItem1.Text = myLanguageResources.GetPhrase("File", Nothing)
        Me.ButtonItem2.Text = myLanguageResources.GetPhrase("Save As", Nothing)
        Me.ButtonItem3.Text = myLanguageResources.GetPhrase("Print", Nothing)
    End Sub

End Class
