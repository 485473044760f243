Imports System.Net.NetworkInformation

''' <summary>
''' The globals the helper and the console dialogs read, and the start of the session helper.
''' </summary>
Module modMain
    ''' <summary>Separates the fields of a pipe message (Chr(1)).</summary>
    Public Const vbSoh As String = ChrW(1)
    ''' <summary>Ends the command word of a message to the agent (Chr(2)).</summary>
    Public Const vbSTX As String = ChrW(2)
    ''' <summary>The helper's own pipe is this prefix and the session id, as 004 names its own.</summary>
    Public Const UtilsPipePrefix As String = "TaltetraNPUtils"

    Public myNamedPipe As clsNamedPipes
    Public thisParent As frmUtilsParent
    Public LanguageResources As RenreZo.clsLanguageResources
    Public isNetworkAvailble As Boolean = True
    Public iAmLocked As Boolean = False
    Public amInBroadcast As Boolean = False
    Public myIPList() As String = {}
    Public ColorTintOfUI As Color = Color.Empty
    Public gbl_IsCorporateVersion As Boolean = False
    Public MACInstallMode As Boolean = False
    Public allowedToRunAs As Boolean = True
    Public NumOfClients As Integer = 0
    ''' <summary>The ending of a collected file that tells the user declined to send.</summary>
    Public cancelName As String = "cancel"
    Public zipFileExtention As String = ".zip"

    ''' <summary>This machine's folder opener: a new Explorer window on Windows, xdg-open elsewhere.</summary>
    Public ReadOnly FolderOpener As String = If(IO.Path.DirectorySeparatorChar = "\"c, "explorer.exe /n,", "xdg-open ")

    ''' <summary>Seconds since this machine started.</summary>
    Public ReadOnly Property SystemUpTime As ULong
        Get
            Return CULng(Stopwatch.GetTimestamp() \ Stopwatch.Frequency)
        End Get
    End Property

    ''' <summary>
    ''' With no argument, starts the session helper: the pipe object and the hidden parent are made
    ''' on this (UI) thread and the parent's Load serves the pipe. /SENDFILE, /MACINSTALL and
    ''' /COLLECTFILE open the console dialogs instead.
    ''' </summary>
    Public Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        LanguageResources = New RenreZo.clsLanguageResources(RenreZo.Languages.English)
        myNamedPipe = New clsNamedPipes(Nothing, 2)
        Select Case If(args.Length > 0, args(0).ToUpperInvariant(), "")
            Case "/SENDFILE"
                Application.Run(New FRMSendFile)
            Case "/MACINSTALL"
                MACInstallMode = True
                Application.Run(New FRMSendFile)
            Case "/COLLECTFILE"
                Application.Run(New frmCollectFile)
            Case Else
                thisParent = New frmUtilsParent
                Application.Run(thisParent)
        End Select
    End Sub

    Public Sub StartNamedPipe()
        myNamedPipe.StartPipe(UtilsPipePrefix & clsUtils.GetSessionIDOfApplication())
    End Sub

    ''' <summary>The first port from pStartPort up that no TCP or UDP listener holds.</summary>
    Public Function GetSparePort(ByVal pStartPort As Integer) As Integer
        Dim props As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
        Dim used As New List(Of Integer)
        For Each ep In props.GetActiveTcpListeners()
            used.Add(ep.Port)
        Next
        For Each ep In props.GetActiveUdpListeners()
            used.Add(ep.Port)
        Next
        While used.Contains(pStartPort)
            pStartPort += 1
        End While
        Return pStartPort
    End Function

    ''' <summary>Makes pIcon from pImage scaled by pScale.</summary>
    Public Sub scaleIcon(ByVal pImage As Bitmap, ByVal pScale As Double, ByRef pIcon As Icon)
        Dim scaled As New Bitmap(pImage, Math.Max(1, CInt(pImage.Width * pScale)), Math.Max(1, CInt(pImage.Height * pScale)))
        pIcon = Icon.FromHandle(scaled.GetHicon())
    End Sub

    ''' <summary>Logs to pFileName only where that file already exists.</summary>
    Public Sub logIfExists(ByVal pText As String, ByVal pFileName As String)
        If IO.File.Exists(pFileName) Then clsUtils.LogToFile(pText, pFileName)
    End Sub
End Module
