using System.Xml;

namespace InventoryDllTest
{
    /// <summary>Win32_Fan instances: the inventory records each one's Name.</summary>
    public class InventoryInfo_Fan : InventoryInfo_Base
    {
        private string _strName = "";

        public string Name
        {
            get { return _strName; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            if (s.ToUpper() == "NAME") _strName = val;
        }

        public override XmlDocument CollectInfo()
        {
            return CollectProperty("Win32_Fan", EInventoryItem_WMIClass.FAN, "Name");
        }
    }
}
