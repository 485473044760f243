' Runs files, Windows 8 apps and websites, and keeps them as favourites; the actual launching,
' browsing, storing and deleting are left to the host through events. The host fills the tree with
' RepopulateFavouritesList, which builds Global and Personal roots, each holding Application and
' Website groups. Clicking a favourite copies it into the file or website combo, and Run or Launch
' raises RunFile or LaunchWebsite with it. The add buttons ask for a name, check it against the
' tree, raise AddFavourite with the favourite serialised to a string and add a node locally. For a
' server, ReorganiseButtonsForServerApp swaps the run buttons for the add buttons and sets
' IsServer, which makes new favourites Global.
Imports ApplicationDataDLL
Imports ApplicationDataDLL.clsXMLSerialise
Public Class RunFileOrWebsiteContent

#Region "Decleration"
    ''' <summary>
    ''' Message text for the metro list check in cboFilename_SelectedIndexChanged; the other
    ''' errorMsg fields feed the message boxes in ValidateFavouriteAddition.
    ''' </summary>
    Public errorMsg_OnMissingMetroApp As String = "Selected Windows 8 application doesn't exist"
    Public errorMsg_Title As String = "Windows 8 app error"
    Public errorMsg_NamingIssue As String = "This favourite has not been given a name"
    Public errorMsg_CantAddTitle As String = "Can't add favourite"
    ''' <summary>
    ''' Only the start of a sentence: ValidateFavouriteAddition appends the group and the word data,
    ''' e.g. "This favourite has no" &amp; " " &amp; "application" &amp; " " &amp; "data".
    ''' </summary>
    Public errorMsg_EmptyFav As String = "This favourite has no"
    Public errorMsg_FavAlreadyExists As String _
    = "A favourite by this name already exists, please select a different name"

    ''' <summary>
    ''' Display text only. Tree lookups use the literal Name values "Global", "Personal",
    ''' "Application" and "Website", so changing these captions does not break Find or
    ''' FindNodeByName.
    ''' </summary>
    Public treeNodeText_Application As String = "Application"
    Public treeNodeText_Website As String = "Website"
    Public treeNodeText_Global As String = "Global"
    Public treeNodeText_Personal As String = "Personal"
    Public treeNodeText_Parameter As String = "Parameter"
    Public treeNodeText_Parameters As String = "Parameters"
    Public treeNodeText_Data As String = "Data"
    Public treeNodeText_Browser As String = "Browser"
    Public treeNodeText_FilenamePath As String = "Filename/Path"
    Public treeNodeText_Win8App As String = "Win8 App"
    Public treeNodeText_NoneSpecified As String = "None specified"

    ''' <summary>
    ''' Compared with the selected metro list item in cbometrolist_SelectedIndexChanged; either
    ''' value re-enables the file controls.
    ''' </summary>
    Public win8AppText_NoApps As String = "No Apps"
    Public win8AppText_NoneSelected As String = "None selected"

    Public dataInputMsg_CreateFileTitle As String = "Create File Favourite"
    Public dataInputMsg_CreateWebTitle As String = "Create Website Favourite"
    Public dataInputMsg_FavName As String = "Input a name you would like to identify this favourite by"

    'Determine if app is for a Server/Client .. This will help determine the layout and what buttons are needed.
    Public IsServer As Boolean = False

    ''' <summary>
    ''' Chooses which root nodes RepopulateFavouritesList builds and whether it reads their expanded
    ''' state; it must be set before that call.
    ''' </summary>
    Public FavouriteAccessRights As FavouritesData.Favourite_Access_Level = 0


#Region "Delegates and Events on Form"
    Public Event startBrowseDialog()
    ''' <summary>
    ''' UserParams is passed ByRef as a two-element array of username then password; the metro path
    ''' sends two empty strings.
    ''' </summary>
    Public Event RunFile(ByVal tmpFav As FavouritesData.Favourite_Data, ByRef UserParams() As String)
    Public Event LaunchWebsite(ByVal tmpFav As FavouritesData.Favourite_Data)
    Public Event AddFavourite(ByVal tmpFav As String)
    Public Event RemoveFavourite(ByVal tmpFav As String)
#End Region

#End Region


#Region "Events"
    ''' <summary>
    ''' Level 0 is Global/Personal, level 1 is Application/Website, level 2 is a favourite and level
    ''' 3 holds the detail rows from BeforeExpand, so only level 2 nodes carry a Favourite_Data tag.
    ''' </summary>
    Private Sub tvFavouritesView_NodeClick(ByVal sender As Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) _
    Handles tvFavouritesView.NodeClick

        If e.Button = Windows.Forms.MouseButtons.Left Then
            'Launch the requested favourite
            If e.Node.Level = 2 Then
                Dim FavouriteSelected As FavouritesData.Favourite_Data = CType(e.Node.Tag, FavouritesData.Favourite_Data)
                ' Tab 0 is the file tab and tab 1 the website tab; the favourite's type chooses
                ' which tab and which combo receives it.
                Select Case FavouriteSelected.m_FavouriteType
                    Case FavouritesData.Favourite_Type.Global_SpecifiedFilename_Launcher, FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher
                        If SuperTabControl1.SelectedTabIndex <> 0 Then
                            'If we have filled it, this forces the datachange even if we select the same item in the list
                            SuperTabControl1.SelectedTabIndex = 0
                        End If
                        Call PopulateFileData(FavouriteSelected)

                    Case FavouritesData.Favourite_Type.Global_Website_Launcher, FavouritesData.Favourite_Type.Personal_Website_Launcher
                        If SuperTabControl1.SelectedTabIndex <> 1 Then
                            'If we have filled it, this forces the datachange even if we select the same item in the list
                            SuperTabControl1.SelectedTabIndex = 1
                        End If
                        Call PopulateWebsiteData(FavouriteSelected)
                End Select
            End If
        ElseIf e.Button = Windows.Forms.MouseButtons.Right Then
            ' The Global check reads the tree's selected node and its grandparent, which is the
            ' root, rather than e.Node.
            If e.Node.Level = 2 Then
                'If not server, and not their personal node it will get returned (we do not allow removal from Global node here)
                If Not IsServer And tvFavouritesView.SelectedNode.Parent.Parent.Name = "Global" Then Exit Sub
                ' The menu appears at the current screen cursor position.
                ContextMenuFavourites.PopupMenu(MousePosition.X, MousePosition.Y)
            End If
        End If

    End Sub

    Private Sub btiRemoveFavourite_Click(sender As Object, e As System.EventArgs) Handles btiRemoveFavourites.Click
        ' The host is told first, with the serialised tag, and then the node is removed from its
        ' parent group; nothing else in the local tree changes.
        RaiseEvent RemoveFavourite(Serialise(tvFavouritesView.SelectedNode.Tag))
        Dim selectednode As DevComponents.AdvTree.Node = tvFavouritesView.SelectedNode
        selectednode.Parent.Nodes.Remove(selectednode)
    End Sub

    Private Sub cboWebsite_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboWebsite.SelectedIndexChanged
        'Wierdly is caused when you clear all items from the list, it seems to trigger the selectedIndex to = -1.
        If cboWebsite.SelectedItem IsNot Nothing Then
            Dim FavouriteSelected As DevComponents.Editors.ComboItem = CType(cboWebsite.SelectedItem, DevComponents.Editors.ComboItem)

            If FavouriteSelected.Tag IsNot Nothing Then
                Dim StoredFavourite As FavouritesData.Favourite_Data = CType(FavouriteSelected.Tag, FavouritesData.Favourite_Data)
                ' Sets the browser combo by the enum value as an item; PopulateWebsiteData later
                ' sets it again by index.
                cboBrowserSelect.SelectedItem = StoredFavourite.m_BrowserSelection
            End If
        End If
    End Sub

    Private Sub cboFilename_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbofilename.SelectedIndexChanged
        If cbofilename.SelectedItem IsNot Nothing Then
            Dim FavouriteSelected As DevComponents.Editors.ComboItem = CType(cbofilename.SelectedItem, DevComponents.Editors.ComboItem)
            If FavouriteSelected.Tag IsNot Nothing Then
                Dim StoredFavourite As FavouritesData.Favourite_Data = CType(FavouriteSelected.Tag, FavouritesData.Favourite_Data)

                'Determine if this is a metro app or not, if so only permit the search of metro apps.
                If StoredFavourite.m_FavouriteExData = "LaunchAsMetroApp" Then
                    Dim foundPackage As Boolean = False
                    ' Compares each metro list item as a string with the stored entry; a stored
                    ' app that is no longer listed gets the error box and the selection stays as
                    ' it was.
                    For Each itm As String In cbometrolist.Items
                        If itm = StoredFavourite.m_FavouriteData Then
                            foundPackage = True
                            Exit For
                        End If
                    Next

                    If foundPackage Then
                        cbometrolist.SelectedItem = StoredFavourite.m_FavouriteData
                        RunAsPanel.Enabled = False
                        txtExtra.Enabled = False
                    Else
                        DevComponents.DotNetBar.MessageBoxEx.Show(errorMsg_OnMissingMetroApp, "Taltetra - " & errorMsg_Title, MessageBoxButtons.OK)
                    End If
                Else
                    RunAsPanel.Enabled = True
                    txtExtra.Enabled = True
                    txtExtra.Text = StoredFavourite.m_FavouriteExData

                    ' Moving back to index 0 clears any metro selection, because other handlers
                    ' treat an index above 0 as a chosen app.
                    If cbometrolist.Items.Count > 0 Then
                        cbometrolist.SelectedIndex = 0
                    End If
                End If
            End If
        End If
    End Sub

    Private Sub butBrowse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butBrowse.Click
        RaiseEvent startBrowseDialog()
    End Sub

    Private Sub butRun_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butRun.Click
        ' A tagged item is a stored favourite (from a click or an earlier run), so it is run as it
        ' is and the typed credentials are sent with it.
        If cbofilename.SelectedItem IsNot Nothing AndAlso CType(cbofilename.SelectedItem, DevComponents.Editors.ComboItem).Tag IsNot Nothing Then
            ' Adds the selected item to the list again, so it appears once more in the history.
            cbofilename.Items.Add(cbofilename.SelectedItem)
            Dim selectedParams() As String = {txtUsername.Text, txtPassword.Text}
            RaiseEvent RunFile(CType(CType(cbofilename.SelectedItem, DevComponents.Editors.ComboItem).Tag, FavouritesData.Favourite_Data), selectedParams)
            Exit Sub
        End If
        Dim tmp As New FavouritesData.Favourite_Data
        Dim name As New DevComponents.Editors.ComboItem
        Dim userParams() As String
        ' Index 0 is treated as no app chosen; any higher index runs the metro app and ignores the
        ' filename box.
        If cbometrolist.SelectedIndex > 0 Then
            tmp.m_FavouriteExData = "LaunchAsMetroApp"
            tmp.m_FavouriteType = FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher
            tmp.m_FavouriteData = cbometrolist.SelectedItem.ToString
            tmp.m_BrowserSelection = FavouritesData.Browser_Type.Filename_Cmdline
            name.Text = treeNodeText_Win8App & " - " & tmp.m_FavouriteData
            'Check if user selected a metro app, and if so, auto set to LOGGED ON USER
            userParams = {"", ""}
        Else
            tmp.m_FavouriteExData = txtExtra.Text
            tmp.m_FavouriteType = FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher
            tmp.m_FavouriteData = cbofilename.Text
            tmp.m_BrowserSelection = FavouritesData.Browser_Type.Filename_Cmdline
            name.Text = tmp.m_FavouriteData
            userParams = {txtUsername.Text, txtPassword.Text}
        End If
        name.Tag = tmp
        cbofilename.Items.Add(name)
        ' Keeps the run history at ten items: adding an eleventh makes the count 11, so the oldest
        ' at index 0 is dropped, leaving 10.
        If cbofilename.Items.Count > 10 Then cbofilename.Items.RemoveAt(0)
        ' The new favourite is sent as Personal with Filename_Cmdline even on a server; it is not
        ' added to the tree.
        RaiseEvent RunFile(tmp, userParams)
    End Sub

    Private Sub butLaunch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butLaunch.Click
        ' Same split as butRun_Click: a tagged item is a stored favourite, otherwise a new one is
        ' built from the typed address.
        If cboWebsite.SelectedItem IsNot Nothing AndAlso CType(cboWebsite.SelectedItem, DevComponents.Editors.ComboItem).Tag IsNot Nothing Then
            cboWebsite.Items.Add(cboWebsite.SelectedItem)
            RaiseEvent LaunchWebsite(CType(CType(cboWebsite.SelectedItem, DevComponents.Editors.ComboItem).Tag, FavouritesData.Favourite_Data))
            Exit Sub
        End If

        Dim tmp As New FavouritesData.Favourite_Data
        Dim name As New DevComponents.Editors.ComboItem
        tmp.m_FavouriteExData = ""
        tmp.m_FavouriteType = FavouritesData.Favourite_Type.Personal_Website_Launcher
        tmp.m_FavouriteData = cboWebsite.Text
        ' Turns the browser combo's index straight into Browser_Type, so the combo's item order
        ' must match the enum values; PopulateWebsiteData does the reverse with CInt.
        tmp.m_BrowserSelection = CType(cboBrowserSelect.SelectedIndex, FavouritesData.Browser_Type)
        name.Text = tmp.m_FavouriteData
        name.Tag = tmp
        cboWebsite.Items.Add(name)
        ' Holds the history at ten entries by dropping the oldest at index 0.
        If cboWebsite.Items.Count > 10 Then cboWebsite.Items.RemoveAt(0)

        RaiseEvent LaunchWebsite(tmp)
    End Sub

    Private Sub cbometrolist_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbometrolist.SelectedIndexChanged
        ' Throws if no item is selected, since SelectedItem is read without a Nothing check.
        If cbometrolist.SelectedItem.ToString() = win8AppText_NoneSelected OrElse cbometrolist.SelectedItem.ToString() = win8AppText_NoApps Then
            cbofilename.Enabled = True

            ' Username and password follow the Run As checkbox, so they are only changed when it
            ' is checked; otherwise CHKRunAs_CheckedChanged keeps them disabled.
            If CHKRunAs.Checked Then
                txtUsername.Enabled = True
                txtPassword.Enabled = True
            End If

            butBrowse.Enabled = True
            chkRunAsLoggedOnUser.Enabled = True
            CHKRunAs.Enabled = True
            txtExtra.Enabled = True
        Else
            ' A real app is chosen, so every file, browse and Run As control is locked;
            ' butRun_Click and the add button then use the metro entry.
            cbofilename.Enabled = False

            If CHKRunAs.Checked Then
                txtUsername.Enabled = False
                txtPassword.Enabled = False
            End If

            butBrowse.Enabled = False
            chkRunAsLoggedOnUser.Enabled = False
            CHKRunAs.Enabled = False
            txtExtra.Enabled = False
        End If
    End Sub

    Private Sub CHKRunAs_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CHKRunAs.CheckedChanged
        ' The credential boxes can only be edited while Run As is checked.
        If CHKRunAs.Checked Then
            txtPassword.Enabled = True
            txtUsername.Enabled = True
        Else
            txtPassword.Enabled = False
            txtUsername.Enabled = False
        End If
    End Sub

    Private Sub butAddFileToFavourites_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butAddFileToFavourites.Click
        'Get the data for the file and populate a NEW favourite
        Dim tmp As FavouritesData.Favourite_Data
        ' Builds the favourite the same way as butRun_Click, except that IsServer makes it Global
        ' instead of Personal.
        If cbometrolist.SelectedIndex > 0 Then
            tmp.m_FavouriteExData = "LaunchAsMetroApp"
            If IsServer Then
                tmp.m_FavouriteType = FavouritesData.Favourite_Type.Global_SpecifiedFilename_Launcher
            Else
                tmp.m_FavouriteType = FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher
            End If

            tmp.m_FavouriteData = cbometrolist.SelectedItem.ToString
            tmp.m_BrowserSelection = FavouritesData.Browser_Type.Filename_Cmdline
        Else
            tmp.m_FavouriteExData = txtExtra.Text
            If IsServer Then
                tmp.m_FavouriteType = FavouritesData.Favourite_Type.Global_SpecifiedFilename_Launcher
            Else
                tmp.m_FavouriteType = FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher
            End If

            tmp.m_FavouriteData = cbofilename.Text
            tmp.m_BrowserSelection = FavouritesData.Browser_Type.Filename_Cmdline
        End If

        Dim inputFriendlyName As New FRMInputBox
        inputFriendlyName.Text = dataInputMsg_CreateFileTitle
        inputFriendlyName.Set_Description(dataInputMsg_FavName)
        ' The dialog is modal; anything but OK leaves the favourite unused and nothing is raised.
        inputFriendlyName.ShowDialog()
        If inputFriendlyName.DialogResult = DialogResult.OK Then
            'Set favourite name
            tmp.m_FavouriteFriendlyName = inputFriendlyName.GET_INPUT

            'Test for errors.
            If Not ValidateFavouriteAddition(tmp) Then Exit Sub

            RaiseEvent AddFavourite(Serialise(tmp))
            'Add to top tree view's right window data
            Dim checknode2() As DevComponents.AdvTree.Node

            Dim checknode() As DevComponents.AdvTree.Node = CType(tvFavouritesView.Nodes.Find("Personal", False), DevComponents.AdvTree.Node())
            ' butRun is hidden only by ReorganiseButtonsForServerApp, so its visibility picks
            ' Personal on a client and Global on a server, matching the type set above.
            If butRun.Visible Then
                checknode = CType(tvFavouritesView.Nodes.Find("Personal", False), DevComponents.AdvTree.Node())
            Else
                checknode = CType(tvFavouritesView.Nodes.Find("Global", False), DevComponents.AdvTree.Node())
            End If


            If checknode.Length > 0 Then
                ' The search is recursive under the root, but PopulateFavouriteSubNodes puts
                ' Application directly under it.
                checknode2 = CType(checknode(0).Nodes.Find("Application", True), DevComponents.AdvTree.Node())
                If checknode2.Length > 0 Then

                    ' Name is set to the friendly name because ValidateFavouriteAddition finds
                    ' duplicates by node Name.
                    Dim newnode As New DevComponents.AdvTree.Node(tmp.m_FavouriteFriendlyName)
                    newnode.Name = tmp.m_FavouriteFriendlyName
                    newnode.Tag = tmp
                    ' Shows the expand arrow although the node has no children yet, so
                    ' BeforeExpand can add the detail rows on first expand.
                    newnode.ExpandVisibility = DevComponents.AdvTree.eNodeExpandVisibility.Visible
                    checknode2(0).Nodes.Add(newnode)
                End If
            End If
        End If

    End Sub

    Private Sub butAddWebsiteToFav_Click(ByVal sender As Object, ByVal e As EventArgs) Handles butAddWebsiteToFav.Click
        Dim name As New DevComponents.Editors.ComboItem
        Dim tmp As FavouritesData.Favourite_Data
        tmp.m_FavouriteExData = ""
        ' Website favourites have no extra data; IsServer alone decides Global or Personal.
        If IsServer Then
            tmp.m_FavouriteType = FavouritesData.Favourite_Type.Global_Website_Launcher
        Else
            tmp.m_FavouriteType = FavouritesData.Favourite_Type.Personal_Website_Launcher
        End If

        tmp.m_FavouriteData = cboWebsite.Text
        ' Relies on the same combo order to Browser_Type mapping as butLaunch_Click.
        tmp.m_BrowserSelection = CType(cboBrowserSelect.SelectedIndex, FavouritesData.Browser_Type)

        Dim inputFriendlyName As New FRMInputBox
        inputFriendlyName.Text = dataInputMsg_CreateWebTitle
        inputFriendlyName.Set_Description(dataInputMsg_FavName)
        inputFriendlyName.ShowDialog()
        If inputFriendlyName.DialogResult = DialogResult.OK Then
            'Set favourite name
            tmp.m_FavouriteFriendlyName = inputFriendlyName.GET_INPUT

            If Not ValidateFavouriteAddition(tmp) Then Exit Sub

            RaiseEvent AddFavourite(Serialise(tmp))
            'Add to top tree view's right window data
            Dim checknode2() As DevComponents.AdvTree.Node
            Dim checknode() As DevComponents.AdvTree.Node

            ' butLaunch is hidden only on a server, so this picks Global there and Personal
            ' otherwise.
            If butLaunch.Visible Then
                checknode = CType(tvFavouritesView.Nodes.Find("Personal", False), DevComponents.AdvTree.Node())
            Else
                checknode = CType(tvFavouritesView.Nodes.Find("Global", False), DevComponents.AdvTree.Node())
            End If

            If checknode.Length > 0 Then
                ' Adds under the Website group of that root, mirroring the Application branch in
                ' butAddFileToFavourites_Click.
                checknode2 = CType(checknode(0).Nodes.Find("Website", True), DevComponents.AdvTree.Node())
                If checknode2.Length > 0 Then

                    Dim newnode As New DevComponents.AdvTree.Node(tmp.m_FavouriteFriendlyName)
                    newnode.Name = tmp.m_FavouriteFriendlyName
                    newnode.Tag = tmp
                    newnode.ExpandVisibility = DevComponents.AdvTree.eNodeExpandVisibility.Visible
                    checknode2(0).Nodes.Add(newnode)
                End If
            End If
        End If
    End Sub

    Private Sub tvFavouritesView_BeforeExpand(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.AdvTreeNodeCancelEventArgs) Handles tvFavouritesView.BeforeExpand
        'Button not expanded previously, we best fill it
        If e.Node.Nodes.Count = 0 And e.Node.Level = 2 Then
            tvFavouritesView.BeginUpdate()
            Dim tmp As FavouritesData.Favourite_Data = CType(e.Node.Tag, FavouritesData.Favourite_Data)

            Dim newcellpara As New DevComponents.AdvTree.ColumnHeader(treeNodeText_Parameter)
            newcellpara.Width.AutoSize = True
            ' The first header is copied so both columns are separate objects; the original is
            ' then renamed Data and added as the second.
            e.Node.NodesColumns.Add(newcellpara.Copy)
            newcellpara.Text = treeNodeText_Data
            e.Node.NodesColumns.Add(newcellpara)
            Dim newnode1 As New DevComponents.AdvTree.Node

            Dim newnode2 As New DevComponents.AdvTree.Node
            newnode1.Cells.Add(New DevComponents.AdvTree.Cell(tmp.m_FavouriteData))

            ' Any browser other than Filename_Cmdline marks a website, so rows show URL and
            ' browser; otherwise they show the path and parameters.
            If tmp.m_BrowserSelection <> FavouritesData.Browser_Type.Filename_Cmdline Then
                newnode1.Text = "URL"
                newnode2.Text = treeNodeText_Browser
                ' Underscores in the enum name become spaces, so a member named A_B shows as A B.
                newnode2.Cells.Add(New DevComponents.AdvTree.Cell(tmp.m_BrowserSelection.ToString().Replace("_", " ")))
            Else
                newnode1.Text = treeNodeText_FilenamePath
                newnode2.Text = treeNodeText_Parameters
                ' A metro favourite shows the Win8 App label instead of its marker string; an
                ' empty parameter string shows None specified.
                If tmp.m_FavouriteExData = "LaunchAsMetroApp" Then
                    newnode2.Cells.Add(New DevComponents.AdvTree.Cell(treeNodeText_Win8App))
                Else
                    If tmp.m_FavouriteExData <> "" Then
                        newnode2.Cells.Add(New DevComponents.AdvTree.Cell(tmp.m_FavouriteExData))
                    Else
                        newnode2.Cells.Add(New DevComponents.AdvTree.Cell(treeNodeText_NoneSpecified))
                    End If
                End If
            End If

            e.Node.Nodes.Add(newnode1)
            e.Node.Nodes.Add(newnode2)
            tvFavouritesView.EndUpdate()
        End If
    End Sub
#End Region

#Region "Functions / Subs"

#Region "Form Intitalisation"
    ''' <summary>
    ''' Adds the favourite as a new tagged entry and selects it, which raises
    ''' cboWebsite_SelectedIndexChanged; the browser is then set by index from the stored enum
    ''' value.
    ''' </summary>
    Private Sub PopulateWebsiteData(ByRef data As FavouritesData.Favourite_Data)
        Dim name As New DevComponents.Editors.ComboItem
        name.Text = data.m_FavouriteData
        name.Tag = data
        cboWebsite.Items.Add(name)
        cboWebsite.SelectedItem = name

        ' Trims the oldest entry once the list passes ten; the new item is at the end, so it
        ' stays.
        If cboWebsite.Items.Count > 10 Then cboWebsite.Items.RemoveAt(0)
        cboBrowserSelect.SelectedIndex = CInt(data.m_BrowserSelection)
    End Sub

    ''' <summary>
    ''' Same as PopulateWebsiteData for files; selecting the item raises
    ''' cboFilename_SelectedIndexChanged, which sets the metro list, extra text and Run As panel.
    ''' </summary>
    Private Sub PopulateFileData(ByRef data As FavouritesData.Favourite_Data)
        Dim name As New DevComponents.Editors.ComboItem
        name.Text = data.m_FavouriteData
        name.Tag = data
        cbofilename.Items.Add(name)
        cbofilename.SelectedItem = name
        If cbofilename.Items.Count > 10 Then cbofilename.Items.RemoveAt(0)
    End Sub


    ''' <summary>
    ''' Rebuilds one root's Application and Website groups from the list; the ByRef flags carry the
    ''' expanded state read before the tree was cleared.
    ''' </summary>
    Private Sub PopulateFavouriteSubNodes(ByVal nameOfNodeToPopulate As String, _
                                          ByRef favListToDisplay As List(Of FavouritesData.Favourite_Data), _
                                          ByRef appIsExpanded As Boolean, _
                                          ByRef webIsExpanded As Boolean _
                                          )
        Dim nodeToPopulate As DevComponents.AdvTree.Node = tvFavouritesView.FindNodeByName(nameOfNodeToPopulate)
        ' If the named root was not created, for example Personal without the access rights,
        ' nothing is built.
        If nodeToPopulate Is Nothing Then Exit Sub

        nodeToPopulate.Nodes.Clear()

        'Create Application & Web nodes for the base node
        Dim newAppNode As New DevComponents.AdvTree.Node(treeNodeText_Application)
        Dim newWebNode As New DevComponents.AdvTree.Node(treeNodeText_Website)

        ' These Names are the keys other methods use with Find, separate from the translatable
        ' captions.
        newAppNode.Name = "Application"
        newWebNode.Name = "Website"

        newAppNode.Expanded = appIsExpanded
        newWebNode.Expanded = webIsExpanded

        'Create each favourite
        Dim newFavouriteNode As DevComponents.AdvTree.Node
        ' Each favourite becomes a level 2 node whose Name and Text are its friendly name and
        ' whose Tag is the data itself; a type matching neither case is left out.
        For Each itm As FavouritesData.Favourite_Data In favListToDisplay

            newFavouriteNode = New DevComponents.AdvTree.Node
            newFavouriteNode.Text = itm.m_FavouriteFriendlyName
            newFavouriteNode.Name = itm.m_FavouriteFriendlyName
            newFavouriteNode.Tag = itm
            ' Needed so the expand arrow shows and BeforeExpand can fill the node lazily.
            newFavouriteNode.ExpandVisibility = DevComponents.AdvTree.eNodeExpandVisibility.Visible

            'Decide where it should be placed;
            ' either inside application node or web node
            Select Case itm.m_FavouriteType
                Case FavouritesData.Favourite_Type.Global_SpecifiedFilename_Launcher, _
                    FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher
                    newAppNode.Nodes.Add(newFavouriteNode)
                Case FavouritesData.Favourite_Type.Global_Website_Launcher, _
                     FavouritesData.Favourite_Type.Personal_Website_Launcher
                    newWebNode.Nodes.Add(newFavouriteNode)
            End Select
            'Reset for next favourite
            newFavouriteNode = Nothing
        Next

        'Add the two LEVEL1 nodes into the parent.
        nodeToPopulate.Nodes.Add(newAppNode)
        nodeToPopulate.Nodes.Add(newWebNode)

    End Sub
