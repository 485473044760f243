Imports DevComponents.AdvTree
Imports DevComponents.DotNetBar
Imports RemoteInstall

''' <summary>
''' Installs one MSi package on each queued computer, one computer after another, on a worker
''' thread, with the network credentials. Each computer's state goes into the Information cell
''' of its entry in the install tree (the entry whose text is the computer name) and into the
''' install tree's tooltip, headed with the computer's name. The remote step itself is
''' RemoteInstall.RemoteMsi (stubs/RemoteInstall).
''' </summary>
Public Class clsInstallationQueue

    Private Class clsInstall
        Public ComputerName As String
        Public MSiLocation As String
        Public MSiParameters As String
        Public Cancelled As Boolean
    End Class

    Private m_InstallTree As AdvTree
    Private m_ToolTip As SuperTooltip
    ' Only the UI thread touches these two; the worker reports back through the tree's BeginInvoke.
    Private m_Waiting As New List(Of clsInstall)
    Private m_Running As clsInstall

    Public Property NetworkUsername As String = ""
    Public Property NetworkPassword As String = ""
    ''' <summary>The server a client package connects to, passed to msiexec as TALTETRASERVERIP.</summary>
    Public Property TaltetraServerIP As String = ""

    Public Sub New(ByVal p_InstallTree As AdvTree, ByVal p_ToolTip As SuperTooltip)
        m_InstallTree = p_InstallTree
        m_ToolTip = p_ToolTip
    End Sub

    Public Sub AddInstall(ByVal p_ComputerName As String, ByVal p_MSiLocation As String, ByVal p_MSiParameters As String)
        Dim theInstall As New clsInstall With {.ComputerName = p_ComputerName, .MSiLocation = p_MSiLocation, .MSiParameters = p_MSiParameters}
        m_Waiting.Add(theInstall)
        ShowState(theInstall, LanguageResource.GetPhrase("Waiting", Nothing))
    End Sub

    Public Sub BeginInstallations()
        If m_Running Is Nothing Then StartNext()
    End Sub

    ''' <summary>True from the first AddInstall until the last computer's result is shown.</summary>
    Public Function InstallationsStillRunning() As Boolean
        Return m_Running IsNot Nothing OrElse m_Waiting.Count > 0
    End Function

    ''' <summary>
    ''' Drops the computers not yet started and asks the running one to stop at its next step.
    ''' Also ends the batch's server address, so the next batch starts without one.
    ''' </summary>
    Public Sub CancelAllInstallations()
        For Each theInstall As clsInstall In m_Waiting
            ShowState(theInstall, LanguageResource.GetPhrase("Cancelled", Nothing))
        Next
        m_Waiting.Clear()
        If m_Running IsNot Nothing Then m_Running.Cancelled = True
        TaltetraServerIP = ""
    End Sub

    ''' <summary>The msiexec command line: quiet install of the package, its parameters, and the server address when there is one.</summary>
    Private Function MsiArguments(ByVal p_Install As clsInstall) As String
        Dim theArguments As String = "/i """ & p_Install.MSiLocation & """ /qn"
        If p_Install.MSiParameters <> "" Then theArguments &= " " & p_Install.MSiParameters
        If TaltetraServerIP <> "" Then theArguments &= " TALTETRASERVERIP=""" & TaltetraServerIP & """"
        Return theArguments
    End Function

    Private Sub StartNext()
        m_Running = Nothing
        If m_Waiting.Count = 0 Then Exit Sub

        Dim theInstall As clsInstall = m_Waiting(0)
        m_Waiting.RemoveAt(0)
        m_Running = theInstall

        Dim theArguments As String = MsiArguments(theInstall)
        Dim theUsername As String = NetworkUsername
        Dim thePassword As String = NetworkPassword
        Dim theWorker As New Threading.Thread(Sub() RunInstall(theInstall, theArguments, theUsername, thePassword))
        theWorker.IsBackground = True
        theWorker.Start()
    End Sub

    Private Sub RunInstall(ByVal p_Install As clsInstall, ByVal p_Arguments As String, ByVal p_Username As String, ByVal p_Password As String)
        Dim theResult As Integer
        Try
            theResult = RemoteMsi.Install(p_Install.ComputerName, p_Install.MSiLocation, p_Arguments, p_Username, p_Password,
                                          Sub(theStep) OnUIThread(Sub() ShowStep(p_Install, theStep, p_Arguments)),
                                          Function() p_Install.Cancelled)
        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
            theResult = -1
        End Try
        OnUIThread(Sub() FinishInstall(p_Install, theResult))
    End Sub

    Private Sub OnUIThread(ByVal p_Action As Action)
        ' The window may already be closed (closing cancels the queue); then nothing is shown.
        Try
            m_InstallTree.BeginInvoke(p_Action)
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ShowStep(ByVal p_Install As clsInstall, ByVal p_Step As InstallStep, ByVal p_Arguments As String)
        Select Case p_Step
            Case InstallStep.Connecting
                ShowState(p_Install, LanguageResource.GetPhrase("Connecting", Nothing))
            Case InstallStep.Copying
                ShowState(p_Install, LanguageResource.GetPhrase("Copying package", Nothing))
            Case InstallStep.Installing
                ShowState(p_Install, LanguageResource.GetPhrase("Installing", Nothing), "msiexec " & p_Arguments)
        End Select
    End Sub

    Private Sub FinishInstall(ByVal p_Install As clsInstall, ByVal p_Result As Integer)
        If p_Result = RemoteMsi.Success Then
            ShowState(p_Install, LanguageResource.GetPhrase("Installed", Nothing))
        ElseIf p_Install.Cancelled AndAlso p_Result = RemoteMsi.UserExit Then
            ShowState(p_Install, LanguageResource.GetPhrase("Cancelled", Nothing))
        Else
            ' The "http" makes a click on the cell open the MSi error-code help (frmMain's NodeClick).
            ShowState(p_Install, LanguageResource.GetPhrase("Failed, error {0}: click for help (http)", New String() {p_Result.ToString}))
        End If
        If p_Install Is m_Running Then StartNext()
    End Sub

    Private Sub ShowState(ByVal p_Install As clsInstall, ByVal p_State As String, Optional ByVal p_Detail As String = "")
        For Each theNode As Node In m_InstallTree.Nodes
            If theNode.Text = p_Install.ComputerName AndAlso theNode.Cells.Count > 1 Then
                theNode.Cells(1).Text = p_State
                m_ToolTip.SetSuperTooltip(m_InstallTree, New SuperTooltipInfo(p_Install.ComputerName, "", p_State & vbCrLf & p_Detail, Nothing, Nothing, eTooltipColor.Lemon))
            End If
        Next
    End Sub

End Class
