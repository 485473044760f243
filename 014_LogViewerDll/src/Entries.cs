namespace LogViewerDll
{
    public class Entry_WindowCaption : Entry
    {
        public string OpenClosed { get; set; }
        public string WindowName { get; set; }
        public string TimeOpen { get; set; }
    }

    public class Entry_Application : Entry
    {
        public string OpenClosed { get; set; }
        public string PathToExe { get; set; }
        public string TimeOpen { get; set; }
    }

    public class Entry_DeletedFile : Entry
    {
        public string FileName { get; set; }
    }

    public class Entry_PrintedDocument : Entry
    {
        public string Username { get; set; }
        public string PrinterName { get; set; }
        public string Title { get; set; }
        public string Pages { get; set; }
        public string Copies { get; set; }
    }

    public class Entry_Violation : Entry
    {
        public string Username { get; set; }
        public string SubType { get; set; }
        public string Reason { get; set; }
        public string ScreenShot { get; set; }
        public string RecordingLocation { get; set; }
        public string AlertConsoles { get; set; }
        public string EmailUsers { get; set; }
        /// <summary>0 for a real violation, 1 when marked as a false positive.</summary>
        public int FalsePositive { get; set; }
        public string Notes { get; set; }
        public string Severity { get; set; }
    }

    /// <summary>One row of a report: a count (seconds for the duration report) and what was counted.</summary>
    public class ReportResult
    {
        public int Count { get; set; }
        public string Caption { get; set; }
    }
}