#End Region

    ''' <summary>
    ''' Returns True only when the name is not empty, the data is not empty, the Global or Personal
    ''' root and its matching group exist, and no node under that group already has the name.
    ''' </summary>
    Private Function ValidateFavouriteAddition(ByVal fav As FavouritesData.Favourite_Data) As Boolean
        Dim parentNodeName As String = ""
        Dim childNodeName As String = ""

        If fav.m_FavouriteFriendlyName = "" Then
            DevComponents.DotNetBar.MessageBoxEx.Show(errorMsg_NamingIssue, "Taltetra - " & errorMsg_CantAddTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If
        ' Maps the type to the root and group Names that the tree lookups use; childNodeName also
        ' feeds the empty data message.
        Select Case fav.m_FavouriteType
            Case FavouritesData.Favourite_Type.Global_SpecifiedFilename_Launcher
                parentNodeName = "Global"
                childNodeName = "Application"
            Case FavouritesData.Favourite_Type.Global_Website_Launcher
                parentNodeName = "Global"
                childNodeName = "Website"
            Case FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher
                parentNodeName = "Personal"
                childNodeName = "Application"
            Case FavouritesData.Favourite_Type.Personal_Website_Launcher
                parentNodeName = "Personal"
                childNodeName = "Website"
        End Select

        'Don't let a blank file/web name data be used, as this serves us no useful purpose
        If fav.m_FavouriteData = "" Then
            DevComponents.DotNetBar.MessageBoxEx.Show(errorMsg_EmptyFav & " " & childNodeName.ToLower & " " & treeNodeText_Data.ToLower, "Taltetra - " & errorMsg_CantAddTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        End If

        'Check if the user navigation path exists and if the favourite already exists in it
        Dim TopLevel() = tvFavouritesView.Nodes.Find(parentNodeName, False)
        If TopLevel.Length > 0 Then
            Dim Secondlevel() = TopLevel(0).Nodes.Find(childNodeName, False)
            If Secondlevel.Length > 0 Then
                ' The duplicate check searches by node Name within the target group only, so the
                ' same name can exist under another group or root.
                Dim flist() = Secondlevel(0).Nodes.Find(fav.m_FavouriteFriendlyName, True)
                'Does the favourite exist in the selected path
                If flist.Length = 0 Then
                    Return True
                End If
                DevComponents.DotNetBar.MessageBoxEx.Show(errorMsg_FavAlreadyExists, "Taltetra - " & errorMsg_CantAddTitle, MessageBoxButtons.OK)
                Return False
            End If
            ' A missing group or root returns False without showing a message.
            Return False
        End If
        Return False
    End Function

#End Region

#Region "Public Subs"
    ''' <summary>
    ''' Must be called once during setup: it lays out the add buttons and hides Run and Launch,
    ''' which the add handlers check to choose the Global root.
    ''' </summary>
    Public Sub ReorganiseButtonsForServerApp()
        'Need to setup as in web user interface
        'We need to overwite running buttons with the others
        butAddFileToFavourites.Location = butRun.Location
        butRun.Visible = False

        butAddWebsiteToFav.Location = butLaunch.Location
        butLaunch.Visible = False

        'Change so favourites can be added
        butAddFileToFavourites.Visible = True
        butAddWebsiteToFav.Visible = True

        'Setup the window so we only see root level nodes
        Dim checkNode As DevComponents.AdvTree.Node = tvFavouritesView.FindNodeByName("Personal")
        If checkNode IsNot Nothing Then
            ' Drops the Personal root so a server only shows and edits Global favourites.
            tvFavouritesView.Nodes.Remove(checkNode)
        End If

        ' Runs before IsServer is set, because MoveControlsForServerApp exits once IsServer is
        ' True; after this call the move cannot happen again.
        MoveControlsForServerApp()
        IsServer = True
    End Sub

    Public Sub BrowseDialogResult(ByRef exe As String)
        'Add filename to the list
        If exe.Length > 0 Then
            cbofilename.Text = exe
        End If
    End Sub

    Public Sub RepopulateFavouritesList(ByRef favourites As List(Of FavouritesData.Favourite_Data))
        Dim PersonalList As New List(Of FavouritesData.Favourite_Data)
        Dim GlobalList As New List(Of FavouritesData.Favourite_Data)

        ' Splits by type into the two roots; a type matching none of the four cases is dropped.
        For Each itm As FavouritesData.Favourite_Data In favourites

            Select Case itm.m_FavouriteType
                Case FavouritesData.Favourite_Type.Global_SpecifiedFilename_Launcher, FavouritesData.Favourite_Type.Global_Website_Launcher
                    GlobalList.Add(itm)
                Case FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher, FavouritesData.Favourite_Type.Personal_Website_Launcher
                    PersonalList.Add(itm)
            End Select

        Next

        'First get the current expanded state of the nodes
        Dim globalAppIsExpanded As Boolean = False
        Dim globalWebIsExpanded As Boolean = False
        Dim personalAppIsExpanded As Boolean = False
        Dim personalWebIsExpanded As Boolean = False

        ' Reads the expanded state of the existing groups so the rebuild keeps them; the (0)
        ' indexes assume those roots and groups exist whenever the tree has nodes and the rights
        ' include them.
        If tvFavouritesView.Nodes.Count > 0 Then
            If FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_And_Personal Or _
            FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_Only Then
                globalAppIsExpanded = tvFavouritesView.Nodes.Find("Global", False)(0).Nodes.Find("Application", True)(0).Expanded
                globalWebIsExpanded = tvFavouritesView.Nodes.Find("Global", False)(0).Nodes.Find("Website", True)(0).Expanded
            End If
            If FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_And_Personal Then
                personalAppIsExpanded = tvFavouritesView.Nodes.Find("Personal", False)(0).Nodes.Find("Application", True)(0).Expanded
                personalWebIsExpanded = tvFavouritesView.Nodes.Find("Personal", False)(0).Nodes.Find("Website", True)(0).Expanded
            End If
        End If

        ' BeginUpdate stops redraws while the tree is cleared and rebuilt, and EndUpdate shows the
        ' result in one pass.
        tvFavouritesView.BeginUpdate()
        tvFavouritesView.Nodes.Clear()

        ' Global is built for Global_And_Personal and Global_Only; Personal only for
        ' Global_And_Personal.
        If FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_And_Personal Or _
        FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_Only Then
            Dim globalNode As New DevComponents.AdvTree.Node(treeNodeText_Global)
            globalNode.Name = "Global"
            globalNode.Expanded = True
            tvFavouritesView.Nodes.Add(globalNode)
            PopulateFavouriteSubNodes("Global", GlobalList, globalAppIsExpanded, globalWebIsExpanded)
        End If

        ' Add buttons follow personal rights on a client; on a server
        ' ReorganiseButtonsForServerApp has already shown them, so they are left alone.
        If FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_And_Personal Then
            Dim personal As New DevComponents.AdvTree.Node(treeNodeText_Personal)
            personal.Name = "Personal"
            personal.Expanded = True
            tvFavouritesView.Nodes.Add(personal)
            PopulateFavouriteSubNodes("Personal", PersonalList, personalAppIsExpanded, personalWebIsExpanded)

            butAddFileToFavourites.Visible = True
            butAddWebsiteToFav.Visible = True
        ElseIf Not IsServer Then
            butAddFileToFavourites.Visible = False
            butAddWebsiteToFav.Visible = False
        End If

        tvFavouritesView.EndUpdate()
    End Sub

    ''' <summary>
    ''' True shows the Run As panel with its credential controls, False hides it.
    ''' </summary>
    Public Sub AccessRightFormChange(ByVal accessLevel As Boolean)
        If accessLevel Then
            RunAsPanel.Visible = True
        Else
            RunAsPanel.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Moves controls down to fill the space left by the hidden run and launch buttons; it only
    ''' acts while IsServer is False, so its caller must run it before setting the flag.
    ''' </summary>
    Public Sub MoveControlsForServerApp()
        Dim moveVal As Integer = 160
        If IsServer Then
            Exit Sub
        End If
        ' File tab controls move 160 pixels down and website tab controls move 100, so each tab
        ' moves as one block.
        lblrunfilePath.Location = New Point(lblrunfilePath.Location.X, lblrunfilePath.Location.Y + moveVal)
        lblmetrolist.Location = New Point(lblmetrolist.Location.X, lblmetrolist.Location.Y + moveVal)
        lblBrowserSelect.Location = New Point(lblBrowserSelect.Location.X, lblBrowserSelect.Location.Y + 100)
        lblWebsite.Location = New Point(lblWebsite.Location.X, lblWebsite.Location.Y + 100)
        txtExtra.Location = New Point(txtExtra.Location.X, txtExtra.Location.Y + moveVal)
        txtPassword.Location = New Point(txtPassword.Location.X, txtPassword.Location.Y + moveVal)
        txtUsername.Location = New Point(txtUsername.Location.X, txtUsername.Location.Y + moveVal)
        cboBrowserSelect.Location = New Point(cboBrowserSelect.Location.X, cboBrowserSelect.Location.Y + 100)
        cbofilename.Location = New Point(cbofilename.Location.X, cbofilename.Location.Y + moveVal)
        cbometrolist.Location = New Point(cbometrolist.Location.X, cbometrolist.Location.Y + moveVal)
        cboWebsite.Location = New Point(cboWebsite.Location.X, cboWebsite.Location.Y + 100)
        butAddFileToFavourites.Location = New Point(butAddFileToFavourites.Location.X, butAddFileToFavourites.Location.Y + moveVal)
        butAddWebsiteToFav.Location = New Point(butAddWebsiteToFav.Location.X, butAddWebsiteToFav.Location.Y + moveVal)
        butBrowse.Location = New Point(butBrowse.Location.X, butBrowse.Location.Y + moveVal)
    End Sub
#End Region


End Class
