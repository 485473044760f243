using System;
using System.IO;
using System.Linq;
using LogViewerDll;
using Xunit;

// The rules of the log folder reader (README, "Log folder format") through LogManager_Client
// wired to LogManager_Server, as 001's modMain wires them.
public class LogFolderTests : IDisposable
{
    private readonly string _dir = Path.Combine(Path.GetTempPath(), "lvdll-" + Guid.NewGuid().ToString("N"));
    private readonly LogManager_Server _server = new LogManager_Server();
    private readonly LogManager_Client _client = new LogManager_Client();

    public LogFolderTests()
    {
        Directory.CreateDirectory(_dir);
        File.WriteAllLines(Path.Combine(_dir, "2024-05-02.log"), new[] {
            "WINDOW\tDOM\\ann\tPC1\t2024-05-02 08:00:00\t08:10:00\tOPEN\tMail - Inbox\t00:10:00",
            "WINDOW\tDOM\\ann\tPC1\t2024-05-02 08:00:00\t08:20:00\tCLOSED\tMail - Inbox\t00:05:30",
            "WINDOW\tDOM\\ann\tPC1\t2024-05-02 08:00:00\t15:00:00\tOPEN\tMail\t00:01:00",
            "URL\tbob\tPC2\t2024-05-02 09:00:00\t09:05:00\thttp://a.example/\t10.0.0.1",
            "VIOLATION\tbob\tPC2\t2024-05-02 09:00:00\t09:06:00\tWebsite\tBlocked\tv1.png\t\t\t\t1\tok\tLow",
            "short line" });
        File.WriteAllText(Path.Combine(_dir, "2024-05-03.log"), "URL\tann\tPC2\t2024-05-03 10:00:00\t10:01:00\thttp://a.example/\t10.0.0.1\n");
        File.WriteAllText(Path.Combine(_dir, "notes.log"), "not a date\n");
        _server.LogFileDirectory = _dir;
        _client.EventGetDates += (ref string s) => s = _server.GetDates_Serialize();
        _client.EventGetUsersShort += (ref string s, string d) => s = _server.GetUsersShort_Serialize(d);
        _client.EventGetViolationsForDate += (ref string s, string d) => s = _server.GetViolationsForDate_Serialize(d);
        _client.EventGetWindowCaptions += (ref string s, string u, string d) => s = _server.GetEntries_WindowsCaptions_Serialize(u, d);
        _client.EventDoSearch += (ref string s, string q, int w, string d1, string d2, string t1, string t2, int t) =>
            s = _server.Search_Serialize(q, (Enums.SearchOption)w, d1, d2, t1, t2, (Enums.SearchType)t);
        _client.EventDoReport += (ref string s, int id, int w, string d1, string d2, string t1, string t2, string u, string pc, bool e1, bool e2) =>
            s = _server.Report_Serialize(id, (Enums.SearchOption)w, d1, d2, t1, t2, u, pc, e1, e2);
    }

    public void Dispose() { Directory.Delete(_dir, true); }

    [Fact]
    public void DatesAreTheDayFilesNewestFirstAndUsersTheirShortNames()
    {
        Assert.Equal(new[] { "2024-05-03", "2024-05-02" }, _client.GetDates(false));
        Assert.Equal(new[] { "ann", "bob" }, _client.GetUsers("2024-05-02", false));
    }

    [Fact]
    public void SessionEntriesAreFoundByShortUserNameAndViolationsKeepTheirFalsePositiveFlag()
    {
        var windows = _client.GetWindowCaptionEntries("ann", "2024-05-02", "2024-05-02 08:00:00", "PC1", true);
        Assert.Equal(new[] { "OPEN", "CLOSED", "OPEN" }, windows.Select(w => w.OpenClosed));
        Assert.Empty(_client.GetWindowCaptionEntries("ann", "2024-05-02", "2024-05-02 08:00:00", "PC2", true));
        var v = Assert.Single(_client.GetViolationsForDate("2024-05-02"));
        Assert.Equal(1, v.FalsePositive);
        Assert.Equal("v1.png", v.ScreenShot);
    }

    [Fact]
    public void SearchMatchesPartOrWholeTextWithinDatesAndTimes()
    {
        var partial = _client.Search("mail", Enums.SearchOption.WindowHistory, "2024-05-02", "2024-05-02", "00:00", "23:59", Enums.SearchType.Contains_Text);
        Assert.Equal(new[] { "Mail - Inbox", "Mail" }, partial.Select(r => r.Caption));
        Assert.Equal("ann", partial[0].User);
        var exact = _client.Search("mail", Enums.SearchOption.WindowHistory, "2024-05-02", "2024-05-02", "00:00", "23:59", Enums.SearchType.Exact_Match);
        Assert.Equal("15:00:00", Assert.Single(exact).EntryTime);
        Assert.Single(_client.Search("mail", Enums.SearchOption.WindowHistory, "2024-05-01", "2024-05-03", "08:00", "09:00", Enums.SearchType.Contains_Text));
        Assert.Single(_client.Search("a.example", Enums.SearchOption.WebsitesBrowsed, "2024-05-03", "2024-05-03", "", "", Enums.SearchType.Contains_Text));
        Assert.Equal("PC2", Assert.Single(_client.Search("bob", Enums.SearchOption.Users, "", "", "", "", Enums.SearchType.Exact_Match)).Caption);
    }

    [Fact]
    public void ReportsCountOrAddUpDurationsFilteredByUserAndPc()
    {
        var sites = _client.Report(0, Enums.SearchOption.sWebsites, "1970-01-01", "2024-05-03", "00:00", "23:59", "", "", true, true);
        Assert.Equal(2, Assert.Single(sites).Count);
        Assert.Single(_client.Report(0, Enums.SearchOption.sWebsites, "1970-01-01", "2024-05-03", "00:00", "23:59", "an", "", false, true));
        Assert.Empty(_client.Report(0, Enums.SearchOption.sWebsites, "1970-01-01", "2024-05-03", "00:00", "23:59", "an", "", true, true));
        var time = _client.Report(0, Enums.SearchOption.sWindowCaptions_TotalDuration, "2024-05-02", "2024-05-02", "00:00", "23:59", "", "PC1", true, true);
        Assert.Equal(new[] { 600, 60 }, time.Select(r => r.Count));
        var logons = _client.Report(0, Enums.SearchOption.sUsernames, "1970-01-01", "2024-05-03", "00:00", "23:59", "", "", true, true);
        Assert.Equal(new[] { "ann:2", "bob:1" }, logons.Select(r => r.Caption + ":" + r.Count));
    }
}
