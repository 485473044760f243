/*
 * Queries Win32_SCSIController through WMI in the base class's _OMS scope and writes one XML
 * element per controller, with up to eleven children, each present only when its property is not
 * null. Zero controllers give null, one gives a single ITEM root, and several give an ITEM root
 * with numbered ELEMENT children such as SCSICONTROLLER 2. Availability, ProtectionManagement and
 * ProtocolSupported are numeric codes turned into text by WMICodeTranslator; the other properties
 * are written as their ToString text. SetSingleInfo fills the eleven string fields separately, and
 * CollectInfo never reads or writes them.
 */
using System;
using System.Linq;
using System.Xml;
using System.Management;
using System.Security.Permissions;


namespace InventoryDllTest
{
    public class InventoryInfo_ScsiController : InventoryInfo_Base
    {
        /// <summary>
        /// Set only through SetSingleInfo; CollectInfo builds its XML from WMI without touching
        /// them.
        /// </summary>
        private string _strAvailability = "";
        private string _strCaption = "";
        private string _strDevID = "";
        private string _strDriverName = "";
        private string _strHardwareVersion = "";
        private string _strManufacturer = "";
        private string _strMaxTransferRate = "";
        private string _strName = "";
        private string _strProtectionManagement = "";
        private string _strProtocolSupported = "";
        private string _strStatus = "";


        public InventoryInfo_ScsiController()
        {
        }


        ~InventoryInfo_ScsiController()
        {
        }


        public string Availability
        {
            get { return _strAvailability; }
        }

        public string Caption
        {
            get { return _strCaption; }
        }

        public string DeviceID
        {
            get { return _strDevID; }
        }

        public string DriverName
        {
            get { return _strDriverName; }
        }

        public string HardwareVersion
        {
            get { return _strHardwareVersion; }
        }

        public string Manufacturer
        {
            get { return _strManufacturer; }
        }

        public string MaxTransferRate
        {
            get { return _strMaxTransferRate; }
        }

        public string Name
        {
            get { return _strName; }
        }

        public string ProtectionManagement
        {
            get { return _strProtectionManagement; }
        }

        public string ProtocolSupported
        {
            get { return _strProtocolSupported; }
        }

        public string Status
        {
            get { return _strStatus; }
        }


        /// <summary>
        /// Upper-cases the key and stores val in the field whose EInventoryItem_SCSICONTROLLER
        /// member name equals it; unknown keys are ignored. For example, "deviceid" becomes
        /// "DEVICEID" and fills _strDevID, which is exposed as DeviceID.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_SCSICONTROLLER.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.CAPTION.ToString())
            {
                _strCaption = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.DEVICEID.ToString())
            {
                _strDevID = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.DRIVERNAME.ToString())
            {
                _strDriverName = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.HARDWAREVERSION.ToString())
            {
                _strHardwareVersion = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.MANUFACTURER.ToString())
            {
                _strManufacturer = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.MAXTRANSFERRATE.ToString())
            {
                _strMaxTransferRate = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.PROTECTIONMANAGEMENT.ToString())
            {
                _strProtectionManagement = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.PROTOCOLSUPPORTED.ToString())
            {
                _strProtocolSupported = val;
            }
            if (s == EInventoryItem_SCSICONTROLLER.STATUS.ToString())
            {
                _strStatus = val;
            }
        }


        public override XmlDocument CollectInfo()
        {
            ObjectQuery oQ = new ObjectQuery("select * from Win32_SCSIController");
            ManagementObjectSearcher oMOS = new ManagementObjectSearcher(_OMS, oQ);
            XmlDocument xmlDoc = null;
            XmlElement xmlElement = null;
            ManagementObjectCollection oReturnCollection = oMOS.Get();
            // With no controllers, xmlDoc stays null and is returned as null.
            if (oReturnCollection.Count > 0)
            {
                xmlDoc = new XmlDocument();
                // A wrapping ITEM named SCSICONTROLLER is created only for two or more
                // controllers; a single controller's ITEM becomes the root itself.
                if (oReturnCollection.Count > 1)
                {
                    xmlElement = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmlDoc.AppendChild(xmlElement);
                    XMLHelper.XmlSetAttribute(xmlDoc, xmlElement, "name", EInventoryItem_WMIClass.SCSICONTROLLER.ToString());
                }

                int iCounter = 1;
                // strCounter stays empty without a wrapper, so a lone controller is named
                // SCSICONTROLLER; with a wrapper, the third controller is named SCSICONTROLLER 3.
                string strCounter = "";

                foreach (ManagementObject oReturn in oReturnCollection)
                {
                    
                    XmlElement xml = null;
                    if (xmlElement != null)
                    {
                        xml = xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                        strCounter = " " + iCounter.ToString();
                    }
                    else
                    {
                        xml = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    }
                    XMLHelper.XmlSetAttribute(xmlDoc, xml, "name", EInventoryItem_WMIClass.SCSICONTROLLER.ToString() + strCounter);

                    if (xmlElement != null)
                    {
                        xmlElement.AppendChild(xml);
                    }
                    else
                    {
                        xmlDoc.AppendChild(xml);
                    }

                    // Each property is read in its own try; only NullReferenceException is caught,
                    // so a failed unboxing or any other exception ends the whole method.
                    try
                    {
                        if (oReturn["Availability"] != null)
                        {
                            // Availability is a uint16 WMI property, so it is unboxed as ushort
                            // before WMICodeTranslator maps the code to text.
                            ushort availability = (ushort)oReturn["Availability"];
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, "Availability", WMICodeTranslator.TranslateAvailability(availability));
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["Caption"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, "Caption", oReturn["Caption"].ToString());
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["DeviceID"] != null)
                        {
                            // Elements written with an attribute carry a readable label in a name
                            // attribute next to the raw value.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "DeviceID", oReturn["DeviceID"].ToString(), "name", "Device ID");
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["DriverName"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "DriverName", oReturn["DriverName"].ToString(), "name", "Driver name");
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["HardwareVersion"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "HardwareVersion", oReturn["HardwareVersion"].ToString(), "name", "Hardware version");
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["Manufacturer"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, "Manufacturer", oReturn["Manufacturer"].ToString());
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["MaxTransferRate"] != null)
                        {
                            // MaxTransferRate is written as the raw number; only its name
                            // attribute states the unit.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "MaxTransferRate", oReturn["MaxTransferRate"].ToString(), "name", "Maximum transfer rate, bits per second");
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["Name"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, "Name", oReturn["Name"].ToString());
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["ProtectionManagement"] != null)
                        {
                            // ProtectionManagement is a numeric code, unboxed as ushort and
                            // written as the text WMICodeTranslator returns for it.
                            ushort protectionManagement = (ushort)oReturn["ProtectionManagement"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "ProtectionManagement", WMICodeTranslator.TranslateScsiProtectionManagement(protectionManagement), "name", "Protecton management");
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }
                    
                    try
                    {
                        if (oReturn["ProtocolSupported"] != null)
                        {
                            // ProtocolSupported is also unboxed as ushort and translated by
                            // WMICodeTranslator rather than written as a number.
                            ushort protocolSupported = (ushort)oReturn["ProtocolSupported"];
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "ProtocolSupported", WMICodeTranslator.TranslateProtocolSupported(protocolSupported), "name", "Protocol supported");
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }
                    
                    try
                    {
                        if (oReturn["Status"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, "Status", oReturn["Status"].ToString());
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }


                    // Advances once per controller, so the numbers follow WMI's return order with
                    // no gaps.
                    iCounter++;
                   

                }
            }
            return xmlDoc;
        }
    }
}
