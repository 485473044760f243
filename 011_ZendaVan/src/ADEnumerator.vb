Imports System.DirectoryServices
Imports DevComponents.AdvTree

''' <summary>Called by ADEnumerator when RefreshADTreeView has finished, from its worker thread.</summary>
Public Delegate Sub DoneDelegate()

''' <summary>
''' Add Domain: lists a domain's computers from its directory (LDAP) into a tree, under a node
''' named after the domain, in the same shape as frmMain's "Network" group. The directory is
''' read as ElneDex's AdBrowser reads it: "school.local" with server "dc1" binds
''' LDAP://dc1/DC=school,DC=local with the given user and password.
''' </summary>
Public Class ADEnumerator

    Private m_Tree As AdvTree
    Private m_Done As DoneDelegate

    Public Sub New(ByVal p_Tree As AdvTree, ByVal p_Done As DoneDelegate)
        m_Tree = p_Tree
        m_Done = p_Done
    End Sub

    ''' <summary>An empty server leaves the server out of the path, as AdBrowser does.</summary>
    Private Shared Function LDAPPath(ByVal p_Domain As String, ByVal p_Server As String) As String
        Dim theParts As String() = Split(p_Domain, ".")
        For i As Integer = 0 To theParts.Length - 1
            theParts(i) = "DC=" & theParts(i)
        Next
        If p_Server <> "" Then p_Server &= "/"
        Return "LDAP://" & p_Server & Join(theParts, ",")
    End Function

    ''' <summary>
    ''' True when the directory can be bound and searched for computers with these settings; else
    ''' the reason is shown over p_Owner and the result is False.
    ''' </summary>
    Public Function TestDirectorySettings(ByVal p_Domain As String, ByVal p_Server As String, ByVal p_Username As String, ByVal p_Password As String, ByVal p_Owner As IWin32Window) As Boolean
        Try
            Using theEntry As New DirectoryEntry(LDAPPath(p_Domain, p_Server), p_Username, p_Password)
                Using theSearcher As New DirectorySearcher(theEntry)
                    theSearcher.Filter = "(objectCategory=computer)"
                    theSearcher.FindOne()
                End Using
            End Using
            Return True
        Catch ex As Exception
            DevComponents.DotNetBar.MessageBoxEx.Show(p_Owner, LanguageResource.GetPhrase("The directory could not be read with these settings", Nothing) & vbCrLf & vbCrLf & ex.Message, "Taltetra - " & LanguageResource.GetPhrase("Add Directory", Nothing), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the domain's computers on a worker thread, puts them into the tree under the domain's
    ''' node (replacing what an earlier read put there), then calls the DoneDelegate. The Boolean
    ''' sets the tree's MultiSelect, as AdBrowser's RefreshBrowser does.
    ''' </summary>
    Public Sub RefreshADTreeView(ByVal p_MultiSelect As Boolean, ByVal p_Domain As String, ByVal p_Server As String, ByVal p_Username As String, ByVal p_Password As String)
        m_Tree.MultiSelect = p_MultiSelect
        Dim theWorker As New Threading.Thread(Sub() ReadComputers(p_Domain, LDAPPath(p_Domain, p_Server), p_Username, p_Password))
        theWorker.IsBackground = True
        theWorker.Start()
    End Sub

    Private Sub ReadComputers(ByVal p_Domain As String, ByVal p_LDAPPath As String, ByVal p_Username As String, ByVal p_Password As String)
        Try
            Dim theComputers As New List(Of String)
            Using theEntry As New DirectoryEntry(p_LDAPPath, p_Username, p_Password)
                Using theSearcher As New DirectorySearcher(theEntry)
                    theSearcher.Filter = "(objectCategory=computer)"
                    theSearcher.PropertiesToLoad.Add("cn")
                    theSearcher.SizeLimit = 0
                    theSearcher.PageSize = 1000
                    Using theResults As SearchResultCollection = theSearcher.FindAll
                        For Each theResult As SearchResult In theResults
                            If theResult.Properties("cn").Count > 0 Then theComputers.Add(theResult.Properties("cn")(0).ToString)
                        Next
                    End Using
                End Using
            End Using
            m_Tree.Invoke(New Action(Sub() AddDomainNode(p_Domain, theComputers)))
        Catch ex As Exception
            clsUtils.LogToFile(ex.ToString, "C:\ZendaVanErrors.txt")
        End Try
        m_Done.Invoke()
    End Sub

    Private Sub AddDomainNode(ByVal p_Domain As String, ByVal p_Computers As List(Of String))
        Dim dummy As IntPtr
        m_Tree.BeginUpdate()
        Try
            Dim theDomainNode As Node = m_Tree.FindNodeByName(p_Domain)
            If theDomainNode Is Nothing Then
                theDomainNode = New Node
                theDomainNode.Name = p_Domain
                theDomainNode.Text = p_Domain
                theDomainNode.Image = My.Resources.Globe.ToBitmap.GetThumbnailImage(16, 16, Nothing, dummy)
                theDomainNode.CheckBoxVisible = True
                m_Tree.Nodes.Add(theDomainNode)
            End If
            theDomainNode.Nodes.Clear()
            theDomainNode.Expanded = True

            For Each theComputer As String In p_Computers
                Dim theNode As New Node
                theNode.Name = theComputer
                theNode.Text = theComputer
                theNode.Image = My.Resources.computer1
                theNode.CheckBoxVisible = True
                theNode.TagString = "PC"
                theDomainNode.Nodes.Add(theNode)
            Next
        Finally
            m_Tree.EndUpdate()
        End Try
    End Sub

End Class
