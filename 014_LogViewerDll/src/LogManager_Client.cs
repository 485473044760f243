using System;
using System.Collections.Generic;
using System.Linq;

namespace LogViewerDll
{
    /// <summary>
    /// The viewer's side of the log data. Each method raises an event whose handler fills
    /// strReturn with the answer of LogManager_Server (rows split by "\n", fields by "\t"), and
    /// turns that string into a list. A failure raises EventThrowError and gives an empty list.
    /// </summary>
    public class LogManager_Client
    {
        public delegate void GetDatesHandler(ref string strReturn);
        public delegate void OneValueHandler(ref string strReturn, string strValue);
        public delegate void TwoValuesHandler(ref string strReturn, string strValue, string strValue2);
        public delegate void ThreeValuesHandler(ref string strReturn, string strValue, string strValue2, string strValue3);
        public delegate void DoSearchHandler(ref string strReturn, string strWhat, int eWhere, string strStartDate, string strEndDate, string strStartTime, string strEndTime, int searchType);
        public delegate void DoReportHandler(ref string strReturn, int iClientID, int eWhat, string strStartDate, string strEndDate, string strStartTime, string strEndTime, string strTerm1, string strTerm2, bool bExact1, bool bExact2);
        public delegate void ThrowErrorHandler(Exception ex);

        public event GetDatesHandler EventGetDates;
        public event OneValueHandler EventGetUsersShort;
        public event OneValueHandler EventGetViolationsForDate;
        public event OneValueHandler EventPrintoutsForDate;
        public event TwoValuesHandler EventGetPCsUsedSpecificDateUser;
        public event TwoValuesHandler EventGetWindowCaptions;
        public event TwoValuesHandler EventGetApplicationEntries;
        public event TwoValuesHandler EventGetWebsites;
        public event TwoValuesHandler EventGetPrintedDocs;
        public event TwoValuesHandler EventGetDeletedFiles;
        public event TwoValuesHandler EventGetViolations;
        public event ThreeValuesHandler EventGetLogonTimes;
        public event DoSearchHandler EventDoSearch;
        public event DoReportHandler EventDoReport;
        public event ThrowErrorHandler EventThrowError;

        private readonly object _lock = new object();
        private List<string> _dates;
        private readonly Dictionary<string, List<string>> _users = new Dictionary<string, List<string>>();
        // The entries of one user and date, by kind, filled by PopulateLogWithAllEntries.
        private Dictionary<string, List<string[]>> _entries;

        private delegate void Raise(ref string s);

        private List<string[]> Ask(Raise raise)
        {
            try
            {
                string s = null;
                raise(ref s);
                return (s ?? "").Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries).Select(r => r.Split('\t')).ToList();
            }
            catch (Exception ex)
            {
                var handler = EventThrowError;
                if (handler != null) handler(ex);
                return new List<string[]>();
            }
        }

        private static string F(string[] f, int i) { return i < f.Length ? f[i] : ""; }

        private static T Fill<T>(string[] f, T e) where T : Entry
        {
            e.PCName = F(f, 2); e.LogonTime = F(f, 3); e.EntryTime = F(f, 4);
            return e;
        }

        /// <summary>Forgets every cached answer.</summary>
        public void ClearAll()
        {
            lock (_lock) { _dates = null; _users.Clear(); _entries = null; }
        }

        /// <summary>The log dates, newest first; with bUseCache the last answer is reused.</summary>
        public List<string> GetDates(bool bUseCache)
        {
            lock (_lock)
            {
                if (!bUseCache || _dates == null)
                    _dates = Ask((ref string s) => { if (EventGetDates != null) EventGetDates(ref s); }).Select(f => f[0]).ToList();
                return new List<string>(_dates);
            }
        }

        public List<string> GetUsers(string strDate, bool bUseCache)
        {
            lock (_lock)
            {
                if (!bUseCache || !_users.ContainsKey(strDate))
                    _users[strDate] = Ask((ref string s) => { if (EventGetUsersShort != null) EventGetUsersShort(ref s, strDate); }).Select(f => f[0]).ToList();
                return new List<string>(_users[strDate]);
            }
        }

        public List<string> GetPCsUsedSpecificDateUser(string strDate, string strUser)
        {
            return Ask((ref string s) => { if (EventGetPCsUsedSpecificDateUser != null) EventGetPCsUsedSpecificDateUser(ref s, strDate, strUser); }).Select(f => f[0]).ToList();
        }

        public List<string> GetLogonTimes(string strPC, string strUser, string strDate)
        {
            return Ask((ref string s) => { if (EventGetLogonTimes != null) EventGetLogonTimes(ref s, strPC, strUser, strDate); }).Select(f => f[0]).ToList();
        }

        public List<Entry_Violation> GetViolationsForDate(string strDate)
        {
            return Ask((ref string s) => { if (EventGetViolationsForDate != null) EventGetViolationsForDate(ref s, strDate); }).Select(ToViolation).ToList();
        }

        public List<Entry_PrintedDocument> GetPrintoutsForDate(string strDate)
        {
            return Ask((ref string s) => { if (EventPrintoutsForDate != null) EventPrintoutsForDate(ref s, strDate); }).Select(ToPrintout).ToList();
        }

