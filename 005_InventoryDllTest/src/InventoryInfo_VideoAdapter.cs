/*
 * Reads every Win32_VideoController instance through WMI into an XML fragment, and separately
 * holds one adapter's properties as strings filled one name/value pair at a time. CollectInfo
 * queries the scope in the inherited _OMS field and writes one child element per WMI property,
 * without touching the fields. SetSingleInfo is the reverse path: a parser walking that XML passes
 * each element name and its text. The two sides line up because each XML element name,
 * upper-cased, equals an EInventoryItem_VIDEOADAPTER member name; for example, "AdapterDACType"
 * becomes "ADAPTERDACTYPE".
 */
using System;
using System.Management;
using System.Xml;
using System.Xml.XPath;

namespace InventoryDllTest
{
    /// <summary>
    /// Video adapter
    /// </summary>
    public class InventoryInfo_VideoAdapter : InventoryInfo_Base
    {
        #region Member Variables

        /// <summary>
        /// Every field starts as an empty string, so a property whose name never reaches
        /// SetSingleInfo reads back as "" rather than null. SetSingleInfo is the only code here
        /// that assigns them.
        /// </summary>
        private string _strAdapterDACType = "";
        private string _strAdapterRAM = "";
        private string _strAvailability = "";
        private string _strCurrentRefreshRate = "";
        private string _strDescription = "";
        private string _strDeviceID = "";
        private string _strDriverDate = "";
        private string _strDriverVersion = "";
        private string _strMaxRefreshRate = "";
        private string _strMinRefreshRate = "";
        private string _strMonochrome = "";
        private string _strName = "";
        private string _strProtocolSupported = "";
        private string _strStatus = "";
        private string _strVideoArchitecture = "";
        private string _strVideoMemoryType = "";
        private string _strVideoModeDescription = "";
        private string _strVideoProcessor = "";

        #endregion

        #region Member Accessors

        /// <summary>
        /// The properties are read-only, so an adapter's values can only change through
        /// SetSingleInfo.
        /// </summary>
        public string AdapterDACType
        {
            get { return _strAdapterDACType; }
        }

        public string AdapterRAM
        {
            get { return _strAdapterRAM; }
        }

        public string Availability
        {
            get { return _strAvailability; }
        }

        public string CurrentRefreshRate
        {
            get { return _strCurrentRefreshRate; }
        }

        public string Description
        {
            get { return _strDescription; }
        }

        public string DeviceID
        {
            get { return _strDeviceID; }
        }

        public string DriverDate
        {
            get { return _strDriverDate; }
        }

        public string DriverVersion
        {
            get { return _strDriverVersion; }
        }

        public string MaxRefreshRate
        {
            get { return _strMaxRefreshRate; }
        }

        public string MinRefreshRate
        {
            get { return _strMinRefreshRate; }
        }

        public string Monochrome
        {
            get { return _strMonochrome; }
        }

        public string Name
        {
            get { return _strName; }
        }

        public string ProtocolSupported
        {
            // When the XML came from CollectInfo, this holds the text produced by
            // WMICodeTranslator rather than the numeric WMI code. The same holds for
            // VideoArchitecture, VideoMemoryType and DriverDate.
            get { return _strProtocolSupported; }
        }

        public string Status
        {
            get { return _strStatus; }
        }

        public string VideoArchitecture
        {
            get { return _strVideoArchitecture; }
        }

        public string VideoMemoryType
        {
            get { return _strVideoMemoryType; }
        }

        public string VideoModeDescription
        {
            get { return _strVideoModeDescription; }
        }

        public string VideoProcessor
        {
            get { return _strVideoProcessor; }
        }

        #endregion

        #region Constructor and destructor
        public InventoryInfo_VideoAdapter() { }
        ~InventoryInfo_VideoAdapter() { }
        #endregion

        #region BaseClass overrides

