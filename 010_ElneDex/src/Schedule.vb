' Lets a user edit a weekly on/off schedule in five-minute steps and converts it to and from text.
' SetupControl builds 168 hour boxes (7 days × 24 hours) in FlowLayoutPanel1 and a matching Hours
' array whose min arrays each hold 12 five-minute flags. Each box keeps its index in its Name as
' "p" & index, and every handler parses the index back from that name. The user selects boxes by
' clicking or dragging (any background other than LightGray marks a selection), adjusts the twelve
' indicators m1..m12 for a single selected hour, then presses Set or Unset to write into Hours.
' _SetArrayValues loads, and _CalcMins saves, a string of "fromMinute,toMinute" pairs joined by
' ":", counted from the start of the week up to 10080.
Imports AxNRControlViewerLib
Imports System.Drawing.Drawing2D

Public Class Schedule
#Region "Events"
    ''' <summary>
    ''' Raised from every Catch block in the control instead of letting the exception escape; an
    ''' exception thrown by a handler of this event is itself swallowed.
    ''' </summary>
    Public Event ErrorOccured(ByVal ex As Exception)
#End Region

#Region "Variables"
  ''' <summary>
  ''' 1 while a button pressed on an hour box is still held, 0 otherwise; pb_mousemove paints only
  ''' while it is 1.
  ''' </summary>
  Private m_mousedown As Integer = 0
  ''' <summary>
  ''' Background set by the last mousedown (the selected green or LightGray); dragging copies it
  ''' onto every box the pointer crosses, so one drag either selects or deselects a run.
  ''' </summary>
  Private colour As Color
  ''' <summary>
  ''' Indexed by hour of the week, 0..167, in the same order as Hours; both are rebuilt together by
  ''' SetupControl.
  ''' </summary>
  Private pbs(167) As PictureBox
  Private Hours(167) As hrs
  ''' <summary>
  ''' Set by _SetArrayValues so that the Load handler does not run SetupControl again and wipe data
  ''' loaded before the control was shown.
  ''' </summary>
  Private loading As Boolean = False
#End Region

