Imports ElneDex
Imports ApplicationDataDLL

''' <summary>
''' Shows one ElneDex control on a form, filled from the command line, and prints its events.
''' ElneDexExample CONTROL [sample data...] [--seconds N]   (N closes the form after N seconds)
''' </summary>
Module Program
    Private Sub Say(ByVal text As String)
        Console.WriteLine(text)
    End Sub

    <STAThread>
    Function Main(ByVal args As String()) As Integer
        Dim a As New List(Of String)(args)
        Dim seconds As Integer = 0
        Dim i As Integer = a.IndexOf("--seconds")
        If i >= 0 Then seconds = CInt(a(i + 1)) : a.RemoveRange(i, 2)
        If a.Count = 0 Then
            Say("usage: ElneDexExample daytime MINUTES | files [FOLDER] [+FILTER] [-EXCLUDE] | icons TEXT|#HEADER|-REMOVE... | " &
                "chart OUT.jpg|OUT.bmp|OUT.gif ROW=HH:MM-HH:MM[,HH:MM-HH:MM]... | rc NAME | room PC:USER:OS:STATE:X:Y... | " &
                "run g|p:file|web:NAME:DATA... | schedule FROM,TO:...: | screenshot URL | email SERVER PORT FROM TO [ATTACHMENT] [--seconds N]")
            Return 1
        End If
        Dim data As List(Of String) = a.GetRange(1, a.Count - 1)
        Dim form As New Form With {.Text = "ElneDex - " & a(0), .Size = New Size(820, 560)}
        Dim setup As Action = Nothing
        Dim finish As Action = Nothing
        Dim shown As Control = Nothing
        Select Case a(0).ToLower()
            Case "daytime"
                Dim c As New DayTimePicker()
                AddHandler c.TimeHasBeenSet, Sub(t) Say("TimeHasBeenSet " & t)
                setup = Sub() c.SetTime(CInt(data(0)))
                finish = Sub() Say("GetTaltetraTime " & c.GetTaltetraTime())
                shown = c
            Case "files"
                Dim c As New FileFolderBrowser() With {.Multiselect = True, .MultiselectRule = DevComponents.AdvTree.eMultiSelectRule.AnyNode}
                For Each s As String In data
                    If s.StartsWith("+") Then c.AddFileFilter(s.Substring(1))
                    If s.StartsWith("-") Then c.AddFileExcludeFilter(s.Substring(1))
                Next
                Dim root As String = data.Find(Function(s) Not s.StartsWith("+") AndAlso Not s.StartsWith("-"))
                AddHandler c.NodeDoubleClicked, Sub() Say("NodeDoubleClicked " & String.Join(";", c.SelectedFilesOrFolders))
                setup = Sub()
                            If root Is Nothing Then c.StartFolderBrowser() Else c.StartCustomFolderBrowser(root, IO.Path.GetFileName(root))
                        End Sub
                finish = Sub() Say("SelectedFilesOrFolders " & String.Join(";", c.SelectedFilesOrFolders))
                shown = c
            Case "icons"
                Dim c As New IconListbox()
                AddHandler c.ItemClicked, Sub(n, t, d, k) Say("ItemClicked " & n & " " & t & " checked=" & k)
                AddHandler c.ItemCheck, Sub(n, t, d, k) Say("ItemCheck " & n & " " & t & " checked=" & k)
                setup = Sub()
                            c.ShowCheckboxes = True
                            For Each s As String In data
                                If s.StartsWith("-") Then c.Remove(s.Substring(1)) Else c.Add(s.TrimStart("#"c), s, SystemIcons.Information.ToBitmap(), s.StartsWith("#"))
                            Next
                            Say("Items " & String.Join(",", c.Items.Select(Function(x) x.ItemText)))
                        End Sub
                shown = c
            Case "chart"
                Dim c As New MultiBarChart()
                For Each s As String In data.GetRange(1, data.Count - 1)
                    Dim row As New MultiBarChart.clsDataRow With {.RowIdentifier = s.Split("="c)(0), .DateOfEvents = Date.Today.ToShortDateString()}
                    For Each span As String In s.Split("="c)(1).Split(","c)
                        row.AddEvent(span.Split("-"c)(0), span.Split("-"c)(1))
                    Next
                    c.AddDataRow(row, False)
                Next
                setup = Sub()
                            c.UpdateChart()
                            Dim kind As Integer = Array.IndexOf({".jpg", ".bmp", ".gif"}, IO.Path.GetExtension(data(0)).ToLower()) + 1
                            c.SaveGraph(data(0), 800, 400, kind)
                            Say("saved " & data(0))
                        End Sub
                shown = c
            Case "rc"
                Dim c As New RCcontrol("", 1, New Point(320, 200)) With {.ComputerName = data(0), .Username = "-"}
                AddHandler c.BeginFullScreen, Sub(id) Say("BeginFullScreen " & id)
                AddHandler c.UserTickedOrUnticked, Sub(id, t) Say("UserTickedOrUnticked " & id & " " & t)
                AddHandler c.UserSelected, Sub(id) Say("UserSelected " & id)
                setup = Sub()
                            c.UpdateControlUI()
                            c.LoadRemoteControlComponent()
                            c.Listen()
                            Say("listening on 127.0.0.1:" & c.ListeningPort)
                        End Sub
                finish = Sub() Say("Connected " & c.Connected)
                shown = c
            Case "room"
                Dim c As New RoomView()
                AddHandler c.UserTickedOrUnticked, Sub(u) Say("UserTickedOrUnticked " & u.ComputerName & " " & u.Ticked)
                AddHandler c.UserMouseUp, Sub(x, y, u) Say("UserMouseUp " & u.ComputerName)
                AddHandler c.ErrorCaptured, Sub(ex) Say("ErrorCaptured " & ex.Message)
                setup = Sub()
                            For n As Integer = 0 To data.Count - 1
                                Dim p() As String = data(n).Split(":"c)
                                c.AddRoomViewUser(n + 1, p(0), p(1), "", "127.0.0.1", 1, [Enum].Parse(GetType(StatusType), p(3)), False,
                                                  CInt(p(4)), CInt(p(5)), True, [Enum].Parse(GetType(OperatingSystemType), p(2)))
                            Next
                        End Sub
                finish = Sub()
                             For Each u As RoomView.clsUser In c.UserPositions
                                 Say(u.ComputerName & " at " & u.RoomPositionX & "," & u.RoomPositionY & " ticked=" & u.Ticked)
                             Next
                         End Sub
                shown = c
            Case "run"
                Dim c As New RunFileOrWebsiteContent() With {.FavouriteAccessRights = FavouritesData.Favourite_Access_Level.Global_And_Personal}
                Dim browsers As ComboBox = CType(c.Controls.Find("cboBrowserSelect", True)(0), ComboBox)
                For Each b As String In [Enum].GetNames(GetType(FavouritesData.Browser_Type))
                    browsers.Items.Add(b)
                Next
                Dim favs As New List(Of FavouritesData.Favourite_Data)
                For Each s As String In data
                    Dim p() As String = s.Split({":"c}, 4)
                    Dim f As New FavouritesData.Favourite_Data With {.m_FavouriteFriendlyName = p(2), .m_FavouriteData = p(3), .m_FavouriteExData = ""}
                    f.m_FavouriteType = If(p(1) = "file", If(p(0) = "g", FavouritesData.Favourite_Type.Global_SpecifiedFilename_Launcher, FavouritesData.Favourite_Type.Personal_SpecifiedFilename_Launcher),
                                            If(p(0) = "g", FavouritesData.Favourite_Type.Global_Website_Launcher, FavouritesData.Favourite_Type.Personal_Website_Launcher))
                    f.m_BrowserSelection = If(p(1) = "file", FavouritesData.Browser_Type.Filename_Cmdline, 0)
                    favs.Add(f)
                Next
                AddHandler c.RunFile, Sub(f As FavouritesData.Favourite_Data, ByRef u() As String) Say("RunFile " & f.m_FavouriteData & " " & f.m_FavouriteExData & " user=" & u(0))
                AddHandler c.LaunchWebsite, Sub(f) Say("LaunchWebsite " & f.m_FavouriteData & " " & f.m_BrowserSelection.ToString())
                AddHandler c.AddFavourite, Sub(x) Say("AddFavourite " & x.Replace(vbCrLf, "").Replace(vbLf, ""))
                AddHandler c.RemoveFavourite, Sub(x) Say("RemoveFavourite " & x.Replace(vbCrLf, "").Replace(vbLf, ""))
                AddHandler c.startBrowseDialog, Sub()
                                                    Using d As New OpenFileDialog()
                                                        If d.ShowDialog() = DialogResult.OK Then c.BrowseDialogResult(d.FileName)
                                                    End Using
                                                End Sub
                setup = Sub() c.RepopulateFavouritesList(favs)
                shown = c
            Case "schedule"
                Dim c As New Schedule()
                AddHandler c.ErrorOccured, Sub(ex) Say("ErrorOccured " & ex.Message)
                setup = Sub() c._SetArrayValues(If(data.Count > 0, data(0), ""))
                finish = Sub() Say("_CalcMins " & c._CalcMins())
                shown = c
            Case "screenshot"
                Dim c As New WebsiteScreenshot()
                AddHandler c.SnapshotComplete, Sub(u, failed) Say("SnapshotComplete " & u & " failed=" & failed)
                setup = Sub() c.GetWebsiteSnapshot(data(0))
                shown = c
            Case "ad"
                Dim c As New AdBrowser()
                Say("TestDirectorySettings " & AdBrowser.TestDirectorySettings(data(0), data(1), data(2), data(3)))
                setup = Sub() c.RefreshBrowser(True, data(0), data(1), data(2), data(3), data.Contains("ous"))
                finish = Sub() Say("GetSelectedEntries " & String.Join(";", c.GetSelectedEntries().Select(Function(en) en.ItemName)))
                shown = c
            Case "email"
                Dim mail As New Utilities.Email(data(0), CInt(data(1)), "", "")
                mail.AddRecipient(data(3))
                Say("Send " & mail.Send(data(2), "ElneDex example", "Sent by ElneDexExample.", False, data.GetRange(4, data.Count - 4)))
                Return 0
            Case Else
                Say("unknown control " & a(0))
                Return 1
        End Select
        shown.Dock = DockStyle.Fill
        form.Controls.Add(shown)
        AddHandler form.Shown, Sub() setup?.Invoke()
        AddHandler form.FormClosed, Sub() finish?.Invoke()
        If seconds > 0 Then
            Dim t As New Timer With {.Interval = seconds * 1000}
            AddHandler t.Tick, Sub() form.Close()
            t.Start()
        End If
        Application.Run(form)
        Return 0
    End Function
End Module
