using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace LogViewerDll
{
    /// <summary>
    /// Reads the log folder set in LogFileDirectory: one file per day, "yyyy-MM-dd.log", one entry
    /// per line, fields split by tabs (README, "Log folder format"):
    /// KIND, User, PC, LogonTime, EntryTime, then the fields of the kind. A logon session is one
    /// (User, PC, LogonTime). Every *_Serialize method answers with rows joined by "\n", fields by "\t".
    /// </summary>
    public class LogManager_Server
    {
        public string LogFileDirectory { get; set; }

        // Field positions shared by every line.
        private const int KIND = 0, USER = 1, PC = 2, LOGON = 3, TIME = 4;

        private List<string> Dates()
        {
            DateTime d;
            if (string.IsNullOrEmpty(LogFileDirectory) || !Directory.Exists(LogFileDirectory))
                return new List<string>();
            return Directory.GetFiles(LogFileDirectory, "*.log").Select(Path.GetFileNameWithoutExtension)
                .Where(n => DateTime.TryParseExact(n, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, out d))
                .OrderByDescending(n => n, StringComparer.Ordinal).ToList();
        }

        private List<string[]> ReadDay(string date)
        {
            var rows = new List<string[]>();
            string path = Path.Combine(LogFileDirectory ?? "", date + ".log");
            if (!File.Exists(path)) return rows;
            foreach (string line in File.ReadAllLines(path))
            {
                string[] f = line.TrimEnd('\r').Split('\t');
                if (f.Length <= TIME) continue;
                // Short lines are padded with empty fields up to the longest kind (VIOLATION, 14).
                rows.Add(f.Concat(Enumerable.Repeat("", Math.Max(0, 14 - f.Length))).ToArray());
            }
            return rows;
        }

        private IEnumerable<string[]> Kind(string date, string kind)
        {
            return ReadDay(date).Where(f => f[KIND] == kind);
        }

        /// <summary>"DOMAIN\user" gives "user"; the tree lists users by this short name.</summary>
        private static string Short(string user)
        {
            return user.Substring(user.LastIndexOf('\\') + 1);
        }

        private static bool UserIs(string[] f, string user)
        {
            return f[USER] == user || Short(f[USER]) == user;
        }

        private static string Serialize(IEnumerable<string> rows)
        {
            return string.Join("\n", rows);
        }

        private static string Serialize(IEnumerable<string[]> rows)
        {
            return Serialize(rows.Select(f => string.Join("\t", f)));
        }

        public string GetDates_Serialize()
        {
            return Serialize(Dates());
        }

        public string GetUsersShort_Serialize(string strDate)
        {
            return Serialize(ReadDay(strDate).Select(f => Short(f[USER])).Distinct().OrderBy(u => u, StringComparer.OrdinalIgnoreCase));
        }

        public string GetPCsUsed_Serialize(string strDate, string strUser)
        {
            return Serialize(ReadDay(strDate).Where(f => UserIs(f, strUser)).Select(f => f[PC]).Distinct().OrderBy(p => p, StringComparer.OrdinalIgnoreCase));
        }

        /// <summary>The last two arguments are not used: the caller always passes "".</summary>
        public string GetLogonTimes_Serialize(string strPC, string strUser, string strDate, string strUnused1, string strUnused2)
        {
            return Serialize(ReadDay(strDate).Where(f => f[PC] == strPC && UserIs(f, strUser)).Select(f => f[LOGON]).Distinct().OrderBy(t => t, StringComparer.Ordinal));
        }

        public string GetEntries_WindowsCaptions_Serialize(string strUser, string strDate) { return Serialize(Kind(strDate, "WINDOW").Where(f => UserIs(f, strUser))); }
        public string GetEntries_Application_Serialize(string strUser, string strDate) { return Serialize(Kind(strDate, "APP").Where(f => UserIs(f, strUser))); }
        public string GetEntries_URLs_Serialize(string strUser, string strDate) { return Serialize(Kind(strDate, "URL").Where(f => UserIs(f, strUser))); }
        public string GetEntries_PrintedDoc_Serialize(string strUser, string strDate) { return Serialize(Kind(strDate, "PRINT").Where(f => UserIs(f, strUser))); }
        public string GetEntries_DeletedFile_Serialize(string strUser, string strDate) { return Serialize(Kind(strDate, "DELETED").Where(f => UserIs(f, strUser))); }
        public string GetEntries_Violation_Serialize(string strUser, string strDate) { return Serialize(Kind(strDate, "VIOLATION").Where(f => UserIs(f, strUser))); }

        public string GetViolationsForDate_Serialize(string strDate) { return Serialize(Kind(strDate, "VIOLATION")); }
        public string GetPrintoutsForDate_Serialize(string strDate) { return Serialize(Kind(strDate, "PRINT")); }

        private IEnumerable<string> DatesBetween(string strFrom, string strTo)
        {
            return Dates().Where(d => (string.IsNullOrEmpty(strFrom) || string.CompareOrdinal(d, strFrom) >= 0)
                                   && (string.IsNullOrEmpty(strTo) || string.CompareOrdinal(d, strTo) <= 0));
        }

        /// <summary>True when the time of day of strTime, to the minute, lies in [strFrom, strTo]; an
        /// empty or unreadable bound is no bound.</summary>
        private static bool InTime(string strTime, string strFrom, string strTo)
        {
            DateTime t, from, to;
            if (!DateTime.TryParse(strTime, out t)) return true;
            TimeSpan m = new TimeSpan(t.Hour, t.Minute, 0);
            return (!DateTime.TryParse(strFrom, out from) || m >= from.TimeOfDay)
                && (!DateTime.TryParse(strTo, out to) || m <= to.TimeOfDay);
        }

        private static bool Matches(string strValue, string strTerm, bool bExact)
        {
            if (bExact) return string.Equals(strValue, strTerm, StringComparison.OrdinalIgnoreCase);
            return strValue.IndexOf(strTerm, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>The searched field of each kind; windows and applications count their OPEN rows only
        /// (an OPEN row carries how long the window or program stayed open).</summary>
        private static IEnumerable<string[]> Searched(IEnumerable<string[]> rows, Enums.SearchOption where, out Func<string[], string> field)
        {
            switch (where)
            {
                case Enums.SearchOption.WindowHistory:
                case Enums.SearchOption.sWindowCaptions:
                case Enums.SearchOption.sWindowCaptions_TotalDuration:
                    field = f => f[6]; return rows.Where(f => f[KIND] == "WINDOW" && f[5] == "OPEN");
                case Enums.SearchOption.ApplicationsUsed:
                case Enums.SearchOption.sProcess:
                    field = f => f[6]; return rows.Where(f => f[KIND] == "APP" && f[5] == "OPEN");
                case Enums.SearchOption.WebsitesBrowsed:
                case Enums.SearchOption.sWebsites:
                    field = f => f[5]; return rows.Where(f => f[KIND] == "URL");
                case Enums.SearchOption.PrintoutsMade:
                    field = f => f[6]; return rows.Where(f => f[KIND] == "PRINT");
                case Enums.SearchOption.DeletedFiles:
                    field = f => f[5]; return rows.Where(f => f[KIND] == "DELETED");
                case Enums.SearchOption.Users:
                case Enums.SearchOption.sUsernames:
                    field = f => Short(f[USER]); return Sessions(rows);
                default:
                    field = f => f[PC]; return Sessions(rows);
            }
        }

        /// <summary>One row per logon session, its entry time set to the logon time.</summary>
        private static IEnumerable<string[]> Sessions(IEnumerable<string[]> rows)
        {
            return rows.GroupBy(f => f[USER] + "\t" + f[PC] + "\t" + f[LOGON])
                       .Select(g => new[] { "LOGON", g.First()[USER], g.First()[PC], g.First()[LOGON], g.First()[LOGON] });
        }

        /// <summary>
        /// Rows of Date, User, PC, LogonTime, EntryTime and Caption for every entry on the dates and
        /// times given whose field matches strQuery. A user search answers with the computers used
        /// (caption = PC), a computer search with the users (caption = user), one row per session.
        /// </summary>
        public string Search_Serialize(string strQuery, Enums.SearchOption eWhere, string strDateFrom, string strDateTo, string strTimeFrom, string strTimeTo, Enums.SearchType eType)
        {
            var results = new List<string>();
            foreach (string date in DatesBetween(strDateFrom, strDateTo))
            {
                Func<string[], string> field;
                var rows = Searched(ReadDay(date), eWhere, out field);
                foreach (string[] f in rows)
                {
                    string value = field(f);
                    if (!InTime(f[TIME], strTimeFrom, strTimeTo) || !Matches(value, strQuery, eType == Enums.SearchType.Exact_Match)) continue;
                    string caption = eWhere == Enums.SearchOption.Users ? f[PC] : eWhere == Enums.SearchOption.Computers ? Short(f[USER]) : value;
                    results.Add(string.Join("\t", date, Short(f[USER]), f[PC], f[LOGON], f[TIME], caption));
                }
            }
            return Serialize(results);
        }

        /// <summary>
        /// Rows of Count and Caption, largest first: how often each website, program, PC (logons),
        /// user (logons) or window caption appears, or for sWindowCaptions_TotalDuration the seconds
        /// each window caption stayed open. strTerm1 filters the user and strTerm2 the PC (exact
        /// match when its flag is set, else partial; empty filters nothing). iClientID names the
        /// asking client and is not used in a single process.
        /// </summary>
        public string Report_Serialize(int iClientID, Enums.SearchOption eWhat, string strStartDate, string strEndDate, string strStartTime, string strEndTime, string strTerm1, string strTerm2, bool bExact1, bool bExact2)
        {
            var totals = new Dictionary<string, int>();
            foreach (string date in DatesBetween(strStartDate, strEndDate))
            {
                var rows = ReadDay(date).Where(f => (strTerm1 == "" || Matches(f[USER], strTerm1, bExact1) || Matches(Short(f[USER]), strTerm1, bExact1))
                                                 && (strTerm2 == "" || Matches(f[PC], strTerm2, bExact2)));
                Func<string[], string> field;
                foreach (string[] f in Searched(rows, eWhat, out field))
                {
                    if (!InTime(f[TIME], strStartTime, strEndTime)) continue;
                    int add = 1;
                    TimeSpan open;
                    if (eWhat == Enums.SearchOption.sWindowCaptions_TotalDuration)
                        add = TimeSpan.TryParse(f[7], out open) ? (int)open.TotalSeconds : 0;
                    string key = field(f);
                    totals[key] = (totals.ContainsKey(key) ? totals[key] : 0) + add;
                }
            }
            return Serialize(totals.OrderByDescending(t => t.Value).Select(t => t.Value + "\t" + t.Key));
        }
    }
}
