' Lets the user pick remote computers from a tree of machines found on the network or added by
' hand, and queue an MSI package to install on them. Checking a node in the network tree passes
' the check down to all its descendants and adds a row to the install tree for each checked leaf.
' Unchecking removes rows by name. The remove and clear actions work by unchecking the source
' nodes, so the same handler does the removal. Load applies the language and tint from
' command-line arguments and shows a wait form; Shown creates the installation queue and lists the
' network. The install button gathers the package, credentials and, for client packages, a server
' address, then queues one install per row. The queue only exists once Shown has run.
Imports System.DirectoryServices
Imports DevComponents.AdvTree
Imports DevComponents.Editors
Imports DevComponents.DotNetBar
Imports System.IO
Imports System.Management


Public Class frmMain
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' When True, the Shown handler skips creating the queue and listing the network.
    ''' </summary>
    Private m_NetworkEnumerated As Boolean = False
    ''' <summary>
    ''' Guards the AfterCheck handler against re-entry. GetPCNodes changes Checked on many nodes,
    ''' and each change raises AfterCheck again. While this flag is True those nested events return
    ''' at once, so only the node the user clicked updates the install list.
    ''' </summary>
    Private m_CheckingBox As Boolean = False
    Private m_ListSelectedPCs As List(Of String) = New List(Of String)

    ''' <summary>
    ''' Created in frmMain_Shown, not in the constructor. A handler that uses it before the form is
    ''' shown gets Nothing and ends in its catch block.
    ''' </summary>
    Private m_InstallationQueue As clsInstallationQueue

    ''' <summary>
    ''' The font is set before InitializeComponent. The designer-created controls take the form's
    ''' font unless given their own, so they are laid out with the system message-box font from the
    ''' start.
    ''' </summary>
    Public Sub New()
        Me.Font = SystemFonts.MessageBoxFont
        InitializeComponent()
    End Sub
    ' ##########################################################################################
    ' ##########################################################################################
    Public Sub AddComputersManually(ByVal p_ComputerList As List(Of String))
        ' Adds each given name under a "ManuallyAdded" group node, creating that group on first
        ' use, and ticks it. A name already anywhere in the tree is ticked where it is, not added
        ' twice. The dummy handle only fills the callback-data argument that GetThumbnailImage
        ' requires.
        Dim dummy As IntPtr

        ' An empty list returns before BeginUpdate, so no update is left open.
        If p_ComputerList.Count = 0 Then Exit Sub

        ' Repainting is suspended for the batch. EndUpdate sits after the Try block, so it still
        ' runs when an exception is swallowed.
        AdvTree_networkPCs.BeginUpdate()
        Try

            ' FindNodeByName matches the Name property, so repeated calls reuse the single group
            ' node.
            Dim mainNode As DevComponents.AdvTree.Node = AdvTree_networkPCs.FindNodeByName("ManuallyAdded")

            If mainNode Is Nothing Then
                mainNode = New DevComponents.AdvTree.Node
                mainNode.Name = "ManuallyAdded"
                mainNode.Text = "Manually Added Computers"
                mainNode.Image = My.Resources.Globe.ToBitmap.GetThumbnailImage(16, 16, Nothing, dummy)
                mainNode.CheckBoxVisible = True
                AdvTree_networkPCs.Nodes.Add(mainNode)
            End If
            mainNode.Expanded = True

            For Each PC As String In p_ComputerList
                Dim mySubNode As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node()
                ' The lookup covers every node in the tree. A machine already listed under
                ' Network, or added by an earlier call, is found here and only ticked.
                mySubNode = AdvTree_networkPCs.FindNodeByName(PC)

                If mySubNode Is Nothing Then
                    mySubNode = New DevComponents.AdvTree.Node()
                    mySubNode.Name = PC
                    mySubNode.Text = PC
                    mySubNode.CheckBoxVisible = True
                    mySubNode.Image = My.Resources.computer1
                    mySubNode.TagString = "PC"
                    mainNode.Nodes.Add(mySubNode)
                    ' Checked is set only after the node is in the tree. The code relies on
                    ' AfterCheck firing here to copy the node into the install list.
                    mySubNode.Checked = True
                Else
                    mySubNode.Checked = True
                End If

            Next

        Catch ex As Exception
        End Try

        AdvTree_networkPCs.EndUpdate()

    End Sub
    ' ##########################################################################################
    ' ##########################################################################################
#Region "ProgramEvents"

    ''' <summary>
    ''' Asks only when the queue reports running installations. Yes cancels them and lets the form
    ''' close; No sets e.Cancel to keep it open. If the form closes before Shown has created the
    ''' queue, the exception is swallowed and the close goes ahead.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            Dim theResponse As DialogResult

            If m_InstallationQueue.InstallationsStillRunning() = True Then
                theResponse = DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("An installation is currently in progress. Do you wish to cancel this?") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("If you choose yes, this application may take a while to close"), "Taltetra - " & LanguageResource.GetPhrase("Remote Installer"), MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If theResponse = DialogResult.Yes Then
                    m_InstallationQueue.CancelAllInstallations()
                Else
                    e.Cancel = True
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub

    ' ##########################################################################################
    ' ##########################################################################################
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The corporate style and its tint are applied first. ManagerColorTint is set again from
        ' ColorTintOfUI further down, so only the style choice from this block remains.
        Try
            If gbl_IsCorporateVersion = True Then
                StyleManager1.ManagerStyle = DevComponents.DotNetBar.eStyle.VisualStudio2010Blue
                StyleManager1.ManagerColorTint = Color.FromArgb(50, 50, 50)
            End If
        Catch ex As Exception
        End Try
        Try
            ' The raw command line is split on single spaces, and any slash is removed from each
            ' part. The first part is a language number, the second a packed ARGB integer, and any
            ' later parts are ignored. For example "/2 /-16777216" selects Languages value 2 and
            ' the colour whose ARGB integer is -16777216. An empty command line splits into one
            ' empty string, which is not numeric, so English is chosen below.
            Dim theArgs As String() = Command.Split(" "c)
            For i As Integer = 0 To theArgs.Length - 1
                Select Case i
                    Case 0
                        Dim theLanguage As String = theArgs(i).Replace("/", "")
                        If IsNumeric(theLanguage) = True Then
                            LanguageResource = New clsLanguageResources(CType(Integer.Parse(theLanguage), Languages))
                        End If

                    Case 1
                        Try
                            ' A value that cannot convert to Integer falls back to the same tint
                            ' used for the corporate style.
                            ColorTintOfUI = Color.FromArgb(CType(theArgs(i).Replace("/", ""), Integer))
                        Catch ex As Exception
                            ColorTintOfUI = Color.FromArgb(50, 50, 50)
                        End Try

                End Select
            Next
        Catch ex As Exception

        End Try

        ' Reached when no first argument was given or it was not numeric.
        If LanguageResource Is Nothing Then
            LanguageResource = New clsLanguageResources(Languages.English)
        End If

        ' Without a second argument, ColorTintOfUI keeps whatever value it already held.
        StyleManager1.ManagerColorTint = ColorTintOfUI

        If LanguageResource Is Nothing Then
            Me.Close()
            Exit Sub
        End If

        ' These are shared MessageBoxEx settings, so they apply to every message box shown after
        ' this point.
        DevComponents.DotNetBar.MessageBoxEx.EnableGlass = False
        DevComponents.DotNetBar.MessageBoxEx.UseSystemLocalizedString = True

        DevComponents.DotNetBar.MessageBoxEx.ButtonsDividerVisible = True

        ' The wait form opens here and closes in frmMain_Shown once the network listing ends.
        ' DoEvents lets it paint before that slow work starts.
        frmPleaseWait.Show()
        Application.DoEvents()

        ' Every visible caption is looked up through the language resource.
        Me.Text = "Taltetra - " & LanguageResource.GetPhrase("Remote Deploy MSI")

        lblDescription.Text = LanguageResource.GetPhrase("Use this tool to deploy software to remote computers across your network. Software will be deployed to the ticked computers.")

        Me.AdvTree_networkPCs.Columns(0).Text = LanguageResource.GetPhrase("Found Computers")
        Me.AdvTree_InstallPCs.Columns(0).Text = LanguageResource.GetPhrase("Install Software To")
        Me.AdvTree_InstallPCs.Columns(1).Text = LanguageResource.GetPhrase("Information")

        Me.btnManualAdd.Text = LanguageResource.GetPhrase("Manual Add")
        Me.btnAddDomain.Text = LanguageResource.GetPhrase("Add Domain")
        Me.BTNClear.Text = LanguageResource.GetPhrase("Clear")
        Me.btnInstallNow.Text = LanguageResource.GetPhrase("Install Now")
        ' The count starts at zero; HandleTreeViewCheck refreshes it after each check change.
        LBLPCCount.Text = LanguageResource.GetPhrase("{0} computers selected", New String() {"0"})

    End Sub

    Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddDomain.Click
        frmAddActiveDirectory.ShowDialog(Me)
    End Sub

    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        ' Restarting the timer on every resize event means the first tick comes one interval after
        ' the last resize, not once per event.
        tmrResizeColumns.Stop()
        tmrResizeColumns.Start()
    End Sub

    Private Sub frmMain_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        If m_NetworkEnumerated = True Then Exit Sub

        ' The queue is given the install tree and the tooltip component, so it is built here, once
        ' those controls exist.
        m_InstallationQueue = New clsInstallationQueue(AdvTree_InstallPCs, sToolTip)

        Application.DoEvents()
        Try
            '--------------------
            'Populate the tree
            Dim theNetworkComps As List(Of NetApi32.SERVER_INFO_101) = NetApi32.GetServerList(NetApi32.SV_101_TYPES.SV_TYPE_ALL)
            ' GetServerList with SV_TYPE_ALL returns the machines in the network browse list. Each
            ' one becomes a checkable child tagged "PC", with the machine name as both Name and
            ' Text. FindNodeByName matches the Name, and the install rows copy the Text.
            Dim MainNode As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node()
            Dim theSubNode As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node()

            MainNode.Name = "Network"
            MainNode.Text = LanguageResource.GetPhrase("Network")
            MainNode.Image = My.Resources.drive
            MainNode.CheckBoxVisible = True
            MainNode.Expanded = True

            For Each theSERVER_INFO_101 As NetApi32.SERVER_INFO_101 In theNetworkComps
                theSubNode = New DevComponents.AdvTree.Node()
                theSubNode.Name = theSERVER_INFO_101.sv101_name
                theSubNode.Text = theSERVER_INFO_101.sv101_name

                theSubNode.Image = My.Resources.computer1
                theSubNode.CheckBoxVisible = True
                theSubNode.TagString = "PC"

                MainNode.Nodes.Add(theSubNode)
            Next

            AdvTree_networkPCs.Nodes.Add(MainNode)

            ' The wait form is closed on both paths. A failed listing is logged to a file and
            ' still leaves the main form usable.
            frmPleaseWait.Close()
            frmPleaseWait.Dispose()

        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
            frmPleaseWait.Close()
            frmPleaseWait.Dispose()
        End Try

    End Sub

#End Region

#Region "TreeNetworkView"

    ''' <summary>
    ''' Only the outermost AfterCheck is handled. HandleTreeViewCheck catches its own exceptions, so
    ''' the flag is always cleared again after it returns.
    ''' </summary>
    Private Sub AdvTree_networkPCs_AfterCheck(ByVal sender As Object, ByVal e As DevComponents.AdvTree.AdvTreeCellEventArgs) Handles AdvTree_networkPCs.AfterCheck
        Try
            Dim node As DevComponents.AdvTree.Node = e.Cell.Parent
            If m_CheckingBox Then Exit Sub
            m_CheckingBox = True
            HandleTreeViewCheck(node)
            m_CheckingBox = False
        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
        End Try
    End Sub


    ''' <summary>
    ''' Keeps the install list in step with a check change on any network-tree node. Checking adds
    ''' one row per leaf under the node, skipping leaves that already have a row tagged with that
    ''' same node object. Unchecking removes every row whose text equals a leaf's text. Example:
    ''' ticking a group with A, B and C while B already has a row adds rows for A and C, and the
    ''' label then reads 3 computers selected.
    ''' </summary>
    Public Sub HandleTreeViewCheck(ByVal selectedNode As DevComponents.AdvTree.Node)
        Try

            Dim PCandTagList As List(Of DevComponents.AdvTree.Node) = GetPCNodes(selectedNode, selectedNode.Checked)
            ' GetPCNodes returns Nothing only after logging an exception; the list is then left
            ' unchanged.
            If PCandTagList Is Nothing Then Exit Sub

            If selectedNode.Checked = True Then
                For Each thePCNode As DevComponents.AdvTree.Node In PCandTagList
                    Dim AddThis As Boolean = True
                    For Each theBoxNode In AdvTree_InstallPCs.Nodes
                        ' Rows are matched by reference to the source node. Two nodes with the
                        ' same name under different groups therefore each get their own row.
                        If theBoxNode.tag Is thePCNode Then
                            AddThis = False
                            Exit For
                        End If
                    Next
                    If AddThis = True Then
                        Dim theFAN As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node()
                        theFAN.Text = thePCNode.Text
                        theFAN.Image = My.Resources.computer1
                        ' The Tag links the row back to its network-tree node. The remove and
                        ' clear actions use it to untick the source node.
                        theFAN.Tag = thePCNode

                        ' The second cell is the Information column, and it starts as the
                        ' localised "Ready".
                        theFAN.Cells.Add(New DevComponents.AdvTree.Cell(LanguageResource.GetPhrase("Ready")))

                        AdvTree_InstallPCs.Nodes.Add(theFAN)
                    End If
                Next

                btnInstallNow.Enabled = True
            Else
                For Each theNode As DevComponents.AdvTree.Node In PCandTagList
                    ' Walking backwards keeps the indexes valid while rows are removed. Matching
                    ' by text removes every row with that name, including one added from another
                    ' group.
                    For i As Integer = AdvTree_InstallPCs.Nodes.Count - 1 To 0 Step -1
                        If AdvTree_InstallPCs.Nodes(i).Text = theNode.Text Then
                            AdvTree_InstallPCs.Nodes.RemoveAt(i)
                        End If
                    Next
                Next
                ' The install button is disabled only when the list becomes empty; any check
                ' re-enables it.
                If AdvTree_InstallPCs.Nodes.Count = 0 Then
                    btnInstallNow.Enabled = False
                End If
            End If

            LBLPCCount.Text = LanguageResource.GetPhrase("{0} computers selected", New String() {AdvTree_InstallPCs.Nodes.Count.ToString})

        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
        End Try
    End Sub

    ''' <summary>
    ''' Recursively sets every descendant's Checked to bChecking and returns the leaves, meaning the
    ''' nodes with no children. A node with no children returns itself. When unchecking, every
    ''' ancestor of parentNode is unticked too, so a group never stays ticked with a child cleared.
    ''' For Network &gt; A, B the result is [A, B], with both set to the new state.
    ''' </summary>
    Private Function GetPCNodes(ByVal parentNode As DevComponents.AdvTree.Node, ByVal bChecking As Boolean) As List(Of DevComponents.AdvTree.Node)
        Try
            Dim thePCAndTags As List(Of DevComponents.AdvTree.Node) = New List(Of Node)
            Dim PCFound As Boolean = False

            For Each theSubNode As DevComponents.AdvTree.Node In parentNode.Nodes
                ' This change raises AfterCheck again, which returns at once because m_CheckingBox
                ' is set.
                theSubNode.Checked = bChecking
                PCFound = True
                thePCAndTags.AddRange(GetPCNodes(theSubNode, bChecking))
            Next

            If bChecking = False Then
                Dim ParentOfPC As DevComponents.AdvTree.Node = parentNode
                ' Climbs through Parent until it reaches a root, whose Parent is Nothing.
                Do
                    ParentOfPC = ParentOfPC.Parent
                    If ParentOfPC Is Nothing Then Exit Do
                    ParentOfPC.Checked = False
                Loop
            End If

            ' PCFound only records whether the node had children; it does not look at the "PC"
            ' TagString.
            If PCFound = False Then
                thePCAndTags.Add(parentNode)
            End If

            Return thePCAndTags
        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sorts by the header under the pressed mouse button, stopping at the first such column.
    ''' </summary>
    Private Sub AdvTree_InstallPCs_ColumnHeaderMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AdvTree_InstallPCs.ColumnHeaderMouseDown
        For Each sortColumn As DevComponents.AdvTree.ColumnHeader In AdvTree_InstallPCs.Columns
            If sortColumn.IsMouseDown = True Then
                sortColumn.Sort()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' A right-click opens the context menu at the screen cursor, whichever row is under it.
    ''' </summary>
    Private Sub AdvTree_InstallPCs_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AdvTree_InstallPCs.MouseClick
        If e.Button = Windows.Forms.MouseButtons.Right Then
            mnuPopup.Popup(System.Windows.Forms.Control.MousePosition)
        End If
    End Sub

    Private Sub AdvTree_InstallPCs_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles AdvTree_InstallPCs.MouseDoubleClick
        RemoveSelectedInstallToNodes()
    End Sub

    Private Sub btnRemoveComputers_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveComputers.Click
        RemoveSelectedInstallToNodes()
    End Sub

    ''' <summary>
    ''' Refused while installs are running. Selected rows are first copied to a separate list,
    ''' because unticking a source node lets AfterCheck remove rows from the install tree while it
    ''' is being enumerated. Each copied row's source node is then unticked, and HandleTreeViewCheck
    ''' is relied on to remove the matching rows.
    ''' </summary>
    Private Sub RemoveSelectedInstallToNodes()
        Try
            If m_InstallationQueue.InstallationsStillRunning() = True Then
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("You can't remove computers when installations are still in progress"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim SelectionListManual As List(Of DevComponents.AdvTree.Node) = New List(Of DevComponents.AdvTree.Node)
            For Each theNode As DevComponents.AdvTree.Node In AdvTree_InstallPCs.SelectedNodes
                Dim theNewRecord As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node()
                theNewRecord.Tag = theNode.Tag
                theNewRecord.Text = theNode.Text
                SelectionListManual.Add(theNewRecord)
            Next
            For i As Integer = SelectionListManual.Count - 1 To 0 Step -1
                Dim theNode As DevComponents.AdvTree.Node = SelectionListManual(i).Tag
                If theNode Is Nothing Then
                    AdvTree_InstallPCs.Nodes.Remove(theNode)
                Else
                    theNode.Checked = False
                End If
            Next
        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
        End Try
    End Sub

#End Region

#Region "TreeInstallView"

    Private Sub ButtonX2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnManualAdd.Click
        frmManualAdd.ShowDialog(Me)
    End Sub

    '--------------------------------------------------------
    Private Sub ButtonX3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInstallNow.Click
        ' Runs one install batch. It refuses while a batch is running, asks for a package, checks
        ' that the file exists and that its name is allowed, and collects credentials. For client
        ' packages it also asks for a server address. It then queues one install per row by the
        ' row text and starts the queue. An early Exit Sub never leaves part of a batch queued.
        Try

            If m_InstallationQueue.InstallationsStillRunning() = True Then
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("An installation is already in progress, please wait until all installations have finished"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Called only after confirming nothing is running, and before the package dialog, so
            ' it happens even when the user then cancels.
            m_InstallationQueue.CancelAllInstallations()
            If frmChoosePackage.ShowDialog(Me) = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If

            ' The path and parameters are read from the dialog's properties after it has closed.
            Dim theMSiToInstall As String = frmChoosePackage.MSiLocation
            Dim theParams As String = frmChoosePackage.MSiParameters
            Dim allowInstallation As Boolean = True

            If File.Exists(theMSiToInstall) = True Then

                ' The marker checks look only at the file name after the last separator. InStrRev
                ' gives the 1-based position of the last backslash, which as a 0-based Substring
                ' start points just past it. For "C:\pkgs\Setup.msi" (17 characters) it returns 8,
                ' and Substring(8, 9) gives "SETUP.MSI".
                If theMSiToInstall.Contains("\") = True Then
                    ' The client marker only shows an informational notice; installation
                    ' continues.
                    If theMSiToInstall.ToUpper.Substring(InStrRev(theMSiToInstall, "\"), theMSiToInstall.Length - InStrRev(theMSiToInstall, "\")).Contains("IMPEROCLIENT") = True Then
                        DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("Important Notice") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("Taltetra uses the Microsoft .NET 3.5 Framework, if the remote computer doesn't have this installed then please install .NET 3.5 or Taltetra will not function"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If

                    ' The server marker blocks the install: the warning is shown and the method
                    ' returns before credentials are asked for.
                    If theMSiToInstall.ToUpper.Substring(InStrRev(theMSiToInstall, "\"), theMSiToInstall.Length - InStrRev(theMSiToInstall, "\")).Contains("IMPEROSERVER") = True Then
                        DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("Important Notice") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("You are trying to remotely install Taltetra Server which is not allowed. You have probably chosen this by mistake, please try again"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                ElseIf theMSiToInstall.Contains("/") = True Then
                    If theMSiToInstall.ToUpper.Substring(InStrRev(theMSiToInstall, "/"), theMSiToInstall.Length - InStrRev(theMSiToInstall, "/")).Contains("IMPEROCLIENT") = True Then
                        DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("Important Notice") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("Taltetra uses the Microsoft .NET 3.5 Framework, if the remote computer doesn't have this installed then please install .NET 3.5 or Taltetra will not function"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    If theMSiToInstall.ToUpper.Substring(InStrRev(theMSiToInstall, "/"), theMSiToInstall.Length - InStrRev(theMSiToInstall, "/")).Contains("IMPEROSERVER") = True Then
                        DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("Important Notice") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("You are trying to remotely install Taltetra Server which is not allowed. You have probably chosen this by mistake, please try again"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                Else
                    ' With no separator the whole string is the file name, so the markers are
                    ' tested on it directly.
                    If theMSiToInstall.ToUpper.Contains("IMPEROCLIENT") = True Then
                        DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("Important Notice") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("Taltetra uses the Microsoft .NET 3.5 Framework, if the remote computer doesn't have this installed then please install .NET 3.5 SP2 or Taltetra will not function"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    End If
                    If theMSiToInstall.ToUpper.Contains("IMPEROSERVER") = True Then
                        DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("Important Notice") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("You are trying to remotely install Taltetra Server which is not allowed. You have probably chosen this by mistake, please try again"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Exit Sub
                    End If
                End If

                ' Credentials are required; cancelling the dialog stops before anything is queued.
                If frmGenericPassword.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                    m_InstallationQueue.NetworkPassword = frmGenericPassword.Password
                    m_InstallationQueue.NetworkUsername = frmGenericPassword.Username
                Else
                    DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("You must supply a username and password to continue the installation process, aborting installation"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Exit Sub
                End If

                ' This test uses the whole upper-cased path, not just the file name. If the
                ' address dialog leaves IPAddress as Nothing, an empty string is stored instead.
                If theMSiToInstall.ToUpper.Contains("IMPEROCLIENT") = True Then
                    frmEnterServerIP.ShowDialog(Me)
                    If frmEnterServerIP.IPAddress Is Nothing Then
                        m_InstallationQueue.TaltetraServerIP = ""
                    Else
                        m_InstallationQueue.TaltetraServerIP = frmEnterServerIP.IPAddress
                    End If
                End If

                ' One queue entry per install-tree row, identified by the row text, which is the
                ' machine name copied from the network tree.
                For i As Integer = 0 To AdvTree_InstallPCs.Nodes.Count - 1
                    m_InstallationQueue.AddInstall(AdvTree_InstallPCs.Nodes(i).Text, theMSiToInstall, theParams)
                Next

                m_InstallationQueue.BeginInstallations()
            Else
                ' Shown when the chosen path does not exist. The note names the application's base
                ' directory as the expected place for the client package.
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("The MSi package you specified cannot be found") & vbCrLf & vbCrLf & LanguageResource.GetPhrase("Note: If you have chosen to install the Taltetra Client, please make sure that a file called TaltetraClientSetup.msi exists in the following location, {0}", New String() {AppDomain.CurrentDomain.BaseDirectory}), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
        End Try
    End Sub

    Private Sub tmrResizeColumns_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrResizeColumns.Tick
        ' Column 1 takes the width left after column 0 and a 30-pixel margin. With a 500-pixel
        ' tree and a 200-pixel first column it becomes 270.
        AdvTree_InstallPCs.Columns(1).Width.Absolute = AdvTree_InstallPCs.Width - (AdvTree_InstallPCs.Columns(0).Width.Absolute + 30)
    End Sub

    ''' <summary>
    ''' Works like RemoveSelectedInstallToNodes but over every row. Each row's source node is
    ''' unticked so AfterCheck removes the row, and the copied list keeps the enumeration stable
    ''' while rows disappear.
    ''' </summary>
    Private Sub BTNClear_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNClear.Click
        Try
            If m_InstallationQueue.InstallationsStillRunning() = True Then
                DevComponents.DotNetBar.MessageBoxEx.Show(Me, LanguageResource.GetPhrase("You cannot remove computers when installations are still in progress"), "Taltetra - " & LanguageResource.GetPhrase("Install MSi"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            Dim SelectionListManual As List(Of DevComponents.AdvTree.Node) = New List(Of DevComponents.AdvTree.Node)
            For Each theNode As DevComponents.AdvTree.Node In AdvTree_InstallPCs.Nodes
                Dim theNewRecord As DevComponents.AdvTree.Node = New DevComponents.AdvTree.Node()
                theNewRecord.Tag = theNode.Tag
                theNewRecord.Text = theNode.Text
                SelectionListManual.Add(theNewRecord)
            Next
            For i As Integer = SelectionListManual.Count - 1 To 0 Step -1
                Dim theNode As DevComponents.AdvTree.Node = SelectionListManual(i).Tag
                If theNode Is Nothing Then
                    AdvTree_InstallPCs.Nodes.Remove(theNode)
                Else
                    theNode.Checked = False
                End If
            Next
        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
        End Try
    End Sub

#End Region

#Region "Events"

    Private Sub AdvTree_networkPCs_BeforeExpand(ByVal sender As Object, ByVal e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles AdvTree_networkPCs.BeforeExpand
        ' Children are sorted just before the node opens, so names added in any order appear
        ' sorted once expanded.
        e.Node.Nodes.Sort()
    End Sub

    Private Sub AdvTree_networkPCs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AdvTree_networkPCs.Click

    End Sub

    Private Sub AdvTree_InstallPCs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AdvTree_InstallPCs.Click

    End Sub

    ''' <summary>
    ''' When the clicked cell's text contains "http" in any case, a fixed error-code page opens in a
    ''' new explorer window (on Linux/Mono with xdg-open, this machine's opener); the cell text itself
    ''' is never used as the address.
    ''' </summary>
    Private Sub AdvTree_InstallPCs_NodeClick(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles AdvTree_InstallPCs.NodeClick
        Try
            ' Only the cell under the mouse is examined. Any exception from starting the process
            ' is swallowed, so a click never interrupts the form.
            For Each theCell As DevComponents.AdvTree.Cell In e.Node.Cells
                If theCell.IsMouseOver = True Then
                    If theCell.Text.IndexOf("http", StringComparison.OrdinalIgnoreCase) > -1 Then
                        If Environment.OSVersion.Platform = PlatformID.Unix Then
                            Process.Start("xdg-open", "http://www.imperov3.co.uk/MsiErrorCodes.asp")
                        Else
                            Shell("explorer.exe /n,""" & "http://www.imperov3.co.uk/MsiErrorCodes.asp" & """", AppWinStyle.MinimizedFocus)
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
