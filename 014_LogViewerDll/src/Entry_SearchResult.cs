/*
 * Adds caption, date and user strings to the inherited entry fields, giving a search result six
 * string properties.
 */
namespace LogViewerDll
{
    public class Entry_SearchResult : Entry
    {
        private string _strCaption;
        /// <summary>
        /// Kept apart from the inherited time strings, and nothing links or checks them.
        /// </summary>
        private string _strDate;
        private string _strUser;

        public string Caption
        {
            get { return _strCaption; }
            set { _strCaption = value; }
        }

        public string Date
        {
            get { return _strDate; }
            set { _strDate = value; }
        }

        public string User
        {
            get { return _strUser; }
            set { _strUser = value; }
        }
    }
}
