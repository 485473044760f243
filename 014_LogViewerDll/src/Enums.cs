namespace LogViewerDll
{
    public class Enums
    {
        /// <summary>
        /// Where a search or report looks. The search form sends the first seven members; the
        /// report form sends the s* members.
        /// </summary>
        public enum SearchOption
        {
            WindowHistory = 1,
            ApplicationsUsed = 2,
            WebsitesBrowsed = 4,
            PrintoutsMade = 8,
            DeletedFiles = 16,
            Users = 32,
            Computers = 64,
            sWebsites = 128,
            sProcess = 256,
            sComputerNames = 512,
            sUsernames = 1024,
            sWindowCaptions_TotalDuration = 2048,
            sWindowCaptions = 4096
        }

        public enum SearchType
        {
            Contains_Text = 0,
            Exact_Match = 1
        }
    }
}
