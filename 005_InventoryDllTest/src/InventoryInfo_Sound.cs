using System.Xml;

namespace InventoryDllTest
{
    /// <summary>Win32_SoundDevice instances: the inventory records each one's Manufacturer.</summary>
    public class InventoryInfo_Sound : InventoryInfo_Base
    {
        private string _strManufacturer = "";

        public string Manufacturer
        {
            get { return _strManufacturer; }
        }

        public override void SetSingleInfo(string s, string val)
        {
            if (s.ToUpper() == "MANUFACTURER") _strManufacturer = val;
        }

        public override XmlDocument CollectInfo()
        {
            return CollectProperty("Win32_SoundDevice", EInventoryItem_WMIClass.SOUND, "Manufacturer");
        }
    }
}
