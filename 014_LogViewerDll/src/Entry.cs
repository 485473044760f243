/*
 * Holds the string fields common to log entries; the subclasses add their own fields and inherit
 * these three properties unchanged.
 */
namespace LogViewerDll
{
    public class Entry
    {
        /// <summary>
        /// Times are stored as raw strings, with no parsing or validation on set.
        /// </summary>
        private string _strLogonTime;
        private string _strEntryTime;
        private string _strPCName;

        public string LogonTime
        {
            get { return _strLogonTime; }
            set { _strLogonTime = value; }
        }

        public string EntryTime
        {
            get { return _strEntryTime; }
            set { _strEntryTime = value; }
        }

        public string PCName
        {
            get { return _strPCName; }
            set { _strPCName = value; }
        }
    }
}