        /// <summary>
        /// Stores val in the field whose enum member name equals s after upper-casing, so the case
        /// of the incoming element name does not matter. Every comparison runs because there is no
        /// else, but enum member names are distinct, so at most one can match. A name matching none
        /// is ignored, and a repeated name overwrites the earlier value.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            // Enum ToString yields the member name, so "VideoProcessor" from the XML becomes
            // "VIDEOPROCESSOR" and matches.
            s = s.ToUpper();
            if (s == EInventoryItem_VIDEOADAPTER.ADAPTERDACTYPE.ToString()) _strAdapterDACType = val;
            if (s == EInventoryItem_VIDEOADAPTER.ADAPTERRAM.ToString()) _strAdapterRAM = val;
            if (s == EInventoryItem_VIDEOADAPTER.AVAILABILITY.ToString()) _strAvailability = val;
            if (s == EInventoryItem_VIDEOADAPTER.CURRENTREFRESHRATE.ToString()) _strCurrentRefreshRate = val;
            if (s == EInventoryItem_VIDEOADAPTER.DESCRIPTION.ToString()) _strDescription = val;
            if (s == EInventoryItem_VIDEOADAPTER.DEVICEID.ToString()) _strDeviceID = val;
            if (s == EInventoryItem_VIDEOADAPTER.DRIVERDATE.ToString()) _strDriverDate = val;
            if (s == EInventoryItem_VIDEOADAPTER.DRIVERVERSION.ToString()) _strDriverVersion = val;
            if (s == EInventoryItem_VIDEOADAPTER.MAXREFRESHRATE.ToString()) _strMaxRefreshRate = val;
            if (s == EInventoryItem_VIDEOADAPTER.MINREFRESHRATE.ToString()) _strMinRefreshRate = val;
            if (s == EInventoryItem_VIDEOADAPTER.MONOCHROME.ToString()) _strMonochrome = val;
            if (s == EInventoryItem_VIDEOADAPTER.NAME.ToString()) _strName = val;
            if (s == EInventoryItem_VIDEOADAPTER.PROTOCOLSUPPORTED.ToString()) _strProtocolSupported = val;
            if (s == EInventoryItem_VIDEOADAPTER.STATUS.ToString()) _strStatus = val;
            if (s == EInventoryItem_VIDEOADAPTER.VIDEOARCHITECTURE.ToString()) _strVideoArchitecture = val;
            if (s == EInventoryItem_VIDEOADAPTER.VIDEOMEMORYTYPE.ToString()) _strVideoMemoryType = val;
            if (s == EInventoryItem_VIDEOADAPTER.VIDEOMODEDESCRIPTION.ToString()) _strVideoModeDescription = val;
            if (s == EInventoryItem_VIDEOADAPTER.VIDEOPROCESSOR.ToString()) _strVideoProcessor = val;
        }

