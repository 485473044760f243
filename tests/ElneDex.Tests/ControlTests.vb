Imports ApplicationDataDLL
Imports DevComponents.AdvTree
Imports ElneDex

''' <summary>One test per job of the control library, each through the controls as a host uses them.</summary>
Public Class ControlTests

    <Fact>
    Public Sub DayTimePicker_sets_and_reads_the_week_minute_and_reports_user_edits_only()
        OnSta(Sub()
                  Dim c As New DayTimePicker()
                  Dim raised As New List(Of Integer)
                  AddHandler c.TimeHasBeenSet, Sub(t) raised.Add(t)
                  Using f As Form = Host(c)
                      c.SetTime(2000) ' Tuesday 09:20
                      Assert.Equal(2000, c.GetTaltetraTime())
                      Assert.Empty(raised)
                      Find(Of DevComponents.Editors.IntegerInput)(c, "upDownHour").Value = 10
                      Find(Of ComboBox)(c, "cboDay").SelectedIndex = 6
                      Assert.Equal({2060, 6 * 1440 + 620}, raised)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub FileFolderBrowser_lists_roots_expands_lazily_filters_and_returns_the_selection()
        OnSta(Sub()
                  Dim root As String = Path.Combine(Path.GetTempPath(), "ffb" & Guid.NewGuid().ToString("N"))
                  Directory.CreateDirectory(Path.Combine(root, "sub"))
                  Directory.CreateDirectory(Path.Combine(root, ".hidden"))
                  For Each n As String In {"a.txt", "b.pkg", "skip.pkg", Path.Combine("sub", "c.pkg")}
                      File.WriteAllText(Path.Combine(root, n), "x")
                  Next
                  Dim c As New FileFolderBrowser() With {.Multiselect = True, .MultiselectRule = eMultiSelectRule.AnyNode}
                  c.AddFileFilter(".pkg")
                  c.AddFileExcludeFilter("skip")
                  Using f As Form = Host(c)
                      Dim tv As AdvTree = Find(Of AdvTree)(c, "tv")
                      c.StartFolderBrowser()
                      Assert.Equal({Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory), Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Computer"},
                                   tv.Nodes.Cast(Of Node).Select(Function(n) n.Name))
                      Assert.Contains(tv.Nodes(2).Nodes.Cast(Of Node), Function(n) n.Name = "/")

                      c.StartCustomFolderBrowser(root, "Root")
                      Dim top As Node = tv.Nodes(0)
                      Assert.Equal({"sub", "b.pkg"}, top.Nodes.Cast(Of Node).Select(Function(n) n.Text))
                      Dim subNode As Node = top.Nodes(0)
                      Assert.Equal({""}, subNode.Nodes.Cast(Of Node).Select(Function(n) n.Text)) ' placeholder until opened
                      subNode.Expand()
                      Assert.Equal({"c.pkg"}, subNode.Nodes.Cast(Of Node).Select(Function(n) n.Text))

                      Assert.True(tv.MultiSelect)
                      tv.SelectedNodes.Add(top.Nodes(1))
                      tv.SelectedNodes.Add(subNode.Nodes(0))
                      Assert.Equal({Path.Combine(root, "b.pkg"), Path.Combine(root, "sub", "c.pkg")}, c.SelectedFilesOrFolders)
                  End Using
                  Directory.Delete(root, True)
              End Sub)
    End Sub

    <Fact>
    Public Sub IconListbox_adds_headers_and_rows_raises_click_and_check_and_renumbers_on_remove()
        OnSta(Sub()
                  Dim c As New IconListbox() With {.ShowCheckboxes = True}
                  Dim clicks As New List(Of String), checks As New List(Of String)
                  AddHandler c.ItemClicked, Sub(i, t, d, k) clicks.Add(i & t & d)
                  AddHandler c.ItemCheck, Sub(i, t, d, k) checks.Add(i & t & k)
                  Using f As Form = Host(c)
                      c.Add("Group", Nothing, Nothing, True)
                      c.Add("Maths", "m", Nothing)
                      c.Add("Art", "a", Nothing)
                      c.Add("Old", Nothing, Nothing, True)
                      Assert.True(c.Items(0).myLabel.Font.Bold)
                      Assert.Null(c.Items(0).myBtn.Parent) ' a header is its label only

                      Press(c.Items(2).myBtn)
                      Assert.Equal({"2Arta"}, clicks)
                      Assert.Equal("Art", c.SelectedItemText)
                      c.Items(1).myCheckBox.Checked = True
                      c.CheckItem(2, True) ' set by the host: no event
                      Assert.Equal({"1MathsTrue"}, checks)

                      c.Remove("Maths")
                      Assert.Equal({"Group", "Art", "Old"}, c.Items.Select(Function(i) i.ItemText))
                      Assert.Equal(1, CInt(c.Items(1).ItemIndex))
                      Assert.True(c.Items(1).ItemChecked)
                      Assert.Equal(-1, c.SelectedItemIndex)
                      ' A header moves up with its row, and leaves the panel when removed.
                      Dim header As Label = c.Items(2).myLabel
                      Assert.Equal(42, header.Top)
                      c.Remove("Old")
                      Assert.Null(header.Parent)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub MultiBarChart_draws_events_on_the_day_axis_pages_rows_and_saves_three_formats()
        OnSta(Sub()
                  Dim c As New MultiBarChart()
                  Using f As Form = Host(c)
                      For i As Integer = 1 To 7
                          Dim row As New MultiBarChart.clsDataRow With {.RowIdentifier = "Row" & i, .DateOfEvents = "2024-03-04"}
                          row.AddEvent("2024-03-04 09:00:00", "2024-03-04 11:00:00")
                          c.AddDataRow(row, False)
                      Next
                      c.UpdateChart()

                      ' Paging: five rows to a page, the wheel moves one row down.
                      Dim scroll As VScrollBar = Find(Of VScrollBar)(c, "vsScroll")
                      Assert.True(scroll.Enabled)
                      c.ActionMouseWheel(c, New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
                      Assert.Equal(1, scroll.Value)

                      ' The only coloured pixels of the plot are the 09:00-11:00 bars: between 3/8 and 11/24 of the width.
                      Dim img As Bitmap = CType(c.getGraphImage(800, 400), Bitmap)
                      Dim barColumns As New List(Of Integer)
                      For x As Integer = 0 To img.Width - 1
                          For y As Integer = 0 To 330
                              Dim p As Color = img.GetPixel(x, y)
                              If p.R <> p.G OrElse p.G <> p.B Then barColumns.Add(x) : Exit For
                          Next
                      Next
                      Assert.NotEmpty(barColumns)
                      Assert.InRange(barColumns.Min(), 800 * 0.3, 800 * 0.4)
                      Assert.InRange(barColumns.Max(), 800 * 0.42, 800 * 0.5)

                      Dim dir As String = Path.Combine(Path.GetTempPath(), "chart" & Guid.NewGuid().ToString("N"))
                      Directory.CreateDirectory(dir)
                      c.SaveGraph(Path.Combine(dir, "c.jpg"), 800, 400, 1)
                      c.SaveGraph(Path.Combine(dir, "c"), 800, 400, 2)
                      c.SaveGraph(Path.Combine(dir, "c.gif"), 800, 400, 3)
                      Assert.Equal({&HFF, &HD8}, File.ReadAllBytes(Path.Combine(dir, "c.jpg")).Take(2).Select(Function(b) CInt(b)))
                      Assert.Equal("BM", Text.Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(dir, "c.bmp")), 0, 2))
                      Assert.Equal("GIF8", Text.Encoding.ASCII.GetString(File.ReadAllBytes(Path.Combine(dir, "c.gif")), 0, 4))
                      Directory.Delete(dir, True)

                      ' A row with no events yet (no activity that day) still draws.
                      c.AddDataRow(New MultiBarChart.clsDataRow With {.RowIdentifier = "Idle", .DateOfEvents = "2024-03-04"}, False)
                      c.UpdateChart()
                      Assert.NotNull(c.getGraphImage(800, 400))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub RCcontrol_tile_connects_to_an_agent_and_raises_tick_select_and_full_screen()
        OnSta(Sub()
                  Dim c As New RCcontrol("licence", 7, New Point(160, 100)) With {.ComputerName = "PC7", .Username = "bob"}
                  Dim events As New List(Of String)
                  AddHandler c.BeginFullScreen, Sub(id) events.Add("full" & id)
                  AddHandler c.UserTickedOrUnticked, Sub(id, t) events.Add("tick" & id & t)
                  AddHandler c.UserSelected, Sub(id) events.Add("select" & id)
                  Using f As Form = Host(c, fill:=False)
                      c.UpdateControlUI()
                      Dim header As CheckBox = Find(Of CheckBox)(c, "chkTick")
                      Assert.Equal("PC7 \ bob", header.Text)
                      c.LoadRemoteControlComponent()
                      Assert.True(c.Listen())
                      Assert.InRange(c.ListeningPort, 30020, 65535)
                      Dim viewer As AxNRControlViewerLib.AxRViewer = Find(Of AxNRControlViewerLib.AxRViewer)(c, "RC")
                      Using agent As New Net.Sockets.TcpClient("127.0.0.1", c.ListeningPort)
                          Assert.True(WaitFor(Function() c.Connected))
                          Dim w As New StreamWriter(agent.GetStream()) With {.AutoFlush = True}
                          w.Write("1280x800" & vbLf)
                          ' Wider than the tile: the picture is stretched to fill it.
                          Assert.True(WaitFor(Function() viewer.Visible AndAlso viewer.Stretch))
                          Click(viewer)
                          c.Ticked = True
                          Click(header, right:=True)
                          Assert.Equal({"full7", "tick7True", "select7"}, events)
                      End Using
                      Assert.True(WaitFor(Function() Not c.Connected AndAlso Not viewer.Visible))
                      c.StopListening()
                      c.ToggleDisconnected(True, "")
                      Assert.Equal("Not Available", Find(Of Control)(c, "lblDisconnected").Text)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub RoomView_places_ticks_moves_and_shows_status_and_OS_icons()
        OnSta(Sub()
                  Dim c As New RoomView()
                  Dim errors As New List(Of Exception), ticked As New List(Of String)
                  AddHandler c.ErrorCaptured, Sub(ex) errors.Add(ex)
                  AddHandler c.UserTickedOrUnticked, Sub(u) ticked.Add(u.ComputerName & u.Ticked)
                  Using f As Form = Host(c)
                      Dim lv As ListView = Find(Of ListView)(c, "lvRoomView")
                      c.AddRoomViewUser(1, "PC1", "alice", "Alice A", "10.0.0.1", 1, StatusType.Active, False, 10, 10, True, OperatingSystemType.Mac)
                      c.AddRoomViewUser(2, "PC2", "No User Logged On", "", "10.0.0.2", 1, StatusType.TurnedOff, False, 200, 10, True, OperatingSystemType.Chromebook)
                      c.AddRoomViewUser(3, "PC3", "carol", "", "10.0.0.3", 2, StatusType.Active, False, 10, 150, True, OperatingSystemType.Win7)
                      Assert.Equal({7, 2, 5}, lv.Items.Cast(Of ListViewItem).Select(Function(i) i.ImageIndex))
                      Assert.Equal({200, 10}, {c.UserPositions(1).RoomPositionX, c.UserPositions(1).RoomPositionY})
                      c.AddRoomViewUser(2, "PC2", "dave", "", "10.0.0.2", 1, StatusType.Active, False, 200, 10, True, OperatingSystemType.Chromebook)
                      Assert.Equal(3, lv.Items.Count)
                      Assert.Equal(3, lv.Items(1).ImageIndex)
                      c.AddRoomViewUser(3, "PC3", "carol", "", "10.0.0.3", 3, StatusType.Active, False, 10, 150, True, OperatingSystemType.Mac)
                      Assert.Equal({3, 7}, {c.UserPositions(2).Displays, lv.Items(2).ImageIndex})

                      c.UsersToggleTickAll(True)
                      Assert.True(c.UserPositions.All(Function(u) u.Ticked))
                      Assert.Empty(ticked)
                      lv.Items(0).Checked = False
                      Assert.Equal({"PC1False"}, ticked)
                      c.ToggleTickUser(2, False)
                      Assert.False(c.UserPositions(1).Ticked)
                      Assert.Equal({"PC1False"}, ticked)

                      ' Drag PC1 by (30, 20). (Mono's ListView keeps icons on its grid, so the item is read where it stands.)
                      lv.Items(0).Selected = True
                      Dim start As Point = lv.Items(0).Position
                      Cursor.Position = New Point(300, 300)
                      Send(lv, &H201, start.X + 10, start.Y + 10, 1)
                      Cursor.Position = New Point(330, 320)
                      Pump(200)
                      Assert.Equal({start.X + 30, start.Y + 20}, {c.UserPositions(0).RoomPositionX, c.UserPositions(0).RoomPositionY})
                      Assert.True(c.MadeRoomLayoutChanges)
                      ' The timer ended that drag; a right-click on PC1 after it still reaches the host.
                      Dim menuFor As New List(Of String)
                      AddHandler c.UserMouseUp, Sub(x, y, u) menuFor.Add(u.ComputerName)
                      Dim at As Point = lv.Items(0).Position
                      Send(lv, &H204, at.X + 10, at.Y + 10, 2)
                      Send(lv, &H205, at.X + 10, at.Y + 10)
                      Assert.Equal({"PC1"}, menuFor)
                      Assert.Empty(errors)
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub RunFileOrWebsiteContent_runs_launches_and_keeps_favourites()
        OnSta(Sub()
                  Dim c As New RunFileOrWebsiteContent() With {.FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_And_Personal}
                  Dim events As New List(Of String)
                  AddHandler c.RunFile, Sub(fav As FavouritesData.Favourite_Data, ByRef u() As String) events.Add("run " & fav.m_FavouriteData & " " & u(0))
                  AddHandler c.LaunchWebsite, Sub(fav) events.Add("launch " & fav.m_FavouriteData)
                  AddHandler c.AddFavourite, Sub(x) events.Add("add " & x)
                  AddHandler c.RemoveFavourite, Sub(x) events.Add("remove " & x)
                  Using f As Form = Host(c)
                      Dim globalFav As New FavouritesData.Favourite_Data With {.m_FavouriteType = FavouritesData.Favourite_Type.Global_Website_Launcher,
                          .m_FavouriteFriendlyName = "School", .m_FavouriteData = "http://127.0.0.1/", .m_FavouriteExData = ""}
                      c.RepopulateFavouritesList(New List(Of FavouritesData.Favourite_Data) From {globalFav})
                      Dim tree As AdvTree = Find(Of AdvTree)(c, "tvFavouritesView")
                      Assert.Equal("School", tree.FindNodeByName("Global").Nodes(1).Nodes(0).Text)

                      Find(Of ComboBox)(c, "cbofilename").Text = "/bin/ls"
                      Find(Of TextBox)(c, "txtUsername").Text = "pupil"
                      Press(Find(Of Control)(c, "butRun"))
                      Find(Of ComboBox)(c, "cboWebsite").Text = "http://127.0.0.1:8080/"
                      Press(Find(Of Control)(c, "butLaunch"))

                      ' A personal favourite, named through the input box.
                      Dim answer As New Timer With {.Interval = 50}
                      AddHandler answer.Tick, Sub()
                                                  Dim box As FRMInputBox = Application.OpenForms.OfType(Of FRMInputBox)().FirstOrDefault()
                                                  If box Is Nothing Then Return
                                                  answer.Stop()
                                                  box.Controls.OfType(Of TextBox)().First().Text = "Listing"
                                                  box.AcceptButton.PerformClick()
                                              End Sub
                      answer.Start()
                      Find(Of ComboBox)(c, "cbofilename").Text = "/bin/ls"
                      Press(Find(Of Control)(c, "butAddFileToFavourites"))
                      Dim added As Node = tree.FindNodeByName("Personal").Nodes(0).Nodes(0)
                      Assert.Equal("Listing", added.Text)

                      tree.SelectedNode = added
                      Member(Of DevComponents.DotNetBar.ButtonItem)(c, "btiRemoveFavourites").RaiseClick()
                      Assert.Equal(0, tree.FindNodeByName("Personal").Nodes(0).Nodes.Count)

                      Assert.Equal(4, events.Count)
                      Assert.Equal("run /bin/ls pupil", events(0))
                      Assert.Equal("launch http://127.0.0.1:8080/", events(1))
                      Assert.StartsWith("add ", events(2))
                      Assert.Contains("<m_FavouriteFriendlyName>Listing</m_FavouriteFriendlyName>", events(2))
                      Assert.Contains("Personal_SpecifiedFilename_Launcher", events(2))
                      Assert.Equal("remove " & events(2).Substring(4), events(3))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub Schedule_loads_edits_five_minute_slots_and_saves_the_ranges()
        OnSta(Sub()
                  Dim c As New Schedule()
                  Using f As Form = Host(c)
                      c._SetArrayValues("60,120:480,965")
                      Assert.Equal("60,120:480,965", c._CalcMins())
                      Click(Find(Of PictureBox)(c, "p0"))  ' Monday 00:00-01:00: the detail row shows all twelve slots on
                      Click(Find(Of PictureBox)(c, "m1"))  ' the first five minutes off
                      Press(Find(Of Control)(c, "BTNSet"))
                      Assert.Equal("5,120:480,965", c._CalcMins())
                      Press(Find(Of Control)(c, "btnSetAll"))
                      Assert.Equal("0,10080", c._CalcMins())
                      Press(Find(Of Control)(c, "btnUnsetAll"))
                      Assert.True(String.IsNullOrEmpty(c._CalcMins()))
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub WebsiteScreenshot_reports_a_failed_snapshot_when_the_page_never_loads()
        OnSta(Sub()
                  Dim c As New WebsiteScreenshot()
                  Dim result As String = Nothing
                  AddHandler c.SnapshotComplete, Sub(u, failed) result = u & " " & failed
                  Using f As Form = Host(c)
                      c.GetWebsiteSnapshot("http://127.0.0.1:9/")
                      Assert.True(WaitFor(Function() result IsNot Nothing, 20000))
                      Assert.Equal("http://127.0.0.1:9/ True", result)
                      Assert.Null(c.ViewWebsiteSnapshot())
                  End Using
              End Sub)
    End Sub

    <Fact>
    Public Sub Email_sends_a_message_with_an_attachment_and_reports_a_dead_server()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        Dim server = Threading.Tasks.Task.Run(Function() SmtpSession(listener))
        Dim attachment As String = Path.Combine(Path.GetTempPath(), "report" & Guid.NewGuid().ToString("N") & ".txt")
        File.WriteAllText(attachment, "marks")

        Dim mail As New Utilities.Email("127.0.0.1", port, "", "")
        mail.AddRecipient("teacher@example.org")
        Assert.Equal("TRUE", mail.Send("school@example.org", "Report", "See attached.", False, New List(Of String) From {attachment}))
        Dim received As String = server.Result
        Assert.Contains("Subject: Report", received)
        Assert.Contains(Path.GetFileName(attachment), received)
        listener.Stop()

        Dim dead As New Utilities.Email("127.0.0.1", port, "", "")
        dead.AddRecipient("teacher@example.org")
        Assert.NotEqual("TRUE", dead.Send("school@example.org", "Report", "x", False, New List(Of String)))
        File.Delete(attachment)
    End Sub

    <Fact>
    Public Sub Email_reports_an_added_recipient_and_a_sender_it_cannot_read()
        Dim mail As New Utilities.Email("127.0.0.1", 25, "", "")
        Assert.True(mail.AddRecipient("teacher@example.org"))
        Assert.NotEqual("TRUE", mail.Send("school", "Report", "x", False, New List(Of String)))
    End Sub

    ''' <summary>A minimal SMTP server for one session: every command is accepted, DATA is kept.</summary>
    Private Shared Function SmtpSession(ByVal listener As Net.Sockets.TcpListener) As String
        Using client As Net.Sockets.TcpClient = listener.AcceptTcpClient()
            Dim r As New StreamReader(client.GetStream())
            Dim w As New StreamWriter(client.GetStream()) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim data As New Text.StringBuilder()
            Dim inData As Boolean = False
            w.WriteLine("220 localhost")
            Do
                Dim line As String = r.ReadLine()
                If line Is Nothing Then Exit Do
                If inData Then
                    If line = "." Then inData = False : w.WriteLine("250 queued") Else data.AppendLine(line)
                ElseIf line.StartsWith("DATA") Then
                    inData = True : w.WriteLine("354 go on")
                ElseIf line.StartsWith("QUIT") Then
                    w.WriteLine("221 bye") : Exit Do
                Else
                    w.WriteLine("250 ok")
                End If
            Loop
            Return data.ToString()
        End Using
    End Function
End Class
