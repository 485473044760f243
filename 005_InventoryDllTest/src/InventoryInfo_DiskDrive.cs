using System.Xml;

namespace InventoryDllTest
{
    /// <summary>Win32_DiskDrive instances: the inventory records each one's Model.</summary>
    public class InventoryInfo_DiskDrive : InventoryInfo_Base
    {
        private string _strModel = "";

        public string Model
        {
            get { return _strModel; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            if (s.ToUpper() == "MODEL") _strModel = val;
        }

        public override XmlDocument CollectInfo()
        {
            return CollectProperty("Win32_DiskDrive", EInventoryItem_WMIClass.DISKDRIVE, "Model");
        }
    }
}
