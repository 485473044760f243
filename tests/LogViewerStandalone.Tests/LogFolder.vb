Imports System.Drawing
Imports System.Drawing.Imaging

''' <summary>Writes the log folder the tests start the viewer on (README, "Log folder format").</summary>
Public Module LogFolder
    Public Function Write(bigDay As Boolean) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "logviewer-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(dir, "Images"))
        Day(dir, "2024-05-02",
            "WINDOW|SCHOOL\alice|PC-01|2024-05-02 08:55:10|08:56:00|OPEN|Inbox - Mail|00:12:30",
            "WINDOW|SCHOOL\alice|PC-01|2024-05-02 08:55:10|09:08:30|CLOSED|Inbox - Mail|",
            "WINDOW|SCHOOL\alice|PC-01|2024-05-02 08:55:10|09:10:00|OPEN|Budget - Sheet|00:40:00",
            "APP|SCHOOL\alice|PC-01|2024-05-02 08:55:10|08:55:40|OPEN|C:\Mail\mail.exe|00:30:00",
            "URL|SCHOOL\alice|PC-01|2024-05-02 08:55:10|09:20:05|http://intranet.example/timetable|10.0.0.5",
            "PRINT|SCHOOL\alice|PC-01|2024-05-02 08:55:10|09:30:00|Office Laser|Budget|2|1",
            "DELETED|SCHOOL\alice|PC-01|2024-05-02 08:55:10|09:45:12|C:\Users\alice\old notes.txt",
            "VIOLATION|SCHOOL\alice|PC-01|2024-05-02 08:55:10|09:21:00|Website|Blocked site|shot1.png||||0||High",
            "WINDOW|SCHOOL\bob|PC-02|2024-05-02 10:00:00|10:01:00|OPEN|Game Launcher|01:05:00",
            "APP|SCHOOL\bob|PC-02|2024-05-02 10:00:00|10:00:30|OPEN|C:\Games\launcher.exe|01:05:00",
            "VIOLATION|SCHOOL\bob|PC-02|2024-05-02 10:00:00|10:02:00|Application|Game started|shot2.png||||1|Allowed|Low")
        Day(dir, "2024-05-03",
            "WINDOW|SCHOOL\alice|PC-02|2024-05-03 13:00:00|13:01:00|OPEN|Inbox - Mail|00:05:00",
            "APP|SCHOOL\alice|PC-02|2024-05-03 13:00:00|13:00:20|OPEN|C:\Mail\mail.exe|00:05:00",
            "URL|SCHOOL\alice|PC-02|2024-05-03 13:00:00|13:02:00|http://intranet.example/timetable|10.0.0.5",
            "PRINT|SCHOOL\alice|PC-01|2024-05-03 14:00:00|14:10:00|Office Laser|Essay|5|2",
            "WINDOW|SCHOOL\carol|PC-02|2024-05-03 15:00:00|15:01:00|OPEN|Inbox - Mail|00:01:00")
        If bigDay Then
            Day(dir, "2024-04-01", Enumerable.Repeat("VIOLATION|dan|PC-09|2024-04-01 08:00:00|08:00:01|Website|Blocked site|x.png||||0||Low", 300000).ToArray())
        End If
        Using shot As New Bitmap(64, 48)
            Using g As Graphics = Graphics.FromImage(shot)
                g.Clear(Color.SteelBlue)
            End Using
            shot.Save(Path.Combine(dir, "Images", "shot1.png"), ImageFormat.Png)
        End Using
        Return dir
    End Function

    Private Sub Day(dir As String, name As String, ParamArray lines As String())
        File.WriteAllLines(Path.Combine(dir, name & ".log"), lines.Select(Function(l) l.Replace("|", vbTab)))
    End Sub
End Module
