using System;
using System.IO;
using System.Linq;
using LogViewerDll;
using Xunit;

// The log folder reader's own rules (README, "Log folder format") that 001's job tests leave out,
// through LogManager_Client wired to LogManager_Server as 001's modMain wires them.
public class LogFolderTests : IDisposable
{
    private readonly string _dir = Path.Combine(Path.GetTempPath(), "lvdll-" + Guid.NewGuid().ToString("N"));
    private readonly LogManager_Client _client = new LogManager_Client();

    public LogFolderTests()
    {
        Directory.CreateDirectory(_dir);
        File.WriteAllText(Path.Combine(_dir, "2024-05-02.log"), string.Join("\n",
            "URL\tDOM\\ann\tPC1\t2024-05-02 08:00:00\t08:05:00\thttp://a.example/",
            "URL\tbob\tPC2\t2024-05-02 09:00:00\t09:05:00\thttp://a.example/\t10.0.0.1",
            "short\tline"));
        File.WriteAllText(Path.Combine(_dir, "notes.log"), "URL\tann\tPC1\t2024-05-02 08:00:00\t08:05:00\thttp://b.example/\n");
        var server = new LogManager_Server { LogFileDirectory = _dir };
        _client.EventGetDates += (ref string s) => s = server.GetDates_Serialize();
        _client.EventGetWebsites += (ref string s, string u, string d) => s = server.GetEntries_URLs_Serialize(u, d);
        _client.EventDoReport += (ref string s, int id, int w, string d1, string d2, string t1, string t2, string u, string pc, bool e1, bool e2) =>
            s = server.Report_Serialize(id, (Enums.SearchOption)w, d1, d2, t1, t2, u, pc, e1, e2);
    }

    public void Dispose() { Directory.Delete(_dir, true); }

    [Fact]
    public void OnlyDayFilesAndWholeLinesAreRead()
    {
        Assert.Equal(new[] { "2024-05-02" }, _client.GetDates(false));
        _client.PopulateLogWithAllEntries("ann", "2024-05-02");
        var url = Assert.Single(_client.GetURLEntries("ann", "2024-05-02", "2024-05-02 08:00:00", "PC1", true));
        Assert.Equal("", url.IpAddress);
    }

    [Fact]
    public void ReportTermsFilterUserAndPcExactlyOrByPart()
    {
        Func<string, string, bool, bool, int> visits = (user, pc, exactUser, exactPc) => _client.Report(0, Enums.SearchOption.sWebsites,
            "1970-01-01", "2024-05-02", "00:00", "23:59", user, pc, exactUser, exactPc).Sum(r => r.Count);
        Assert.Equal(2, visits("", "", true, true));
        Assert.Equal(1, visits("ann", "", true, true));
        Assert.Equal(0, visits("an", "", true, true));
        Assert.Equal(1, visits("an", "", false, true));
        Assert.Equal(1, visits("", "2", true, false));
    }
}
