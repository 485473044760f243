/*
 * Reads every Win32_Refrigeration instance through WMI in the base class's _OMS scope and turns
 * each into XML. No instances gives null, one gives a single ITEM element as the document root,
 * and several give an ITEM root holding numbered ELEMENT children. A child is written only when
 * its property is not null. SetSingleInfo fills the six string fields from key and value pairs;
 * CollectInfo writes straight to XML and never touches those fields.
 */
using System;
using System.Linq;
using System.Xml;
using System.Management;
using System.Security.Permissions;


namespace InventoryDllTest
{
    public class InventoryInfo_Refrigeration : InventoryInfo_Base
    {
        /// <summary>
        /// Set only through SetSingleInfo; CollectInfo leaves them unchanged.
        /// </summary>
        private string _strActiveCooling = "";
	    private string _strAvailability = "";
        private string _strDeviceID = "";
        private string _strName = "";
	    private string _strPNPDeviceID = "";
        private string _strStatus = "";


        public InventoryInfo_Refrigeration()
        {
        }


        ~InventoryInfo_Refrigeration()
        {
        }

        public string ActiveCooling
	    {
		    get{ return _strActiveCooling;}
	    }

	    public string Availability
	    {
		    get{ return _strAvailability;}
	    }

        public string DeviceID
        {
            get { return _strDeviceID; }
        }

        public string Name 
        {
            get { return _strName; }
        }

	    public string PNPDeviceID
	    {
		    get{ return _strPNPDeviceID;}
	    }

        public string Status 
        {
            get { return _strStatus; }
        }


        /// <summary>
        /// Upper-cases the key and stores val in the field whose EInventoryItem_REFRIGERATION
        /// member name equals it, ignoring unknown keys; for example, "pnpdeviceid" sets
        /// PNPDeviceID.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if (s == EInventoryItem_REFRIGERATION.ACTIVECOOLING.ToString())
            {
                _strActiveCooling = val;
            }
            if (s == EInventoryItem_REFRIGERATION.AVAILABILITY.ToString())
            {
                _strAvailability = val;
            }
            if (s == EInventoryItem_REFRIGERATION.DEVICEID.ToString())
            {
                _strDeviceID = val;
            }
            if (s == EInventoryItem_REFRIGERATION.NAME.ToString())
            {
                _strName = val;
            }
            if (s == EInventoryItem_REFRIGERATION.PNPDEVICEID.ToString())
            {
                _strPNPDeviceID = val;
            }
            if (s == EInventoryItem_REFRIGERATION.STATUS.ToString())
            {
                _strStatus = val;
            }
        }


        public override XmlDocument CollectInfo()
        {
            ObjectQuery oQ = new ObjectQuery("select * from Win32_Refrigeration");
            ManagementObjectSearcher oMOS = new ManagementObjectSearcher(_OMS, oQ);
            XmlDocument xmlDoc = null;
            XmlElement xmlElement = null;
            ManagementObjectCollection oReturnCollection = oMOS.Get();
            // The result count decides the layout before enumeration starts; with zero devices the
            // method returns null.
            if (oReturnCollection.Count > 0)
            {
                xmlDoc = new XmlDocument();
                // Only several devices get a wrapping ITEM named REFRIGERATION; a single device
                // becomes the root element itself.
                if (oReturnCollection.Count > 1)
                {
                    xmlElement = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                    xmlDoc.AppendChild(xmlElement);
                    XMLHelper.XmlSetAttribute(xmlDoc, xmlElement, "name", EInventoryItem_WMIClass.REFRIGERATION.ToString());
                }

                int iCounter = 1;
                // strCounter stays empty for a single device, giving the name REFRIGERATION; with
                // a wrapper it becomes " 1", " 2" and so on, giving REFRIGERATION 1.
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
                    XMLHelper.XmlSetAttribute(xmlDoc, xml, "name", EInventoryItem_WMIClass.REFRIGERATION.ToString() + strCounter);

                    if (xmlElement != null)
                    {
                        xmlElement.AppendChild(xml);
                    }
                    else
                    {
                        xmlDoc.AppendChild(xml);
                    }

                    // Each property has its own try, so a NullReferenceException drops only that
                    // child; other exception types are not caught and leave the method.
                    try
                    {
                        if (oReturn["ActiveCooling"] != null)
                        {
                            // Elements written with an attribute carry a readable label in their
                            // name attribute, while the text is the property's ToString value.
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "ActiveCooling", oReturn["ActiveCooling"].ToString(), "name", "Device provides active cooling");
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["Availability"] != null)
                        {
                            // Availability is a uint16 WMI property, so it is unboxed as ushort,
                            // and WMICodeTranslator turns the code into the text that is written.
                            ushort availability = (ushort)oReturn["Availability"];
                            XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, "Availability", WMICodeTranslator.TranslateAvailability(availability));
                        }
                    }
                    catch (NullReferenceException )
                    {
                    }

                    try
                    {
                        if (oReturn["DeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "DeviceID", oReturn["DeviceID"].ToString(), "name", "Device ID");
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
                        if (oReturn["PNPDeviceID"] != null)
                        {
                            XMLHelper.XmlCreateChildTextNodeWithAttribute(xmlDoc, xml, "PNPDeviceID", oReturn["PNPDeviceID"].ToString(), "name", "Windows Plug and Play device identifier");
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

                    // The counter advances once per device, so ELEMENT names follow the order in
                    // which WMI returns the devices.
                    iCounter++;
                }
            }
            return xmlDoc;
        }
    }
}
