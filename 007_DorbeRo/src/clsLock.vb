''' <summary>
''' Covers each monitor with a lock form and keeps the forms in a list so they can be closed
''' together. The settings fields must be set before LockAllScreens, since each form copies them
''' when it is created. With no AUP or broadcast active, unlocking only sends UTILSDONE. Otherwise
''' every form is closed and disposed, the list is reset, and the parent clears its lock reference.
''' </summary>
Public Class clsLock
    Public customImage As String = ""
    Public customTextColour As String = ""
    Public customLogo As String = ""
    Public customText As String = ""
    Public pass As String = ""
    Public lockFrms As New List(Of frmLock)
    Public Sub LockAllScreens()
        For Each scr As Screen In Screen.AllScreens
            Dim FRM As New frmLock
            FRM.UnlockPassword = pass
            FRM.lblInformation.Text = customText
            ' The colour is comma-separated alpha, red, green and blue, so "255,255,0,0" gives
            ' opaque red. With fewer than four parts the default colour stays.
            Dim colorArray() As String = customTextColour.Split(",")
            If colorArray.Length > 3 Then
                FRM.lblInformation.ForeColor = Color.FromArgb(CInt(colorArray(0)), CInt(colorArray(1)), CInt(colorArray(2)), CInt(colorArray(3)))

            End If

            If customImage <> "" Then
                FRM.BackImage = Image.FromFile(customImage)

                Dim colorArray2() As String = customTextColour.Split(",")
                If colorArray2.Length > 3 Then
                    FRM.TextColor = Color.FromArgb(CInt(colorArray2(0)), CInt(colorArray2(1)), CInt(colorArray2(2)), CInt(colorArray2(3)))
                End If
            End If

            If customLogo <> "" Then
                FRM.ImageLogo = Image.FromFile(customLogo)
            End If

            ' The form uses the screen's full bounds rather than its working area, so it covers
            ' the taskbar as well.
            FRM.Location = scr.Bounds.Location
            FRM.Size = New Size(scr.Bounds.Size.Width, scr.Bounds.Size.Height)
            FRM.Show()

            lockFrms.Add(FRM)
        Next
    End Sub
    Public Sub UnlockScreens()
        If thisParent.CheckIfCanKillUtils("LOCK") Then
            myNamedPipe.SendMessageToPipeServer("IMPERONPC" & clsUtils.GetSessionIDOfApplication, "UTILSDONE", False)
        Else
            If lockFrms.Count > 0 Then

                For Each FRM As frmlock In lockFrms
                    FRM.Close()

                    FRM.Dispose()

                Next

                lockFrms = New List(Of frmlock)

            End If


            thisParent.KillParent("LOCK")
        End If
    End Sub
End Class
