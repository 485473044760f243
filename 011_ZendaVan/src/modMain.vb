''' <summary>
''' The globals the forms read, and the start: the default instance of frmMain runs as the main
''' window (frmAddActiveDirectory and frmManualAdd write into that instance). frmMain's Load reads
''' the optional arguments /&lt;language number&gt; and /&lt;ARGB colour&gt;.
''' </summary>
Module modMain

    Public LanguageResource As clsLanguageResources
    ' The designer's tint; an ARGB argument replaces it.
    Public ColorTintOfUI As Color = Color.FromArgb(50, 50, 50)
    Public gbl_IsCorporateVersion As Boolean = False

    <STAThread()>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.Run(frmMain)
        ' The domain, server and user the Add Domain dialog keeps (never the password).
        My.Settings.Save()
    End Sub

End Module
