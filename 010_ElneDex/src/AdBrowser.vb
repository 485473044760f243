' A Windows Forms control that browses an Active Directory or LDAP directory in an AdvTree named
' tvAd, listing either groups or organisational units and loading their users and computers only
' when a node is first expanded. RefreshBrowser checks and stores the connection settings, then
' starts a background thread. That thread searches the domain, walks each hit up its parent chain
' to the domain object, and passes each chain to the UI thread through BeginInvoke so it can be
' merged into the tree. Child nodes named "PleaseWait" mark nodes whose members have not been
' fetched yet, and tvAd_AfterExpand replaces them. The server, credentials, ShowOUs and
' multiselect fields set by RefreshBrowser are reused later by the expand handler and by
' GetSelectedEntries.
Imports System.DirectoryServices
Imports DevComponents.AdvTree

Public Class AdBrowser

	''' <summary>
	''' User-visible messages are held as public fields so a host can replace them through
	''' LanguageText before calling RefreshBrowser.
	''' </summary>
	Public Class clsLanguageText
		Public NoADSettingsFound As String = "No Active Directory / LDAP configuration settings found." & vbNewLine & vbNewLine & _
				"These can be set on Taltetra Server."
		Public PleaseWait As String = "Please wait ..."
		Public CouldNotConnect As String = "Taltetra could not connect to the directory. Please check your configuration settings on Taltetra Server."
	End Class

	''' <summary>
	''' One instance serves all messages, and LanguageText returns this same object, so edits made
	''' through it show up in later messages.
	''' </summary>
	Private m_LanguageText As New clsLanguageText
	Private m_ServerName As String = ""
    Private m_DomainName As String = ""
	Private m_Username As String = ""
	Private m_Password As String = ""
	Private m_Multiselect As Boolean = False
	''' <summary>
	''' Rebuilt by the background thread on every refresh, and used as the search root when a group
	''' is expanded in group mode.
	''' </summary>
	Private m_LDAPConnectionString As String = ""
	''' <summary>
	''' Switches the whole control between OU mode and group mode: the initial search, the expand
	''' search and how GetSelectedEntries expands ticked nodes.
	''' </summary>
	Private m_ShowOUs As Boolean = False

    Public Enum SearchForType
		User
		Computer
		OrganisationalUnit
		Groups
    End Enum

	Public ReadOnly Property LanguageText() As clsLanguageText
		Get
			Return m_LanguageText
		End Get
	End Property

	Public Property LDAPConnectionString() As String
		Get
			Return m_LDAPConnectionString
		End Get
		Set(ByVal Value As String)
			m_LDAPConnectionString = Value
		End Set
	End Property

	Public Property MultiSelect() As Boolean
		Get
			Return m_Multiselect
		End Get
		Set(ByVal value As Boolean)
			m_Multiselect = value
		End Set
	End Property

	Public Property ShowOUs() As Boolean
		Get
			Return m_ShowOUs
		End Get
		Set(ByVal value As Boolean)
			m_ShowOUs = value
		End Set
	End Property

    Public Property ServerName() As String
        Get
            Return m_ServerName
        End Get
        Set(ByVal value As String)
            m_ServerName = value
        End Set
    End Property

    Public Property DomainName() As String
        Get
            Return m_DomainName
        End Get
        Set(ByVal Value As String)
            m_DomainName = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_Username
        End Get
        Set(ByVal Value As String)
            m_Username = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            m_Password = Value
        End Set
    End Property

    ''' <summary>
    ''' Payload stored in each tree node's DataKey; the flags come from the schema class and drive
    ''' icons, checkboxes and selection rules.
    ''' </summary>
    Public Class clsAdEntry
        Private m_IsOrganisationalUnit As Boolean = False
        Private m_IsDomainName As Boolean = False
        Private m_IsUser As Boolean = False
        Private m_IsComputer As Boolean = False
        Private m_IsGroup As Boolean = False
        Private m_ItemName As String = ""
        Private m_SamAccountName As String = ""
        Private m_LDAPpathname As String = ""
        Private m_Param1 As String = ""
        Private m_Param2 As String = ""
        Private m_Param3 As String = ""

        Public Property IsGroup As Boolean
            Get
                Return m_IsGroup
            End Get
            Set(ByVal value As Boolean)
                m_IsGroup = value
            End Set
        End Property

        Public Property IsComputer As Boolean
            Get
                Return m_IsComputer
            End Get
            Set(ByVal value As Boolean)
                m_IsComputer = value
            End Set
        End Property

        Public Property IsUser As Boolean
            Get
                Return m_IsUser
            End Get
            Set(ByVal value As Boolean)
                m_IsUser = value
            End Set
        End Property

        Public Property IsOrganisationalUnit As Boolean
            Get
                Return m_IsOrganisationalUnit
            End Get
            Set(ByVal value As Boolean)
                m_IsOrganisationalUnit = value
            End Set
        End Property

        Public Property IsDomainName As Boolean
            Get
                Return m_IsDomainName
            End Get
            Set(ByVal value As Boolean)
                m_IsDomainName = value
            End Set
        End Property

        Public Property SamAccountName As String
            Get
                Return m_SamAccountName
            End Get
            Set(ByVal value As String)
                m_SamAccountName = value
            End Set
        End Property

        Public Property ItemName As String
            Get
                Return m_ItemName
            End Get
            Set(ByVal value As String)
                m_ItemName = value
            End Set
        End Property

        Public Property LDAPpathname As String
            Get
                Return m_LDAPpathname
            End Get
            Set(ByVal value As String)
                m_LDAPpathname = value
            End Set
        End Property

        Public Property Param1 As String
            Get
                Return m_Param1
            End Get
            Set(ByVal value As String)
                m_Param1 = value
            End Set
        End Property

        Public Property Param2 As String
            Get
                Return m_Param2
            End Get
            Set(ByVal value As String)
                m_Param2 = value
            End Set
        End Property

        Public Property Param3 As String
            Get
                Return m_Param3
            End Get
            Set(ByVal value As String)
                m_Param3 = value
            End Set
        End Property

        Public Sub New()

        End Sub

        ''' <summary>
        ''' When p_ItemName has three or fewer characters nothing is set, and the entry keeps all
        ''' its defaults with every flag false.
        ''' </summary>
        Public Sub New(ByVal p_ItemName As String, ByVal p_SchemaClassName As String, ByVal p_LDAPpathname As String, ByVal p_SamAccountName As String)

            If p_ItemName.Length > 3 Then

                ' The schema class is upper-cased so its case does not matter; container and
                ' builtinDomain are shown like OUs, and an unknown class leaves every flag false.
                Select Case p_SchemaClassName.ToUpper
                    Case "USER"
                        m_IsUser = True
                    Case "COMPUTER"
                        m_IsComputer = True
                    Case "CONTAINER"
                        m_IsOrganisationalUnit = True
                    Case "ORGANIZATIONALUNIT"
                        m_IsOrganisationalUnit = True
                    Case "DOMAINDNS"
                        m_IsDomainName = True
                    Case "GROUP"
                        m_IsGroup = True
                    Case "BUILTINDOMAIN"
                        m_IsOrganisationalUnit = True
                End Select

                ' Drops the three-character prefix of the relative name, e.g. "OU=Finance" (10
                ' chars) becomes Substring(3, 7) = "Finance".
                m_ItemName = p_ItemName.Substring(3, p_ItemName.Length - 3)
                m_SamAccountName = p_SamAccountName

                If m_IsComputer Then
                    ' Computer account names end in "$", so "PC01$" is stored as "PC01".
                    If m_SamAccountName.Substring(m_SamAccountName.Length - 1, 1) = "$" Then
                        m_SamAccountName = m_SamAccountName.Substring(0, m_SamAccountName.Length - 1)
                    End If
                End If

                Dim p As Integer = p_LDAPpathname.IndexOf("LDAP://")

                If p > -1 Then
                    m_LDAPpathname = p_LDAPpathname.Substring(p, p_LDAPpathname.Length - p)
                Else
                    m_LDAPpathname = p_LDAPpathname
                End If

            End If

        End Sub

    End Class

    ''' <summary>
    ''' Builds the same kind of connection string as the refresh thread and runs one group search.
    ''' The result is True only if the bind and FindOne finish without an exception, and the search
    ''' result itself is not inspected.
    ''' </summary>
    Public Shared Function TestDirectorySettings(ByVal pDomain As String, Optional ByVal pServer As String = "", Optional ByVal pUsername As String = "", Optional ByVal pPassword As String = "") As Boolean

        Dim oDe As System.DirectoryServices.DirectoryEntry = Nothing
        Dim oResults As System.DirectoryServices.SearchResult
        Dim oDs As System.DirectoryServices.DirectorySearcher
        Dim TestResult As Boolean

        Try
            Dim stringSplit() As String
            Dim LDAPConnectionString As String
            stringSplit = Split(pDomain, ".")

            Dim i As Integer

            For i = 0 To stringSplit.Length - 1
                stringSplit(i) = "DC=" & stringSplit(i)
            Next

            LDAPConnectionString = "LDAP://" & If(pServer <> "", pServer & "/", "") & Join(stringSplit, ",")

            oDe = New System.DirectoryServices.DirectoryEntry(LDAPConnectionString, pUsername, pPassword)

            oDs = New System.DirectoryServices.DirectorySearcher(oDe)
            oDs.Filter = "(objectCategory=group)"
            ' DirectoryEntry only binds when it is first used, so bad credentials or an
            ' unreachable server show up as an exception here and set the result to False.
            oResults = oDs.FindOne
            TestResult = True

            oDe.Close()

        Catch ex As Exception

            TestResult = False

        End Try

        ' Dispose sits outside the Try so the entry is released on both success and failure.
        If oDe IsNot Nothing Then
            oDe.Dispose()
        End If

        Return TestResult

    End Function

    ''' <summary>
    ''' Same DC= conversion as the other builders, but it returns "" for empty input and leaves
    ''' empty segments bare, e.g. "corp..local" gives "DC=corp,,DC=local".
    ''' </summary>
    Public Function ParseDomain(ByVal p_Domain As String) As String

        If p_Domain = "" Then
            Return ""
        End If

        Dim DomainParts As String() = p_Domain.Split("."c)
        Dim i As Integer

        For i = 0 To DomainParts.Length - 1
            If DomainParts(i).Length > 0 Then
                DomainParts(i) = "DC=" & DomainParts(i)
            End If
        Next

        Return Join(DomainParts, ",")

    End Function

	''' <summary>
	''' Runs on the UI thread. All four of domain, server, username and password must be non-empty;
	''' otherwise the message is shown and the tree is left untouched.
	''' </summary>
	Public Sub RefreshBrowser(ByVal pMultiSelect As Boolean, ByVal pDomain As String, Optional ByVal pServer As String = "", Optional ByVal pUsername As String = "", Optional ByVal pPassword As String = "", Optional ByVal p_ShowOUs As Boolean = False)

        If pDomain = "" Or pServer = "" Or pPassword = "" Or pUsername = "" Then
			lblPleasewait.Text = m_LanguageText.NoADSettingsFound
			lblPleasewait.Visible = True
			' Refresh paints the label at once instead of waiting for the message loop.
			lblPleasewait.Refresh()
			Exit Sub
        End If

		lblPleasewait.Text = m_LanguageText.PleaseWait
        lblPleasewait.Visible = True
		lblPleasewait.Refresh()

        ' These fields are written before the thread starts, because the thread reads them rather
        ' than taking parameters.
        m_DomainName = pDomain
        m_ServerName = pServer
		m_ShowOUs = p_ShowOUs

        If m_ServerName <> "" Then
            m_ServerName = m_ServerName & "/"
        End If

        m_Username = pUsername
        m_Password = pPassword

        m_Multiselect = pMultiSelect

        Dim thread1 As System.Threading.Thread = New System.Threading.Thread(AddressOf Me.RefreshBrowserThread)

        ' A background thread does not keep the process alive if the form closes during a long
        ' search.
        thread1.IsBackground = True
        thread1.Start()

    End Sub

    ''' <summary>
    ''' Runs off the UI thread, so every change to tvAd or the label goes through the BeginInvoke
    ''' helpers below.
    ''' </summary>
    Private Sub RefreshBrowserThread()

        ' StartRefresh is queued before any UpdateTreeview call, and BeginInvoke calls run in
        ' order, so the tree is cleared before chains are merged in.
        Me.StartRefresh()

        Dim oDe As System.DirectoryServices.DirectoryEntry = Nothing
        Dim oResults As System.DirectoryServices.SearchResult
        Dim oDs As System.DirectoryServices.DirectorySearcher = Nothing
        Dim oResultCollection As System.DirectoryServices.SearchResultCollection = Nothing
		Dim AdEntries As New List(Of clsAdEntry)

        Try

            Dim stringSplit() As String
            stringSplit = Split(Me.m_DomainName, ".")

            Dim i As Integer

            For i = 0 To stringSplit.Length - 1
                stringSplit(i) = "DC=" & stringSplit(i)
            Next

            m_LDAPConnectionString = "LDAP://" & Me.m_ServerName & Join(stringSplit, ",")

            oDe = New System.DirectoryServices.DirectoryEntry(Me.m_LDAPConnectionString, Me.m_Username, Me.m_Password)
			oDs = New System.DirectoryServices.DirectorySearcher(oDe)
			' OU mode lists organisational units, and group mode lists groups; members of either
			' are loaded later on expand.
			If m_ShowOUs Then
				oDs.Filter = "(objectCategory=organizationalUnit)"
			Else
				oDs.Filter = "(objectCategory=group)"
			End If

            oDs.PropertiesToLoad.Add("SamAccountName")
            oDs.PropertiesToLoad.Add("distinguishedName")
            ' SizeLimit 0 uses the server default, and a PageSize makes the search paged, so
            ' results beyond one server page are still returned.
            oDs.SizeLimit = 0
            oDs.PageSize = 1000

            oResultCollection = oDs.FindAll

            For Each oResults In oResultCollection

                Try

                    ' The full entry is needed for Parent, Name and SchemaClassName, which the
                    ' parent walk below uses.
                    Dim oDeChild As DirectoryEntry = oResults.GetDirectoryEntry
                    Dim l_LDAPpathName As String = ""
                    Dim l_SamAccountName As String = ""

                    ' If distinguishedName cannot be read, the full ADsPath is used instead.
                    Try
                        l_LDAPpathName = oDeChild.Properties("distinguishedName").Value.ToString
                    Catch ex As Exception
                        l_LDAPpathName = oDeChild.Path
                    End Try

                    Try
                        l_SamAccountName = oDeChild.Properties("SamAccountName").Value.ToString
                    Catch ex As Exception

                    End Try

                    ' Climbs from the hit toward the root, adding one entry per level, so the list
                    ' runs leaf first. E.g. CN=Admins,OU=IT,DC=corp,DC=local gives [Admins, IT,
                    ' corp]. Every entry in the chain gets the hit's distinguished name and
                    ' SamAccountName, not its own.
                    Do While oDeChild.Parent IsNot Nothing

                        AdEntries.Add(New clsAdEntry(oDeChild.Name, oDeChild.SchemaClassName, l_LDAPpathName, l_SamAccountName))

                        ' The check comes after the add, so the domainDNS entry is always the last
                        ' element and the walk stops at the domain root.
                        If AdEntries(AdEntries.Count - 1).IsDomainName Then
                            Exit Do
                        End If

                        oDeChild = oDeChild.Parent

                    Loop

                Catch ex As Exception

                End Try

                ' A copy is passed because the list is cleared on the next line while the
                ' BeginInvoke call runs later on the UI thread; passing AdEntries itself could
                ' leave the UI with an empty list.
                Me.UpdateTreeview(New List(Of clsAdEntry)(AdEntries.ToArray))

                AdEntries.Clear()

            Next

        Catch ex As Exception

            ' Any bind or search failure lands here. Exit Sub skips FinishRefresh, but Finally
            ' still disposes; DisplayConnectionError calls EndUpdate to balance StartRefresh.
            Me.DisplayConnectionError()

            Exit Sub

        Finally

            If oResultCollection IsNot Nothing Then
                oResultCollection.Dispose()
            End If
            If oDs IsNot Nothing Then
                oDs.Dispose()
            End If
            If oDe IsNot Nothing Then
                oDe.Dispose()
            End If

        End Try

        ' Reached only when the whole search finished without an outer exception.
        Me.FinishRefresh()

    End Sub

    ''' <summary>
    ''' Each UI helper below calls itself again through BeginInvoke when it is on the worker thread,
    ''' then does its work once on the UI thread.
    ''' </summary>
    Private Delegate Sub UpdateUIDelegate()

    Private Sub StartRefresh()

        If tvAd.InvokeRequired Then
            tvAd.BeginInvoke(New UpdateUIDelegate(AddressOf StartRefresh))
        Else
            ' BeginUpdate holds back repainting until FinishRefresh or DisplayConnectionError
            ' calls EndUpdate.
            tvAd.BeginUpdate()
            tvAd.Nodes.Clear()
        End If

    End Sub

    Private Sub FinishRefresh()

        If tvAd.InvokeRequired Then
            tvAd.BeginInvoke(New UpdateUIDelegate(AddressOf FinishRefresh))
        Else
            ' Expands the first root, which is the domain node when the chains reached a domainDNS
            ' object.
            If tvAd.Nodes.Count > 0 Then
                tvAd.Nodes(0).Expand()
            End If
            tvAd.EndUpdate()
            Me.lblPleasewait.Visible = False
        End If

    End Sub

    Private Sub DisplayConnectionError()

        If tvAd.InvokeRequired Then
            tvAd.BeginInvoke(New UpdateUIDelegate(AddressOf DisplayConnectionError))
        Else
			' The label stays visible and now shows the error instead of the wait text.
			Me.lblPleasewait.Text = m_LanguageText.CouldNotConnect
            Me.lblPleasewait.Refresh()
            tvAd.EndUpdate()
        End If

    End Sub

    Private Delegate Sub UpdateTreeviewDelegate(ByVal p_Entries As List(Of clsAdEntry))

    ''' <summary>
    ''' Merges one leaf-first chain into the tree, working from the domain end down to the leaf. At
    ''' each level it reuses a node with a matching Name or creates one, so chains that share
    ''' ancestors share nodes. E.g. a second group under OU=IT finds "corp" and "IT" and adds only
    ''' its own node.
    ''' </summary>
    Private Sub UpdateTreeview(ByVal p_Entries As List(Of clsAdEntry))

        If tvAd.InvokeRequired Then
            tvAd.BeginInvoke(New UpdateTreeviewDelegate(AddressOf UpdateTreeview), New Object() {p_Entries})
        Else

            Dim tmpnode As Node
            Dim p As Node
            Dim i As Integer

            Try

                tmpnode = Nothing
                p = Nothing

                For i = p_Entries.Count - 1 To 0 Step -1

                    Dim FoundNodes() As Node

                    ' The domain level is looked up among the root nodes, and each later level
                    ' under the node p found or created one step before.
                    If i = p_Entries.Count - 1 Then
                        FoundNodes = tvAd.Nodes.Find(p_Entries(i).ItemName, False)
                    Else
                        FoundNodes = p.Nodes.Find(p_Entries(i).ItemName, False)
                    End If

                    If FoundNodes.Length = 0 Then
                        tmpnode = New Node
                        ' DataKey keeps the clsAdEntry so the expand handler and
                        ' GetSelectedEntries can read it back.
                        tmpnode.DataKey = p_Entries(i)

                        If p_Entries(i).IsDomainName Then
                            tmpnode.Image = My.Resources.Resources.Globe.ToBitmap.GetThumbnailImage(16, 16, Nothing, Nothing)
                        End If

                        If p_Entries(i).IsOrganisationalUnit Then
                            tmpnode.Image = My.Resources.Resources.folder_closed.ToBitmap.GetThumbnailImage(16, 16, Nothing, Nothing)
                            ' OUs always show an expand glyph; only in OU mode do they get a
                            ' placeholder child to trigger loading their users.
                            tmpnode.ExpandVisibility = eNodeExpandVisibility.Visible

							If m_ShowOUs Then
								Dim tmp_PleaseWaitNode As New Node
								tmp_PleaseWaitNode.Text = m_LanguageText.PleaseWait
								tmp_PleaseWaitNode.Name = "PleaseWait"
								tmpnode.Nodes.Add(tmp_PleaseWaitNode)
								tmp_PleaseWaitNode = Nothing
							End If
                        End If

                        ' Groups always get a placeholder, so their members are fetched on first
                        ' expand.
                        If p_Entries(i).IsGroup Then
                            tmpnode.Image = My.Resources.Resources.Users.ToBitmap.GetThumbnailImage(16, 16, Nothing, Nothing)
                            tmpnode.ExpandVisibility = eNodeExpandVisibility.Visible
                            Dim tmp_PleaseWaitNode As New Node
                            tmp_PleaseWaitNode.Text = m_LanguageText.PleaseWait
                            tmp_PleaseWaitNode.Name = "PleaseWait"
                            tmpnode.Nodes.Add(tmp_PleaseWaitNode)
                            tmp_PleaseWaitNode = Nothing
                        End If

                        ' Users and computers never show checkboxes; other nodes get three-state
                        ' checkboxes that are visible only in multiselect mode.
                        If p_Entries(i).IsUser Or p_Entries(i).IsComputer Then
                            tmpnode.CheckBoxThreeState = False
                            tmpnode.CheckBoxVisible = False
                        Else
                            tmpnode.CheckBoxThreeState = True
                            tmpnode.CheckBoxVisible = m_Multiselect

                        End If

                        If p_Entries(i).IsUser Then
                            tmpnode.Image = My.Resources.Resources.user.ToBitmap.GetThumbnailImage(16, 16, Nothing, Nothing)
                        End If

                        If p_Entries(i).IsComputer Then
                            tmpnode.Image = My.Resources.Resources.computer
                        End If


                        ' Name is the key Find matches on, so two siblings with the same display
                        ' name merge into one node.
                        tmpnode.Name = p_Entries(i).ItemName
                        tmpnode.Text = p_Entries(i).ItemName

                        ' Only the first node created in a chain with no existing parent goes to
                        ' the root; later ones go under p.
                        If p Is Nothing Then
                            tvAd.Nodes.Add(tmpnode)
                        Else
                            p.Nodes.Add(tmpnode)
                            p = Nothing
                        End If
                        ' Moving p down puts the next, deeper entry under this node.
                        p = tmpnode
                    Else
                        p = FoundNodes(0)
                    End If

                Next

                ' Sorts the children of the last node reached, the leaf end of the chain; any
                ' exception in the merge is swallowed and that chain is skipped.
                p.Nodes.Sort()
                p = Nothing
                tmpnode = Nothing

            Catch ex As Exception

            End Try

        End If

    End Sub

	''' <summary>
	''' In multiselect mode it gathers ticked nodes. In OU mode each ticked OU becomes all users
	''' found under it, without duplicates; in group mode ticked groups are returned as they are. In
	''' single-select mode it returns the selected group, or the group above a selected member, and
	''' otherwise an empty list.
	''' </summary>
	Public Function GetSelectedEntries() As List(Of clsAdEntry)

		Dim SelectedEntries As New List(Of clsAdEntry)

		If m_Multiselect Then

			Dim SelectedNodes As New List(Of Node)

			' GetTickedNodes only visits children, so the check state of the root nodes themselves
			' is never collected.
			For Each SelectedTopNode As Node In tvAd.Nodes
				Me.GetTickedNodes(SelectedTopNode, SelectedNodes)
			Next

			For Each Node As Node In SelectedNodes
				Dim AdEntry As clsAdEntry = Node.DataKey
				If AdEntry IsNot Nothing Then

					If m_ShowOUs Then
						If AdEntry.IsOrganisationalUnit Then
							Dim l_LDAPPath As String = AdEntry.LDAPpathname
							Dim l_LDAPSearch As String = ""
							Dim oDe As System.DirectoryServices.DirectoryEntry = Nothing
							Dim oResults As System.DirectoryServices.SearchResult
							Dim oDs As System.DirectoryServices.DirectorySearcher

							' The search is rooted at the OU and uses the searcher's default
							' subtree scope, so users in nested OUs are included, unlike the
							' expand handler.
							oDe = New System.DirectoryServices.DirectoryEntry("LDAP://" & m_ServerName & l_LDAPPath, m_Username, m_Password)

							l_LDAPSearch = "(&(objectClass=user))"

							oDs = New System.DirectoryServices.DirectorySearcher(oDe)
							oDs.Filter = l_LDAPSearch
							oDs.SizeLimit = 0
							oDs.PageSize = 1000

							Dim oResultCollection As System.DirectoryServices.SearchResultCollection = oDs.FindAll

							For Each oResults In oResultCollection

								Try

									Dim oDeChild As DirectoryEntry = oResults.GetDirectoryEntry
									Dim l_LDAPpathName As String = ""

									Dim l_SamAccountName As String = ""

									Try
										l_LDAPpathName = oDeChild.Properties("distinguishedName").Value.ToString
									Catch ex As Exception
										l_LDAPpathName = oDeChild.Path
									End Try

									Try
										l_SamAccountName = oDeChild.Properties("SamAccountName").Value.ToString
									Catch ex As Exception

									End Try

									Dim l_Entry As New clsAdEntry(oDeChild.Name, oDeChild.SchemaClassName, l_LDAPpathName, l_SamAccountName)

									Dim l_FoundDuplicate As Boolean = False

									' A user found under two ticked OUs, such as a parent and its
									' nested child, is added only once, matched by distinguished
									' name; the scan is linear per user.
									For Each l_Entry2 As clsAdEntry In SelectedEntries

										If l_Entry2.LDAPpathname = l_LDAPpathName Then
											l_FoundDuplicate = True
										End If

									Next

									If Not l_FoundDuplicate Then
										SelectedEntries.Add(l_Entry)
									End If

								Catch ex As Exception

								End Try

							Next

							' Disposal is not in a Finally, and an exception from FindAll is not
							' caught here, so it goes to the caller.
							oResultCollection.Dispose()
							oDs.Dispose()
							oDe.Dispose()

						End If

					Else

						If AdEntry.IsGroup Then
							SelectedEntries.Add(AdEntry)
						End If

					End If

				End If

			Next

			Return SelectedEntries

		Else

			If tvAd.SelectedNode Is Nothing Then

				Return SelectedEntries

			Else

				Dim SelectedNode As Node = tvAd.SelectedNode
				Dim AdEntry As clsAdEntry

				AdEntry = SelectedNode.DataKey

				If AdEntry IsNot Nothing Then

					If AdEntry.IsGroup Then
						SelectedEntries.Add(AdEntry)
						Return SelectedEntries
					Else
						'Node is not group, so we look at the parent
						If SelectedNode.Parent Is Nothing Then
							'There is no parent node, so return empty list
							Return SelectedEntries
						Else
							' A selected user or computer under a group returns that group.
							AdEntry = SelectedNode.Parent.DataKey
						End If

						If AdEntry IsNot Nothing Then

							If AdEntry.IsGroup Then
								SelectedEntries.Add(AdEntry)
								Return SelectedEntries
							Else
								Return SelectedEntries
							End If

						End If

					End If

				End If

			End If

			Return SelectedEntries

		End If

	End Function

	''' <summary>
	''' Depth-first walk that collects checked nodes at every depth; indeterminate nodes are not
	''' collected, but their children are still visited.
	''' </summary>
	Private Sub GetTickedNodes(ByRef p_Node As Node, ByRef p_FoundNodes As List(Of Node))

		For Each l_Node As Node In p_Node.Nodes
			If l_Node.CheckState = CheckState.Checked Then
				p_FoundNodes.Add(l_Node)
			End If

			Me.GetTickedNodes(l_Node, p_FoundNodes)
		Next

	End Sub

    ''' <summary>
    ''' Pushes a checked or unchecked state down to the clicked node's direct children, then
    ''' recomputes the parent's state from all siblings.
    ''' </summary>
    Private Sub tvAd_AfterCheck(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.AdvTreeCellEventArgs) Handles tvAd.AfterCheck

        Dim l_Node As Node = e.Cell.Parent
		Dim TickedSiblings As Integer = 0
		Dim UntickedSiblings As Integer = 0

		' An indeterminate state leaves the children as they are.
		If e.Cell.CheckState = CheckState.Checked Then

            For Each l_SubNode As Node In l_Node.Nodes
                l_SubNode.CheckState = CheckState.Checked
            Next

        ElseIf e.Cell.CheckState = CheckState.Unchecked Then

            For Each l_SubNode As Node In l_Node.Nodes
                l_SubNode.CheckState = CheckState.Unchecked
            Next

        End If

		'Check siblings. If they are all checked or unchecked, then we need to fix the parent
		'If they are not all the same, then set parent as indeterminate

		If l_Node.Parent IsNot Nothing Then

			For Each l_Sibling As Node In l_Node.Parent.Nodes
				If l_Sibling.CheckState = CheckState.Checked Then
					TickedSiblings += 1
				ElseIf l_Sibling.CheckState = CheckState.Unchecked Then
					UntickedSiblings += 1
				End If
			Next

			' E.g. three siblings with two checked and one unchecked give Indeterminate, and three
			' checked give Checked; an indeterminate sibling counts as neither, so any one forces
			' Indeterminate.
			If l_Node.Parent.Nodes.Count = UntickedSiblings Then
				l_Node.Parent.CheckState = CheckState.Unchecked
			ElseIf l_Node.Parent.Nodes.Count = TickedSiblings Then
				l_Node.Parent.CheckState = CheckState.Checked
			Else
				l_Node.Parent.CheckState = CheckState.Indeterminate
			End If

		End If

    End Sub

    Private Sub tvAd_NodeClick(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.TreeNodeMouseEventArgs) Handles tvAd.NodeClick

        Dim l_LDAPName As String = CType(e.Node.DataKey, clsAdEntry).LDAPpathname

    End Sub

    Private Sub tvAd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tvAd.Click

    End Sub

    ''' <summary>
    ''' Escapes LDAP filter special characters as backslash plus hex. The backslash is replaced
    ''' first so the backslashes added later are not escaped again, e.g. "A(1)" becomes "A\281\29".
    ''' </summary>
    Private Shared Function EscapeLdapFilterValue(ByVal p_Value As String) As String

        If p_Value Is Nothing Then
            Return ""
        End If

        Return p_Value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(vbNullChar, "\00")

    End Function

    ''' <summary>
    ''' Loads members only on the first expand, which is detected by a "PleaseWait" placeholder as
    ''' the first child.
    ''' </summary>
    Private Sub tvAd_AfterExpand(ByVal sender As System.Object, ByVal e As DevComponents.AdvTree.AdvTreeNodeEventArgs) Handles tvAd.AfterExpand

        If e.Node.HasChildNodes Then

            If e.Node.Nodes(0).Name = "PleaseWait" Then

                Dim FoundUsers As New List(Of clsAdEntry)

                Try

                    Dim l_LDAPPath As String = CType(e.Node.DataKey, clsAdEntry).LDAPpathname
                    Dim l_LDAPSearch As String = ""
                    Dim oDe As System.DirectoryServices.DirectoryEntry
                    Dim oResults As System.DirectoryServices.SearchResult
                    Dim oDs As System.DirectoryServices.DirectorySearcher

                    If m_ShowOUs Then
                        ' OU mode searches users under the OU's own stored path; group mode
                        ' searches the whole domain for objects whose memberOf equals the group's
                        ' stored path.
                        oDe = New System.DirectoryServices.DirectoryEntry("LDAP://" & m_ServerName & l_LDAPPath, m_Username, m_Password)
                        l_LDAPSearch = "(&(objectClass=user))"
                    Else
                        oDe = New System.DirectoryServices.DirectoryEntry(m_LDAPConnectionString, m_Username, m_Password)
                        l_LDAPSearch = "(memberOf=" & EscapeLdapFilterValue(CType(e.Node.DataKey, clsAdEntry).LDAPpathname) & ")"
                    End If

                    oDs = New System.DirectoryServices.DirectorySearcher(oDe)
                    oDs.Filter = l_LDAPSearch
                    oDs.SizeLimit = 0
                    oDs.PageSize = 1000

                    Dim oResultCollection As System.DirectoryServices.SearchResultCollection = oDs.FindAll

                    For Each oResults In oResultCollection

                        Try

                            Dim oDeChild As DirectoryEntry = oResults.GetDirectoryEntry
                            Dim l_LDAPpathName As String = ""

                            Dim l_SamAccountName As String = ""

                            Try
                                l_LDAPpathName = oDeChild.Properties("distinguishedName").Value.ToString
                            Catch ex As Exception
                                l_LDAPpathName = oDeChild.Path
                            End Try

                            Try
                                l_SamAccountName = oDeChild.Properties("SamAccountName").Value.ToString
                            Catch ex As Exception

                            End Try

                            If m_ShowOUs Then

                                ' Keeps only users whose path has as many "OU=" parts as the
                                ' expanded OU, i.e. users directly inside it. E.g. "OU=IT,DC=corp"
                                ' has 1: "CN=Bob,OU=IT,..." (1) is kept and
                                ' "CN=Ann,OU=Dev,OU=IT,..." (2) is skipped.
                                Dim l_OUSplit() As String = l_LDAPPath.Split(",")
                                Dim l_OUSplit2() As String = l_LDAPpathName.Split(",")
                                Dim l_OUCount As Integer = 0
                                Dim l_OUCount2 As Integer = 0

                                For Each l_OU As String In l_OUSplit
                                    If l_OU.IndexOf("OU=") > -1 Then
                                        l_OUCount += 1
                                    End If
                                Next

                                For Each l_OU As String In l_OUSplit2
                                    If l_OU.IndexOf("OU=") > -1 Then
                                        l_OUCount2 += 1
                                    End If
                                Next

                                If l_OUCount <> l_OUCount2 Then
                                    Continue For
                                End If

                                FoundUsers.Add(New clsAdEntry(oDeChild.Name, oDeChild.SchemaClassName, l_LDAPpathName, l_SamAccountName))

                            Else

                                FoundUsers.Add(New clsAdEntry(oDeChild.Name, oDeChild.SchemaClassName, l_LDAPpathName, l_SamAccountName))

                            End If

                        Catch ex As Exception

                        End Try

                    Next

                    oResultCollection.Dispose()
                    oDs.Dispose()
                    oDe.Dispose()

                    ' OU mode removes only the placeholder and keeps the child OU nodes from the
                    ' initial load; group mode clears everything.
                    If m_ShowOUs Then
                        e.Node.Nodes.RemoveAt(0)
                    Else
                        e.Node.Nodes.Clear()
                    End If

                    Dim tmpNode As Node

                    For Each l_Entry As clsAdEntry In FoundUsers

                        ' Only users and computers become nodes. In Active Directory the computer
                        ' class derives from user, so objectClass=user also finds computers.
                        If l_Entry.IsComputer Or l_Entry.IsUser Then

                            tmpNode = New Node
                            ' Display text combines the name and the account name, e.g. "Bob Smith
                            ' (bsmith)".
                            tmpNode.Text = l_Entry.ItemName & " (" & l_Entry.SamAccountName & ")"
                            tmpNode.DataKey = l_Entry

                            If l_Entry.IsUser Then
                                tmpNode.Image = My.Resources.Resources.user.ToBitmap.GetThumbnailImage(16, 16, Nothing, Nothing)
                                tmpNode.CheckBoxThreeState = False
                                tmpNode.CheckBoxVisible = False
                            End If

                            If l_Entry.IsComputer Then
                                tmpNode.Image = My.Resources.Resources.computer
                                tmpNode.CheckBoxThreeState = False
                                tmpNode.CheckBoxVisible = False
                            End If

                            e.Node.Nodes.Add(tmpNode)

                        End If
                    Next

                    ' With no members found, the expand glyph is hidden so the node no longer
                    ' looks expandable.
                    If e.Node.Nodes.Count = 0 Then
                        e.Node.ExpandVisibility = eNodeExpandVisibility.Hidden
                    End If

                Catch ex As Exception
                    ' Removing the placeholder means a failed load is not retried on the next
                    ' expand. In OU mode the child OU nodes from the initial load are kept.
                    If m_ShowOUs Then
                        If e.Node.Nodes.Count > 0 AndAlso e.Node.Nodes(0).Name = "PleaseWait" Then
                            e.Node.Nodes.RemoveAt(0)
                        End If
                    Else
                        e.Node.Nodes.Clear()
                    End If
                End Try

            End If

            ' Runs on every expand of a node with children, not only on the first load.
            e.Node.Nodes.Sort()

        End If

    End Sub

    Private Sub lblPleasewait_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblPleasewait.Click

    End Sub
End Class
