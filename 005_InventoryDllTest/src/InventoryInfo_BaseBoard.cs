using System.Xml;

namespace InventoryDllTest
{
    /// <summary>Win32_BaseBoard instances: the inventory records each one's Name.</summary>
    public class InventoryInfo_BaseBoard : InventoryInfo_Base
    {
        private string _strName = "";

        public string Name
        {
            get { return _strName; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            if (s.ToUpper() == EInventoryItem_BASEBOARD.NAME.ToString()) _strName = val;
        }

        public override XmlDocument CollectInfo()
        {
            return CollectProperty("Win32_BaseBoard", EInventoryItem_WMIClass.BASEBOARD, "Name");
        }
    }
}
