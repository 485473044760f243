''' <summary>Copies the sample log folder (README, "Log folder format") for a test to start the viewer on.</summary>
Public Module LogFolder
    Public Function Write(bigDay As Boolean) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "logviewer-" & Guid.NewGuid().ToString("N"))
        Dim sample As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sample-logs")
        For Each f As String In Directory.GetFiles(sample, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(Path.GetDirectoryName(dir & f.Substring(sample.Length)))
            File.Copy(f, dir & f.Substring(sample.Length))
        Next
        If bigDay Then
            File.WriteAllLines(Path.Combine(dir, "2024-04-01.log"), Enumerable.Repeat("VIOLATION|dan|PC-09|2024-04-01 08:00:00|08:00:01|Website|Blocked site|x.png||||0||Low".Replace("|", vbTab), 300000))
        End If
        Return dir
    End Function
End Module
