Imports DevComponents.AdvTree
Imports ElneDex

''' <summary>AdBrowser against the test directory (slapd, see tests/directory).</summary>
Public Class AdBrowserTests
    Implements IClassFixture(Of SlapdFixture)

    Private ReadOnly m_Dir As SlapdFixture

    Public Sub New(ByVal p_Dir As SlapdFixture)
        m_Dir = p_Dir
    End Sub

    ''' <summary>Refreshes the browser and waits until the background load has reached the tree.</summary>
    Private Function Load(ByVal b As AdBrowser, ByVal multi As Boolean, ByVal ous As Boolean) As AdvTree
        b.RefreshBrowser(multi, SlapdFixture.Domain, m_Dir.Server, SlapdFixture.User, SlapdFixture.Password, ous)
        Dim label As Control = Find(Of Control)(b, "lblPleasewait")
        Assert.True(WaitFor(Function() Not label.Visible, 20000), label.Text)
        Return Find(Of AdvTree)(b, "tvAd")
    End Function

    ''' <summary>Every node as a path of texts, the "Please wait" placeholders left out.</summary>
    Private Shared Function Paths(ByVal nodes As NodeCollection, Optional ByVal prefix As String = "") As List(Of String)
        Dim all As New List(Of String)
        For Each n As Node In nodes
            If n.Name = "PleaseWait" Then Continue For
            all.Add(prefix & n.Text)
            all.AddRange(Paths(n.Nodes, prefix & n.Text & "/"))
        Next
        Return all
    End Function

    Private Shared Function Child(ByVal n As Node, ByVal text As String) As Node
        Return n.Nodes.Cast(Of Node).Single(Function(c) c.Text = text)
    End Function

    <Fact>
    Public Sub TestDirectorySettings_is_true_on_the_directory_and_false_on_a_wrong_server()
        Assert.True(AdBrowser.TestDirectorySettings(SlapdFixture.Domain, m_Dir.Server, SlapdFixture.User, SlapdFixture.Password))
        Assert.False(AdBrowser.TestDirectorySettings(SlapdFixture.Domain, "127.0.0.1:1", SlapdFixture.User, SlapdFixture.Password))
    End Sub

    <Fact>
    Public Sub Group_tree_lists_the_groups_under_their_OUs_and_an_expanded_group_loads_its_members()
        OnSta(Sub()
                  Dim b As New AdBrowser
                  Using f As Form = Host(b)
                      Dim tv As AdvTree = Load(b, False, False)
                      Assert.Equal({"school", "school/Groups", "school/Groups/Lab PCs", "school/Groups/Pupils", "school/Groups/Teachers"}, Paths(tv.Nodes).OrderBy(Function(p) p))
                      Dim groups As Node = Child(tv.Nodes(0), "Groups")
                      Assert.Equal("PleaseWait", Child(groups, "Teachers").Nodes(0).Name)

                      Child(groups, "Teachers").Expand()
                      Child(groups, "Lab PCs").Expand()
                      Assert.Equal({"Alice Teacher (alice)", "Bob Teacher (bob)"}, Child(groups, "Teachers").Nodes.Cast(Of Node).Select(Function(n) n.Text))
                      Assert.Equal({"PC01 (PC01)", "PC02 (PC02)"}, Child(groups, "Lab PCs").Nodes.Cast(Of Node).Select(Function(n) n.Text))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub OU_tree_lists_the_OUs_and_an_expanded_OU_loads_only_its_own_users()
        OnSta(Sub()
                  Dim b As New AdBrowser
                  Using f As Form = Host(b)
                      Dim tv As AdvTree = Load(b, False, True)
                      Assert.Equal({"school", "school/Classroom", "school/Groups", "school/Staff", "school/Students", "school/Students/Year7"}, Paths(tv.Nodes).OrderBy(Function(p) p))

                      Dim students As Node = Child(tv.Nodes(0), "Students")
                      students.Expand()
                      ' Dan is in OU=Year7 below Students, so he is left to Year7.
                      Assert.Equal({"Carol Pupil (carol)", "Year7"}, students.Nodes.Cast(Of Node).Select(Function(n) n.Text))
                      Child(tv.Nodes(0), "Classroom").Expand()
                      Assert.Equal({"PC01 (PC01)", "PC02 (PC02)"}, Child(tv.Nodes(0), "Classroom").Nodes.Cast(Of Node).Select(Function(n) n.Text))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub GetSelectedEntries_single_gives_the_selected_group_or_the_group_of_a_selected_member()
        OnSta(Sub()
                  Dim b As New AdBrowser
                  Using f As Form = Host(b)
                      Dim tv As AdvTree = Load(b, False, False)
                      Dim teachers As Node = Child(Child(tv.Nodes(0), "Groups"), "Teachers")
                      tv.SelectedNode = teachers
                      Dim entry As AdBrowser.clsAdEntry = b.GetSelectedEntries().Single()
                      Assert.True(entry.IsGroup)
                      Assert.Equal("CN=Teachers,OU=Groups,DC=school,DC=local", entry.LDAPpathname, ignoreCase:=True)
                      Assert.Equal("Teachers", entry.SamAccountName)

                      teachers.Expand()
                      tv.SelectedNode = teachers.Nodes(0)
                      Assert.Equal("Teachers", b.GetSelectedEntries().Single().ItemName)
                      tv.SelectedNode = tv.Nodes(0)
                      Assert.Empty(b.GetSelectedEntries())
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub GetSelectedEntries_multiple_gives_the_ticked_groups_or_the_users_of_the_ticked_OUs_once_each()
        OnSta(Sub()
                  Dim b As New AdBrowser
                  Using f As Form = Host(b)
                      Dim tv As AdvTree = Load(b, True, False)
                      Dim groups As Node = Child(tv.Nodes(0), "Groups")
                      Child(groups, "Teachers").CheckState = CheckState.Checked
                      Child(groups, "Lab PCs").CheckState = CheckState.Checked
                      Assert.Equal(CheckState.Indeterminate, groups.CheckState)
                      Assert.Equal({"Lab PCs", "Teachers"}, b.GetSelectedEntries().Select(Function(en) en.ItemName).OrderBy(Function(n) n))

                      tv = Load(b, True, True)
                      ' Ticking Students ticks Year7 too; Dan, found through both, comes once.
                      Child(tv.Nodes(0), "Students").CheckState = CheckState.Checked
                      Dim users As List(Of AdBrowser.clsAdEntry) = b.GetSelectedEntries()
                      Assert.Equal({"carol", "dan"}, users.Select(Function(u) u.SamAccountName).OrderBy(Function(n) n))
                      Assert.True(users.All(Function(u) u.IsUser))
                  End Using
              End Sub)
    End Sub
End Class