#Region "language Properties"
  Private m_LanguageText As New clsLanguageText
  ''' <summary>
  ''' Default English captions that callers change through LanguageText. SetupControl copies the
  ''' day, button and hour-tooltip texts when it builds the grid, so changes must come before it
  ''' runs. The hour-detail texts are read each time a single hour is selected.
  ''' </summary>
  Public Class clsLanguageText
    Public SetSchedule As String = "Set"
    Public UnsetSchedule As String = "Unset"
    Public SpecificInfo As String = "If required, be more specific of when to enable the policy between"
    Public Day1 As String = "Mon"
    Public Day2 As String = "Tue"
    Public Day3 As String = "Wed"
    Public Day4 As String = "Thu"
    Public Day5 As String = "Fri"
    Public Day6 As String = "Sat"
    Public Day7 As String = "Sun"
    Public fromText As String = "from"
    Public untilText As String = "until"
    Public belowText As String = "below"
    Public toText As String = "to"
    Public andText As String = "and"
    Public SetAllText As String = "Set All"
    Public UnsetAllText As String = "Unset All"
  End Class

  Public ReadOnly Property LanguageText() As clsLanguageText
    Get
      Return m_LanguageText
    End Get
  End Property

#End Region

#Region "Public Methods"

  ''' <summary>
  ''' Replaces the whole schedule with the ranges in str, e.g. "60,120:1440,1500". SetupControl runs
  ''' first and recreates every box with fresh Hours entries, so the ranges are not merged with
  ''' earlier state. Each range is applied by walking all 2016 five-minute slots of the week, where
  ''' slot number cnt stands for minute cnt*5.
  ''' </summary>
  Public Sub _SetArrayValues(ByVal str As String)
    Try
      loading = True
      'get the week.Must have the control load completed first.
      Call SetupControl()

      Dim HourDelimeter() As String = Split(str, ":")
      Dim fromMin, ToMin As Integer
      Dim d As Integer = 0
      Dim m As Integer
      Dim found As Boolean = False

      Dim miny As Integer = 0
      For miny = 0 To HourDelimeter.Length - 1 Step 1
        If HourDelimeter(miny) = "" Then Continue For ' what a trailing ":" or an empty string leaves

        ' A piece without a comma throws on index (1), and a non-numeric piece throws in CInt;
        ' either one ends the whole load through the Catch, and later ranges are not applied.
        fromMin = CInt(Split(HourDelimeter(miny), ",")(0))
        ToMin = CInt(Split(HourDelimeter(miny), ",")(1))
        ' cnt restarts at 0 for every range, but found carries over. A ToMin of 10080 is never
        ' matched, because the last slot is minute 10075, so such a range runs to the end of the
        ' week.
        Dim cnt As Integer = 0
        For x As Integer = 0 To 167 Step 1
                    m = 0 : While m <= 11

                        ' A start matches only when fromMin equals some cnt*5, so only multiples
                        ' of 5 take effect. For "60,120", cnt 12 is hour 1 slot 0, so hour 1 slots
                        ' 0..11 are set. cnt 24 (minute 120, hour 2 slot 0) ends the run without
                        ' being set, which makes the end exclusive.
                        If found = False AndAlso cnt * 5 = fromMin Then
                            Hours(x).min(m) = 1
                            found = True
                        End If

                        If found = True Then
                            If cnt * 5 = ToMin Then
                                found = False
                            Else
                                Hours(x).min(m) = 1

                            End If

                        End If
                        cnt = cnt + 1

                        ' d counts the set slots of hour x, including slots set by earlier ranges,
                        ' so repainting on every pass leaves the final dots reflecting all ranges.
                        If Hours(x).min(m) = 1 Then
                            d = d + 1

                        End If
                        m = m + 1

                    End While
                    ' No set slots means no dot, 1 to 11 means an orange partial-hour dot, and all
                    ' 12 means a green full-hour dot.
                    If d = 0 Then
                        pbs(x).Image = Nothing

                    ElseIf d <= 11 Then
                        pbs(x).Image = My.Resources.orangedot

                    ElseIf d > 11 Then
                        pbs(x).Image = My.Resources.greendot

                    End If


                    ' Keeps the UI responsive while all 168 boxes are repainted once per range.
                    Application.DoEvents()
                    d = 0

            Next
        Next
      Me.Refresh()
    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try

  End Sub


  ''' <summary>
  ''' Reverse of _SetArrayValues. It scans the 2016 slots in week order and emits each unbroken run
  ''' of set slots as "start,end" in minutes, with the end exclusive, joined by ":". Hour 1 fully
  ''' set and nothing else gives "60,120"; an empty schedule gives "".
  ''' </summary>
  Public Function _CalcMins() As String
    Dim output As New List(Of String)

    Try

      Dim found As Boolean = False
      Dim fromtime As String = ""
      Dim totime As String = ""
      Dim cnt As Integer = 0
      Dim first As Boolean = True
      For x As Integer = 0 To 167 Step 1
        For m As Integer = 0 To 11 Step 1
          If Not found AndAlso Hours(x).min(m) = 1 Then
            found = True
            ' fromtime is a String, so cnt*5 is converted to text here; a non-empty fromtime after
            ' the loop also marks a run still open.
            fromtime = cnt * 5
          End If
          If found AndAlso Hours(x).min(m) = 0 Then
            found = False
            totime = cnt * 5
            output.Add(fromtime & "," & totime)


            fromtime = ""
            totime = ""

          End If
          cnt = cnt + 1
        Next
      Next
      ' A run that reaches the last slot never meets a 0, so it is closed here at 10080, the
      ' number of minutes in 7×24 hours, which _SetArrayValues treats as the end of the week.
      If fromtime.Length > 0 Then
        totime = "" & 10080 & ""
        output.Add(fromtime & "," & totime)

      End If
      Return Join(output.ToArray, ":")


    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
      ' On failure the caller gets "", the same result as an empty schedule.
      Return ""
    End Try

  End Function


  ''' <summary>
  ''' Builds the grid on first load unless _SetArrayValues has already done so.
  ''' </summary>
  Private Sub Schedule_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    Try
      If loading = False Then Call SetupControl()


    Catch ex As Exception
    Try
      RaiseEvent ErrorOccured(ex)
    Catch exx As Exception
    End Try
  End Try

  End Sub
  ''' <summary>
  ''' Rebuilds the grid from scratch. It clears the panel, adds 168 boxes in order so the
  ''' FlowLayoutPanel wraps them into day rows, and gives each box a fresh Hours entry, which drops
  ''' any schedule held before. It is public so it can run before the control loads, as
  ''' _SetArrayValues requires.
  ''' </summary>
  Public Sub SetupControl()


    Try

      Label1.Text = LanguageText.Day1
      Label2.Text = LanguageText.Day2
      Label3.Text = LanguageText.Day3
      Label4.Text = LanguageText.Day4
      Label5.Text = LanguageText.Day5
      Label6.Text = LanguageText.Day6
      Label7.Text = LanguageText.Day7
      BTNSet.Text = LanguageText.SetSchedule
      BTNUnset.Text = LanguageText.UnsetSchedule
      btnSetAll.Text = LanguageText.SetAllText
      btnUnsetAll.Text = LanguageText.UnsetAllText


      ' One tooltip component shared by all 168 boxes, created anew on each call.
      Dim p As New DevComponents.DotNetBar.SuperTooltip
      p.ShowTooltipImmediately = True
      p.PositionBelowControl = True

      p.DelayTooltipHideDuration = 250

      Dim hr As Integer = 0
      Dim sp As String = ""
      FlowLayoutPanel1.Controls.Clear()
      For cnt As Integer = 0 To 167 Step 1
        pbs(cnt) = New PictureBox
        pbs(cnt).Margin = New Padding(2)
        ' The "p" prefix plus the index is how the mouse and button handlers map a box back to its
        ' Hours entry; changing this format breaks all of them.
        pbs(cnt).Name = "p" & cnt.ToString
        pbs(cnt).Width = 17
        pbs(cnt).Height = 19
        pbs(cnt).BorderStyle = BorderStyle.FixedSingle
        ' LightGray means unselected throughout the control; any other background counts as
        ' selected.
        pbs(cnt).BackColor = Color.LightGray
        AddHandler pbs(cnt).MouseDown, AddressOf pb_mousedown
        AddHandler pbs(cnt).MouseUp, AddressOf pb_mouseup
        AddHandler pbs(cnt).MouseMove, AddressOf pb_mousemove
        FlowLayoutPanel1.Controls.Add(pbs(cnt))
        Hours(cnt) = New hrs
        ' Hour of the day is the index mod 24; box 50 gives 50 - 2*24 = 2 and the tooltip "from
        ' 2:00 until 3:00".
        hr = cnt - (Math.Floor(cnt / 24) * 24)
        sp = LanguageText.fromText & " " & hr.ToString & ":00 " & LanguageText.untilText & " " & (hr + 1).ToString & ":00"
        p.SetSuperTooltip(pbs(cnt), New DevComponents.DotNetBar.SuperTooltipInfo(sp, Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
      Next

    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try


    End Try

  End Sub
  ''' <summary>
  ''' Toggles selection of the pressed box and starts a drag. When selecting, it loads that hour's
  ''' twelve flags into m1..m12 so the user sees the current state. An hour with no flags set shows
  ''' every indicator green, so pressing Set without changes fills the whole hour.
  ''' </summary>
  Private Sub pb_mousedown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Try
      Dim ctrl As PictureBox = CType(sender, PictureBox)
      If ctrl.BackColor = Color.LightGray Then
        ctrl.BackColor = Color.FromArgb(255, 80, 192, 80)
        Dim cURent As Integer = CInt(ctrl.Name.Replace("p", ""))
        Dim UnsettheHours As Boolean = False
        For cnt As Integer = 0 To 11
          If Hours(cURent).min(cnt) = 1 Then
            UnsettheHours = True
            Exit For
          End If
        Next
        If UnsettheHours = True Then
          If Hours(cURent).min(0) = 1 Then
            m1.Image = My.Resources.greendot
          Else
            m1.Image = Nothing
          End If
          If Hours(cURent).min(1) = 1 Then
            m2.Image = My.Resources.greendot
          Else
            m2.Image = Nothing
          End If
          If Hours(cURent).min(2) = 1 Then
            m3.Image = My.Resources.greendot
          Else
            m3.Image = Nothing
          End If
          If Hours(cURent).min(3) = 1 Then
            m4.Image = My.Resources.greendot
          Else
            m4.Image = Nothing
          End If
          If Hours(cURent).min(4) = 1 Then
            m5.Image = My.Resources.greendot
          Else
            m5.Image = Nothing
          End If
          If Hours(cURent).min(5) = 1 Then
            m6.Image = My.Resources.greendot
          Else
            m6.Image = Nothing
          End If
          If Hours(cURent).min(6) = 1 Then
            m7.Image = My.Resources.greendot
          Else
            m7.Image = Nothing
          End If
          If Hours(cURent).min(7) = 1 Then
            m8.Image = My.Resources.greendot
          Else
            m8.Image = Nothing
          End If
          If Hours(cURent).min(8) = 1 Then
            m9.Image = My.Resources.greendot
          Else
            m9.Image = Nothing
          End If
          If Hours(cURent).min(9) = 1 Then
            m10.Image = My.Resources.greendot
          Else
            m10.Image = Nothing
          End If
          If Hours(cURent).min(10) = 1 Then
            m11.Image = My.Resources.greendot
          Else
            m11.Image = Nothing
          End If
          If Hours(cURent).min(11) = 1 Then
            m12.Image = My.Resources.greendot
          Else
            m12.Image = Nothing
          End If
        Else
          m1.Image = My.Resources.greendot
          m2.Image = My.Resources.greendot
          m3.Image = My.Resources.greendot
          m4.Image = My.Resources.greendot
          m5.Image = My.Resources.greendot
          m6.Image = My.Resources.greendot
          m7.Image = My.Resources.greendot
          m8.Image = My.Resources.greendot
          m9.Image = My.Resources.greendot
          m10.Image = My.Resources.greendot
          m11.Image = My.Resources.greendot
          m12.Image = My.Resources.greendot
        End If

      Else
        ' Deselecting hides the per-hour panel and resets the indicators to all green.
        ctrl.BackColor = Color.LightGray

        hourGroup.Visible = False
        m1.Image = My.Resources.greendot
        m2.Image = My.Resources.greendot
        m3.Image = My.Resources.greendot
        m4.Image = My.Resources.greendot
        m5.Image = My.Resources.greendot
        m6.Image = My.Resources.greendot
        m7.Image = My.Resources.greendot
        m8.Image = My.Resources.greendot
        m9.Image = My.Resources.greendot
        m10.Image = My.Resources.greendot
        m11.Image = My.Resources.greendot
        m12.Image = My.Resources.greendot

      End If
      ' Kept so that pb_mousemove applies the same selection state to every box dragged over.
      colour = ctrl.BackColor
      m_mousedown = 1
      ctrl = Nothing

    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Ends the drag and decides whether the five-minute detail panel applies. Only when exactly one
  ''' box is selected does it retitle hourGroup's labels and indicator tooltips for that hour. With
  ''' none or several selected the panel is hidden, and the indicators keep whatever the last
  ''' mousedown loaded.
  ''' </summary>
  Private Sub pb_mouseup(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Try
      m_mousedown = 0
      Dim cnt As Integer = 0
      ' Placeholder only; when cnt is 1 it has been replaced by the single selected box.
      Dim pb As New PictureBox
      For Each pbx As PictureBox In Me.FlowLayoutPanel1.Controls
        If pbx.BackColor <> Color.LightGray Then
          cnt = cnt + 1
          pb = pbx
        End If
      Next
      If cnt = 1 Then
        hourGroup.Visible = True

        Dim sname As String = pb.Name
        Dim ct As Integer = CInt(sname.Substring(1, sname.Length - 1))
        Dim hr As Integer = 0

        ' Same mod-24 rule as SetupControl: box p30 gives hour 6 and labels 6:00, 6:15, 6:30, 6:45
        ' and 7:00. For hour 23 the end label reads 24:00.
        hr = ct - (Math.Floor(ct / 24) * 24)

        Label13.Text = "" & hr & ":00"
        Label14.Text = "" & hr & ":15"
        Label18.Text = "" & hr & ":30"
        Label19.Text = "" & hr & ":45"
        Label21.Text = "" & 1 + hr & ":00"
        LabelX1.Text = LanguageText.SpecificInfo & " " & hr & ":00 " & LanguageText.andText & " " & 1 + hr & ":00 " & LanguageText.belowText
        ' Indicator mN covers minutes (N-1)*5 to N*5 of the hour, the same slot as
        ' Hours().min(N-1) written by Set.
        SuperTooltip1.SetSuperTooltip(m1, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":00 " & LanguageText.toText & " " & hr & ":05", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m2, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":05 " & LanguageText.toText & " " & hr & ":10", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m3, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":10 " & LanguageText.toText & " " & hr & ":15", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m4, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":15 " & LanguageText.toText & " " & hr & ":20", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m5, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":20 " & LanguageText.toText & " " & hr & ":25", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m6, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":25 " & LanguageText.toText & " " & hr & ":30", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m7, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":30 " & LanguageText.toText & " " & hr & ":35", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m8, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":35 " & LanguageText.toText & " " & hr & ":40", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m9, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":40 " & LanguageText.toText & " " & hr & ":45", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m10, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":45 " & LanguageText.toText & " " & hr & ":50", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m11, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":50 " & LanguageText.toText & " " & hr & ":55", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))
        SuperTooltip1.SetSuperTooltip(m12, New DevComponents.DotNetBar.SuperTooltipInfo(LanguageText.fromText & " " & hr & ":55 " & LanguageText.toText & " " & 1 + hr & ":00", Nothing, Nothing, Nothing, Nothing, CType(17, DevComponents.DotNetBar.eTooltipColor)))

      Else
        hourGroup.Visible = False
      End If
    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try

  End Sub

  ''' <summary>
  ''' Paints the drag colour onto boxes under the pointer. Events keep arriving from the pressed
  ''' box, with coordinates relative to it, so adding its Left and Top gives a panel point.
  ''' GetChildAtPoint then finds the box actually under the pointer.
  ''' </summary>
  Private Sub pb_mousemove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Try
      If m_mousedown = 0 Then Exit Sub
      Dim ctrl As PictureBox = CType(sender, PictureBox)
      If e.X > ctrl.Width Or e.Y > ctrl.Height Or e.X < ctrl.Left Or e.Y < ctrl.Top Then
        ctrl = CType(Me.FlowLayoutPanel1.GetChildAtPoint(New Point(ctrl.Left + e.X, ctrl.Top + e.Y)), PictureBox)
        ' Gaps between boxes have no child, so the move is ignored there.
        If ctrl Is Nothing Then Exit Sub
      End If
      ' Changing the selection makes the single-hour panel stale; pb_mouseup decides whether to
      ' show it again.
      hourGroup.Visible = False
      ctrl.BackColor = colour
      ctrl = Nothing
    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try

  End Sub

#End Region

  ''' <summary>
  ''' Also ends the drag when the release is reported by the panel itself.
  ''' </summary>
  Private Sub FlowLayoutPanel1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles FlowLayoutPanel1.MouseUp
    m_mousedown = 0
  End Sub

  ''' <summary>
  ''' Writes the indicators into every selected hour and then deselects it; all selected hours
  ''' receive the same pattern. Twelve green indicators mark the hour full with a green dot. Any
  ''' empty indicator makes the hour copy the pattern slot by slot and show an orange dot.
  ''' </summary>
  Private Sub ButtonX1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNSet.Click
    Try

      For Each pb As PictureBox In Me.FlowLayoutPanel1.Controls
        If pb.BackColor <> Color.LightGray Then
          Dim pushback As Boolean = False
          If m1.Image Is Nothing Then pushback = True
          If m2.Image Is Nothing Then pushback = True
          If m3.Image Is Nothing Then pushback = True
          If m4.Image Is Nothing Then pushback = True
          If m5.Image Is Nothing Then pushback = True
          If m6.Image Is Nothing Then pushback = True
          If m7.Image Is Nothing Then pushback = True
          If m8.Image Is Nothing Then pushback = True
          If m9.Image Is Nothing Then pushback = True
          If m10.Image Is Nothing Then pushback = True
          If m11.Image Is Nothing Then pushback = True
          If m12.Image Is Nothing Then pushback = True

          Dim ct As Integer = CInt(pb.Name.Replace("p", ""))

          If pushback = False Then
            pb.Image = My.Resources.greendot
            Hours(ct).min(0) = 1
            Hours(ct).min(1) = 1
            Hours(ct).min(2) = 1
            Hours(ct).min(3) = 1
            Hours(ct).min(4) = 1
            Hours(ct).min(5) = 1
            Hours(ct).min(6) = 1
            Hours(ct).min(7) = 1
            Hours(ct).min(8) = 1
            Hours(ct).min(9) = 1
            Hours(ct).min(10) = 1
            Hours(ct).min(11) = 1
          Else
            pb.Image = My.Resources.orangedot
            Hours(ct).min(0) = IIf(m1.Image Is Nothing, 0, 1)
            Hours(ct).min(1) = IIf(m2.Image Is Nothing, 0, 1)
            Hours(ct).min(2) = IIf(m3.Image Is Nothing, 0, 1)
            Hours(ct).min(3) = IIf(m4.Image Is Nothing, 0, 1)
            Hours(ct).min(4) = IIf(m5.Image Is Nothing, 0, 1)
            Hours(ct).min(5) = IIf(m6.Image Is Nothing, 0, 1)
            Hours(ct).min(6) = IIf(m7.Image Is Nothing, 0, 1)
            Hours(ct).min(7) = IIf(m8.Image Is Nothing, 0, 1)
            Hours(ct).min(8) = IIf(m9.Image Is Nothing, 0, 1)
            Hours(ct).min(9) = IIf(m10.Image Is Nothing, 0, 1)
            Hours(ct).min(10) = IIf(m11.Image Is Nothing, 0, 1)
            Hours(ct).min(11) = IIf(m12.Image Is Nothing, 0, 1)


          End If
          pb.BackColor = Color.LightGray
        End If
      Next
    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try

  End Sub

  ''' <summary>
  ''' Clears all twelve flags of every selected hour, removes its dot and deselects it.
  ''' </summary>
  Private Sub ButtonX2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNUnset.Click
    Try

      For Each pb As PictureBox In Me.FlowLayoutPanel1.Controls
        If pb.BackColor <> Color.LightGray Then
          pb.Image = Nothing
          pb.BackColor = Color.LightGray
          Dim ct As Integer = CInt(pb.Name.Replace("p", ""))
          Array.Clear(Hours(ct).min, 0, 12)

          hourGroup.Visible = False
        End If
      Next
    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Toggles one five-minute indicator on screen only; Hours stays unchanged until Set copies the
  ''' indicators.
  ''' </summary>
  Private Sub m1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m12.Click, m11.Click, m10.Click, m9.Click, m8.Click, m7.Click, m6.Click, m5.Click, m4.Click, m3.Click, m2.Click, m1.Click
    Try

      Dim pb As PictureBox
      pb = CType(sender, PictureBox)
      If Not pb.Image Is Nothing Then
        pb.Image = Nothing
      Else
        pb.Image = My.Resources.greendot
      End If

    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try
  End Sub

  Private Sub FlowLayoutPanel1_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles FlowLayoutPanel1.Paint

  End Sub

  ''' <summary>
  ''' Marks every hour of the week full with a green dot; selection backgrounds and the detail panel
  ''' are left as they are.
  ''' </summary>
  Private Sub ButtonX2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetAll.Click
    Try

      For Each pb As PictureBox In Me.FlowLayoutPanel1.Controls
          Dim ct As Integer = CInt(pb.Name.Replace("p", ""))

            pb.Image = My.Resources.greendot
            Hours(ct).min(0) = 1
            Hours(ct).min(1) = 1
            Hours(ct).min(2) = 1
            Hours(ct).min(3) = 1
            Hours(ct).min(4) = 1
            Hours(ct).min(5) = 1
            Hours(ct).min(6) = 1
            Hours(ct).min(7) = 1
            Hours(ct).min(8) = 1
            Hours(ct).min(9) = 1
            Hours(ct).min(10) = 1
            Hours(ct).min(11) = 1

      Next
    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' Clears the whole schedule and deselects every box, after which _CalcMins returns "".
  ''' </summary>
  Private Sub ButtonX1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnsetAll.Click
    Try

      For Each pb As PictureBox In Me.FlowLayoutPanel1.Controls
          pb.BackColor = Color.LightGray
          pb.Image = Nothing
          Dim ct As Integer = CInt(pb.Name.Replace("p", ""))
          Array.Clear(Hours(ct).min, 0, 12)

          hourGroup.Visible = False
      Next
    Catch ex As Exception
      Try
        RaiseEvent ErrorOccured(ex)
      Catch exx As Exception
      End Try
    End Try
  End Sub
End Class
