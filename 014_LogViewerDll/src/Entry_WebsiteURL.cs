/*
 * Adds a URL and an IP address, both plain unvalidated strings, to the inherited entry fields.
 */
namespace LogViewerDll
{
    public class Entry_WebsiteURL : Entry
    {
        private string _strURL;
        private string _strIpAddress;

        public string URL
        {
            get { return _strURL; }
            set { _strURL = value; }
        }

        public string IpAddress
        {
            get { return _strIpAddress; }
            set { _strIpAddress = value; }
        }
    }
}