        /// <summary>
        /// Returns null when WMI reports no video controllers. With one controller, the root is an
        /// ITEM named VIDEOADAPTER that holds the properties directly. With two or more, the root
        /// ITEM holds one ELEMENT child per controller, named "VIDEOADAPTER 1", "VIDEOADAPTER 2"
        /// and so on. InventoryManager tells these shapes apart by whether the ITEM's first child
        /// is an ELEMENT.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            ObjectQuery query = new ObjectQuery("select * from Win32_VideoController");
            ManagementObjectSearcher searcher = new ManagementObjectSearcher(_OMS, query);
            XmlDocument xmlDoc = null;
            XmlElement xmlItem = null;
            // Count is read before enumeration because it decides which of the two layouts is
            // built.
            ManagementObjectCollection col = searcher.Get();
            if (col.Count > 0)
            {
                xmlDoc = new XmlDocument();
                // Only the multi-controller case creates this wrapper. xmlItem staying null is
                // what later tells the loop to attach each controller directly to the document.
                if (col.Count > 1)
                {
                    xmlItem = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmlDoc.AppendChild(xmlItem);
                    XMLHelper.XmlSetAttribute(xmlDoc, xmlItem, "name", EInventoryItem_WMIClass.VIDEOADAPTER.ToString());
                }
                // cnt rises once per controller, but the postfix is only built in the wrapped
                // case, so a lone controller keeps the plain name. For example, three controllers
                // get the postfixes " 1", " 2" and " 3".
                int cnt = 1;
                string postfix = "";
                foreach (ManagementObject obj in col)
                {
                    XmlElement child = null;
                    if (xmlItem != null)
                    {
                        child = xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        postfix = " " + cnt.ToString();
                    }
                    else
                    {
                        child = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    // The numbered name is only a label. The parser takes the device type from the
                    // parent ITEM's attribute, so the postfix never reaches Enum.Parse.
                    XMLHelper.XmlSetAttribute(xmlDoc, child, "name", EInventoryItem_WMIClass.VIDEOADAPTER.ToString() + postfix);
                    if (xmlItem != null)
                    {
                        xmlItem.AppendChild(child);
                    }
                    else
                    {
                        xmlDoc.AppendChild(child);
                    }

                    // Each property has its own try block, so a NullReferenceException while
                    // writing one value skips only that element and the rest of the controller is
                    // still recorded. A null property produces no element at all. Calls with a
                    // "name" attribute add a readable label beside the text. Only
                    // NullReferenceException is caught, so any other exception leaves CollectInfo.
                    try { if (obj["AdapterDACType"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "AdapterDACType", obj["AdapterDACType"].ToString(), "name", "Adapter DAC type"); } catch (System.NullReferenceException e) { }
                    try { if (obj["AdapterRAM"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "AdapterRAM", obj["AdapterRAM"].ToString(), "name", "Ammount of onboard RAM, bytes"); } catch (System.NullReferenceException e) { }
                    try { if (obj["Availability"] != null) XMLHelper.XmlCreateChildTextNode(xmlDoc, child, "Availability", obj["Availability"].ToString()); } catch (System.NullReferenceException e) { }
                    try { if (obj["CurrentRefreshRate"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "CurrentRefreshRate", obj["CurrentRefreshRate"].ToString(), "name", "Current refresh rate, Hz"); } catch (System.NullReferenceException e) { }
                    try { if (obj["Description"] != null) XMLHelper.XmlCreateChildTextNode(xmlDoc, child, "Description", obj["Description"].ToString()); } catch (System.NullReferenceException e) { }
                    try { if (obj["DeviceID"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "DeviceID", obj["DeviceID"].ToString(), "name", "Device ID"); } catch (System.NullReferenceException e) { }
                    // The stored text is whatever WMICodeTranslator.TranslateDate returns for the
                    // raw WMI date string.
                    try { if (obj["DriverDate"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "DriverDate", WMICodeTranslator.TranslateDate(obj["DriverDate"].ToString()), "name", "Driver date"); } catch (System.NullReferenceException e) { }
                    try { if (obj["DriverVersion"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "DriverVersion", obj["DriverVersion"].ToString(), "name", "Driver version"); } catch (System.NullReferenceException e) { }
                    try { if (obj["MaxRefreshRate"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "MaxRefreshRate", obj["MaxRefreshRate"].ToString(), "name", "Maximum refresh rate, Hz"); } catch (System.NullReferenceException e) { }
                    try { if (obj["MinRefreshRate"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "MinRefreshRate", obj["MinRefreshRate"].ToString(), "name", "Minimum refresh rate, Hz"); } catch (System.NullReferenceException e) { }
                    try { if (obj["Monochrome"] != null) XMLHelper.XmlCreateChildTextNode(xmlDoc, child, "Monochrome", obj["Monochrome"].ToString()); } catch (System.NullReferenceException e) { }
                    try { if (obj["Name"] != null) XMLHelper.XmlCreateChildTextNode(xmlDoc, child, "Name", obj["Name"].ToString()); } catch (System.NullReferenceException e) { }
                    try
                    {
                        if (obj["ProtocolSupported"] != null)
                        {
                            // The cast unboxes the value, which requires the boxed type to be
                            // exactly ushort. A failed cast raises InvalidCastException, which the
                            // handler below does not catch. The numeric code is turned into text
                            // before it is written.
                            ushort s = (ushort)obj["ProtocolSupported"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "ProtocolSupported", WMICodeTranslator.TranslateProtocolSupported(s), "name", "Protocol supported");
                        }
                    }
                    catch (System.NullReferenceException e) { }
                    try { if (obj["Status"] != null) XMLHelper.XmlCreateChildTextNode(xmlDoc, child, "Status", obj["Status"].ToString()); } catch (System.NullReferenceException e) { }
                    try
                    {
                        if (obj["VideoArchitecture"] != null)
                        {
                            ushort s = (ushort)obj["VideoArchitecture"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "VideoArchitecture", WMICodeTranslator.TranslateVideoArchitecture(s), "name", "Video architecture");
                        }
                    }
                    catch (System.NullReferenceException e) { }
                    try
                    {
                        if (obj["VideoMemoryType"] != null)
                        {
                            ushort s = (ushort)obj["VideoMemoryType"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "VideoMemoryType", WMICodeTranslator.TranslateVideoMemoryType(s), "name", "Video memory type");
                        }
                    }
                    catch (System.NullReferenceException e) { }
                    try { if (obj["VideoModeDescription"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "VideoModeDescription", obj["VideoModeDescription"].ToString(), "name", "Video mode description"); } catch (System.NullReferenceException e) { }
                    try { if (obj["VideoProcessor"] != null) XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, child, "VideoProcessor", obj["VideoProcessor"].ToString(), "name", "Video processor"); } catch (System.NullReferenceException e) { }

                    // Incremented for every controller, including the single-controller case where
                    // the number goes unused.
                    cnt++;
                }
            }
            // Null means the query found nothing. A document with an empty root is never returned.
            return (xmlDoc);
        }

        #endregion
    }
}
