using System.Xml;

namespace InventoryDllTest
{
    /// <summary>Win32_BIOS instances: the inventory records each one's Name.</summary>
    public class InventoryInfo_BIOS : InventoryInfo_Base
    {
        private string _strName = "";

        public string Name
        {
            get { return _strName; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            if (s.ToUpper() == EInventoryItem_BIOS.NAME.ToString()) _strName = val;
        }

        public override XmlDocument CollectInfo()
        {
            return CollectProperty("Win32_BIOS", EInventoryItem_WMIClass.BIOS, "Name");
        }
    }
}
