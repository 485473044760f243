using System.Management;
using System.Xml;

namespace InventoryDllTest
{
    /// <summary>
    /// One inventory category: CollectInfo writes the local devices of the category as XML,
    /// SetSingleInfo takes back one property read from such XML.
    /// </summary>
    public abstract class InventoryInfo_Base
    {
        /// <summary>The local WMI scope (root\cimv2) that the collectors query.</summary>
        protected ManagementScope _OMS = new ManagementScope();

        public abstract void SetSingleInfo(string s, string val);

        public abstract XmlDocument CollectInfo();

        /// <summary>
        /// Writes one property of every instance of a WMI class the way the collectors do: null
        /// for no instance, one ITEM for one, an ITEM wrapper with numbered ELEMENTs for several.
        /// </summary>
        protected XmlDocument CollectProperty(string wmiClass, EInventoryItem_WMIClass item, string property)
        {
            ManagementObjectCollection col = new ManagementObjectSearcher(_OMS, new ObjectQuery("select * from " + wmiClass)).Get();
            if (col.Count == 0)
                return null;
            XmlDocument xmlDoc = new XmlDocument();
            XmlElement wrapper = null;
            if (col.Count > 1)
            {
                wrapper = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                xmlDoc.AppendChild(wrapper);
                XMLHelper.XmlSetAttribute(xmlDoc, wrapper, "name", item.ToString());
            }
            int cnt = 1;
            foreach (ManagementObject obj in col)
            {
                XmlElement child = xmlDoc.CreateElement(wrapper != null ? EInventoryItem_Main.ELEMENT.ToString() : EInventoryItem_Main.ITEM.ToString());
                XMLHelper.XmlSetAttribute(xmlDoc, child, "name", item.ToString() + (wrapper != null ? " " + cnt : ""));
                if (wrapper != null)
                    wrapper.AppendChild(child);
                else
                    xmlDoc.AppendChild(child);
                if (obj[property] != null)
                    XMLHelper.XmlCreateChildTextNode(xmlDoc, child, property, obj[property].ToString());
                cnt++;
            }
            return xmlDoc;
        }
    }
}