        /// <summary>Fetches every kind of entry of one user on one date; Get*Entries then pick one session.</summary>
        public void PopulateLogWithAllEntries(string strUser, string strDate)
        {
            var all = new Dictionary<string, List<string[]>>();
            var kinds = new Dictionary<string, TwoValuesHandler> {
                { "WINDOW", EventGetWindowCaptions }, { "APP", EventGetApplicationEntries }, { "URL", EventGetWebsites },
                { "PRINT", EventGetPrintedDocs }, { "DELETED", EventGetDeletedFiles }, { "VIOLATION", EventGetViolations } };
            foreach (var k in kinds)
                all[k.Key] = Ask((ref string s) => { if (k.Value != null) k.Value(ref s, strUser, strDate); });
            lock (_lock) _entries = all;
        }

        /// <summary>The entries of one kind in the session (logon time, PC) among those that
        /// PopulateLogWithAllEntries fetched for its user and date, as the viewer calls it first.
        /// bShortName is not needed: the server matches a user by full or short name.</summary>
        private IEnumerable<string[]> Session(string kind, string strUser, string strDate, string strLogonTime, string strPC)
        {
            lock (_lock) return _entries[kind].Where(f => F(f, 2) == strPC && F(f, 3) == strLogonTime).ToList();
        }

        public List<Entry_WindowCaption> GetWindowCaptionEntries(string strUser, string strDate, string strLogonTime, string strPC, bool bShortName)
        {
            return Session("WINDOW", strUser, strDate, strLogonTime, strPC).Select(f => Fill(f, new Entry_WindowCaption { OpenClosed = F(f, 5), WindowName = F(f, 6), TimeOpen = F(f, 7) })).ToList();
        }

        public List<Entry_Application> GetApplicationsEntries(string strUser, string strDate, string strLogonTime, string strPC, bool bShortName)
        {
            return Session("APP", strUser, strDate, strLogonTime, strPC).Select(f => Fill(f, new Entry_Application { OpenClosed = F(f, 5), PathToExe = F(f, 6), TimeOpen = F(f, 7) })).ToList();
        }

        public List<Entry_WebsiteURL> GetURLEntries(string strUser, string strDate, string strLogonTime, string strPC, bool bShortName)
        {
            return Session("URL", strUser, strDate, strLogonTime, strPC).Select(f => Fill(f, new Entry_WebsiteURL { URL = F(f, 5), IpAddress = F(f, 6) })).ToList();
        }

        public List<Entry_PrintedDocument> GetPrintedDocEntries(string strUser, string strDate, string strLogonTime, string strPC, bool bShortName)
        {
            return Session("PRINT", strUser, strDate, strLogonTime, strPC).Select(ToPrintout).ToList();
        }

        public List<Entry_DeletedFile> GetDeletedFileEntries(string strUser, string strDate, string strLogonTime, string strPC, bool bShortName)
        {
            return Session("DELETED", strUser, strDate, strLogonTime, strPC).Select(f => Fill(f, new Entry_DeletedFile { FileName = F(f, 5) })).ToList();
        }

        public List<Entry_Violation> GetViolationEntries(string strUser, string strDate, string strLogonTime, string strPC, bool bShortName)
        {
            return Session("VIOLATION", strUser, strDate, strLogonTime, strPC).Select(ToViolation).ToList();
        }

        private static Entry_PrintedDocument ToPrintout(string[] f)
        {
            return Fill(f, new Entry_PrintedDocument { Username = F(f, 1), PrinterName = F(f, 5), Title = F(f, 6), Pages = F(f, 7), Copies = F(f, 8) });
        }

        private static Entry_Violation ToViolation(string[] f)
        {
            int falsePositive;
            int.TryParse(F(f, 11), out falsePositive);
            return Fill(f, new Entry_Violation { Username = F(f, 1), SubType = F(f, 5), Reason = F(f, 6), ScreenShot = F(f, 7), RecordingLocation = F(f, 8),
                AlertConsoles = F(f, 9), EmailUsers = F(f, 10), FalsePositive = falsePositive, Notes = F(f, 12), Severity = F(f, 13) });
        }

        public List<Entry_SearchResult> Search(string strQuery, Enums.SearchOption eWhere, string strDateFrom, string strDateTo, string strTimeFrom, string strTimeTo, Enums.SearchType eType)
        {
            return Ask((ref string s) => { if (EventDoSearch != null) EventDoSearch(ref s, strQuery, (int)eWhere, strDateFrom, strDateTo, strTimeFrom, strTimeTo, (int)eType); })
                .Select(f => new Entry_SearchResult { Date = F(f, 0), User = F(f, 1), PCName = F(f, 2), LogonTime = F(f, 3), EntryTime = F(f, 4), Caption = F(f, 5) }).ToList();
        }

        public List<ReportResult> Report(int iClientID, Enums.SearchOption eWhat, string strStartDate, string strEndDate, string strStartTime, string strEndTime, string strTerm1, string strTerm2, bool bExact1, bool bExact2)
        {
            return Ask((ref string s) => { if (EventDoReport != null) EventDoReport(ref s, iClientID, (int)eWhat, strStartDate, strEndDate, strStartTime, strEndTime, strTerm1, strTerm2, bExact1, bExact2); })
                .Select(f => new ReportResult { Count = int.Parse(F(f, 0)), Caption = F(f, 1) }).ToList();
        }
    }
}
